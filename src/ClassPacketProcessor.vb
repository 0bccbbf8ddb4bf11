' Turns incoming network traffic into one uniform ClassGotPacket and hands it to the
' network-maintenance, search and transfer services, in that order, on the calling thread. TCP
' packets arrive already parsed together with their connection session. UDP datagrams arrive as
' raw bytes, are parsed here, and are dropped silently if the header or body fails to parse. Each
' accepted packet is echoed to the UI console through MessageService before dispatch. The file
' also holds a GUID-keyed route cache that ages entries out after ten minutes, the comparer its
' tree needs, and the cache entry type.
Imports DalbeBex.UI.Components
Imports DalbeBex.Components.Collections
Imports DalbeBex.Transfers
Imports DalbeBex.Components.CustomSocket
Imports DalbeBex.GUIHelpers

Public Class ClassPacketProcessor

    ''' <summary>
    ''' Every consumer receives the same ClassGotPacket instance, so any change one service makes to
    ''' it is seen by the services called after it.
    ''' </summary>
    Private Sub ProcessGotPacket(ByVal TheGotPacket As ClassGotPacket)

        NetworkCore.NetworkMaintenance.ProcessPackets(TheGotPacket)

        SearchService.ProcessPacket(TheGotPacket)

		TransferService.ProcessPacket(TheGotPacket)

    End Sub
	Public Sub ProcessTCPPacket(ByVal TheTCPPacket As ClassTCPPacket)

		Dim LocalGotPacket As New ClassGotPacket
		' Only TCP packets carry session info; the UDP path leaves ConnectionSessionInfo as
		' Nothing, so consumers must check PacketMedia or test for Nothing before using it.
		LocalGotPacket.ConnectionSessionInfo = TheTCPPacket.ConnectionSession.pConSessionRef
		LocalGotPacket.PacketMedia = ClassGotPacket.EnumPacketMedia.TCP
		LocalGotPacket.IPEndPoint = TheTCPPacket.ConnectionSession.pHost
		LocalGotPacket.Packet = TheTCPPacket.Packet

		Dim thispayload As New ClassFMConsolePayload
		' The console line is the endpoint, " > ", the packet type name and the header Length in
		' brackets, e.g. "<endpoint> > <type>[24]" for a Length of 24.
		thispayload.Message = LocalGotPacket.IPEndPoint.ToString & " > " & LocalGotPacket.Packet.PacketHeader.TypeName & "[" & LocalGotPacket.Packet.PacketHeader.Length.ToString & "]"
		thispayload.MessageType = ClassConsoleHelper.EnumSections.TcpPackets
		thispayload.MessageColor = Drawing.Color.DarkGreen
		' Logging happens before dispatch, so the console shows the packet even if a service
		' throws while processing it.
		MessageService.AddUIMessage(FormMain.FormInstance, ClassThreadMessageHandler.tMsgUI.AddToConsole, thispayload)
		FormMain.resetUIThread()

		ProcessGotPacket(LocalGotPacket)


	End Sub
    Public Sub ProcessUDPPacket(ByVal TheUDPPacket As ClassUTPayload)

        Dim LocalGotPacket As New ClassGotPacket

        Dim ThePacketParser As New ClassPacketParser
        Dim ThePacketHeader As ClassPacketHeader
        Dim theLength As Integer
        ' Offset into the buffer that is handed to both parser calls; it starts at zero.
        Dim theInt As Integer

        ' MemoryStream.GetBuffer returns the whole backing array, which can be longer than the
        ' data written, so the parser is bounded by the stream's Length instead.
        theLength = Convert.ToInt32(TheUDPPacket.PacketMemoryStream.Length)

        'First parse the header, then parse the rest of the packet
        ThePacketHeader = ThePacketParser.ParsePacketHeader(TheUDPPacket.PacketMemoryStream.GetBuffer, theInt, theLength, TheUDPPacket.IPEndPoint.Address.ToString)
        ' A header that fails to parse comes back as Nothing, and the datagram is dropped without
        ' being logged.
        If ThePacketHeader Is Nothing Then
            Exit Sub
        End If

        LocalGotPacket.Packet = ThePacketParser.ParsePacket(TheUDPPacket.PacketMemoryStream.GetBuffer, theInt, theLength, ThePacketHeader, Nothing, TheUDPPacket.IPEndPoint.Address.ToString)

        ' A body that fails to parse is dropped the same way, so only fully parsed datagrams are
        ' logged and dispatched.
        If LocalGotPacket.Packet Is Nothing Then
            Exit Sub
        End If

        LocalGotPacket.PacketMedia = ClassGotPacket.EnumPacketMedia.UDP
        LocalGotPacket.IPEndPoint = TheUDPPacket.IPEndPoint

        Dim thispayload As New ClassFMConsolePayload
        thispayload.Message = LocalGotPacket.IPEndPoint.ToString & " > " & LocalGotPacket.Packet.PacketHeader.TypeName & "[" & LocalGotPacket.Packet.PacketHeader.Length.ToString & "]"
        ' UDP traffic goes to its own console section, separate from the TCP section.
        thispayload.MessageType = ClassConsoleHelper.EnumSections.UdpTransceiver
        thispayload.MessageColor = Drawing.Color.DarkGreen
        MessageService.AddUIMessage(FormMain.FormInstance, ClassThreadMessageHandler.tMsgUI.AddToConsole, thispayload)
        FormMain.resetUIThread()

        ProcessGotPacket(LocalGotPacket)
    End Sub

    ''' <summary>
    ''' Media-neutral wrapper passed to the services, so they need not know whether a packet came
    ''' over TCP or UDP.
    ''' </summary>
    Public Class ClassGotPacket
        Public Packet As ClassPacket
        Public IPEndPoint As System.Net.IPEndPoint
        Public PacketMedia As EnumPacketMedia
        Public ConnectionSessionInfo As ClassG2ConnectionService.ClassConnectionSessionInfo

        Public Enum EnumPacketMedia
            TCP = 1
            UDP = 2
        End Enum
    End Class
End Class


''' <summary>
''' Keeps route entries in two red-black trees: one keyed by GUID for lookup and one keyed by
''' LastHit time for age-based eviction. Entries stamped with the same time share one node's Items
''' list.
''' </summary>
Public Class ClassNodeRouteCache


    Private CacheTreeGUID As New ClassRBTree
    Private CacheTreeLastHit As New ClassRBTree
    ''' <summary>
    ''' Connected neighbours are kept apart from the GUID routes and are never aged out; the 5 is
    ''' only an initial capacity, not a limit.
    ''' </summary>
    Private ConnectedNeighbours As New ArrayList(5)   ' Contains connected hubs (ClassNodeRouteCacheEntree)

    Public Sub New()
        ' The GUID tree compares keys as Guid values, and the time tree uses the hub cache's date
        ' comparer.
        CacheTreeGUID.NodeComparer = New ClassGUIDComparer
        CacheTreeLastHit.NodeComparer = New ClassHubCache.ClassDateComparer
    End Sub

    Public Sub AddConnectedNeighbour(ByVal TheEntree As ClassNodeRouteCacheEntree)
        ConnectedNeighbours.Add(TheEntree)
    End Sub

    Public Sub RemoveConnectedNeighbour(ByVal TheEntree As ClassNodeRouteCacheEntree)
        ConnectedNeighbours.Remove(TheEntree)
    End Sub


	Public Sub AddGUIDRoute(ByVal TheEntree As ClassNodeRouteCacheEntree)

		Dim Found As Boolean

		' The entry is stamped with the current time before insertion, which overwrites any
		' LastHit the caller set.
		TheEntree.LastHit = Now
		Dim TargetNode As ClassRBTree.ClassRBTreeNode
		TargetNode = CacheTreeGUID.FindNode(TheEntree.GUID)
		If Not TargetNode Is Nothing Then
			' Duplicate GUIDs are rejected before either tree is touched, so a throw leaves the
			' cache unchanged.
			Throw New ArgumentException("This GUID is already in the Route Cache")
		End If

		CacheTreeGUID.Add(TheEntree.GUID, TheEntree)

		' An entry added at an existing Now value is appended to that time node rather than
		' creating a second node with an equal key.
		TargetNode = CacheTreeLastHit.FindNode(TheEntree.LastHit)
		If TargetNode Is Nothing Then
			CacheTreeLastHit.Add(TheEntree.LastHit, TheEntree)
		Else
			TargetNode.Items.Add(TheEntree)
		End If

		' Eviction sweep: take the oldest time node and, if it is more than 10 minutes old, remove
		' each of its entries from the GUID tree and then the node itself, then repeat. For nodes
		' 15, 12 and 3 minutes old, the first two passes remove the 15 and 12 minute nodes and the
		' third stops at 3. The entry just added is stamped Now, so the tree is never empty here
		' and the loop ends.
		Do
			Found = False
			Dim tspan As System.TimeSpan
			TargetNode = CacheTreeLastHit.GetFirstSorted
			tspan = Now.Subtract(CType(TargetNode.Key, Date))
			If tspan.TotalMinutes > 10 Then
				Dim i As Integer
				For i = 0 To TargetNode.Items.Count - 1
					CacheTreeGUID.Remove(CType(TargetNode.Items(i), ClassNodeRouteCacheEntree).GUID)
				Next
				CacheTreeLastHit.Remove(TargetNode.Key)
				Found = True
			End If
		Loop While Found
	End Sub

    ''' <summary>
    ''' Moves an entry's time key to Now. It finds the entry through the GUID tree, finds the time
    ''' node holding its old LastHit, removes the entry from that node's list, restamps it and adds
    ''' it under the new time. Unknown GUIDs are ignored.
    ''' </summary>
    Public Sub UpdateLastHit(ByVal TheGUID As Guid)

        Dim TargetGUIDNode As ClassRBTree.ClassRBTreeNode
        Dim TargetLastHitNode As ClassRBTree.ClassRBTreeNode

        TargetGUIDNode = CacheTreeGUID.FindNode(TheGUID)
        If Not TargetGUIDNode Is Nothing Then
            ' The GUID node's first item is the entry itself, because each GUID is added only
            ' once.
            TargetLastHitNode = CacheTreeLastHit.FindNode(CType(TargetGUIDNode.Items(0), ClassNodeRouteCacheEntree).LastHit)
            Dim i As Integer
            For i = 0 To TargetLastHitNode.Items.Count - 1
                If CType(TargetLastHitNode.Items(i), ClassNodeRouteCacheEntree).GUID.Equals(TheGUID) Then
                    TargetLastHitNode.Items.RemoveAt(i)
                    CType(TargetGUIDNode.Items(0), ClassNodeRouteCacheEntree).LastHit = Now
                    CacheTreeLastHit.Add(CType(TargetGUIDNode.Items(0), ClassNodeRouteCacheEntree).LastHit, TargetGUIDNode.Items(0))
                    Exit For
                End If

            Next

        End If


    End Sub
End Class

''' <summary>
''' Orders boxed Guid keys for the route cache's GUID tree; both arguments must be Guid or the
''' unboxing cast throws.
''' </summary>
Public Class ClassGUIDComparer
    Implements IComparer

    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
        Dim CompX As Guid
        Dim CompY As Guid

        CompX = CType(x, Guid)
        CompY = CType(y, Guid)
        Return CompX.CompareTo(CompY)
    End Function
End Class

''' <summary>
''' One route entry. GUID and LastHit are the keys of the two cache trees, and the cache sets
''' LastHit on add and on every hit.
''' </summary>
Public Class ClassNodeRouteCacheEntree


    Public GUID As Guid
    Public LocalAddress As Net.IPEndPoint
    Public UDPEndPoint As Net.IPEndPoint
    Public LastHit As Date
End Class
