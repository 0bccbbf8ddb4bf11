Partial Class FormMain
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

    Friend WithEvents PanelWelcome As System.Windows.Forms.Panel
    Friend WithEvents LabelWelcome As System.Windows.Forms.Label
    Friend WithEvents LabelSettingsTransfer As System.Windows.Forms.Label
    Friend WithEvents PanelSettingsTransfer As System.Windows.Forms.Panel
    Friend WithEvents LabelGoHelp As System.Windows.Forms.Label
    Friend WithEvents LabelSettingsSearching As System.Windows.Forms.Label
    Friend WithEvents PanelSettingsSearching As System.Windows.Forms.Panel
    Friend WithEvents PictureBoxLogo2 As System.Windows.Forms.PictureBox
    Friend WithEvents LabelUploads As System.Windows.Forms.Label
    Friend WithEvents PanelUploads As System.Windows.Forms.Panel
    Friend WithEvents LabelLibrary As System.Windows.Forms.Label
    Friend WithEvents LabelNeighbors As System.Windows.Forms.Label
    Friend WithEvents LabelVersion As System.Windows.Forms.Label
    Friend WithEvents LabelDownloads As System.Windows.Forms.Label
    Friend WithEvents PanelDownloads As System.Windows.Forms.Panel
    Friend WithEvents ComboBoxConsoleSection As System.Windows.Forms.ComboBox
    Friend WithEvents LabelNetworkHomeIP As System.Windows.Forms.Label
    Friend WithEvents LabelSettingsDebug As System.Windows.Forms.Label
    Friend WithEvents MainMenu1 As System.Windows.Forms.MainMenu
    Friend WithEvents LabelFreeSpace As System.Windows.Forms.Label
    Friend WithEvents LabelNETVerison As System.Windows.Forms.Label
    Friend WithEvents PanelNetworkHubCache As System.Windows.Forms.Panel
    Friend WithEvents LabelMemory As System.Windows.Forms.Label
    Friend WithEvents LabelHubCache As System.Windows.Forms.Label
    Friend WithEvents PanelHome As System.Windows.Forms.Panel
    Friend WithEvents PictureBoxLogo As System.Windows.Forms.PictureBox
    Friend WithEvents PanelNetworkHome As System.Windows.Forms.Panel
    Friend WithEvents LabelNetworkHome As System.Windows.Forms.Label
    Friend WithEvents LabelSettingsNetwork As System.Windows.Forms.Label
    Friend WithEvents LabelNetworkHomeDesc As System.Windows.Forms.Label
    Friend WithEvents PanelNetworkNeighbors As System.Windows.Forms.Panel
    Friend WithEvents LabelDiscovery As System.Windows.Forms.Label
    Friend WithEvents PanelNetworkDiscovery As System.Windows.Forms.Panel
    Friend WithEvents PanelConsole As System.Windows.Forms.Panel
    Friend WithEvents LabelConsole As System.Windows.Forms.Label
    Friend WithEvents PanelSettingsNetwork As System.Windows.Forms.Panel
    Friend WithEvents PanelLibraryCommands As System.Windows.Forms.Panel
    Friend WithEvents PanelLibraryFiles As System.Windows.Forms.Panel
    Friend WithEvents ComboBoxLibFolders As System.Windows.Forms.ComboBox
    Friend WithEvents InputPanel1 As Microsoft.WindowsCE.Forms.InputPanel
    Friend WithEvents PanelSearch As System.Windows.Forms.Panel
    Friend WithEvents LabelSearch As System.Windows.Forms.Label
    Friend WithEvents LabelNetworkHomeFirewalledDesc As System.Windows.Forms.Label
    Friend WithEvents LabelNetworkHomeIPDesc As System.Windows.Forms.Label
    Friend WithEvents PanelSettingsDebug As System.Windows.Forms.Panel

    'NOTE: The following procedure is required by the Windows Form Designer
    Private Sub InitializeComponent()
        Me.PictureBoxLogo = New System.Windows.Forms.PictureBox
        Me.PanelNetworkDiscovery = New System.Windows.Forms.Panel
        Me.LabelDiscovery = New System.Windows.Forms.Label
        Me.PanelHome = New System.Windows.Forms.Panel
        Me.LabelVersion = New System.Windows.Forms.Label
        Me.PanelNetworkNeighbors = New System.Windows.Forms.Panel
        Me.LabelNeighbors = New System.Windows.Forms.Label
        Me.PanelNetworkHome = New System.Windows.Forms.Panel
        Me.LabelNetworkHomeFirewalledDesc = New System.Windows.Forms.Label
        Me.LabelNetworkHomeDesc = New System.Windows.Forms.Label
        Me.LabelNetworkHome = New System.Windows.Forms.Label
        Me.LabelNetworkHomeIPDesc = New System.Windows.Forms.Label
        Me.LabelNetworkHomeIP = New System.Windows.Forms.Label
        Me.PanelConsole = New System.Windows.Forms.Panel
        Me.ComboBoxConsoleSection = New System.Windows.Forms.ComboBox
        Me.LabelConsole = New System.Windows.Forms.Label
        Me.PanelLibraryFiles = New System.Windows.Forms.Panel
        Me.LabelFreeSpace = New System.Windows.Forms.Label
        Me.PanelLibraryCommands = New System.Windows.Forms.Panel
        Me.ComboBoxLibFolders = New System.Windows.Forms.ComboBox
        Me.LabelLibrary = New System.Windows.Forms.Label
        Me.PanelSearch = New System.Windows.Forms.Panel
        Me.LabelSearch = New System.Windows.Forms.Label
        Me.PanelDownloads = New System.Windows.Forms.Panel
        Me.LabelDownloads = New System.Windows.Forms.Label
        Me.PanelUploads = New System.Windows.Forms.Panel
        Me.LabelUploads = New System.Windows.Forms.Label
        Me.PanelSettingsNetwork = New System.Windows.Forms.Panel
        Me.LabelSettingsNetwork = New System.Windows.Forms.Label
        Me.PanelSettingsSearching = New System.Windows.Forms.Panel
        Me.LabelSettingsSearching = New System.Windows.Forms.Label
        Me.PanelSettingsTransfer = New System.Windows.Forms.Panel
        Me.LabelSettingsTransfer = New System.Windows.Forms.Label
        Me.PanelSettingsDebug = New System.Windows.Forms.Panel
        Me.LabelNETVerison = New System.Windows.Forms.Label
        Me.LabelMemory = New System.Windows.Forms.Label
        Me.LabelSettingsDebug = New System.Windows.Forms.Label
        Me.InputPanel1 = New Microsoft.WindowsCE.Forms.InputPanel
        Me.MainMenu1 = New System.Windows.Forms.MainMenu
        Me.PanelWelcome = New System.Windows.Forms.Panel
        Me.LabelGoHelp = New System.Windows.Forms.Label
        Me.LabelWelcome = New System.Windows.Forms.Label
        Me.PictureBoxLogo2 = New System.Windows.Forms.PictureBox
        Me.PanelNetworkHubCache = New System.Windows.Forms.Panel
        Me.LabelHubCache = New System.Windows.Forms.Label
        '
        'PictureBoxLogo
        '
        Me.PictureBoxLogo.Location = New System.Drawing.Point(4, 4)
        Me.PictureBoxLogo.Size = New System.Drawing.Size(157, 38)
        Me.PictureBoxLogo.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        '
        'PanelNetworkDiscovery
        '
        Me.PanelNetworkDiscovery.Controls.Add(Me.LabelDiscovery)
        Me.PanelNetworkDiscovery.Location = New System.Drawing.Point(344, 12)
        Me.PanelNetworkDiscovery.Size = New System.Drawing.Size(240, 270)
        Me.PanelNetworkDiscovery.Visible = False
        '
        'LabelDiscovery
        '
        Me.LabelDiscovery.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Bold)
        Me.LabelDiscovery.ForeColor = System.Drawing.Color.Green
        Me.LabelDiscovery.Location = New System.Drawing.Point(4, 4)
        Me.LabelDiscovery.Size = New System.Drawing.Size(68, 16)
        Me.LabelDiscovery.Text = "Discovery"
        '
        'PanelHome
        '
        Me.PanelHome.BackColor = System.Drawing.Color.White
        Me.PanelHome.Controls.Add(Me.LabelVersion)
        Me.PanelHome.Controls.Add(Me.PictureBoxLogo)
        Me.PanelHome.Location = New System.Drawing.Point(4, 4)
        Me.PanelHome.Size = New System.Drawing.Size(240, 270)
        Me.PanelHome.Visible = False
        '
        'LabelVersion
        '
        Me.LabelVersion.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold)
        Me.LabelVersion.Location = New System.Drawing.Point(4, 48)
        Me.LabelVersion.Size = New System.Drawing.Size(232, 16)
        '
        'PanelNetworkNeighbors
        '
        Me.PanelNetworkNeighbors.Controls.Add(Me.LabelNeighbors)
        Me.PanelNetworkNeighbors.Location = New System.Drawing.Point(372, 68)
        Me.PanelNetworkNeighbors.Size = New System.Drawing.Size(240, 270)
        Me.PanelNetworkNeighbors.Visible = False
        '
        'LabelNeighbors
        '
        Me.LabelNeighbors.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Bold)
        Me.LabelNeighbors.ForeColor = System.Drawing.Color.Green
        Me.LabelNeighbors.Location = New System.Drawing.Point(12, 8)
        Me.LabelNeighbors.Size = New System.Drawing.Size(76, 16)
        Me.LabelNeighbors.Text = "Neighbors"
        '
        'PanelNetworkHome
        '
        Me.PanelNetworkHome.Controls.Add(Me.LabelNetworkHomeFirewalledDesc)
        Me.PanelNetworkHome.Controls.Add(Me.LabelNetworkHomeDesc)
        Me.PanelNetworkHome.Controls.Add(Me.LabelNetworkHome)
        Me.PanelNetworkHome.Controls.Add(Me.LabelNetworkHomeIPDesc)
        Me.PanelNetworkHome.Controls.Add(Me.LabelNetworkHomeIP)
        Me.PanelNetworkHome.Location = New System.Drawing.Point(40, 72)
        Me.PanelNetworkHome.Size = New System.Drawing.Size(240, 270)
        '
        'LabelNetworkHomeFirewalledDesc
        '
        Me.LabelNetworkHomeFirewalledDesc.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold)
        Me.LabelNetworkHomeFirewalledDesc.Location = New System.Drawing.Point(12, 144)
        Me.LabelNetworkHomeFirewalledDesc.Size = New System.Drawing.Size(68, 16)
        Me.LabelNetworkHomeFirewalledDesc.Text = "Firewalled:"
        '
        'LabelNetworkHomeDesc
        '
        Me.LabelNetworkHomeDesc.Location = New System.Drawing.Point(8, 52)
        Me.LabelNetworkHomeDesc.Size = New System.Drawing.Size(224, 80)
        Me.LabelNetworkHomeDesc.Text = "From here you can interact with the detailed networking features of DalbeBex Pro. You must be connected to the network in order to carry out searches and transfers."
        '
        'LabelNetworkHome
        '
        Me.LabelNetworkHome.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Bold)
        Me.LabelNetworkHome.ForeColor = System.Drawing.Color.Green
        Me.LabelNetworkHome.Location = New System.Drawing.Point(4, 4)
        Me.LabelNetworkHome.Size = New System.Drawing.Size(100, 16)
        Me.LabelNetworkHome.Text = "Network Home"
        '
        'LabelNetworkHomeIPDesc
        '
        Me.LabelNetworkHomeIPDesc.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold)
        Me.LabelNetworkHomeIPDesc.Location = New System.Drawing.Point(12, 168)
        Me.LabelNetworkHomeIPDesc.Size = New System.Drawing.Size(68, 16)
        Me.LabelNetworkHomeIPDesc.Text = "IP Address:"
        '
        'LabelNetworkHomeIP
        '
        Me.LabelNetworkHomeIP.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold)
        Me.LabelNetworkHomeIP.Location = New System.Drawing.Point(88, 168)
        Me.LabelNetworkHomeIP.Size = New System.Drawing.Size(144, 16)
        '
        'PanelConsole
        '
        Me.PanelConsole.Controls.Add(Me.ComboBoxConsoleSection)
        Me.PanelConsole.Controls.Add(Me.LabelConsole)
        Me.PanelConsole.Location = New System.Drawing.Point(384, 100)
        Me.PanelConsole.Size = New System.Drawing.Size(240, 270)
        '
        'ComboBoxConsoleSection
        '
        Me.ComboBoxConsoleSection.Location = New System.Drawing.Point(104, 8)
        Me.ComboBoxConsoleSection.Size = New System.Drawing.Size(128, 22)
        '
        'LabelConsole
        '
        Me.LabelConsole.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Bold)
        Me.LabelConsole.ForeColor = System.Drawing.Color.Green
        Me.LabelConsole.Location = New System.Drawing.Point(8, 8)
        Me.LabelConsole.Size = New System.Drawing.Size(56, 16)
        Me.LabelConsole.Text = "Console"
        '
        'PanelLibraryFiles
        '
        Me.PanelLibraryFiles.Controls.Add(Me.LabelFreeSpace)
        Me.PanelLibraryFiles.Controls.Add(Me.PanelLibraryCommands)
        Me.PanelLibraryFiles.Controls.Add(Me.ComboBoxLibFolders)
        Me.PanelLibraryFiles.Controls.Add(Me.LabelLibrary)
        Me.PanelLibraryFiles.Location = New System.Drawing.Point(28, 46)
        Me.PanelLibraryFiles.Size = New System.Drawing.Size(240, 272)
        Me.PanelLibraryFiles.Visible = False
        '
        'LabelFreeSpace
        '
        Me.LabelFreeSpace.Font = New System.Drawing.Font("Tahoma", 8.0!, System.Drawing.FontStyle.Regular)
        Me.LabelFreeSpace.Location = New System.Drawing.Point(4, 47)
        Me.LabelFreeSpace.Size = New System.Drawing.Size(100, 15)
        '
        'PanelLibraryCommands
        '
        Me.PanelLibraryCommands.BackColor = System.Drawing.Color.FromArgb(220, 220, 200)
        Me.PanelLibraryCommands.Location = New System.Drawing.Point(0, 240)
        Me.PanelLibraryCommands.Size = New System.Drawing.Size(240, 28)
        '
        'ComboBoxLibFolders
        '
        Me.ComboBoxLibFolders.Location = New System.Drawing.Point(4, 24)
        Me.ComboBoxLibFolders.Size = New System.Drawing.Size(168, 22)
        '
        'LabelLibrary
        '
        Me.LabelLibrary.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Bold)
        Me.LabelLibrary.ForeColor = System.Drawing.Color.Green
        Me.LabelLibrary.Location = New System.Drawing.Point(8, 4)
        Me.LabelLibrary.Size = New System.Drawing.Size(100, 16)
        Me.LabelLibrary.Text = "Library:"
        '
        'PanelSearch
        '
        Me.PanelSearch.Controls.Add(Me.LabelSearch)
        Me.PanelSearch.Location = New System.Drawing.Point(76, 172)
        Me.PanelSearch.Size = New System.Drawing.Size(240, 270)
        '
        'LabelSearch
        '
        Me.LabelSearch.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Bold)
        Me.LabelSearch.ForeColor = System.Drawing.Color.Green
        Me.LabelSearch.Location = New System.Drawing.Point(8, 8)
        Me.LabelSearch.Size = New System.Drawing.Size(56, 16)
        Me.LabelSearch.Text = "Search"
        '
        'PanelDownloads
        '
        Me.PanelDownloads.Controls.Add(Me.LabelDownloads)
        Me.PanelDownloads.Location = New System.Drawing.Point(64, 136)
        Me.PanelDownloads.Size = New System.Drawing.Size(240, 270)
        Me.PanelDownloads.Visible = False
        '
        'LabelDownloads
        '
        Me.LabelDownloads.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Bold)
        Me.LabelDownloads.ForeColor = System.Drawing.Color.Green
        Me.LabelDownloads.Location = New System.Drawing.Point(4, 8)
        Me.LabelDownloads.Size = New System.Drawing.Size(76, 16)
        Me.LabelDownloads.Text = "Downloads"
        '
        'PanelUploads
        '
        Me.PanelUploads.Controls.Add(Me.LabelUploads)
        Me.PanelUploads.Location = New System.Drawing.Point(48, 100)
        Me.PanelUploads.Size = New System.Drawing.Size(240, 270)
        Me.PanelUploads.Visible = False
        '
        'LabelUploads
        '
        Me.LabelUploads.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Bold)
        Me.LabelUploads.ForeColor = System.Drawing.Color.Green
        Me.LabelUploads.Location = New System.Drawing.Point(4, 8)
        Me.LabelUploads.Size = New System.Drawing.Size(76, 16)
        Me.LabelUploads.Text = "Uploads"
        '
        'PanelSettingsNetwork
        '
        Me.PanelSettingsNetwork.Controls.Add(Me.LabelSettingsNetwork)
        Me.PanelSettingsNetwork.Location = New System.Drawing.Point(265, 89)
        Me.PanelSettingsNetwork.Size = New System.Drawing.Size(240, 270)
        Me.PanelSettingsNetwork.Visible = False
        '
        'LabelSettingsNetwork
        '
        Me.LabelSettingsNetwork.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Bold)
        Me.LabelSettingsNetwork.ForeColor = System.Drawing.Color.Green
        Me.LabelSettingsNetwork.Location = New System.Drawing.Point(4, 8)
        Me.LabelSettingsNetwork.Size = New System.Drawing.Size(128, 16)
        Me.LabelSettingsNetwork.Text = "Settings - Network"
        '
        'PanelSettingsSearching
        '
        Me.PanelSettingsSearching.Controls.Add(Me.LabelSettingsSearching)
        Me.PanelSettingsSearching.Location = New System.Drawing.Point(276, 116)
        Me.PanelSettingsSearching.Size = New System.Drawing.Size(240, 270)
        Me.PanelSettingsSearching.Visible = False
        '
        'LabelSettingsSearching
        '
        Me.LabelSettingsSearching.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Bold)
        Me.LabelSettingsSearching.ForeColor = System.Drawing.Color.Green
        Me.LabelSettingsSearching.Location = New System.Drawing.Point(4, 8)
        Me.LabelSettingsSearching.Size = New System.Drawing.Size(136, 16)
        Me.LabelSettingsSearching.Text = "Settings - Searching"
        '
        'PanelSettingsTransfer
        '
        Me.PanelSettingsTransfer.Controls.Add(Me.LabelSettingsTransfer)
        Me.PanelSettingsTransfer.Location = New System.Drawing.Point(284, 144)
        Me.PanelSettingsTransfer.Size = New System.Drawing.Size(240, 270)
        Me.PanelSettingsTransfer.Visible = False
        '
        'LabelSettingsTransfer
        '
        Me.LabelSettingsTransfer.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Bold)
        Me.LabelSettingsTransfer.ForeColor = System.Drawing.Color.Green
        Me.LabelSettingsTransfer.Location = New System.Drawing.Point(4, 8)
        Me.LabelSettingsTransfer.Size = New System.Drawing.Size(136, 16)
        Me.LabelSettingsTransfer.Text = "Settings - Transfer"
        '
        'PanelSettingsDebug
        '
        Me.PanelSettingsDebug.Controls.Add(Me.LabelNETVerison)
        Me.PanelSettingsDebug.Controls.Add(Me.LabelMemory)
        Me.PanelSettingsDebug.Controls.Add(Me.LabelSettingsDebug)
        Me.PanelSettingsDebug.Location = New System.Drawing.Point(296, 172)
        Me.PanelSettingsDebug.Size = New System.Drawing.Size(240, 270)
        Me.PanelSettingsDebug.Visible = False
        '
        'LabelNETVerison
        '
        Me.LabelNETVerison.Font = New System.Drawing.Font("Kartika", 8.25!, System.Drawing.FontStyle.Regular)
        Me.LabelNETVerison.Location = New System.Drawing.Point(4, 105)
        Me.LabelNETVerison.Size = New System.Drawing.Size(232, 53)
        '
        'LabelMemory
        '
        Me.LabelMemory.Font = New System.Drawing.Font("Kartika", 8.25!, System.Drawing.FontStyle.Regular)
        Me.LabelMemory.Location = New System.Drawing.Point(4, 32)
        Me.LabelMemory.Size = New System.Drawing.Size(232, 52)
        '
        'LabelSettingsDebug
        '
        Me.LabelSettingsDebug.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Bold)
        Me.LabelSettingsDebug.ForeColor = System.Drawing.Color.Green
        Me.LabelSettingsDebug.Location = New System.Drawing.Point(4, 8)
        Me.LabelSettingsDebug.Size = New System.Drawing.Size(200, 16)
        Me.LabelSettingsDebug.Text = "Settings - Debug"
        '
        'PanelWelcome
        '
        Me.PanelWelcome.BackColor = System.Drawing.Color.White
        Me.PanelWelcome.Controls.Add(Me.LabelGoHelp)
        Me.PanelWelcome.Controls.Add(Me.LabelWelcome)
        Me.PanelWelcome.Controls.Add(Me.PictureBoxLogo2)
        Me.PanelWelcome.Location = New System.Drawing.Point(52, 76)
        Me.PanelWelcome.Size = New System.Drawing.Size(240, 270)
        Me.PanelWelcome.Visible = False
        '
        'LabelGoHelp
        '
        Me.LabelGoHelp.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold)
        Me.LabelGoHelp.Location = New System.Drawing.Point(8, 248)
        Me.LabelGoHelp.Size = New System.Drawing.Size(104, 16)
        Me.LabelGoHelp.Text = "Tap Go to Begin."
        '
        'LabelWelcome
        '
        Me.LabelWelcome.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Regular)
        Me.LabelWelcome.Location = New System.Drawing.Point(4, 44)
        Me.LabelWelcome.Size = New System.Drawing.Size(232, 200)
        '
        'PictureBoxLogo2
        '
        Me.PictureBoxLogo2.Location = New System.Drawing.Point(4, 4)
        Me.PictureBoxLogo2.Size = New System.Drawing.Size(157, 38)
        Me.PictureBoxLogo2.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        '
        'PanelNetworkHubCache
        '
        Me.PanelNetworkHubCache.Controls.Add(Me.LabelHubCache)
        Me.PanelNetworkHubCache.Location = New System.Drawing.Point(197, 79)
        Me.PanelNetworkHubCache.Size = New System.Drawing.Size(240, 270)
        '
        'LabelHubCache
        '
        Me.LabelHubCache.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Bold)
        Me.LabelHubCache.ForeColor = System.Drawing.Color.Green
        Me.LabelHubCache.Location = New System.Drawing.Point(8, 8)
        Me.LabelHubCache.Size = New System.Drawing.Size(99, 16)
        Me.LabelHubCache.Text = "Hub Cache"
        '
        'FormMain
        '
        Me.ClientSize = New System.Drawing.Size(132, 93)
        Me.Controls.Add(Me.PanelNetworkHubCache)
        Me.Controls.Add(Me.PanelSettingsDebug)
        Me.Controls.Add(Me.PanelSettingsTransfer)
        Me.Controls.Add(Me.PanelSearch)
        Me.Controls.Add(Me.PanelLibraryFiles)
        Me.Controls.Add(Me.PanelWelcome)
        Me.Controls.Add(Me.PanelSettingsSearching)
        Me.Controls.Add(Me.PanelConsole)
        Me.Controls.Add(Me.PanelNetworkNeighbors)
        Me.Controls.Add(Me.PanelNetworkDiscovery)
        Me.Controls.Add(Me.PanelDownloads)
        Me.Controls.Add(Me.PanelUploads)
        Me.Controls.Add(Me.PanelSettingsNetwork)
        Me.Controls.Add(Me.PanelNetworkHome)
        Me.Controls.Add(Me.PanelHome)
        Me.Menu = Me.MainMenu1
        Me.Text = "DalbeBex Pro"

    End Sub

End Class
