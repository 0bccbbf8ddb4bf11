Imports DalbeBex.Tests.Use
Imports System.Net
Imports System.Net.Sockets
Imports DalbeBex

''' <summary>
''' The rules the network jobs rest on, on a program started through Main: the handshake's
''' refusals, the UDP transceiver's fragments, acks and deflate, and the web cache reply.
''' </summary>
<Collection("Program")>
Public Class NetworkRuleTests

    Private Shared Function Hub(ByVal At As String, ByVal Origin As ClassHubCacheEntree.ClassHubCacheOrigin.EnumHubCacheOrigin, Optional ByVal From As String = Nothing) As ClassHubCacheEntree
        Dim Entry As New ClassHubCacheEntree
        Entry.HostEndPoint = EP(At)
        Entry.LastSeen = Now
        Entry.Origin.MyOrigin = Origin
        Entry.Origin.FromWhatDiscovery = From
        Return Entry
    End Function

    <Fact>
    Public Sub AHubThatRefusesIsLoggedAndNeverConnected()
        Const Full As String = "127.0.3.12:16346", NotG2 As String = "127.0.3.11:16346", Leaf As String = "127.0.3.13:16346"
        Dim Reply As Func(Of String, String, String) = Function(Type, Ultrapeer) "GNUTELLA/0.6 200 OK" & vbCrLf & "Content-Type: " & Type & vbCrLf &
            "Accept: application/x-gnutella2" & vbCrLf & "X-Ultrapeer: " & Ultrapeer & vbCrLf & vbCrLf
        Using FullHub As New StandIn("Hub.exe", Full & " max=0"),
              G1 As New FixedReply(EP(NotG2), Reply("application/x-gnutella", "True")),
              NoHub As New FixedReply(EP(Leaf), Reply("application/x-gnutella2", "False"))
            IO.File.Delete(IO.Path.Combine(Program.AppDir, "ConHubs.pg2"))
            Dim Form As FormMain = Program.Start()
            Try
                SetConnected(Form, True)
                Dim Cache As String = "http://127.0.0.1:9/"
                For Each Entry As ClassHubCacheEntree In {Hub(Full, ClassHubCacheEntree.ClassHubCacheOrigin.EnumHubCacheOrigin.Storage),
                                                          Hub(NotG2, ClassHubCacheEntree.ClassHubCacheOrigin.EnumHubCacheOrigin.Discovery, Cache),
                                                          Hub(Leaf, ClassHubCacheEntree.ClassHubCacheOrigin.EnumHubCacheOrigin.Storage)}
                    MessageService.AddNetCoreMessage(NetworkCore, ClassThreadMessageHandler.tMsgNetCore.AddHubToCache, Entry)
                Next
                resetNetCore.Set()
                For Each At As String In {Full, NotG2, Leaf}
                    Use.WaitFor(Function() ConsoleLines(Form).Any(Function(L) L.EndsWith("Closed: " & At)), 30, At & " not closed")
                    Assert.Contains(ConsoleLines(Form), Function(L) L.EndsWith("Connecting: " & At))
                    Assert.DoesNotContain(ConsoleLines(Form), Function(L) L.EndsWith("Connected: " & At))
                Next
                Assert.Contains("503 Maximum leaves reached", FullHub.Log)
                ' 503 keeps the hub; one that is no G2 hub is dropped, and so is the web cache it came from.
                Assert.True(NetworkCore.HubCacheService.IsIPInCache(EP(Full).Address))
                Assert.False(NetworkCore.HubCacheService.IsIPInCache(EP(NotG2).Address) Or NetworkCore.HubCacheService.IsIPInCache(EP(Leaf).Address))
                Assert.Equal(0, DiscoveryService.GetItemCount)
            Finally
                Program.Quit(Form)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' A PI in two fragments, deflated, acknowledgements wanted, sent out of order to the program's
    ''' UDP port: each part is acknowledged, and the whole is read and answered with a PO.
    ''' </summary>
    <Fact>
    Public Sub UDPFragmentsAreAcknowledgedAndJoinedAndDeflateIsUndone()
        Dim Form As FormMain = Program.Start()
        Try
            Dim PI As New ClassPacket("PI")
            PI.AddPayloadBytes(New Byte(299) {})
            PI.SetUpHeader()
            Dim Body() As Byte = DeflateWriter2.Encode(New ClassPacketMaker().EncodePacket(PI))
            Dim Half As Integer = (Body.Length + 1) \ 2
            Dim Part As Func(Of Integer, Byte()) = Function(N) New Byte() {71, 78, 68, 3, 1, 2, CByte(N), 2}.Concat(If(N = 1, Body.Take(Half), Body.Skip(Half))).ToArray()
            Using Udp As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
                Udp.Client.ReceiveTimeout = 10000
                Dim Target As New IPEndPoint(IPAddress.Loopback, NetworkCore.LocalIPEndPoint.Port)
                Udp.Send(Part(2), Part(2).Length, Target)
                Assert.Equal(New Byte() {71, 78, 68, 0, 1, 2, 2, 0}, Udp.Receive(Nothing))
                Udp.Send(Part(1), Part(1).Length, Target)
                Assert.Equal(New Byte() {71, 78, 68, 0, 1, 2, 1, 0}, Udp.Receive(Nothing))
                Dim PO() As Byte = Udp.Receive(Nothing)
                Assert.Equal(New Byte() {71, 78, 68, 0}, PO.Take(4).ToArray())
                Assert.Equal(New Byte() {1, 1, &H8, 80, 79}, PO.Skip(6).ToArray())
            End Using
        Finally
            Program.Quit(Form)
        End Try
    End Sub

    ''' <summary>
    ''' A web cache reply with a line that is no hub: what came before it is taken, the rest is
    ''' not, and the cache counts a failure. A hub cache holding only hubs from discovery then has
    ''' no hub for a traversal that wants Gnutella2 ones.
    ''' </summary>
    <Fact>
    Public Sub AWebCacheReplyIsReadUpToABadLine()
        Const Url As String = "http://127.0.3.21:16348/"
        Dim Body As String = "I|pong|x" & vbCrLf & "H|127.0.3.22:16346|5" & vbCrLf & "U|http://127.0.3.23:16348/" & vbCrLf &
            "H|127.0.3.24" & vbCrLf & "H|127.0.3.25:16346" & vbCrLf
        Using Cache As New FixedReply(EP("127.0.3.21:16348"), "HTTP/1.1 200 OK" & vbCrLf & "Content-Type: text/plain" & vbCrLf & "Connection: close" & vbCrLf & vbCrLf & Body)
            Dim Form As FormMain = Program.Start()
            Try
                SetConnected(Form, False)
                Use.WaitFor(Function() G2ConnectionService.GetItemCount = 0, 20, "sessions still open")
                NetworkCore.HubCacheService.ClearHubCache()
                DiscoveryService.AddService(Url)
                Call New Discovery.DiscoverySession(Url).StartUp()
                Assert.StartsWith("GET /?client=PGII&version=", Cache.Request)
                Use.WaitFor(Function() NetworkCore.HubCacheService.IsIPInCache(IPAddress.Parse("127.0.3.22")), 10, "no hub taken")
                Dim Taken As ClassHubCacheEntree = NetworkCore.HubCacheService.GetHubAtIPAddress(IPAddress.Parse("127.0.3.22"))
                Assert.InRange(Now.Subtract(Taken.LastSeen).TotalSeconds, 4, 9)
                Assert.Equal(Url, Taken.Origin.FromWhatDiscovery)
                Assert.Equal(1, NetworkCore.HubCacheService.GetHubCount)
                Dim Services As List(Of DiscoveryEntreeClass) = Enumerable.Range(0, DiscoveryService.GetItemCount).Select(Function(i) CType(DiscoveryService.GetItemAt(i), DiscoveryEntreeClass)).ToList()
                Assert.Contains(Services, Function(S) S.Host = "http://127.0.3.23:16348/")
                Assert.Equal(1, Services.First(Function(S) S.Host = Url).Failures)

                Dim Traversal As New ClassHubCacheTraversal
                Assert.Null(Traversal.GetNextHub(True))
                Assert.Same(Taken, Traversal.GetNextHub(False))
            Finally
                Program.Quit(Form)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' A web cache that takes the connection and never answers: at Quit the session's request is
    ''' cancelled and its thread ends (else the runtime waits for it at exit, for ever).
    ''' </summary>
    <Fact>
    Public Sub ADiscoveryTheWebCacheNeverAnswersEndsAtQuit()
        Dim Silent As New TcpListener(EP("127.0.3.41:16348"))
        Silent.Start()
        Dim Form As FormMain = Program.Start()
        Try
            Dim Session As New Discovery.DiscoverySession("http://127.0.3.41:16348/")
            Dim Worker As New Threading.Thread(AddressOf Session.StartUp)
            Worker.Start()
            Using Taken As TcpClient = Silent.AcceptTcpClient()
                Threading.Thread.Sleep(1000)
                Session.Quit = True
                Assert.True(Worker.Join(5000))
            End Using
        Finally
            Silent.Stop()
            Program.Quit(Form)
        End Try
    End Sub

    <Fact>
    Public Sub AnHTTPRequestNamesTheServerAsHost()
        Using Server As New FixedReply(EP("127.0.3.31:16380"), "HTTP/1.1 404 Not Found" & vbCrLf & "Content-Length: 0" & vbCrLf & vbCrLf)
            Dim Socket As New DalbeBex.HTTP.HTTPSocket
            Socket.Request.Method = "GET"
            Socket.Request.MyURI = New Uri("http://127.0.3.31:16380/file")
            Socket.DoRequest()
            Use.WaitFor(Function() Server.Request IsNot Nothing, 10, "no request")
            Assert.Contains("Host: 127.0.3.31:16380" & vbCrLf, Server.Request)
            Socket.Close()
        End Using

        ' A server that takes the request and answers nothing: after 15 seconds it is a timeout.
        Dim Silent As New TcpListener(EP("127.0.3.31:16381"))
        Silent.Start()
        Try
            Dim Quiet As New DalbeBex.HTTP.HTTPSocket
            Dim Reason As DalbeBex.HTTP.HTTPSocket.FailureReasonEnum? = Nothing
            AddHandler Quiet.DoRequestFailedCallBack, Sub(S, Why, Text) Reason = Why
            Quiet.Request.Method = "GET"
            Quiet.Request.MyURI = New Uri("http://127.0.3.31:16381/file")
            Quiet.DoRequest()
            Using Held As TcpClient = Silent.AcceptTcpClient()
                Use.WaitFor(Function() Reason.HasValue, 40, "the request never failed")
                Assert.Equal(DalbeBex.HTTP.HTTPSocket.FailureReasonEnum.Timeout, Reason.Value)
            End Using
        Finally
            Silent.Stop()
        End Try
    End Sub

End Class
