' Builds the welcome and home-summary screens and keeps five status lines current: network,
' search, downloads, uploads and library. Each line has a Dispatcher bound to a service's status
' object. Every status change calls a handler that clears the label and rewrites it from that
' status struct. Clicking a label's text navigates through the Go helper, by area enum or by an
' explicit name path. The "Do not show" button persists the choice and swaps the Home branch of
' the Go tree for a single summary area. Resize lays out all these controls with Scale.
Imports DalbeBex.Util.Colors
Imports DalbeBex.Controls
Imports DalbeBex.UIHelpers.Go

Namespace UIHelpers.Home

Public Class Home

  Private MyForm As FormMain
  Private MySummary As Controls.SummaryPanel
  Private MyHomePicture As PictureBox
  Private ButtonDoNotShow As Controls.AdvButton

  ''' <summary>
  ''' Builds the welcome and summary screens: five status labels, each filled by a dispatcher
  ''' registered with the service whose figures it shows.
  ''' </summary>
  Public Sub New()
    MyForm = FormMain.FormInstance
    MyForm.LabelVersion.Text = PG2LongVersion
    MyForm.LabelWelcome.Text = InitWelcomeText()

    ' The button sits on the welcome panel, and Resize anchors it to that panel's bottom-right
    ' corner.
    ButtonDoNotShow = New Controls.AdvButton
    ButtonDoNotShow.Text = "Do not show"
    AddHandler ButtonDoNotShow.Click, AddressOf DoNotShow_Clicked
    MyForm.PanelWelcome.Controls.Add(ButtonDoNotShow)

    MyHomePicture = New PictureBox
    MyHomePicture.Size = New Size(Scale.X(128), Scale.Y(128))
    MyHomePicture.Image = Util.Util.GetResourceBitmap("Home.png")
    MyForm.PanelHome.Controls.Add(MyHomePicture)
    ' The summary panel must exist before NewStatusLabel runs, because each label is added to its
    ' controls.
    MySummary = New Controls.SummaryPanel
    MyForm.PanelHome.Controls.Add(MySummary)

    ' Labels and their click handlers are created before any dispatcher is registered, so status
    ' handlers always find their label.
    NetworkLabel = NewStatusLabel()
    AddHandler NetworkLabel.OnTextClicked, AddressOf NetworkClicked
    SearchLabel = NewStatusLabel()
    AddHandler SearchLabel.OnTextClicked, AddressOf SearchClicked
    DownloadLabel = NewStatusLabel()
    AddHandler DownloadLabel.OnTextClicked, AddressOf DownloadClicked
    UploadLabel = NewStatusLabel()
    AddHandler UploadLabel.OnTextClicked, AddressOf UploadClicked
    LibraryLabel = NewStatusLabel()
    AddHandler LibraryLabel.OnTextClicked, AddressOf LibraryClicked

    ' The same handler serves the added, removed and changed notifications, so any kind of change
    ' redraws the whole line.
    NetworkDispatcher = New Dispatcher(MyForm, AddressOf NetworkStatusChanged, AddressOf NetworkStatusChanged, AddressOf NetworkStatusChanged)
    NetworkDispatcher.Register(G2ConnectionService.Status)
    SearchDispatcher = New Dispatcher(MyForm, AddressOf SearchStatusChanged, AddressOf SearchStatusChanged, AddressOf SearchStatusChanged)
    SearchDispatcher.Register(SearchService.Status)
    DownloadDispatcher = New Dispatcher(MyForm, AddressOf DownloadStatusChanged, AddressOf DownloadStatusChanged, AddressOf DownloadStatusChanged)
    DownloadDispatcher.Register(TransferService.DLStatus)
    UploadDispatcher = New Dispatcher(MyForm, AddressOf UploadStatusChanged, AddressOf UploadStatusChanged, AddressOf UploadStatusChanged)
    UploadDispatcher.Register(TransferService.MyUploadServer.ULStatus)
    LibraryDispatcher = New Dispatcher(MyForm, AddressOf LibraryStatusChanged, AddressOf LibraryStatusChanged, AddressOf LibraryStatusChanged)
    LibraryDispatcher.Register(LibraryService.Status)
  End Sub

  ''' <summary>
  ''' Labels stack inside the summary panel in creation order, and grow in height to fit their text.
  ''' </summary>
  Private Function NewStatusLabel() As Controls.Label
    Dim TheLabel As New Controls.Label
    TheLabel.MultiLine = True
    TheLabel.AutoHeight = True
    TheLabel.Height = Scale.Y(30)
    MySummary.Controls.Add(TheLabel)
    Return TheLabel
  End Function

  Public Sub Resize()
    With MyForm.PictureBoxLogo
      .Left = Scale.X(4)
      .Top = Scale.Y(4)
      .Size = New Size(Scale.X(145), Scale.Y(38))
    End With

    With MyForm.PictureBoxLogo2
      .Left = Scale.X(4)
      .Top = Scale.Y(4)
      .Size = New Size(Scale.X(145), Scale.Y(38))
    End With

    With MyForm.LabelVersion
      .Location = New Point(Scale.X(4), Scale.Y(48))
      .Size = New Size(Scale.X(232), Scale.Y(16))
    End With

    With MySummary
      ' The summary starts 5 scaled units below the version label and fills the rest of the home
      ' panel's height.
      .Top = MyForm.LabelVersion.Top + MyForm.LabelVersion.Height + Scale.Y(5)
      .Left = 0
      .Width = MyForm.PanelHome.Width
      .Height = MyForm.PanelHome.Height - .Top
      ' The background image is drawn with its top-left corner 128 scaled units in from the
      ' summary's right and bottom edges, matching the picture box's corner placement below.
      .SetBackground(Util.Util.GetResourceBitmap("Home.png"), New Point(.Width - Scale.X(128), .Height - Scale.Y(128)))
    End With
    ' The picture box takes the same bottom-right corner, behind the summary, which is then
    ' brought to the front.
    With MyHomePicture
      .Location = New Point(MySummary.Right - Scale.X(128), MySummary.Bottom - Scale.Y(128))
      .SendToBack()
    End With
    MySummary.BringToFront()

    With MyForm.LabelWelcome
      .Location = New Point(5, MyForm.PictureBoxLogo2.Bottom)
      ' The welcome text fills the space below the second logo, leaving 10 units of width and 20
      ' units at the bottom for the help label and the button.
      .Size = New Size(MyForm.PanelWelcome.Width - Scale.X(10), MyForm.PanelWelcome.Height - MyForm.PictureBoxLogo2.Bottom - Scale.Y(20))
    End With
    With MyForm.LabelGoHelp
      .Size = New Size(Scale.X(104), Scale.Y(16))
      .Location = New Point(Scale.X(2), FormMain.FormInstance.PanelWelcome.Height - .Height - Scale.Y(2))
    End With
    With ButtonDoNotShow
      .Width = Scale.X(80)
      .Height = Scale.Y(16)
      ' Anchored 2 scaled units in from the welcome panel's right and bottom edges, opposite the
      ' help label on the left.
      .Location = New Point(FormMain.FormInstance.PanelWelcome.Width - .Width - Scale.X(2), FormMain.FormInstance.PanelWelcome.Height - .Height - Scale.Y(2))
    End With
  End Sub

  Private Function InitWelcomeText() As String
    Return "Welcome to DalbeBex Pro, a Peer-to-Peer client for the Pocket PC. With DalbeBex Pro you can search, download and upload files amongst other users of the Gnutella2 network. To begin searching the network tap ""Go"", ""Search"" and ""New Search""."
  End Function

  Private Sub DoNotShow_Clicked(ByVal S As Object, ByVal E As System.EventArgs)
    ' Only a Yes answer changes anything.
    Dim Result As MsgBoxResult = MsgBox("This will permanently disable the welcome screen. Are you sure?", MsgBoxStyle.YesNo, "DalbeBex Pro")
    If Result = MsgBoxResult.Yes Then
      MyForm.PanelWelcome.Visible = False
      ' Stored as the text "False", which GetDefaultAreas parses at the next start to build Home
      ' with its summary panel directly.
      Core.SettingsService.ReadWrite("Welcome.Show", False.ToString)
      ' The Home area, the root's first sub-area.
      Dim HomeArea As UIHelpers.Go.Area = DirectCast(MyForm.GoHelper.MyGoArea.SubAreas(0), UIHelpers.Go.Area)
      ' Index 1 is Summary only in the welcome layout, where Welcome is index 0.
      Dim SummaryArea As UIHelpers.Go.Area = DirectCast(HomeArea.SubAreas(1), UIHelpers.Go.Area)
      ' The replacement Home area has the summary panel and no sub-areas, so Welcome and Summary
      ' vanish from the tree. The parent is passed to keep the full name "/Go/Home".
      MyForm.GoHelper.MyGoArea.SubAreas(0) = New UIHelpers.Go.Area("Home", SummaryArea.Panel, HomeArea.Parent)
      ' The menu still holds the old Home branch until it is rebuilt here. Switching afterwards
      ' finds Home's own panel without descending.
      MyForm.GoHelper.UpdateAreas()
      MyForm.GoHelper.SwitchToArea(DefaultAreas.Areas.Home)
    End If
  End Sub

#Region "Network"

  Private NetworkLabel As Controls.Label
  Private NetworkDispatcher As Dispatcher

  Private Sub NetworkStatusChanged(ByVal s As Object, ByVal e As System.EventArgs)
    ' Every handler reads the dispatcher's current item and casts it to the status struct of the
    ' service it was registered with.
    Dim Status As G2Connection.Status.NetworkStatusStruct = DirectCast(NetworkDispatcher.GetItemAt(NetworkDispatcher.WhichItem), G2Connection.Status.NetworkStatusStruct)
    ' There are three states: disabled (red, "not connected"), enabled with no hubs
    ' ("connecting"), and connected, which shows a count. For example, 3 gives "3 hubs" and 1
    ' gives "1 hub".
    If Status.IsEnabled Then
      If Status.ConnectedCount = 0 Then
        With NetworkLabel
          .Clear()
          .AddText("Network" & vbNewLine, New Font("Tahoma", 9, FontStyle.Bold), False)
          .AddText("You are ", .Font, ColorGray, False)
          .AddText("connecting", True)
          .AddText(" to the network.", .Font, ColorGray, False)
        End With
      Else
        With NetworkLabel
          .Clear()
          .AddText("Network" & vbNewLine, New Font("Tahoma", 9, FontStyle.Bold), False)
          .AddText("You are connected to ", .Font, Color.Green, False)
          If Status.ConnectedCount > 1 Then
            .AddText(Status.ConnectedCount.ToString & " hubs", True)
          Else
            .AddText(Status.ConnectedCount.ToString & " hub", True)
          End If
          .AddText(".", .Font, Color.Green, False)
        End With
      End If
    Else
      With NetworkLabel
        .Clear()
        .AddText("Network" & vbNewLine, New Font("Tahoma", 9, FontStyle.Bold), False)
        .AddText("You are ", .Font, Color.Red, False)
        ' NetworkClicked compares the clicked text with this exact string, so changing the wording
        ' changes where the click leads.
        .AddText("not connected", True)
        .AddText(" to the network.", .Font, Color.Red, False)
      End With
    End If
  End Sub

  Private Sub NetworkClicked(Sender As Controls.Label, Text As String, Index As Integer)
    Select Case Text
      Case "not connected"
        ' The Network area has no panel, so its first sub-area's panel is shown, the network home
        ' panel.
        MyForm.GoHelper.SwitchToArea(DefaultAreas.Areas.Network)
      Case Else
        ' Any other clicked text opens the Neighbors panel through an explicit
        ' Go/Network/Neighbors path.
        Dim NetworkArea As New UIHelpers.Go.MenuArea("Go")
        NetworkArea.Child = New UIHelpers.Go.MenuArea("Network")
        NetworkArea.Child.Child = New UIHelpers.Go.MenuArea("Neighbors")
        MyForm.GoHelper.SwitchToArea(NetworkArea)
    End Select
  End Sub

#End Region

#Region "Search"

  Private SearchLabel As Controls.Label
  Private SearchDispatcher As Dispatcher

  Private Sub SearchStatusChanged(ByVal s As Object, ByVal e As System.EventArgs)
    Dim Status As Search.HomeStatus.SearchStatusStruct = DirectCast(SearchDispatcher.GetItemAt(SearchDispatcher.WhichItem), Search.HomeStatus.SearchStatusStruct)
    ' Zero open searches shows a "Tap Here" prompt, one gives the singular "1 search", and more
    ' give the count. For example, 4 gives "4 searches".
    If Status.OpenSearches = 0 Then
      With SearchLabel
        .Clear()

        .AddText("Search" & vbNewLine, New Font("Tahoma", 9, FontStyle.Bold), False)
        .AddText("Tap Here", True)
        .AddText(" to search for files to download.", .Font, Color.Green, False)
      End With
    Else
      With SearchLabel
        If Status.OpenSearches > 1 Then
          .Clear()
          .AddText("Search" & vbNewLine, New Font("Tahoma", 9, FontStyle.Bold), False)
          .AddText("There are ", False)
          .AddText(Status.OpenSearches.ToString & " searches", True)
          .AddText(" open.", False)
        Else
          .Clear()
          .AddText("Search" & vbNewLine, New Font("Tahoma", 9, FontStyle.Bold), False)
          .AddText("There is ", False)
          .AddText("1 search", True)
          .AddText(" open.", False)
        End If
      End With
    End If
  End Sub

  Private Sub SearchClicked(Sender As Controls.Label, Text As String, Index As Integer)
    Select Case Text
      ' Matches the prompt text written when no search is open. The Search area descends to New
      ' Search, which also shows the input panel.
      Case "Tap Here"
        MyForm.GoHelper.SwitchToArea(DefaultAreas.Areas.Search)
      Case Else
        Dim GoArea As Go.Area = FormMain.FormInstance.GoHelper.MyGoArea
        ' Assumes the default tree order, where Search is the root's second sub-area.
        Dim SearchArea As Go.Area = DirectCast(GoArea.SubAreas(1), Go.Area)
        ' With an entry after New Search, that second entry is shown. Otherwise the view falls
        ' back to Transfers, which descends to Downloads.
        If SearchArea.SubAreas.Count > 1 Then
          MyForm.GoHelper.SwitchToArea(DirectCast(SearchArea.SubAreas(1), Go.Area))
        Else
          MyForm.GoHelper.SwitchToArea(DefaultAreas.Areas.Transfers)
        End If
    End Select
  End Sub

#End Region

#Region "Downloads"

  Private DownloadLabel As Controls.Label
  Private DownloadDispatcher As Dispatcher

  Private Sub DownloadStatusChanged(ByVal s As Object, ByVal e As System.EventArgs)
    Dim Status As Transfers.DLStatus.DLStatusStruct = DirectCast(DownloadDispatcher.GetItemAt(DownloadDispatcher.WhichItem), Transfers.DLStatus.DLStatusStruct)
    With DownloadLabel
      ' Zero, one and many downloads each get their own wording. For example, 5 gives "5 files".
      If Status.OpenDownloads = 0 Then
        .Clear()
        .AddText("Downloads" & vbNewLine, New Font("Tahoma", 9, FontStyle.Bold), False)
        .AddText("You are ", .Font, ColorGray, False)
        .AddText("not downloading", True)
        .AddText(" anything.", .Font, ColorGray, False)
      ElseIf Status.OpenDownloads = 1 Then
        .Clear()
        .AddText("Downloads" & vbNewLine, New Font("Tahoma", 9, FontStyle.Bold), False)
        .AddText("You are downloading ", False)
        .AddText("1 file", True)
        .AddText(".", False)
      Else
        .Clear()
        .AddText("Downloads" & vbNewLine, New Font("Tahoma", 9, FontStyle.Bold), False)
        .AddText("You are downloading ", False)
        .AddText(Status.OpenDownloads.ToString & " files", True)
        .AddText(".", False)
      End If
    End With
  End Sub

  Private Sub DownloadClicked(Sender As Controls.Label, Text As String, Index As Integer)
    ' Goes by name path to Transfers/Downloads, whatever text was clicked.
    Dim area As New UIHelpers.Go.MenuArea("Go")
    area.Child = New UIHelpers.Go.MenuArea("Transfers")
    area.Child.Child = New UIHelpers.Go.MenuArea("Downloads")
    MyForm.GoHelper.SwitchToArea(area)
  End Sub

#End Region

#Region "Uploads"

  Private UploadLabel As Controls.Label
  Private UploadDispatcher As Dispatcher

  Private Sub UploadStatusChanged(ByVal s As Object, ByVal e As System.EventArgs)
    Dim Status As Transfers.Uploads.ULStatus.ULStatusStruct = DirectCast(UploadDispatcher.GetItemAt(UploadDispatcher.WhichItem), Transfers.Uploads.ULStatus.ULStatusStruct)
    With UploadLabel
      ' This follows the same three cases as downloads: zero, exactly one, and a count.
      If Status.OpenUploads = 0 Then
        .Clear()
        .AddText("Uploads" & vbNewLine, New Font("Tahoma", 9, FontStyle.Bold), False)
        .AddText("You are ", .Font, ColorGray, False)
        .AddText("not uploading", True)
        .AddText(" anything.", .Font, ColorGray, False)
      ElseIf Status.OpenUploads = 1 Then
        .Clear()
        .AddText("Uploads" & vbNewLine, New Font("Tahoma", 9, FontStyle.Bold), False)
        .AddText("You are uploading ", False)
        .AddText("1 file", True)
        .AddText(".", False)
      Else
        .Clear()
        .AddText("Uploads" & vbNewLine, New Font("Tahoma", 9, FontStyle.Bold), False)
        .AddText("You are uploading ", False)
        .AddText(Status.OpenUploads.ToString & " files", True)
        .AddText(".", False)
      End If
    End With
  End Sub

  Private Sub UploadClicked(Sender As Controls.Label, Text As String, Index As Integer)
    ' Goes by name path to Transfers/Uploads, whatever text was clicked.
    Dim area As New UIHelpers.Go.MenuArea("Go")
    area.Child = New UIHelpers.Go.MenuArea("Transfers")
    area.Child.Child = New UIHelpers.Go.MenuArea("Uploads")
    MyForm.GoHelper.SwitchToArea(area)
  End Sub

#End Region

#Region "Library"

  Private LibraryLabel As Controls.Label
  Private LibraryDispatcher As Dispatcher

  Private Sub LibraryStatusChanged(ByVal s As Object, ByVal e As System.EventArgs)
    Dim Status As DalbeBex.Library.Status.LibraryStatusStruct = DirectCast(LibraryDispatcher.GetItemAt(LibraryDispatcher.WhichItem), DalbeBex.Library.Status.LibraryStatusStruct)
    Dim libColor As Color
    ' The sentence is grey when nothing is shared by size, and black otherwise.
    If Status.SharedFileSize = 0 Then
      libColor = ColorGray
    Else
      libColor = Color.Black
    End If

    With LibraryLabel
      .Clear()
      .AddText("Library" & vbNewLine, New Font("Tahoma", 9, FontStyle.Bold), False)
      .AddText("Sharing", True)
      .AddText(" " & Util.Util.FriendlyFileSize(Status.SharedFileSize), .Font, libColor, False)

      ' Folder and file counts pick singular or plural independently. For example, 2 folders and 1
      ' file gives ", in 2 folders, and 1 file."
      If Status.SharedFolders = 1 Then
        .AddText(", in 1 folder", .Font, libColor, False)
      Else
        .AddText(", in " & Status.SharedFolders.ToString & " folders", .Font, libColor, False)
      End If

      If Status.SharedFiles = 1 Then
        .AddText(", and 1 file.", .Font, libColor, False)
      Else
        .AddText(", and " & Status.SharedFiles.ToString & " files.", .Font, libColor, False)
      End If

    End With
  End Sub

  Private Sub LibraryClicked(Sender As Controls.Label, Text As String, Index As Integer)
    ' Library owns its panel directly, so no descent happens.
    MyForm.GoHelper.SwitchToArea(DefaultAreas.Areas.Library)
  End Sub


#End Region

End Class

''' <summary>
''' Forwards the form and the three change handlers unchanged to the base dispatcher.
''' </summary>
Public Class Dispatcher : Inherits Controls.Dispatchers.Dispatcher

  Sub New(ByVal TheUIForm As FormMain, ByVal TheItemAddedDelegate As System.EventHandler, ByVal TheItemRemovedDelegate As System.EventHandler, ByVal TheItemChangedDelegate As System.EventHandler)
    MyBase.New(TheUIForm, TheItemAddedDelegate, TheItemRemovedDelegate, TheItemChangedDelegate)
  End Sub

End Class

End Namespace
