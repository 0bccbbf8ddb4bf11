Imports System.Net
Imports System.Threading

Imports DalbeBex.NetCore.Maintenance
Imports DalbeBex.GUIHelpers.ClassConsoleHelper.EnumSections
Imports ClassGotPacket = DalbeBex.ClassPacketProcessor.ClassGotPacket

''' <summary>
''' Keeps G2 connections alive and exchanges node and hub information over them. ProcessPackets
''' updates per-connection state from incoming PI, PO, LNI and KHL packets. The timed routines
''' reached through ProcessMaintenance read that same state to decide when to ping, when to drop a
''' connection and when to send LNI and KHL.
''' </summary>
Public Class ClassBasicNetworkMaintenance

    ''' <summary>
    ''' Per-connection state that ProcessPackets writes and the timed routines read. Every DateTime
    ''' field starts at DateTime.MinValue, so if nothing else sets it, the first interval check
    ''' against Now succeeds at once.
    ''' </summary>
    Public Class ClassConnectionMaintenanceInfo
        Public LastGotAPacket As DateTime
        Public LastSentPing As DateTime
        ''' <summary>
        ''' Number of PIs sent by DoKeepAlive since the last answer. It goes back to 0 when any TCP
        ''' packet arrives while IsWaitingForPong is set, or when we answer a PI. Once it reaches
        ''' PingRetryCount the connection is dropped.
        ''' </summary>
        Public LastSentPingRetry As Integer
        Public IsWaitingForPong As Boolean
        ''' <summary>
        ''' The next two fields are compared against Now by ManageLNI (more than 55 s) and ManageKHL
        ''' (more than 65 s). Each is set to Now after every send attempt.
        ''' </summary>
        Public LastSentLNI As DateTime
        Public LastSentKHL As DateTime
        ''' <summary>
        ''' Lower bound for the next cache query in ManageKHL. MinValue means this session has never
        ''' been sent cached hubs.
        ''' </summary>
        Public LastSentCacheHubTimeStamp As DateTime

        ''' <summary>
        ''' The next fields are filled from the peer's LNI children. They keep their previous values
        ''' when a later LNI omits a child, and ManageKHL reuses them in NH entries.
        ''' </summary>
        Public NodeAddress As IPEndPoint
        Public NodeGUID As Guid
        Public NodeVendorCode As String
        Public NodeLibraryfiles As Integer
        Public NodeLibraryKB As Integer
        Public NodeHubLeafCount As Int16
        Public NodeHubTotalLeaves As Int16

        ''' <summary>
        ''' Address the peer says we have. DoKeepAlive compares it with NetworkCore.LocalIPEndPoint
        ''' when it is not empty.
        ''' </summary>
        Public LocalIP As String

    End Class

    ''' <summary>
    ''' Nothing means relay checking is switched off. Every access is wrapped in SyncLock Me so the
    ''' property setter can swap it safely while the maintenance and packet paths use it.
    ''' </summary>
    Private MyPingRelay As PingRelay

    ''' <summary>
    ''' Relay checking starts enabled.
    ''' </summary>
    Sub New()
        MyPingRelay = New PingRelay(New PingRelay.DebugWriteDel(AddressOf DebugWrite))
    End Sub

    ''' <summary>
    ''' Setting True always creates a fresh PingRelay, even when one already exists, so any state
    ''' held by the old one is discarded. Setting False makes UDPRelayCheck, ResetUDPRelay and UDP
    ''' PO relay handling do nothing.
    ''' </summary>
    Property ShouldPingRelay() As Boolean
        Get
            SyncLock Me
                Return Not MyPingRelay Is Nothing
            End SyncLock
        End Get
        Set(ByVal value As Boolean)
            SyncLock Me
                If value Then
                    MyPingRelay = New PingRelay(New PingRelay.DebugWriteDel(AddressOf DebugWrite))
                Else
                    MyPingRelay = Nothing
                End If
            End SyncLock
        End Set
    End Property

    'Timers and checks and such
    Public Sub ProcessMaintenance()
        ' Each routine compares stored timestamps with Now, so calling this often is harmless. The
        ' 30, 55 and 65 second intervals are only as precise as the calling frequency.
        DoKeepAlive()
        UDPRelayCheck()
        ManageLNI()
        ManageKHL()
    End Sub

    'Timeout and Keep alive constants
    Const LastGotPacketTimeoutS As Integer = 30
    ''' <summary>
    ''' Both timeouts feed DoKeepAlive. A PI is sent only when nothing has arrived for more than
    ''' LastGotPacketTimeoutS and the previous PI is older than LastGotPongTimeoutS.
    ''' </summary>
    Const LastGotPongTimeoutS As Integer = 30
    ''' <summary>
    ''' With 3, a silent connection gets PIs at roughly 30, 60 and 90 s after its last packet. At
    ''' the next check past about 120 s, LastSentPingRetry is 3, which is not less than 3, so the
    ''' connection is quit.
    ''' </summary>
    Const PingRetryCount As Integer = 3

    'Process G2 Packets that we know how to handle (currently PI, PO, RELAY, LNI, KHL)
    Public Sub ProcessPackets(ByVal GotPacket As ClassGotPacket)
        ' A Nothing packet is ignored, so callers may pass the result of a receive that produced
        ' nothing.
        If GotPacket Is Nothing Then Return 'no packet, exit

        ' TCP packets carry a connection session with maintenance state; UDP packets only carry a
        ' remote endpoint.
        Select Case GotPacket.PacketMedia
            Case ClassGotPacket.EnumPacketMedia.TCP
                'Only the G2 Hub server makes TCP connections to unreachable nodes
                'since the hub can't relay UDP (most modern 'easy to use' server firewalls block UDP)

                GotPacket.ConnectionSessionInfo.ConnectionMaintenance.LastGotAPacket = Now
                ' Any TCP packet, not only a PO, counts as proof the peer is alive. The pending
                ' ping sequence is therefore cancelled and DoKeepAlive starts counting again from
                ' LastGotAPacket.
                If GotPacket.ConnectionSessionInfo.ConnectionMaintenance.IsWaitingForPong Then
                    'we got any packet, and were checking to see if we got a PO, now we've got something else
                    'so we won't keep sending more PIs trying to get a PO
                    GotPacket.ConnectionSessionInfo.ConnectionMaintenance.LastSentPingRetry = 0
                    GotPacket.ConnectionSessionInfo.ConnectionMaintenance.IsWaitingForPong = False
                End If

                Select Case GotPacket.Packet.PacketHeader.TypeName
                    ' A PO only refreshes an existing cache entry for the peer's address; it never
                    ' creates a new one.
                    Case "PO"
                        'cache any /PO/CH/ values we may have gotten
                        Dim CurrentHub As ClassHubCacheEntree = NetworkCore.HubCacheService.GetHubAtIPAddress(GotPacket.ConnectionSessionInfo.ConnectionSession.pHost.Address)
                        If CurrentHub Is Nothing = False Then
                            CurrentHub.LastSeen = Now
                            CurrentHub.Origin.MyOrigin = ClassHubCacheEntree.ClassHubCacheOrigin.EnumHubCacheOrigin.Gnutella2
                            NetworkCore.HubCacheService.AddOrUpdateHub(CurrentHub)
                        End If

                    ' Same cache refresh as for PO, before the PI itself is handled in one of
                    ' three ways depending on its UDP and RELAY children.
                    Case "PI"
                        Dim CurrentHub As ClassHubCacheEntree = NetworkCore.HubCacheService.GetHubAtIPAddress(GotPacket.ConnectionSessionInfo.ConnectionSession.pHost.Address)
                        If CurrentHub Is Nothing = False Then
                            CurrentHub.LastSeen = Now
                            CurrentHub.Origin.MyOrigin = ClassHubCacheEntree.ClassHubCacheOrigin.EnumHubCacheOrigin.Gnutella2
                            NetworkCore.HubCacheService.AddOrUpdateHub(CurrentHub)
                        End If

                        ' A PI with UDP but no RELAY asks us to forward it. The same packet object
                        ' gets a RELAY child and a rebuilt header, then goes to every connected
                        ' session except the sender. Receivers therefore see RELAY and take the
                        ' branch below instead of forwarding again.
                        If GotPacket.Packet.HasChild("UDP") And Not GotPacket.Packet.HasChild("RELAY") Then
                            'process request to relay a udp ip/guid offer by tcp
                            Dim ShouldRelay As New ClassPacket("RELAY")
                            GotPacket.Packet.ChildPackets.Add(ShouldRelay)
                            ShouldRelay.Parent = GotPacket.Packet
                            GotPacket.Packet.SetUpHeader()
                            For Each GetSession As ClassConnectionSession In G2ConnectionService.GetConnectedSessions
                                If Not GetSession.pConSessionRef Is GotPacket.ConnectionSessionInfo Then
                                    GetSession.SendPacket(GotPacket.Packet)
                                End If
                            Next
                        ElseIf GotPacket.Packet.HasChild("UDP") And GotPacket.Packet.HasChild("RELAY") Then
                            ' A PI that already has RELAY has been forwarded to us. We answer with
                            ' a PO/RELAY sent by UDP to the endpoint in its UDP child. That node
                            ' then sees the PO in the UDP branch of this method and reports it to
                            ' its PingRelay.
                            Dim UDP As ClassPacket = GotPacket.Packet.GetChildByName("UDP")
                            Dim UDPEndPoint As IPEndPoint = UDP.GetPayloadIPEndPoint()

                            Dim PacketPO As New ClassPacket("PO")
                            Dim PacketPOChild As New ClassPacket("RELAY")
                            PacketPO.ChildPackets.Add(PacketPOChild)
                            PacketPOChild.Parent = PacketPO
                            PacketPO.SetUpHeader()

                            Dim UDPPacket As New ClassUTPayload
                            UDPPacket.Packet = PacketPO
                            UDPPacket.Reliable = False
                            UDPPacket.IPEndPoint = UDPEndPoint

                            ' The reply is queued for the UDP transceiver thread rather than sent
                            ' here. Reliable = False asks for no delivery tracking.
                            MessageService.AddUDPTransceiverMessage(UDPTransceiver, ClassThreadMessageHandler.tMsgUDPTransceiver.SendPacket, UDPPacket)

                        Else
                            ' A plain PI gets a PO on the same TCP connection. The retry counter
                            ' is cleared because the peer is clearly responsive.
                            Dim PacketPO As New ClassPacket("PO")
                            PacketPO.SetUpHeader()
                            GotPacket.ConnectionSessionInfo.ConnectionSession.SendPacket(PacketPO)
                            GotPacket.ConnectionSessionInfo.ConnectionMaintenance.LastSentPingRetry = 0
                        End If

                    ' LNI children are matched by name in any order, and unknown children are
                    ' ignored.
                    Case "LNI"
                        'get TCP information regularly so we don't need to send LNI requests
                        If GotPacket.Packet.ChildPackets.Count > 0 Then
                            For i = 0 To GotPacket.Packet.ChildPackets.Count - 1
                                Dim CurrentPacket As ClassPacket = GotPacket.Packet.ChildPackets(i)
                                Select Case CurrentPacket.PacketHeader.TypeName
                                    Case "NA"
                                        GotPacket.ConnectionSessionInfo.ConnectionMaintenance.NodeAddress = CurrentPacket.GetPayloadIPEndPoint

                                    Case "GU"
                                        GotPacket.ConnectionSessionInfo.ConnectionMaintenance.NodeGUID = CurrentPacket.GetPayloadGUID

                                    Case "V"
                                        GotPacket.ConnectionSessionInfo.ConnectionMaintenance.NodeVendorCode = CurrentPacket.GetPayloadString

                                    Case "LS"
                                        ' LS and HS each fill two fields by calling the same
                                        ' reader twice on one child, taking the values in payload
                                        ' order: files then KB, leaves then maximum leaves.
                                        GotPacket.ConnectionSessionInfo.ConnectionMaintenance.NodeLibraryfiles = CurrentPacket.GetPayloadInteger
                                        GotPacket.ConnectionSessionInfo.ConnectionMaintenance.NodeLibraryKB = CurrentPacket.GetPayloadInteger

                                    Case "HS"
                                        GotPacket.ConnectionSessionInfo.ConnectionMaintenance.NodeHubLeafCount = CurrentPacket.GetPayloadInt16
                                        GotPacket.ConnectionSessionInfo.ConnectionMaintenance.NodeHubTotalLeaves = CurrentPacket.GetPayloadInt16

                                End Select
                            Next
                        End If

                        'add leaf/hub local information to the hub service cache
                        Dim CurrentHub As ClassHubCacheEntree = NetworkCore.HubCacheService.GetHubAtIPAddress(GotPacket.ConnectionSessionInfo.ConnectionSession.pHost.Address)
                        If CurrentHub Is Nothing = False Then
                            CurrentHub.LastSeen = Now
                            CurrentHub.Origin.MyOrigin = ClassHubCacheEntree.ClassHubCacheOrigin.EnumHubCacheOrigin.Gnutella2
                            CurrentHub.GUID = GotPacket.ConnectionSessionInfo.ConnectionMaintenance.NodeGUID
                            CurrentHub.Vendor = GotPacket.ConnectionSessionInfo.ConnectionMaintenance.NodeVendorCode
                            CurrentHub.LibraryFiles = GotPacket.ConnectionSessionInfo.ConnectionMaintenance.NodeLibraryfiles
                            CurrentHub.LibraryKB = GotPacket.ConnectionSessionInfo.ConnectionMaintenance.NodeLibraryKB
                            CurrentHub.Leaves = GotPacket.ConnectionSessionInfo.ConnectionMaintenance.NodeHubLeafCount
                            CurrentHub.MaxLeaves = GotPacket.ConnectionSessionInfo.ConnectionMaintenance.NodeHubTotalLeaves
                            NetworkCore.HubCacheService.AddOrUpdateHub(CurrentHub)
                        End If

                    Case "KHL"
                        'get more hubs we can connect to if necessary here
                        If GotPacket.Packet.ChildPackets.Count > 0 Then
                            ' Starts as DateTime.MinValue. A TS child only affects NH children
                            ' that come after it, because children are processed in order.
                            Dim TimeStamp As DateTime
                            For i = 0 To GotPacket.Packet.ChildPackets.Count - 1
                                Dim CurrentPacket As ClassPacket = GotPacket.Packet.ChildPackets(i)
                                Select Case CurrentPacket.PacketHeader.TypeName

                                    Case "TS"
                                        TimeStamp = CurrentPacket.GetPayloadLocalDateTime

                                    Case "NH"
                                        'node hub with local ip
                                        If CurrentPacket.EOP Then Continue For
                                        Dim IPAddy As IPEndPoint = CurrentPacket.GetPayloadIPEndPoint
                                        ' Cache lookup uses the address only, so an entry at the
                                        ' same address is updated even if the port differs.
                                        ' Otherwise a new entry is created with the full endpoint.
                                        Dim Hub As ClassHubCacheEntree = NetworkCore.HubCacheService.GetHubAtIPAddress(IPAddy.Address)
                                        If Hub Is Nothing Then
                                            'new hub
                                            Hub = New ClassHubCacheEntree
                                            Hub.HostEndPoint = IPAddy
                                        End If
                                        Hub.Origin.MyOrigin = ClassHubCacheEntree.ClassHubCacheOrigin.EnumHubCacheOrigin.Gnutella2
                                        ' Without a preceding TS the first NH sets TimeStamp to
                                        ' Now. Every later NH in this packet then shares that
                                        ' value, unless a later TS overwrites it.
                                        If TimeStamp = DateTime.MinValue Then TimeStamp = Now
                                        Hub.LastSeen = TimeStamp
                                        For z = 0 To CurrentPacket.ChildPackets.Count - 1
                                            Select Case CType(CurrentPacket.ChildPackets(z), ClassPacket).PacketHeader.TypeName
                                                Case "GU"
                                                    Hub.GUID = CType(CurrentPacket.ChildPackets(z), ClassPacket).GetPayloadGUID
                                                Case "V"
                                                    Hub.Vendor = CType(CurrentPacket.ChildPackets(z), ClassPacket).GetPayloadString
                                                Case "LS"
                                                    Hub.LibraryFiles = CType(CurrentPacket.ChildPackets(z), ClassPacket).GetPayloadInteger
                                                    Hub.LibraryKB = CType(CurrentPacket.ChildPackets(z), ClassPacket).GetPayloadInteger
                                                Case "HS"
                                                    ' HS is read by payload size. 4 bytes give leaves
                                                    ' and maximum leaves, 2 bytes give leaves only, and
                                                    ' any other length leaves both untouched.
                                                    If CType(CurrentPacket.ChildPackets(z), ClassPacket).PayLoad.Length = 4 Then
                                                        Hub.Leaves = CType(CurrentPacket.ChildPackets(z), ClassPacket).GetPayloadInt16
                                                        Hub.MaxLeaves = CType(CurrentPacket.ChildPackets(z), ClassPacket).GetPayloadInt16
                                                    ElseIf CType(CurrentPacket.ChildPackets(z), ClassPacket).PayLoad.Length = 2 Then
                                                        Hub.Leaves = CType(CurrentPacket.ChildPackets(z), ClassPacket).GetPayloadInt16
                                                    End If
                                            End Select
                                        Next
                                        NetworkCore.HubCacheService.AddOrUpdateHub(Hub)

                                    ' CH is handled like NH, except that its last-seen time comes
                                    ' from its own payload and HS is read without a length check.
                                    Case "CH"
                                        'cached hub
                                        If CurrentPacket.EOP Then Continue For
                                        Dim IPAddy As IPEndPoint = CurrentPacket.GetPayloadIPEndPoint
                                        Dim Hub As ClassHubCacheEntree = NetworkCore.HubCacheService.GetHubAtIPAddress(IPAddy.Address)
                                        If Hub Is Nothing Then
                                            'new hub
                                            Hub = New ClassHubCacheEntree
                                            Hub.HostEndPoint = IPAddy
                                        End If
                                        Hub.Origin.MyOrigin = ClassHubCacheEntree.ClassHubCacheOrigin.EnumHubCacheOrigin.Gnutella2
                                        ' The CH payload holds the endpoint followed by a time,
                                        ' matching the order ManageKHL writes it. A MinValue
                                        ' result falls back to Now.
                                        Hub.LastSeen = CurrentPacket.GetPayloadLocalDateTime
                                        If Hub.LastSeen = DateTime.MinValue Then Hub.LastSeen = Now
                                        For z = 0 To CurrentPacket.ChildPackets.Count - 1
                                            Select Case CType(CurrentPacket.ChildPackets(z), ClassPacket).PacketHeader.TypeName
                                                Case "GU"
                                                    Hub.GUID = CType(CurrentPacket.ChildPackets(z), ClassPacket).GetPayloadGUID
                                                Case "V"
                                                    Hub.Vendor = CType(CurrentPacket.ChildPackets(z), ClassPacket).GetPayloadString
                                                Case "LS"
                                                    Hub.LibraryFiles = CType(CurrentPacket.ChildPackets(z), ClassPacket).GetPayloadInteger
                                                    Hub.LibraryKB = CType(CurrentPacket.ChildPackets(z), ClassPacket).GetPayloadInteger
                                                Case "HS"
                                                    Hub.Leaves = CType(CurrentPacket.ChildPackets(z), ClassPacket).GetPayloadInt16
                                                    Hub.MaxLeaves = CType(CurrentPacket.ChildPackets(z), ClassPacket).GetPayloadInt16
                                            End Select
                                        Next
                                        NetworkCore.HubCacheService.AddOrUpdateHub(Hub)

                                End Select
                            Next
                        End If
                End Select

            ' UDP packets have no session, so no liveness or retry state is touched here.
            Case ClassGotPacket.EnumPacketMedia.UDP
                Select Case GotPacket.Packet.PacketHeader.TypeName
                    Case "PO"
                        'check for/process relay
                        If GotPacket.Packet.HasChild("RELAY") Then
                            SyncLock Me
                                If MyPingRelay IsNot Nothing Then MyPingRelay.GotRelay()
                            End SyncLock
                        End If

                    Case "PI"
                        'this is a relayed udp ping
                        Dim CurrentPingPacket As New ClassPacket("PO")
                        CurrentPingPacket.SetUpHeader()
                        Dim PingPayload As New ClassUTPayload
                        PingPayload.Packet = CurrentPingPacket
                        PingPayload.Reliable = False
                        PingPayload.IPEndPoint = GotPacket.IPEndPoint
                        MessageService.AddUDPTransceiverMessage(UDPTransceiver, ClassThreadMessageHandler.tMsgUDPTransceiver.SendPacket, PingPayload)
                End Select
        End Select
    End Sub

    'if we (/we as hub/) havent gotten any packet back within the timeout of LastGotPacketTimeoutS, then send a PI packet
    'if we keep trying Pingretries times without receiving a PO response, drop the connection
    Private Sub DoKeepAlive()
        ' Each connected session is handled on its own; quitting one does not affect the checks on
        ' the others.
        For Each Connection As ClassConnectionSession In G2ConnectionService.GetConnectedSessions()
            'check that the setting on my local ip is still ok
            If Connection.pConSessionRef.ConnectionMaintenance.LocalIP <> "" Then
                If Not NetworkCore.LocalIPEndPoint.Address.ToString.Equals(Connection.pConSessionRef.ConnectionMaintenance.LocalIP) Then
                    NetworkCore.LocalIPEndPoint = New IPEndPoint(System.Net.IPAddress.Parse(Connection.pConSessionRef.ConnectionMaintenance.LocalIP), NetworkCore.LocalIPEndPoint.Port)
                End If
            End If
            ' Example: last packet 40 s ago and last PI 35 s ago, so both tests pass and either
            ' another PI is sent or the connection is quit. If the last PI was only 10 s ago,
            ' nothing happens this round.
            If Now.Subtract(Connection.pConSessionRef.ConnectionMaintenance.LastGotAPacket).TotalSeconds > LastGotPacketTimeoutS Then
                If Now.Subtract(Connection.pConSessionRef.ConnectionMaintenance.LastSentPing).TotalSeconds > LastGotPongTimeoutS Then
                    If Connection.pConSessionRef.ConnectionMaintenance.LastSentPingRetry < PingRetryCount Then
                        '(this logic works 'cos the PI is sent first, so the if happens first)
                        Dim pak As New ClassPacket("PI")
                        pak.SetUpHeader()
                        Connection.SendPacket(pak)
                        Connection.pConSessionRef.ConnectionMaintenance.LastSentPing = Now
                        ' Incremented after the send, so the check above sees 0, 1 and 2 before
                        ' the three PIs, then 3, which leads to Quit.
                        Connection.pConSessionRef.ConnectionMaintenance.LastSentPingRetry += 1
                        'if we dont get any packet back next LastGotPacketTimeoutS, we ping again
                        'PingRetryCount times because we know we missed a PO before, otherwise we
                        'wouldnt reach this else case since we'd have reset LastSentPingRetry to 0
                        Connection.pConSessionRef.ConnectionMaintenance.IsWaitingForPong = True
                    Else
                        ' Reached only when PingRetryCount PIs went unanswered, because any
                        ' incoming TCP packet would have reset the counter.
                        Connection.Quit()
                    End If
                End If
            End If
        Next
    End Sub

    'Check pings to see if we can handle udp services
    Private Sub UDPRelayCheck()
        ' Delegated under the same lock as the property setter, so the check is skipped cleanly
        ' when relaying is off.
        SyncLock Me
            If Not MyPingRelay Is Nothing Then MyPingRelay.UDPRelayCheck()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Public entry for restarting relay detection. It does nothing when ShouldPingRelay is False.
    ''' </summary>
    Public Sub ResetUDPRelay()
        SyncLock Me
            If Not MyPingRelay Is Nothing Then MyPingRelay.ResetUDPRelay()
        End SyncLock
    End Sub

    'every 55 seconds send an lni
    Private Sub ManageLNI()
        ' Because LastSentLNI starts at MinValue, a newly added connection gets an LNI on the
        ' first pass, then about every 55 s after that.
        For Each Connection As ClassConnectionSession In G2ConnectionService.GetConnectedSessions()
            'check if we need to send this packet yet
            If Now.Subtract(Connection.pConSessionRef.ConnectionMaintenance.LastSentLNI).TotalSeconds > 55 Then
                Dim Packet As New ClassPacket("LNI")
                Dim PacketSub1 As New ClassPacket("NA")
                Dim PacketSub2 As New ClassPacket("GU")
                Dim PacketSub3 As New ClassPacket("V")
                Dim PacketSub4 As New ClassPacket("LS")

                'data
                PacketSub1.AddPayloadIPEndPoint(NetworkCore.LocalIPEndPoint)
                PacketSub2.AddPayloadGUID(NetworkCore.NodeGUID)
                PacketSub3.AddPayloadString("PGII", False)
                ' LS always advertises zero files and zero KB, matching the two values the LNI
                ' reader takes from LS.
                PacketSub4.AddPayloadInt(0) '0 file
                PacketSub4.AddPayloadInt(0) '0 kb

                'packet structure
                Packet.ChildPackets.Add(PacketSub1)
                Packet.ChildPackets.Add(PacketSub2)
                Packet.ChildPackets.Add(PacketSub3)
                Packet.ChildPackets.Add(PacketSub4)
                PacketSub4.Parent = Packet
                PacketSub2.Parent = Packet
                PacketSub3.Parent = Packet
                PacketSub1.Parent = Packet

                ' In every place this class uses it, SetUpHeader is called only after all children
                ' are attached.
                Packet.SetUpHeader()

                'send
                Connection.SendPacket(Packet)
                Connection.pConSessionRef.ConnectionMaintenance.LastSentLNI = Now
            End If
        Next
    End Sub

    ''' <summary>
    ''' For each session whose last KHL is older than 65 s, this builds one KHL with a TS child. It
    ''' then adds NH entries for the other live connections and CH entries for up to 10 cached hubs,
    ''' and sends the packet only if at least one entry was added.
    ''' </summary>
    Private Sub ManageKHL()
        'if we need to send it, then send it
        Dim Connections As ArrayList = G2ConnectionService.GetConnectedSessions()
        For Each Session As ClassConnectionSession In Connections

            'check if we need to send this packet yet
            If Now.Subtract(Session.pConSessionRef.ConnectionMaintenance.LastSentKHL).TotalSeconds() > 65 Then

                'send it
                Dim WeSent As Boolean = False
                Dim CurrentPacket As New ClassPacket("KHL")
                Dim TimeStamp As New ClassPacket("TS")
                TimeStamp.AddPayloadUnixUTCTime(Now)
                TimeStamp.Parent = CurrentPacket
                CurrentPacket.ChildPackets.Add(TimeStamp)

                ' The inner loop walks the same list, including the target session itself.
                For Each ConnectedHub As ClassConnectionSession In Connections

                    'send other hubs than itself
                    If Not ConnectedHub.pConSessionRef.ConnectionMaintenance.NodeAddress Is Nothing Then
                        ' The candidate's reported NodeAddress is compared with the target's
                        ' pHost. A connection is left out of its own list only when those two
                        ' addresses match.
                        If Not ConnectedHub.pConSessionRef.ConnectionMaintenance.NodeAddress.Address.Equals(Session.pHost.Address) Then

                            'yep we sent a node
                            WeSent = True
                            Dim ChildHubInfo As ClassBasicNetworkMaintenance.ClassConnectionMaintenanceInfo = ConnectedHub.pConSessionRef.ConnectionMaintenance

                            Dim NodeHub As New ClassPacket("NH")
                            ' NH carries the connection's actual remote endpoint (pHost), not the
                            ' NodeAddress it reported. The GU, V, LS and HS children come from its
                            ' LNI.
                            NodeHub.AddPayloadIPEndPoint(ConnectedHub.pHost)
                            NodeHub.Parent = CurrentPacket
                            CurrentPacket.ChildPackets.Add(NodeHub)

                            Dim NodeGUIDPacket As New ClassPacket("GU")
                            NodeGUIDPacket.AddPayloadGUID(ChildHubInfo.NodeGUID)
                            NodeGUIDPacket.Parent = NodeHub
                            NodeHub.ChildPackets.Add(NodeGUIDPacket)

                            Dim VendorCodePacket As New ClassPacket("V")
                            VendorCodePacket.AddPayloadString(ChildHubInfo.NodeVendorCode, False)
                            VendorCodePacket.Parent = NodeHub
                            NodeHub.ChildPackets.Add(VendorCodePacket)

                            Dim LibrarySizePacket As New ClassPacket("LS")
                            LibrarySizePacket.AddPayloadInt(ChildHubInfo.NodeLibraryfiles)
                            LibrarySizePacket.AddPayloadInt(ChildHubInfo.NodeLibraryKB)
                            LibrarySizePacket.Parent = NodeHub
                            NodeHub.ChildPackets.Add(LibrarySizePacket)

                            Dim HubStatusPacket As New ClassPacket("HS")
                            ' Leaf counts are written with AddPayloadInt. The KHL reader checks HS
                            ' payload length and accepts 4 or 2 bytes.
                            HubStatusPacket.AddPayloadInt(ChildHubInfo.NodeHubLeafCount)
                            HubStatusPacket.AddPayloadInt(ChildHubInfo.NodeHubTotalLeaves)
                            HubStatusPacket.Parent = NodeHub
                            NodeHub.ChildPackets.Add(HubStatusPacket)

                        End If
                    End If

                Next

                'send cache hubs
                If Not NetworkCore.HubCacheService.IsHubCacheEmpty Then

                    Dim HubsAdded As ClassHubCacheEntree() 'doesnt need to be in scope when packets sent
                    ' A session never sent cached hubs is queried from a fixed early date, so any
                    ' cached entry qualifies. Later queries start from where the previous one
                    ' ended.
                    If Session.pConSessionRef.ConnectionMaintenance.LastSentCacheHubTimeStamp = DateTime.MinValue Then
                        HubsAdded = NetworkCore.HubCacheService.GetHubs(10, New DateTime(2003, 1, 1))
                    Else
                        HubsAdded = NetworkCore.HubCacheService.GetHubs(10, Session.pConSessionRef.ConnectionMaintenance.LastSentCacheHubTimeStamp)
                    End If

                    If Not HubsAdded Is Nothing Then

                        If HubsAdded.Length > 0 Then
                            ' The bound advances to the LastSeen of the last returned entry, even
                            ' if every entry is then skipped as a duplicate below.
                            Session.pConSessionRef.ConnectionMaintenance.LastSentCacheHubTimeStamp = HubsAdded(HubsAdded.Length - 1).LastSeen
                            For i = 0 To HubsAdded.Length - 1
                                'make sure that it's not a duplicate to the current connected hubs
                                Dim Sent As Boolean = False
                                ' A cached hub is skipped when its address matches any connected
                                ' session, including the target, because those are already covered
                                ' by NH entries or are the peer itself.
                                For z = 0 To Connections.Count - 1
                                    If CType(Connections(z), ClassConnectionSession).pHost.Address.Equals(CType(HubsAdded(i), ClassHubCacheEntree).HostEndPoint.Address) Then
                                        Sent = True
                                        Exit For
                                    End If
                                Next
                                If Not Sent Then
                                    WeSent = True
                                    Dim NodeHub As ClassPacket = New ClassPacket("CH")
                                    NodeHub.AddPayloadIPEndPoint(HubsAdded(i).HostEndPoint)
                                    ' The endpoint is followed by the last-seen time, the order
                                    ' the CH reader expects.
                                    NodeHub.AddPayloadUnixUTCTime(HubsAdded(i).LastSeen)
                                    NodeHub.Parent = CurrentPacket
                                    CurrentPacket.ChildPackets.Add(NodeHub)

                                    ' GU and V are sent only when known. CH entries built here
                                    ' never carry LS or HS, though the reader accepts them.
                                    If Not HubsAdded(i).GUID.Equals(Guid.Empty) Then
                                        Dim GUID As ClassPacket = New ClassPacket("GU")
                                        GUID.AddPayloadGUID(HubsAdded(i).GUID)
                                        GUID.Parent = NodeHub
                                        NodeHub.ChildPackets.Add(GUID)
                                    End If

                                    If HubsAdded(i).Vendor <> "" Then
                                        Dim Vendor As ClassPacket = New ClassPacket("V")
                                        Vendor.AddPayloadString(HubsAdded(i).Vendor, False)
                                        Vendor.Parent = NodeHub
                                        NodeHub.ChildPackets.Add(Vendor)
                                    End If
                                End If
                            Next
                        End If

                    End If

                End If

                ' A KHL holding only TS is not sent, which avoids empty lists to a peer with no
                ' other hubs.
                If WeSent Then
                    CurrentPacket.SetUpHeader()
                    Session.SendPacket(CurrentPacket)
                End If

                ' The timestamp is updated even when nothing was sent, so the next attempt for
                ' this session waits another 65 s.
                Session.pConSessionRef.ConnectionMaintenance.LastSentKHL = Now

            End If
        Next

    End Sub

    ''' <summary>
    ''' Console output goes through the message service to the main form's thread rather than
    ''' touching the UI directly, then resetUIThread is called.
    ''' </summary>
    Private Sub MessageConsole(ByVal Message As String, ByVal MessageType As GUIHelpers.ClassConsoleHelper.EnumSections)
        Dim UIUpdate As New ClassFMConsolePayload
        UIUpdate.Message = Message
        UIUpdate.MessageType = MessageType
        MessageService.AddUIMessage(FormMain.FormInstance, ClassThreadMessageHandler.tMsgUI.AddToConsole, UIUpdate)
        FormMain.resetUIThread()
    End Sub

    ''' <summary>
    ''' With the Conditional attribute, calls to this method are omitted at compile time unless the
    ''' DebugConMaintenance symbol is defined.
    ''' </summary>
    <Conditional("DebugConMaintenance")> Private Sub DebugWrite(ByVal Section As String, ByVal Text As String)
        DebugService.Write(Section, Text, False)
    End Sub

End Class
