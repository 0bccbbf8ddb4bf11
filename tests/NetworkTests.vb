Imports DalbeBex.Tests.Use
Imports System.Net
Imports System.Net.NetworkInformation
Imports DalbeBex

''' <summary>
''' The network jobs, each on a program started through Main, against the web cache and hub
''' stand-ins started by the test.
''' </summary>
<Collection("Program")>
Public Class NetworkTests

    ''' <summary>
    ''' The web cache's address, handed to the WebCache.exe StandIn; CacheUrl must name the same
    ''' host and port, because StartWith(CacheUrl) gives the program that cache and the discovery
    ''' test compares list rows against it.
    ''' </summary>
    Private Const CacheAt As String = "127.0.3.1:16348"
    Private Const CacheUrl As String = "http://127.0.3.1:16348/"
    ''' <summary>
    ''' The hub's address goes to both StandIns: the web cache gets it as its second argument and
    ''' can hand it out, and the hub listens on it, so a connect from empty caches can only find the
    ''' hub through the cache.
    ''' </summary>
    Private Const HubAt As String = "127.0.3.2:16346"

    Private Function Cache() As StandIn
        Return New StandIn("WebCache.exe", CacheAt & " " & HubAt)
    End Function

    Private Function Hub(Optional ByVal Args As String = "") As StandIn
        Return New StandIn("Hub.exe", HubAt & " " & Args)
    End Function

    ''' <summary>
    ''' Disconnected and with nothing cached, then Connect.
    ''' </summary>
    Private Function ConnectFromNothing(ByVal Form As FormMain) As ClassConnectionSession
        ' Sessions are closed and awaited before the caches are cleared, so the clearing happens
        ' once every session has gone.
        SetConnected(Form, False)
        Use.WaitFor(Function() G2ConnectionService.GetItemCount = 0, 20, "sessions still open")
        ' Both caches are emptied, so the only way left to the hub is a web cache query after
        ' Connect.
        NetworkCore.HubCacheService.ClearHubCache()
        NetworkCore.HubCacheService.ClearConnectionCache()
        SetConnected(Form, True)
        ' ConnectedTo gives Nothing until a session to the hub exists; after the wait it is looked
        ' up again, and that session is returned.
        Use.WaitFor(Function() ConnectedTo(EP(HubAt)) IsNot Nothing, 30, "not connected to the hub")
        Return ConnectedTo(EP(HubAt))
    End Function

    ''' <summary>
    ''' Runs the whole path: connect from empty caches through the web cache, disconnect, then
    ''' restart and find the program disconnected.
    ''' </summary>
    <Fact>
    Public Sub ConnectFindsTheHubThroughTheWebCacheAndDisconnectClosesIt()
        Using C As StandIn = Cache(), H As StandIn = Hub()
            Dim Form As FormMain = StartWith(CacheUrl)
            Try
                ConnectFromNothing(Form)
                ' The query in the cache's log shows that the hub was learned from the web cache
                ' and not from a stored entry.
                Assert.Contains("GET /?client=PGII&version=", C.Log)
                ' The row is matched whole: the hub's announced name and the session state, in
                ' column order.
                Use.WaitFor(Function() Rows(Form, Form.AListViewNeighbours).Any(Function(R) R.SequenceEqual({"DalbeBex Hub Stand-in 1.0", "Connected"})), 10, "no neighbour row")
                Use.WaitFor(Function() ConsoleLines(Form).Any(Function(L) L.EndsWith("Connected: " & HubAt)), 10, "not logged")
                ' Checked only after the Connected line has appeared.
                Assert.Contains(ConsoleLines(Form), Function(L) L.EndsWith("Connecting: " & HubAt))
                ' What Home's network label shows.
                Use.WaitFor(Function() CType(G2ConnectionService.Status.GetItemAt(0), G2Connection.Status.NetworkStatusStruct).ConnectedCount = 1, 10, "Home not told")

                ' A disconnect must empty the neighbour list, and the hub must log that its one
                ' leaf has left.
                SetConnected(Form, False)
                Use.WaitFor(Function() Rows(Form, Form.AListViewNeighbours).Count = 0, 10, "the list kept the hub")
                Use.WaitFor(Function() H.Log.Contains("left, 0 leaves"), 10, "the hub kept the leaf")
            Finally
                Program.Quit(Form)
            End Try
            ' A fresh start after the disconnect and Quit must come up disconnected, with the
            ' button still offering Connect.
            Form = Program.Start()
            Try
                Assert.False(G2ConnectionService.IsConnected)
                Assert.Equal("Connect", Form.ButtonConnect.Text)
            Finally
                Program.Quit(Form)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub MoreInfoShowsTheHubsLNI()
        ' Given max=7, the hub reports a limit the dialog must show as "HUB Max Leaves: 7".
        Using C As StandIn = Cache(), H As StandIn = Hub("max=7")
            Dim Form As FormMain = StartWith(CacheUrl)
            Try
                Dim Session As ClassConnectionSession = ConnectFromNothing(Form)
                ' The dialog is opened only after the hub's LNI has given the vendor code "DBHS",
                ' so its fields are filled in.
                Use.WaitFor(Function() Session.pConSessionRef.ConnectionMaintenance.NodeVendorCode = "DBHS", 10, "no LNI")
                Show(Form, "Network", "Neighbors")
                ' A tap near the top of the list selects the first row, which is the hub's row,
                ' since it is the only neighbour.
                Use.Tap(Form, Form.AListViewNeighbours, 20, 8)
                Click(Form, Form.ButtonMoreInfoNeighbours, False)
                ' Use.Answer closes the message box with OK and gives back its text, which the
                ' checks below search.
                Dim Info As String = Use.Answer(Form, "OK")
                Assert.Contains("Node Address: " & HubAt, Info)
                Assert.Contains("Vendor: DBHS", Info)
                Assert.Contains("Files In Lib: 0", Info)
                ' One leaf: the program itself is the only leaf on this hub.
                Assert.Contains("HUB Leaves: 1", Info)
                Assert.Contains("HUB Max Leaves: 7", Info)
                Assert.Contains("Search Reliability: ~0%", Info)
            Finally
                Program.Quit(Form)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Disconnected, so what discovery finds stays in the caches.
    ''' </summary>
    Private Sub Offline(ByVal Form As FormMain)
        ' Same order as in ConnectFromNothing: sessions are closed and awaited before the caches
        ' are cleared, but the program is left disconnected.
        SetConnected(Form, False)
        Use.WaitFor(Function() G2ConnectionService.GetItemCount = 0, 20, "sessions still open")
        NetworkCore.HubCacheService.ClearHubCache()
        NetworkCore.HubCacheService.ClearConnectionCache()
    End Sub

    <Fact>
    Public Sub DiscoveryListTakesAddRemoveAndDiscoverAndIsKept()
        Using C As StandIn = Cache(), H As StandIn = Hub()
            Dim Form As FormMain = StartWith(CacheUrl)
            Try
                Offline(Form)
                Show(Form, "Network", "Discovery")
                Dim Panel As Panel = Form.PanelNetworkDiscovery
                Dim List As Controls.AdvListView.AdvListView3 = Find(Of Controls.AdvListView.AdvListView3)(Panel, Nothing)
                Click(Form, Find(Of Controls.AdvButton)(Panel, "Add"), False)
                ' An empty entry is refused and adds no row; a URL is taken and added after the
                ' existing cache.
                Assert.False(Enter(Form, ""))
                Click(Form, Find(Of Controls.AdvButton)(Panel, "Add"), False)
                Assert.True(Enter(Form, "http://127.0.3.9:1/"))
                Use.WaitFor(Function() Rows(Form, List).Count = 2, 10, "not added")
                ' The rows keep their order: the preset web cache first, then the added one.
                Assert.Equal({CacheUrl, "http://127.0.3.9:1/"}, Rows(Form, List).Select(Function(R) R(0)))

                ' The tap is one row lower than the first row, so it selects the added URL, and
                ' the Remove confirmation names it.
                Use.Tap(Form, List, 20, 24)
                Click(Form, Find(Of Controls.AdvButton)(Panel, "Remove"), False)
                Assert.Contains("remove http://127.0.3.9:1/", Use.Answer(Form, "Yes"))
                Use.WaitFor(Function() Rows(Form, List).Select(Function(R) R(0)).SequenceEqual({CacheUrl}), 10, "not removed")

                ' Discover queries the one remaining web cache, which hands out the hub, so the
                ' hub lands in the hub cache while the program stays offline.
                Click(Form, Find(Of Controls.AdvButton)(Panel, "Discover"), False)
                Assert.StartsWith("Started discovery", Use.Answer(Form, "OK"))
                Use.WaitFor(Function() NetworkCore.HubCacheService.IsIPInCache(EP(HubAt).Address), 20, "nothing discovered")
            Finally
                Program.Quit(Form)
            End Try
            ' A new DiscoveryService reads the kept list: only the web cache remains, the removed
            ' URL is gone, and the discovery above counted an access.
            Dim Kept As New Discovery.DiscoveryService
            Assert.Equal(1, Kept.GetItemCount)
            Assert.Equal(CacheUrl, CType(Kept.GetItemAt(0), DiscoveryEntreeClass).Host)
            Assert.True(CType(Kept.GetItemAt(0), DiscoveryEntreeClass).Accesses > 0)
        End Using
    End Sub

    <Fact>
    Public Sub HubCacheCountersFollowTheCacheAndTheConnectionCacheIsKept()
        Using C As StandIn = Cache(), H As StandIn = Hub()
            Dim Form As FormMain = StartWith(CacheUrl)
            Try
                Offline(Form)
                Show(Form, "Network", "Hub Cache")
                Dim Panel As Panel = Form.PanelNetworkHubCache
                ' True when any label on the panel has exactly this text, so each counter is
                ' checked by its whole caption.
                Dim Shown As Func(Of String, Boolean) = Function(Text) Panel.Controls.OfType(Of Controls.Label).Any(Function(L) L.Text = Text)
                ' Offline discovery puts the one hub into both caches, so each counter reads 1.
                DiscoveryService.BeginDiscovery()
                Use.WaitFor(Function() Shown("Hub Cache Count: 1") And Shown("Connection Cache Count: 1"), 20, "counters not shown")

                ' Each Clear button empties only its own cache: clearing the hub cache leaves the
                ' connection cache count at 1, and then that count drops to 0 as well.
                Click(Form, Find(Of Controls.AdvButton)(Panel, "Clear Hub Cache"), False)
                Use.Answer(Form, "Yes")
                Use.WaitFor(Function() Shown("Hub Cache Count: 0") And Shown("Connection Cache Count: 1"), 5, "hub cache not cleared")
                Click(Form, Find(Of Controls.AdvButton)(Panel, "Clear Connection Cache"), False)
                Use.Answer(Form, "Yes")
                Use.WaitFor(Function() Shown("Connection Cache Count: 0"), 5, "connection cache not cleared")

                ' The slider is set on the UI thread; the expiry time and its label follow it at 7
                ' minutes.
                Program.OnUI(Form, Sub() Find(Of TrackBar)(Panel, Nothing).Value = 7)
                Assert.Equal(7.0, NetworkCore.HubCacheService.ExpireTimeoutMinutes)
                Assert.True(Shown("Expire hubs in 7 min."))

                ' The connection cache is filled again before Quit, so the next load has one hub
                ' to find.
                DiscoveryService.BeginDiscovery()
                Use.WaitFor(Function() NetworkCore.HubCacheService.GetConnectionCacheHubCount = 1, 20, "nothing discovered")
            Finally
                Program.Quit(Form)
            End Try
            ' A new ClassHubCache reads what was kept: one connection cache hub, and the hub's
            ' address is known.
            Dim Kept As New ClassHubCache
            Assert.Equal(1, Kept.GetConnectionCacheHubCount)
            Assert.True(Kept.IsIPInCache(EP(HubAt).Address))

            ' A hub filed beside another stays filed once as its time changes, and goes once removed.
            Dim Before As Integer = Kept.GetHubList().Length
            ' Both hubs start with the same LastSeen; with Before = n, two adds of A after its
            ' time changed still give n + 2 entries, so A is not filed twice.
            Dim Seen As Date = Now
            Dim A As New ClassHubCacheEntree With {.HostEndPoint = EP("127.0.9.1:6346"), .LastSeen = Seen}
            Kept.AddOrUpdateHub(A)
            Kept.AddOrUpdateHub(New ClassHubCacheEntree With {.HostEndPoint = EP("127.0.9.2:6346"), .LastSeen = Seen})
            A.LastSeen = Seen.AddSeconds(1)
            Kept.AddOrUpdateHub(A)
            Kept.AddOrUpdateHub(A)
            Assert.Equal(Before + 2, Kept.GetHubList().Length)
            ' A's time changes again before removal, and removing by address still takes exactly
            ' one entry, which leaves n + 1.
            A.LastSeen = Seen.AddSeconds(2)
            Kept.RemvoeHub(A.HostEndPoint.Address)
            Assert.Equal(Before + 1, Kept.GetHubList().Length)
        End Using
    End Sub

    <Fact>
    Public Sub ConsoleShowsEachSectionAsItHappens()
        Using C As StandIn = Cache(), H As StandIn = Hub()
            Dim Form As FormMain = StartWith(CacheUrl)
            Try
                Offline(Form)
                Show(Form, "Network", "Console")
                ' The section is changed on the UI thread; each later wait looks for lines that
                ' only the chosen section shows.
                Dim Section As Action(Of Integer) = Sub(Index) Program.OnUI(Form, Sub() Form.ComboBoxConsoleSection.SelectedIndex = Index)
                Dim Logs As Func(Of String, Boolean) = Function(Text) ConsoleLines(Form).Any(Function(L) L.Contains(Text))

                ' Section 1 shows TCP packets: the LNI must appear in both directions once the hub
                ' is connected.
                Section(1)
                SetConnected(Form, True)
                Use.WaitFor(Function() Logs(HubAt & " > LNI") And Logs("LNI > " & HubAt), 30, "no TCP packets")

                Section(3)
                ' The search is sent to the hub over a separate FakeLeaf connection, and its DN
                ' text must show up in section 3.
                Using Leaf As New FakeLeaf(EP(HubAt))
                    Dim Q2 As New ClassPacket("Q2")
                    Q2.AddPayloadGUID(Guid.NewGuid)
                    Dim DN As New ClassPacket("DN")
                    DN.AddPayloadString("blue whale")
                    ' The child is linked both ways: its Parent is set, and it is added to the
                    ' Q2's ChildPackets.
                    DN.Parent = Q2
                    Q2.ChildPackets.Add(DN)
                    Leaf.Send(Q2)
                    Use.WaitFor(Function() Logs("blue whale"), 10, "no search")
                End Using

                Section(2)
                Using Udp As New Sockets.UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
                    ' A datagram built by hand is sent to the program's UDP port; section 2 must
                    ' log it as an incoming PI and log the PO answer to loopback.
                    Dim PI() As Byte = {71, 78, 68, 0, 0, 7, 1, 1, &H8, 80, 73}
                    Udp.Send(PI, PI.Length, New IPEndPoint(IPAddress.Loopback, NetworkCore.LocalIPEndPoint.Port))
                    Use.WaitFor(Function() Logs(" > PI") And Logs("PO > 127.0.0.1"), 10, "no UDP packets")
                End Using

                ' Section 0 shows connection lines, so the disconnect must log "Closed:" for the
                ' hub.
                Section(0)
                SetConnected(Form, False)
                Use.WaitFor(Function() Logs("Closed: " & HubAt), 10, "no connection line")
            Finally
                Program.Quit(Form)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub AddressIsTheHubsAndFirewalledFollowsTheRelayTestTillClicked()
        Using C As StandIn = Cache(), H As StandIn = Hub()
            Dim Form As FormMain = StartWith(CacheUrl)
            Dim Leaves As New List(Of FakeLeaf)
            Try
                Offline(Form)
                ' The UPnP device must have its external address before the address is set by hand
                ' below.
                Use.WaitFor(Function() NetworkCore.UPnPProcessor.MyDevices.Count = 1 AndAlso NetworkCore.UPnPProcessor.MyDevices.Item(0).ExternalIP <> UPnP.Device.Unknown, 20, "no UPnP")
                Dim Port As Integer = NetworkCore.LocalIPEndPoint.Port
                NetworkCore.LocalIPEndPoint = New IPEndPoint(IPAddress.Parse("127.0.0.9"), Port)
                Use.WaitFor(Function() Form.LabelNetworkHomeIP.Text = "127.0.0.9:" & Port, 10, "address not shown")
                ' Five FakeLeaf connections to the hub are open before the program connects.
                For i As Integer = 1 To 5
                    Leaves.Add(New FakeLeaf(EP(HubAt)))
                Next
                SetConnected(Form, True)
                Use.WaitFor(Function() Form.LabelNetworkHomeIP.Text = "127.0.0.1:" & Port, 30, "the hub's address not taken")

                Dim Firewalled As Controls.Label = Find(Of Controls.Label)(Form.PanelNetworkHome, Nothing)
                ' The label reads "_Yes_" until the relay test counts, then "_No [UPnP]_" once
                ' CanGetUDP is set.
                Assert.Equal("_Yes_", Firewalled.Text)
                NetworkCore.NetworkMaintenance.ResetUDPRelay()
                Use.WaitFor(Function() NetworkCore.CanGetUDP And Firewalled.Text = "_No [UPnP]_", 30, "the relays did not count")

                Show(Form, "Network", "Home")
                ' The tap is posted to the UI thread rather than run here, so this thread is free
                ' to answer the dialog it opens.
                Form.BeginInvoke(New MethodInvoker(Sub() Use.Tap(Form, Firewalled, 4, Firewalled.Height \ 2)))
                Assert.Contains("firewalled status to True", Use.Answer(Form, "Yes"))
                Use.WaitFor(Function() Firewalled.Text = "_Yes_", 10, "not overridden")
                ' The override clears both CanGetUDP and ShouldPingRelay, so the relay test does
                ' not start again.
                Assert.False(NetworkCore.CanGetUDP Or NetworkCore.NetworkMaintenance.ShouldPingRelay)
            Finally
                ' The leaves are disposed before Quit, even when a check has failed.
                Leaves.ForEach(Sub(L) L.Dispose())
                Program.Quit(Form)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub UPnPTakesTheExternalAddressAtStart()
        Dim Form As FormMain = Program.Start()
        Try
            Dim Devices As UPnP.Devices = NetworkCore.UPnPProcessor.MyDevices
            Dim Started As DateTime = Now
            Use.WaitFor(Function() Devices.Count = 1 AndAlso Devices.Item(0).ExternalIP <> UPnP.Device.Unknown, 20, "no external address")
            ' The router's answers are not held up while the mapping waits for them.
            Assert.InRange(Now.Subtract(Started).TotalSeconds, 0, 3)
            ' The program's own address is the router's external address, compared as text.
            Assert.Equal(Devices.Item(0).ExternalIP, NetworkCore.LocalIPEndPoint.Address.ToString)
            ' CanGetUDP is set directly, so the label shows the UPnP state without a relay test.
            NetworkCore.CanGetUDP = True
            Dim Firewalled As Controls.Label = Find(Of Controls.Label)(Form.PanelNetworkHome, Nothing)
            Use.WaitFor(Function() Firewalled.Text = "_No [UPnP]_", 10, "UPnP not shown")
        Finally
            Program.Quit(Form)
        End Try
    End Sub

    <Fact>
    Public Sub ApplyMovesToTheNewPortAndTheSettingsAreKept()
        Dim Form As FormMain = Program.Start()
        ' The NumericUpDowns are read in panel order (port, hubs, firewalled hubs), the same order
        ' Apply writes them in.
        Dim Values As Func(Of Decimal()) = Function() Form.PanelSettingsNetwork.Controls.OfType(Of NumericUpDown).Select(Function(N) N.Value).ToArray()
        Dim OldPort As Integer = CInt(Values()(0))
        ' The new port always differs from the old one: 43456, or 43457 when the old port is
        ' already 43456.
        Dim NewPort As Integer = If(OldPort = 43456, 43457, 43456)
        Dim Apply As Action(Of Integer, Integer, Integer, Boolean) =
            Sub(Port, Hubs, FWHubs, Compat)
                ' All four values are set in one UI-thread call before Apply is clicked.
                Program.OnUI(Form, Sub()
                                       Dim Ups As List(Of NumericUpDown) = Form.PanelSettingsNetwork.Controls.OfType(Of NumericUpDown).ToList()
                                       Ups(0).Value = Port : Ups(1).Value = Hubs : Ups(2).Value = FWHubs
                                       Find(Of CheckBox)(Form.PanelSettingsNetwork, Nothing).Checked = Compat
                                   End Sub)
                Click(Form, Find(Of Controls.AdvButton)(Form.PanelSettingsNetwork, "Apply"))
            End Sub
        Try
            Show(Form, "Settings", "Network")
            Apply(NewPort, 1, 2, True)
            Assert.Equal(NewPort, NetworkCore.LocalIPEndPoint.Port)
            ' UDP answers on the new port and the upload server listens there; nothing holds the old one.
            Using Udp As New Sockets.UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
                ' A datagram built by hand is sent to the new port; an answer starting with "GND"
                ' shows that UDP moved there.
                Dim PI() As Byte = {71, 78, 68, 0, 0, 9, 1, 1, &H8, 80, 73}
                Udp.Client.ReceiveTimeout = 10000
                Udp.Send(PI, PI.Length, New IPEndPoint(IPAddress.Loopback, NewPort))
                Assert.Equal("GND", Text.Encoding.ASCII.GetString(Udp.Receive(Nothing), 0, 3))
            End Using
            ' TCP must listen on the new port, and neither TCP nor UDP may still hold the old one.
            Dim Held As IPGlobalProperties = IPGlobalProperties.GetIPGlobalProperties()
            Assert.Contains(NewPort, Held.GetActiveTcpListeners().Select(Function(L) L.Port))
            Assert.DoesNotContain(OldPort, Held.GetActiveUdpListeners().Select(Function(L) L.Port))
            Assert.DoesNotContain(OldPort, Held.GetActiveTcpListeners().Select(Function(L) L.Port))
        Finally
            Program.Quit(Form)
        End Try
        ' After a restart the panel shows what Apply saved: port, 1, 2, and the box checked.
        Form = Program.Start()
        Try
            Assert.Equal({NewPort, 1D, 2D}, Values())
            Assert.True(Find(Of CheckBox)(Form.PanelSettingsNetwork, Nothing).Checked)
            Show(Form, "Settings", "Network")
            ' Apply runs again on the same port with other counts and the box cleared; nothing is
            ' checked after it.
            Apply(NewPort, 2, 3, False)
        Finally
            Program.Quit(Form)
        End Try
    End Sub

End Class
