Imports DalbeBex

''' <summary>
''' The start, the Go menu and Exit, each on a program started through Main.
''' </summary>
<Collection("Program")>
Public Class StartTests

    <Fact>
    Public Sub StartCreatesAndRegistersEveryService()
        ' Program.Start runs the program through Main, the same way a user start does.
        Dim Form As FormMain = Program.Start()
        Try
            Assert.True(Program.ServicesLoaded(Form))
            ' The form and each core service must be registered with MessageService. The type name
            ' labels a failure.
            For Each Service As Object In New Object() {Form, NetworkCore, UDPTransceiver, G2ConnectionService, SearchService, TransferService}
                Assert.True(MessageService.isRegistered(Service), Service.GetType.Name)
            Next
            Assert.NotNull(DiscoveryService)
            Assert.NotNull(NetworkCore.HubCacheService)
            Assert.NotNull(TransferService.MyUploadServer)
            ' Quit is checked against these same three threads in the exit test.
            Assert.True(LibraryServiceThread.IsAlive And TransferThread.IsAlive And NetworkCoreThread.IsAlive)
            ' Either panel is accepted, because the first panel depends on the saved settings.
            Assert.True(Form.PanelWelcome.Visible Or Form.PanelHome.Visible)
        Finally
            Program.Quit(Form)
        End Try
    End Sub

    <Fact>
    Public Sub GoMenuSwitchesToEachArea()
        Dim Form As FormMain = Program.Start()
        Try
            Dim Shown As New Dictionary(Of String, Boolean)
            Program.OnUI(Form, Sub()
                                   For Each Top As MenuItem In Form.MainMenu1.MenuItems(0).MenuItems
                                       Dim Items As New List(Of MenuItem)
                                       ' A top item without a submenu is clicked itself, and
                                       ' otherwise each of its sub-items is clicked.
                                       If Top.MenuItems.Count = 0 Then Items.Add(Top) Else Items.AddRange(Top.MenuItems.Cast(Of MenuItem))
                                       For Each Item As MenuItem In Items
                                           ' Exit is skipped, because clicking it would quit the
                                           ' program in the middle of the loop.
                                           If Item.Text = "Exit" Then Continue For
                                           Item.PerformClick()
                                           ' Exactly one of the form's direct Panel children must
                                           ' be visible after each switch.
                                           Dim Visible As Integer = Form.Controls.OfType(Of Panel).Count(Function(P) P.Visible)
                                           Shown(Top.Text & "/" & Item.Text) = Visible = 1
                                       Next
                                   Next
                               End Sub)
            ' Each listed area must have been reached and must have shown one panel. Missing keys
            ' fail through ContainsKey.
            For Each Area As String In New String() {"Home/Summary", "Search/New Search", "Transfers/Downloads", "Transfers/Uploads", "Settings/Network", "Settings/Transfers", "Settings/Debug", "Library/Library", "Network/Home", "Network/Neighbors", "Network/Discovery", "Network/Hub Cache", "Network/Console"}
                Assert.True(Shown.ContainsKey(Area) AndAlso Shown(Area), Area)
            Next
            Assert.True(Form.PanelNetworkHubCache.Visible = False And Form.PanelConsole.Visible)
        Finally
            Program.Quit(Form)
        End Try
    End Sub

    <Fact>
    Public Sub ExitEndsTheThreadsAndKeepsTheAgreement()
        ' Deleting the settings file makes this start look like a first run.
        IO.File.Delete(IO.Path.Combine(Program.AppDir, "Settings.pg2"))
        Dim Form As FormMain = Program.Start()
        Assert.True(Program.SawAgreement)
        ' Quit returns True on a clean exit. It also writes the settings that the second start
        ' reads.
        Assert.True(Program.Quit(Form))
        Assert.False(LibraryServiceThread.IsAlive Or TransferThread.IsAlive Or NetworkCoreThread.IsAlive)
        Assert.True(IO.File.Exists(IO.Path.Combine(Program.AppDir, "Settings.pg2")))

        Form = Program.Start()
        ' The saved settings remember the agreement, so the second start skips it.
        Assert.False(Program.SawAgreement)
        Assert.True(Program.Quit(Form))
    End Sub

End Class
