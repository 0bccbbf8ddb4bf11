' Runs the client's network core. NetCoreClass builds the hub cache, query table, route cache and
' local endpoint, and Start then loops on its own thread. Each pass drains queued messages and
' polls the network services, until a Quit message ends the loop and the services are shut down in
' order. ClassHubCache keeps hubs in a hash keyed by address and in a red-black tree keyed by
' LastSeen, so lookups go by address and age walks go in time order. The hash, the tree and a
' connection cache of the 50 most recently added hubs share one lock; only the connection cache is
' saved to ConHubs.pg2 and reloaded. In the Debug configuration, the constants below turn on the
' Conditional debug output methods.
#If CONFIG = "Debug" Then
#Const DebugSubCom = True
#Const DebugPacketHandler = True
#Const DebugNetCore = True
#Const DebugNetCoreSpeed = True
#End If

Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.IO
Imports System.Text.Encoding
Imports System.Runtime.InteropServices

Public Class NetCoreClass

    'HubCache stores IP addresses of Hubs.
    Public QuitEvent As ManualResetEvent
    ''' <summary>
    ''' Set at the end of the constructor, so other threads can wait until every field here is
    ''' assigned.
    ''' </summary>
    Public Initialized As New ManualResetEvent(False)
    Public HubCacheService As ClassHubCache
    Public QHTManager As ClassQHTManager
    Public NodeRouteCache As ClassNodeRouteCache
    Public PacketProcessor As New ClassPacketProcessor
    Public NetworkMaintenance As New ClassBasicNetworkMaintenance

    Public UPnPProcessor As DalbeBex.UPnP.Processor
    Public UPnPGood As Boolean = False

    Public NodeGUID As Guid = PocketGuid.NewGuid

    ''' <summary>
    ''' Backing fields for CanGetUDP and LocalIPEndPoint; both are read and written under SyncLock
    ''' Me.
    ''' </summary>
    Private PropertyLocalIPEndPoint As IPEndPoint
    Private PropertyCanGetUDP As Boolean

    ''' <summary>
    ''' The hub cache is loaded, the query table emptied and the local endpoint taken from the host
    ''' name and the NetCore.Port setting, as the UDP socket binds. UPnP starts only when UPNP.dll
    ''' answers the right version.
    ''' </summary>
    Public Sub New()
        QuitEvent = New ManualResetEvent(False)
        HubCacheService = New ClassHubCache
        QHTManager = New ClassQHTManager
        QHTManager.Reset()
        NodeRouteCache = New ClassNodeRouteCache
        ' Integer.Parse throws when the NetCore.Port setting is missing or not numeric, and
        ' construction then fails.
        Dim ThePort As Integer = Integer.Parse(SettingsService.ReadWrite("NetCore.Port", Nothing))
        ' The first address resolved for the host name is used until UPnP reports an external IP,
        ' which replaces the address but keeps this port.
        LocalIPEndPoint = New IPEndPoint(Dns.Resolve(Dns.GetHostName).AddressList(0), ThePort)
        ' Assigned through the property, so the UI is told at once that the node counts as
        ' firewalled.
        CanGetUDP = False
        UPnPGood = DalbeBex.UPnP.Processor.IsDLLGood()
        If UPnPGood Then
            UPnPProcessor = New DalbeBex.UPnP.Processor
            AddHandler UPnPProcessor.ExternalIPUPdated, AddressOf UPnPProcessor_ExternalIPUPdated
            AddHandler UPnPProcessor.MappingUpdated, AddressOf UPnPProcessor_MappingUpdated
            UPnPProcessor.SetPort(ThePort)
        End If
        Initialized.Set()
    End Sub

    ''' <summary>
    ''' The network core thread. Each pass waits for resetNetCore or WaitMS, drains the queue and
    ''' runs one pass of each network service. Quit stops the services, the transfers and UPnP,
    ''' saves the hub cache and sets QuitEvent.
    ''' </summary>
    Public Sub Start()
        ' With no signal on resetNetCore, the loop wakes every 20 ms plus the time the services
        ' take.
        Const WaitMS As Integer = 20
        Dim QuitNow As Boolean
        Do
            resetNetCore.WaitOne(WaitMS, False)
            Dim CurrentMessagePayload As Object = Nothing
            ' All waiting messages are handled before the services run. After a Quit the rest of
            ' the queue is still handled, but the services get no further pass.
            While MessageService.isMessageWaiting(Me)
                Dim CurrentMessage As ClassThreadMessageHandler.tMsgNetCore = MessageService.GetNetCoreMessage(Me, CurrentMessagePayload)
                Select Case CurrentMessage
                    Case ClassThreadMessageHandler.tMsgNetCore.AddHubToCache, ClassThreadMessageHandler.tMsgNetCore.UpdateHubCache, ClassThreadMessageHandler.tMsgNetCore.RemoveFromHubCache
                        HubCacheService.ProcessMessages(CurrentMessage, CurrentMessagePayload)
                    Case ClassThreadMessageHandler.tMsgNetCore.UDPSocketException
                        ' No UDP socket: this session runs as firewalled.
                        CanGetUDP = False
                    Case ClassThreadMessageHandler.tMsgNetCore.Quit
                        QuitNow = True
                End Select
            End While
            If QuitNow Then Exit Do

            ' One pass of each service per wake-up, always in this order.
            G2ConnectionService.Process()
            UDPTransceiver.Process()
            NetworkMaintenance.ProcessMaintenance()
            SearchService.Process()
            QHTManager.Poll()
        Loop

        ' The services quit first. Then the transfer service is told to quit, and this thread
        ' blocks until it signals StoppedRunning. UPnP is released and the hub cache saved before
        ' QuitEvent is set, so a thread waiting on QuitEvent sees the save finished.
        G2ConnectionService.Quit()
        SearchService.Quit()
        DiscoveryService.Quit()
        UDPTransceiver.Quit()
        If TransferService IsNot Nothing Then
            MessageService.AddTransferService(TransferService, ClassThreadMessageHandler.tMsgTransferService.Quit)
            TransferService.StoppedRunning.WaitOne()
        End If
        If UPnPGood Then UPnPProcessor.Dispose()
        HubCacheService.Dispose()
        QuitEvent.Set()
    End Sub

#Region "Network Properties"

    ''' <summary>
    ''' A string that IPAddress.Parse rejects is ignored and the current endpoint kept. Otherwise
    ''' only the address changes and the port stays.
    ''' </summary>
    Private Sub UPnPProcessor_ExternalIPUPdated(ByVal TheExternalIP As String)
        Dim tFor As IPAddress
        Try
            tFor = IPAddress.Parse(TheExternalIP)
        Catch ex As Exception
            Exit Sub
        End Try
        LocalIPEndPoint = New IPEndPoint(tFor, LocalIPEndPoint.Port)
    End Sub

    Private Sub UPnPProcessor_MappingUpdated()
        ' Assigning the current value reruns the setter, which posts the firewalled status again
        ' with the current UPnP device count.
        CanGetUDP = CanGetUDP 'update Status
    End Sub

    Public Property CanGetUDP() As Boolean
        Get
            SyncLock Me
                Return PropertyCanGetUDP
            End SyncLock
        End Get
        Set(ByVal Value As Boolean)
            ' True posts "No", or "No [UPnP]" when UPnP loaded and at least one device was found;
            ' False posts "Yes". The message is queued while the lock is held, so competing
            ' setters queue their messages in the order the values were set.
            SyncLock Me
                PropertyCanGetUDP = Value
                If Value Then
                    If UPnPGood Then
                        If UPnPProcessor.MyDevices.Count > 0 Then
                            MessageService.AddUIMessage(FormMain.FormInstance, ClassThreadMessageHandler.tMsgUI.Network_IsFirewalled, "No [UPnP]")
                        Else
                            MessageService.AddUIMessage(FormMain.FormInstance, ClassThreadMessageHandler.tMsgUI.Network_IsFirewalled, "No")
                        End If
                    Else
                        MessageService.AddUIMessage(FormMain.FormInstance, ClassThreadMessageHandler.tMsgUI.Network_IsFirewalled, "No")
                    End If
                Else
                    MessageService.AddUIMessage(FormMain.FormInstance, ClassThreadMessageHandler.tMsgUI.Network_IsFirewalled, "Yes")
                End If
                FormMain.resetUIThread()
            End SyncLock
        End Set
    End Property

    Public Property LocalIPEndPoint() As IPEndPoint
        Get
            SyncLock Me
                Return PropertyLocalIPEndPoint
            End SyncLock
        End Get
        Set(ByVal Value As IPEndPoint)
            SyncLock Me
                PropertyLocalIPEndPoint = Value
                ' Value.ToString is called after the field is replaced, so assigning Nothing
                ' throws with the field already changed.
                MessageService.AddUIMessage(FormMain.FormInstance, ClassThreadMessageHandler.tMsgUI.Network_IPAddress, Value.ToString)
                FormMain.resetUIThread()
            End SyncLock
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Rereads the port setting. When the port is unchanged, nothing else runs, including
    ''' G2ConnectionService.ResetSettings. Otherwise the endpoint keeps its address, and the UDP
    ''' socket, the UDP relay, the G2 connection settings and the UPnP processor are moved to the
    ''' new port, in that order.
    ''' </summary>
    Public Sub ResetSettings()
        Dim NewPort As Integer = Integer.Parse(SettingsService.ReadWrite("NetCore.Port", Nothing))

        If NewPort = LocalIPEndPoint.Port Then Exit Sub
        LocalIPEndPoint = New IPEndPoint(LocalIPEndPoint.Address, NewPort)
        UDPTransceiver.ChangePort(NewPort)
        NetworkMaintenance.ResetUDPRelay()

        G2ConnectionService.ResetSettings()

        If UPnPGood Then UPnPProcessor.SetPort(NewPort)
    End Sub

#Region "Debug Subs"

    ''' <summary>
    ''' Calls are dropped at compile time unless DebugNetCore is defined, as the Debug configuration
    ''' does at the top of the file.
    ''' </summary>
    <Conditional("DebugNetCore")> Private Sub DebugWrite(ByVal Section As String, ByVal Text As String)
        'Used by NetCore, Thread begins in kernal.
        DebugService.Write(Section, Text, False)
    End Sub

    <Conditional("DebugNetCoreSpeed")> Private Sub DebugWritePref(ByVal Text As String)
        ' Static locals keep their values between calls. The printed figure runs from the end of
        ' the previous call to the start of this one, so it times the code run between two calls;
        ' on the first call PerfStart is 0 and the figure is the raw counter.
        Static PerfEnd As Long
        Static PerfStart As Long
        QueryPerformanceCounter(PerfEnd)
        DebugService.Write("NetCore.SPEED", "(" & (PerfEnd - PerfStart) & ") " & vbTab & vbTab & Text, True)
        QueryPerformanceCounter(PerfStart)
    End Sub

#End Region
End Class

#Region "Search Queue"
'Used to semi-smartly deliver search query packets

Public Class ClassSearchQueue
    ''' <summary>
    ''' GUIDs of searches already sent to one hub, oldest first; each ClassHubCacheEntree has its
    ''' own queue.
    ''' </summary>
    Private SearchesDone As New Collections.Queue(2)

    ''' <summary>
    ''' A GUID already held is left where it is. Otherwise the queue is trimmed to Searches.Count -
    ''' 1 before the new GUID goes in. With 3 searches and 3 GUIDs held, the oldest is dropped and
    ''' the new one makes 3 again.
    ''' </summary>
    Public Sub Add(ByVal TheGUID As Guid)
        If IsSearched(TheGUID) Then Exit Sub '(or may not be)Search is running, don't touch it.
        Do While SearchesDone.Count > SearchService.Searches.Count - 1
            SearchesDone.Dequeue()
        Loop
        SearchesDone.Enqueue(TheGUID)
    End Sub

    Public Function IsSearched(ByVal TheGUID As Guid) As Boolean
        Return SearchesDone.Contains(TheGUID)
    End Function
End Class
#End Region

#Region "Hub Cache"

''' <summary>
''' One known hub; CompareTo orders entries by LastSeen, earliest first.
''' </summary>
Public Class ClassHubCacheEntree
    Implements IComparable

    Public HostEndPoint As IPEndPoint
    ''' <summary>
    ''' Records where the entry came from; entries reloaded from ConHubs.pg2 are marked Storage.
    ''' </summary>
    Public Origin As New ClassHubCacheOrigin
    Public LastSeen As DateTime
    ''' <summary>
    ''' The LastSeen value the entry is filed under in the hub tree. AddHub and AddOrUpdateHub keep
    ''' it in step, and RemvoeHub uses it to find the entry's node after LastSeen has moved on.
    ''' </summary>
    Public LastSeenOld As DateTime

    Public QueryKey As Integer
    Public GotQueryKey As Boolean
    Public LastSentQueryKeyMS As Integer '32bit, wraps at 24deys.

    Public GUID As Guid

    Public Vendor As String
    Public ThrottleAndTiming As New ClassThrottleAndTiming
    Public LibraryFiles As Integer
    Public LibraryKB As Integer
    Public Leaves As Integer
    Public MaxLeaves As Integer
    Public SearchesDone As New ClassSearchQueue

    Public WasLocalHub As Boolean

    Public Class ClassHubCacheOrigin
        Public MyOrigin As EnumHubCacheOrigin
        Public FromWhatDiscovery As String

        Enum EnumHubCacheOrigin
            Storage = 1
            Discovery = 2
            Handshake = 3
            Gnutella2 = 4
        End Enum

    End Class

    Public Class ClassThrottleAndTiming
        Public LastSentQueryKey As Int32
        Public LastSentQuery As DateTime
        Public DoNotRetryAfter As DateTime
    End Class

    ''' <summary>
    ''' Comparing with anything but another entry throws ArgumentException.
    ''' </summary>
    Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
        If TypeOf (obj) Is ClassHubCacheEntree Then
            Dim TheEntree As ClassHubCacheEntree = CType(obj, ClassHubCacheEntree)
            Return LastSeen.CompareTo(TheEntree.LastSeen)
        Else
            Throw New ArgumentException("Object is not a Hub Cache Entree")
        End If
    End Function
End Class

Public Class ClassHubCache
    ''' <summary>
    ''' Red-black tree keyed by LastSeen, compared by ClassDateComparer. Each node's Items holds
    ''' every entry filed under that exact time, and the first sorted node is the oldest.
    ''' </summary>
    Public MyHubCacheBTree As ClassRBTree
    ''' <summary>
    ''' Maps GetIPString of a hub's address to its entry, so there is one entry per address whatever
    ''' the port.
    ''' </summary>
    Public MyHubCacheHASH As Hashtable
    Private MaxEntreeAge As TimeSpan
    ''' <summary>
    ''' Counts hubs dropped by age in AddHub and hubs dropped by RemvoeHub, since the last
    ''' ClearHubCache.
    ''' </summary>
    Private HubExpireCount As Integer
    Private HubRemoveCount As Integer
    ''' <summary>
    ''' Up to 50 hubs in the order they were added, newest at the end; this list alone is written to
    ''' disk.
    ''' </summary>
    Private MyConnectionCache As ArrayList
    ''' <summary>
    ''' Set by the first Dispose, so later calls do not save again.
    ''' </summary>
    Private tFinalized As Boolean
    Private HubCacheVersion As Integer
    ''' <summary>
    ''' A saved connection cache older than this many days is discarded on load.
    ''' </summary>
    Private Const MaxConHubsDays As Integer = 2
    Private SyncHubCacheUpdates As String

    ''' <summary>
    ''' Hubs expire after an hour until the Hub Cache screen sets ExpireTimeoutMinutes (2 to 120);
    ''' the connection cache comes back from ConHubs.pg2.
    ''' </summary>
    Public Sub New()
        ' New String makes a distinct instance rather than the interned literal, so no other code
        ' locking on the same text shares this lock. The public members that read or change the
        ' caches lock it.
        SyncHubCacheUpdates = New String("HubCache".ToCharArray)
        HubCacheVersion = 1
        MaxEntreeAge = TimeSpan.FromMinutes(60)
        ClearHubCache()
        ClearConnectionCache()
        ' Any exception that escapes the load leaves both caches empty rather than failing
        ' construction.
        Try
            LoadFromDisk()
        Catch ex As Exception
            ClearHubCache()
            ClearConnectionCache()
        End Try
    End Sub

    ''' <summary>
    ''' Saves the connection cache once.
    ''' </summary>
    Public Sub Dispose()
        SyncLock SyncHubCacheUpdates
            If tFinalized Then Exit Sub
            tFinalized = True
            SaveToDisk()
        End SyncLock
    End Sub

#Region "Properties"
    Public ReadOnly Property GetHubCount() As Integer
        Get
            SyncLock SyncHubCacheUpdates
                Return MyHubCacheHASH.Count
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property GetHubExpireCount() As Integer
        Get
            SyncLock SyncHubCacheUpdates
                Return HubExpireCount
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property GetHubRemoveCount() As Integer
        Get
            SyncLock SyncHubCacheUpdates
                Return HubRemoveCount
            End SyncLock
        End Get
    End Property

    Public Property ExpireTimeoutMinutes() As Double
        Get
            SyncLock SyncHubCacheUpdates
                Return MaxEntreeAge.TotalMinutes
            End SyncLock
        End Get
        Set(ByVal value As Double)
            SyncLock SyncHubCacheUpdates
                ' The new age takes effect at the next AddHub, which is where expiry runs.
                MaxEntreeAge = TimeSpan.FromMinutes(value)
            End SyncLock
        End Set
    End Property


#End Region

    'Message co-ordinated from outside for
    'external thread support
    Public Sub ProcessMessages(ByVal CurrentMessage As ClassThreadMessageHandler.tMsgNetCore, ByVal CurrentMessagePayload As Object)
        Dim LocalTC As Integer
        Select Case CurrentMessage
            ' Add and update messages are handled the same way. The payload must be a
            ' ClassHubCacheEntree, or an IPEndPoint for removal, or the cast throws.
            Case ClassThreadMessageHandler.tMsgNetCore.AddHubToCache
                LocalTC = Environment.TickCount
                Dim AddEntree As ClassHubCacheEntree = CType(CurrentMessagePayload, ClassHubCacheEntree)
                AddOrUpdateHub(AddEntree)

            Case ClassThreadMessageHandler.tMsgNetCore.UpdateHubCache
                LocalTC = Environment.TickCount
                Dim AddEntree As ClassHubCacheEntree = CType(CurrentMessagePayload, ClassHubCacheEntree)
                AddOrUpdateHub(AddEntree)

            Case ClassThreadMessageHandler.tMsgNetCore.RemoveFromHubCache
                LocalTC = Environment.TickCount
                RemvoeHub(CType(CurrentMessagePayload, IPEndPoint).Address)

        End Select
    End Sub

    Public Sub ClearHubCache()
        SyncLock SyncHubCacheUpdates
            ' The comparer is set before any entry is added, so tree keys are compared as DateTime
            ' values.
            MyHubCacheBTree = New ClassRBTree
            MyHubCacheBTree.NodeComparer = New ClassDateComparer
            MyHubCacheHASH = New Hashtable(1000)
            HubExpireCount = 0
            HubRemoveCount = 0
        End SyncLock
    End Sub

    Public Sub ClearConnectionCache()
        SyncLock SyncHubCacheUpdates
            MyConnectionCache = New ArrayList(50)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Called only from AddOrUpdateHub, inside its lock. A LastSeen left at the DateTime default
    ''' equals Nothing and is rejected.
    ''' </summary>
    Private Sub AddHub(ByVal TheHub As ClassHubCacheEntree)
        '  Use a Red Black tree with self balancing to store the Hubs.
        If TheHub.LastSeen = Nothing Then Throw New ArgumentException("Hub does not have a reasonable LastSeen value")

        TheHub.LastSeenOld = TheHub.LastSeen

        ' Every newly added address also enters the connection cache, including hubs reloaded from
        ' disk.
        AddHubToConnectionCache(TheHub)

        MyHubCacheBTree.Add(TheHub.LastSeen, TheHub)

        MyHubCacheHASH.Item(GetIPString(TheHub.HostEndPoint.Address)) = TheHub

        ' Expiry walks from the oldest node and stops at the first node younger than MaxEntreeAge.
        ' With 60 minutes, a node 61 minutes old compares -1, so all its entries leave the hash
        ' and are counted; one 59 minutes old compares 1 and ends the walk. A hub added with a
        ' LastSeen that is already too old leaves the hash and tree at once but stays in the
        ' connection cache.
        While Not MyHubCacheBTree.IsEmpty()
            Dim TheFirstNode As ClassRBTree.ClassRBTreeNode
            TheFirstNode = MyHubCacheBTree.GetFirstSorted()
            If MaxEntreeAge.CompareTo(Now.Subtract(CDate(TheFirstNode.Key))) < 1 Then
                For TheInt As Integer = 0 To TheFirstNode.Items.Count - 1
                    MyHubCacheHASH.Remove(GetIPString(CType(TheFirstNode.Items(TheInt), ClassHubCacheEntree).HostEndPoint.Address))
                    HubExpireCount += 1
                Next
                MyHubCacheBTree.Remove(TheFirstNode.Key)
            Else
                Exit While
            End If
        End While
    End Sub

    ''' <summary>
    ''' An address not yet held goes through AddHub. For a known address, only the stored object
    ''' itself is accepted, and another object for the same address is ignored. To move a hub,
    ''' change LastSeen on the stored entry and pass it back. If it was filed at T1 and now reads
    ''' T2, it leaves the T1 node (the node goes once empty), is refiled under T2, and LastSeenOld
    ''' becomes T2. Updates run no expiry and leave the connection cache alone.
    ''' </summary>
    Public Sub AddOrUpdateHub(ByVal TheHub As ClassHubCacheEntree)
        SyncLock SyncHubCacheUpdates
            If Not IsHubInCache(TheHub) Then
                AddHub(TheHub)
            Else
                Dim MyHub As ClassHubCacheEntree = CType(MyHubCacheHASH.Item(GetIPString(TheHub.HostEndPoint.Address)), ClassHubCacheEntree)
                If MyHub Is TheHub = False Then Exit Sub

                Dim ChangeNeeded As Boolean

                If Not MyHub.LastSeenOld.Equals(TheHub.LastSeen) Then ChangeNeeded = True

                If ChangeNeeded = True Then
                    Dim MyNode As ClassRBTree.ClassRBTreeNode
                    MyNode = MyHubCacheBTree.FindNode(MyHub.LastSeenOld)
                    If Not MyNode Is Nothing Then
                        MyNode.Items.Remove(MyHub)

                        If MyNode.Items.Count = 0 Then
                            MyHubCacheBTree.Remove(MyHub.LastSeenOld)
                        End If
                    End If
                End If
                If TheHub.LastSeen.Equals(Nothing) = False And TheHub.LastSeen.Equals(MyHub.LastSeen) = False Then
                    'My Last Seen might be newer
                    MyHub.LastSeen = TheHub.LastSeen
                End If
                If ChangeNeeded = True Then
                    MyHubCacheBTree.Add(MyHub.LastSeen, MyHub)
                    MyHub.LastSeenOld = MyHub.LastSeen
                End If
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Removes the entry stored for this hub's address, whose LastSeen may have changed since it
    ''' was filed.
    ''' </summary>
    Public Sub RemvoeHub(ByVal TheHub As ClassHubCacheEntree)
        RemvoeHub(TheHub.HostEndPoint.Address)
    End Sub

    ''' <summary>
    ''' The entry is looked up from the hash, so the key under which it is filed (LastSeenOld) is
    ''' used to find the tree node. The hash entry goes first and the counter counts it even if no
    ''' tree node is found.
    ''' </summary>
    Public Sub RemvoeHub(ByVal IPAddress As IPAddress)
        SyncLock SyncHubCacheUpdates
            If MyHubCacheHASH.ContainsKey(GetIPString(IPAddress)) = False Then Exit Sub
            Dim TheHub As ClassHubCacheEntree = CType(MyHubCacheHASH.Item(GetIPString(IPAddress)), ClassHubCacheEntree)
            MyHubCacheHASH.Remove(GetIPString(IPAddress))
            HubRemoveCount += 1
            Dim MyNode As ClassRBTree.ClassRBTreeNode
            MyNode = MyHubCacheBTree.FindNode(TheHub.LastSeenOld)
            If MyNode Is Nothing Then Exit Sub
            If MyNode.Items.Count = 1 Then
                MyHubCacheBTree.Remove(TheHub.LastSeenOld)
                Exit Sub
            End If
            ' The loop exits right after the removal, so no index past the removed item is read.
            For TheInt As Integer = 0 To MyNode.Items.Count - 1
                Dim CycleObj As ClassHubCacheEntree = CType(MyNode.Items(TheInt), ClassHubCacheEntree)
                If CycleObj.HostEndPoint.Address.Equals(TheHub.HostEndPoint.Address) Then
                    MyNode.Items.Remove(CycleObj)
                    Exit Sub
                End If
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' Runs under the caller's lock. The 51st add drops the entry at index 0, the oldest.
    ''' </summary>
    Private Sub AddHubToConnectionCache(ByVal TheHub As ClassHubCacheEntree)
        MyConnectionCache.Add(TheHub)
        'Max entries
        If MyConnectionCache.Count > 50 Then 'cache has 50 entries
            MyConnectionCache.RemoveAt(0)
        End If
    End Sub

    ''' <summary>
    ''' Takes the newest entry off the end, so repeated calls hand out hubs newest first; an empty
    ''' cache throws.
    ''' </summary>
    Public Function GetConnectionCacheHub() As ClassHubCacheEntree
        SyncLock SyncHubCacheUpdates
            If MyConnectionCache.Count = 0 Then Throw New Exception("Hub connection cache is empty")
            GetConnectionCacheHub = CType(MyConnectionCache.Item(MyConnectionCache.Count - 1), ClassHubCacheEntree)
            MyConnectionCache.RemoveAt(MyConnectionCache.Count - 1)
        End SyncLock
    End Function

    Public Function GetConnectionCacheHubCount() As Integer
        SyncLock SyncHubCacheUpdates
            GetConnectionCacheHubCount = MyConnectionCache.Count
        End SyncLock
    End Function

    ''' <summary>
    ''' The last sorted node holds the newest LastSeen. Within it, the last entry in Items is
    ''' returned and stays in the cache.
    ''' </summary>
    Public Function GetHub() As ClassHubCacheEntree
        '  Returns the most recently seen Hub.

        SyncLock SyncHubCacheUpdates
            If MyHubCacheBTree.IsEmpty Then Throw New Exception("Hub cache is empty")
            Dim ReturnNode As ClassRBTree.ClassRBTreeNode
            ReturnNode = MyHubCacheBTree.GetLastSorted
            If Not ReturnNode Is Nothing Then
                GetHub = CType(ReturnNode.Items.Item(ReturnNode.Items.Count - 1), ClassHubCacheEntree)
            Else 'Cache is empty (will not actually occur anymore)
                GetHub = Nothing
            End If
        End SyncLock
    End Function

    ''' <summary>
    ''' Steps back HowMany - 1 nodes from the newest, then walks forward taking the first entry of
    ''' each node, so the array runs oldest to newest. With 5 nodes and HowMany 3, it returns nodes
    ''' 3, 4 and 5. With 2 nodes and HowMany 3, it stops at node 1, collects 2 entries and shrinks
    ''' the array to 2. Entries sharing a LastSeen yield only one. A SinceWhen left at its default
    ''' means no start time; a given time must match a node key exactly, or the default path is
    ''' used.
    ''' </summary>
    Public Overloads Function GetHubs(ByVal HowMany As Integer, Optional ByVal SinceWhen As DateTime = #1/1/2003#) As ClassHubCacheEntree()
        '  Returns HowMany number of Hubs from the cache.

        SyncLock SyncHubCacheUpdates
            If MyHubCacheBTree.IsEmpty Then Throw New Exception("Hub cache is empty")

            Dim MyNode As ClassRBTree.ClassRBTreeNode
            MyNode = MyHubCacheBTree.GetLastSorted
            If SinceWhen = #1/1/2003# Then
                For TheInt As Integer = 1 To HowMany - 1
                    Dim MyPrevNode As ClassRBTree.ClassRBTreeNode = MyHubCacheBTree.GetPreviousSorted(MyNode)
                    If MyPrevNode Is Nothing Then Exit For
                    MyNode = MyPrevNode
                Next
            Else
                'May need to support this, for migration situations where the back Hubs aren't supposed to be remember/re-tried
                MyNode = MyHubCacheBTree.FindNode(SinceWhen)
                If MyNode Is Nothing Then Return GetHubs(HowMany, #1/1/2003#)
            End If
            Dim ReturnArray(HowMany - 1) As ClassHubCacheEntree
            For TheInt As Integer = 0 To HowMany - 1
                ReturnArray(TheInt) = CType(MyNode.Items.Item(0), ClassHubCacheEntree)
                MyNode = MyHubCacheBTree.GetNextSorted(MyNode)
                If MyNode Is Nothing Then
                    'Must readjust Array to match the number of Hubs returned.
                    ReDim Preserve ReturnArray(TheInt)
                    Exit For
                End If
            Next
            GetHubs = ReturnArray
        End SyncLock
    End Function

    ''' <summary>
    ''' Matches on address only, so a hub at the same address on another port counts as present.
    ''' </summary>
    Public Function IsHubInCache(ByVal TheHub As ClassHubCacheEntree) As Boolean
        SyncLock SyncHubCacheUpdates
            'uses hashtable
            IsHubInCache = MyHubCacheHASH.ContainsKey(GetIPString(TheHub.HostEndPoint.Address))
        End SyncLock
    End Function

    Public Function IsIPInCache(ByVal TheIPEndPoint As IPAddress) As Boolean
        SyncLock SyncHubCacheUpdates
            'uses hashtable
            IsIPInCache = MyHubCacheHASH.ContainsKey(GetIPString(TheIPEndPoint))
        End SyncLock
    End Function

    Public Function IsHubCacheEmpty() As Boolean
        SyncLock SyncHubCacheUpdates
            IsHubCacheEmpty = MyHubCacheBTree.IsEmpty
        End SyncLock
    End Function

    Public Function GetHubList() As Object()
        SyncLock SyncHubCacheUpdates
            GetHubList = MyHubCacheBTree.ToArray
        End SyncLock
    End Function

    ''' <summary>
    ''' Returns a copy of the keys, so callers can iterate without holding the lock. An entry may be
    ''' gone by the time GetHubAtHashKey runs, and the Hashtable then returns Nothing.
    ''' </summary>
    Public Function GetHashKeys() As ArrayList
        SyncLock SyncHubCacheUpdates
            Dim TheTables As Collections.ICollection = MyHubCacheHASH.Keys
            GetHashKeys = New ArrayList(TheTables)
        End SyncLock
    End Function

    Public Function GetHubAtHashKey(ByVal TheKey As String) As ClassHubCacheEntree
        SyncLock SyncHubCacheUpdates
            GetHubAtHashKey = CType(MyHubCacheHASH.Item(TheKey), ClassHubCacheEntree)
        End SyncLock
    End Function

    Public Function GetHubAtIPAddress(ByVal TheIP As IPAddress) As ClassHubCacheEntree
        SyncLock SyncHubCacheUpdates
            If MyHubCacheHASH.ContainsKey(GetIPString(TheIP)) = False Then Return Nothing
            Return CType(MyHubCacheHASH.Item(GetIPString(TheIP)), ClassHubCacheEntree)
        End SyncLock
    End Function

    ''' <summary>
    ''' Writes an Int32 version and the save time as text. Then, for each connection-cache hub, it
    ''' writes an "address:port" string and its LastSeen as text, all as length-prefixed
    ''' BinaryWriter strings. FileMode.Create replaces any earlier file. Times use the current
    ''' culture and are parsed back with it on load.
    ''' </summary>
    Private Sub SaveToDisk()
        Dim TheWriter As New IO.BinaryWriter(IO.File.Open(AppPath & "\ConHubs.pg2", IO.FileMode.Create))
        TheWriter.Write(HubCacheVersion)

        TheWriter.Write(Now.ToString)
        For Each TheHub As ClassHubCacheEntree In MyConnectionCache
            TheWriter.Write(TheHub.HostEndPoint.Address.ToString & ":" & TheHub.HostEndPoint.Port)
            TheWriter.Write(TheHub.LastSeen.ToString)
        Next
        TheWriter.Close()
        TheWriter = Nothing
    End Sub

    ''' <summary>
    ''' A missing file is created empty and handled like an empty one. A wrong version, an
    ''' unparseable save time or a file more than two days old clears the connection cache and
    ''' stops. For example, a file saved 3 days ago has TotalDays 3, above MaxConHubsDays.
    ''' </summary>
    Private Sub LoadFromDisk()
        Dim ConnectHubsFile As IO.FileStream = IO.File.Open(AppPath & "\ConHubs.pg2", IO.FileMode.OpenOrCreate)
        Dim TheReader As New IO.BinaryReader(ConnectHubsFile)

        If Not ConnectHubsFile.Length = 0 Then
            Try
                If TheReader.ReadInt32 = HubCacheVersion Then
                    Dim FileSaveDate As TimeSpan = Now.Subtract(DateTime.Parse(TheReader.ReadString))
                    If FileSaveDate.TotalDays <= MaxConHubsDays Then GoTo Process
                End If
            Catch ex As Exception
            End Try
            TheReader.Close()
            ConnectHubsFile.Close()
            TheReader = Nothing
            ConnectHubsFile = Nothing
            MyConnectionCache.Clear()
            Exit Sub

Process:
            Dim TempHub As ClassHubCacheEntree
            ' Each record is split at ':' into address and port, and records for addresses already
            ' held are skipped. A bad record ends the load and empties the connection cache,
            ' though hubs added from earlier records stay in the hash and tree.
            Do While TheReader.BaseStream.Position <> TheReader.BaseStream.Length
                TempHub = New ClassHubCacheEntree

                Try
                    Dim HostEXver As String = TheReader.ReadString
                    TempHub.HostEndPoint = New IPEndPoint(IPAddress.Parse(Trim(Split(HostEXver, ":")(0))), Integer.Parse(Trim(Split(HostEXver, ":")(1))))
                    TempHub.Origin.MyOrigin = ClassHubCacheEntree.ClassHubCacheOrigin.EnumHubCacheOrigin.Storage
                    TempHub.LastSeen = CDate(TheReader.ReadString)
                Catch ex As Exception
                    TheReader.Close()
                    ConnectHubsFile.Close()
                    TheReader = Nothing
                    ConnectHubsFile = Nothing
                    MyConnectionCache.Clear()
                    Exit Sub
                End Try

                If IsIPInCache(TempHub.HostEndPoint.Address) = False Then AddOrUpdateHub(TempHub)
            Loop

            TheReader.Close()
            ConnectHubsFile.Close()
            TheReader = Nothing
            ConnectHubsFile = Nothing
        Else
            TheReader.Close()
            ConnectHubsFile.Close()
            TheReader = Nothing
            ConnectHubsFile = Nothing
            MyConnectionCache.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Keys are the decimal text of IPAddress.Address, the numeric IPv4 value. That property throws
    ''' for IPv6 addresses, so keys can only be made for IPv4.
    ''' </summary>
    Private Function GetIPString(ByVal TheIP As IPAddress) As String
        Return TheIP.Address.ToString
    End Function

    Public Class ClassDateComparer
        Implements IComparer

        ''' <summary>
        ''' Both keys are cast to DateTime, so a key of any other type throws InvalidCastException.
        ''' </summary>
        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
            Dim OneD As DateTime = CType(x, DateTime)
            Dim TwoD As DateTime = CType(y, DateTime)
            Return OneD.CompareTo(TwoD)
        End Function
    End Class
End Class

#End Region
