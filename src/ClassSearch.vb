' Runs one network search from start to stop: it first sends a Q2 query over TCP to every
' connected hub, then walks the hub cache to query more hubs over UDP, and turns QA, QKA and QH2
' replies into hub-cache updates and search results. Process drives each round in a fixed order:
' UpdateHubLists puts each unsearched hub on either the query-key queue or the search queue,
' ProcessQueryKeys sends QKRs, and ProcessSearches sends Q2s to hubs that already hold a key.
' GotQKA moves a hub from the awaiting-key list to the search queue, and this link is what
' connects the two queues. When the local node cannot receive UDP, QKRs travel wrapped through the
' best-rated connected hub, and Q2 replies are routed back through that hub. The hub cache, the
' connection sessions and the per-search GUID marks on both are shared with the rest of the
' program.
Imports DalbeBex.Util.Timing

Public Class ClassSearch
	Implements IDisposable

	''' <summary>
	''' Raised from Process once the time limit or the result limit is passed, after the state has
	''' already been set to Stopped.
	''' </summary>
	Public Event SearchStopped(ByVal TheSearch As ClassSearch)

	''' <summary>
	''' Passed to the hub cache traversal on each call of GetNextHub.
	''' </summary>
	Private Const ReliableHubs As Boolean = True
	''' <summary>
	''' Upper bound in milliseconds on how long one UpdateHubLists call keeps walking the cache.
	''' </summary>
	Private Const MaxHubHuntTime As Short = 1000
	''' <summary>
	''' Limit on queued plus awaiting query-key requests; the firewalled value applies when
	''' NetworkCore.CanGetUDP is false.
	''' </summary>
	Private Const MaxQKRequestsBase As Integer = 120
	Private Const MaxQKRequestsFirewalled As Integer = 180
	''' <summary>
	''' Limit on hubs waiting in the search queue; the firewalled value applies when UDP cannot be
	''' received.
	''' </summary>
	Private Const MaxQRequestsBase As Integer = 120
	Private Const MaxQRequestsFirewalled As Integer = 180
	'time inbetween a QKR packet is sent and when it is considered lost if not returned
	Private Const QKRPacketTimeoutBaseMS As Integer = 1000 * 60
	''' <summary>
	''' ProcessQueryKeys also uses this larger value in every mode as the minimum gap before sending
	''' the same hub another QKR.
	''' </summary>
	Private Const QKRPacketTimeoutFirewalledMS As Integer = 1000 * 90
	''' <summary>
	''' Appended to the search text in Q2s sent over UDP; a returned name containing the altered
	''' text marks the hit as fake.
	''' </summary>
	Private Const FakeAppend As String = " -\"

	Enum SearchStates
		Stopped
		Searching
		Hunting
		Connecting
	End Enum

	''' <summary>
	''' Start of the time budget checked in Process; ContinueSearch resets it.
	''' </summary>
	Private WhenSearchStartedMS As Integer
	Private MySearchResultCountProp As Integer
	Private MaxSearchTimeMS As Integer
	Private MaxSearchResults As Integer
	''' <summary>
	''' Total leaf count reported by D children of QA packets; each get and set locks on this
	''' instance.
	''' </summary>
	Public Property MySearchedLeafs() As Integer
		Get
			SyncLock (Me)
				Return MySearchedLeafsProp
			End SyncLock
		End Get
		Set(ByVal Value As Integer)
			SyncLock (Me)
				MySearchedLeafsProp = Value
			End SyncLock
		End Set
	End Property
	Private MySearchedLeafsProp As Integer
	''' <summary>
	''' Counts the D children received in QA packets, one per searched hub reported.
	''' </summary>
	Public Property MySearchedHubs() As Integer
		Get
			SyncLock Me
				Return MySearchedHubsProp
			End SyncLock
		End Get
		Set(ByVal Value As Integer)
			SyncLock Me
				MySearchedHubsProp = Value
			End SyncLock
		End Set
	End Property
	Private MySearchedHubsProp As Integer
	''' <summary>
	''' Counts non-fake results that were passed to the dispatcher; Process compares it against
	''' MaxSearchResults.
	''' </summary>
	Private Property MySearchResultCount() As Integer
		Get
			SyncLock (Me)
				Return MySearchResultCountProp
			End SyncLock
		End Get
		Set(ByVal Value As Integer)
			SyncLock (Me)
				MySearchResultCountProp = Value
			End SyncLock
		End Set
	End Property
	Public Property MySearchState() As SearchStates
		Get
			Return MySearchStateProp
		End Get
		Set(ByVal Value As SearchStates)
			MySearchStateProp = Value
		End Set
	End Property
	Private MySearchStateProp As SearchStates

	''' <summary>
	''' One SS entry from a QH2 hit group; the hits of that packet are joined to it by the group ID
	''' they carry in a G child.
	''' </summary>
	Public Structure StructHitGroup
		Public ID As Byte
		<CLSCompliant(False)> _
		Public QueueLength As UShort
		Public MaxTransfers As Byte
		<CLSCompliant(False)> _
		Public Speed As UInteger
	End Structure
	''' <summary>
	''' Hubs that have a query key and are waiting for ProcessSearches to send them a Q2.
	''' </summary>
	Private MySearchRequests As New Queue
	''' <summary>
	''' Hubs that need a QKR and are waiting for ProcessQueryKeys to send it.
	''' </summary>
	Private MyQueryKeyRequests As New Queue
	''' <summary>
	''' Hubs that were sent a QKR and are awaiting a QKA; GotQKA removes answered hubs, and the
	''' timeout sweep removes silent ones.
	''' </summary>
	Private MyQueryKeyRequested As New ArrayList(MaxQKRequests)
	Private MyThrottle As New Search.Throttle
	Private HubCacheTraversal As New ClassHubCacheTraversal
	Private MySearchResults As SearchResults.ClassSearchResultsDispatcher

	Public MySearchGUID As Guid
	Public MyGenericSearchText As String
	''' <summary>
	''' Search text plus FakeAppend, built once so that each Q2 and each result check reuses the
	''' same string.
	''' </summary>
	Public MyGenericFakeSearchText As String 'prvided so we don't make many strings
	Public MySchema As Library.Schema.Schema
	Public MySchemaXML As String
	Public MyURNs() As URN
	Public MyInterests() As String
	''' <summary>
	''' Each of these three limits is read at the time of use, so a change in UDP reachability
	''' alters them in the middle of a search.
	''' </summary>
	Private ReadOnly Property MaxQKRequests() As Integer
		Get
			If NetworkCore.CanGetUDP Then
				Return MaxQKRequestsBase
			Else
				Return MaxQKRequestsFirewalled
			End If
		End Get
	End Property

	Private ReadOnly Property MaxQRequests() As Integer
		Get
			If NetworkCore.CanGetUDP Then
				Return MaxQRequestsBase
			Else
				Return MaxQRequestsFirewalled
			End If
		End Get
	End Property
	Private ReadOnly Property QKRPacketTimeoutMS() As Integer
		Get
			If NetworkCore.CanGetUDP Then
				Return QKRPacketTimeoutBaseMS
			Else
				Return QKRPacketTimeoutFirewalledMS
			End If
		End Get
	End Property

	Public MyStatus As New Search.Status(Me)

	''' <summary>
	''' A firewalled search starts in Hunting when no connection has reliable search performance,
	''' and in Searching otherwise; the limits come from settings, and the clock starts here.
	''' </summary>
	Public Sub New(ByVal TheGUID As Guid, ByVal TheGenericSearchText As String _
		, ByVal TheSchema As Library.Schema.Schema, ByVal TheURNs() As URN, ByVal TheInterest() As String _
		, ByVal TheSearchResultsDispatcher As SearchResults.ClassSearchResultsDispatcher)
		' Set before the state choice below, which depends on it.
		MyStatus.IsFWSearch = Not NetworkCore.CanGetUDP
		MySearchGUID = TheGUID
		MyGenericSearchText = TheGenericSearchText
		' For example, the search "abc" becomes "abc -\" in the DN child of every UDP Q2.
		MyGenericFakeSearchText = MyGenericSearchText & FakeAppend
		If TheSchema IsNot Nothing Then
			MySchema = TheSchema
			MySchemaXML = TheSchema.ToXML
		End If
		MySearchResults = TheSearchResultsDispatcher
		MyURNs = TheURNs
		MyInterests = TheInterest
		If MyStatus.IsFWSearch And Not G2Connection.SearchPerformance.IsAnyReliable Then
			MySearchState = SearchStates.Hunting
		Else
			MySearchState = SearchStates.Searching
		End If
		MaxSearchTimeMS = CInt(SettingsService.ReadWrite("Search.MaxTime", Nothing))
		MaxSearchResults = CInt(SettingsService.ReadWrite("Search.MaxResults", Nothing))
		WhenSearchStartedMS = Timing.NowMS
		MyThrottle = New Search.Throttle
	End Sub
	''' <summary>
	''' Fills the two request queues from the hub cache and stops when either limit is reached, when
	''' the cache runs out or comes back round, or after MaxHubHuntTime milliseconds.
	''' </summary>
	Private Sub UpdateHubLists()
		'queue query key requests and search requests for hubs not searched yet
		Dim NowTime As Integer = Timing.NowMS
		' With the limits already full there is nothing to add, and skipping the loop also keeps
		' its equality tests reachable, because each pass adds at most one hub.
		If MyQueryKeyRequested.Count + MyQueryKeyRequests.Count >= MaxQKRequests Then
			Exit Sub
		End If
		If MySearchRequests.Count >= MaxQRequests Then
			Exit Sub
		End If
		Dim TheHub As ClassHubCacheEntree, FirstHub As ClassHubCacheEntree = Nothing
		Do
			'get the next hub
			TheHub = HubCacheTraversal.GetNextHub(ReliableHubs)
			If TheHub Is Nothing Then
				Exit Sub 'no more hubs
			End If
			' The traversal starts over after the last hub, so meeting this call's first hub again
			' means the whole cache has been looked at.
			If TheHub Is FirstHub Then Exit Sub
			If FirstHub Is Nothing Then FirstHub = TheHub
			'we have a hub
			If Not IsHubSearched(TheHub) Then
				'not searched yet, check DNRA and DNRU timestamps
				If TheHub.ThrottleAndTiming.DoNotRetryAfter <> Nothing Then
					'check DNRA
					Dim TempDNRT As TimeSpan = Now.Subtract(TheHub.ThrottleAndTiming.DoNotRetryAfter)
					' A negative span means DoNotRetryAfter (set from an RA child in GotQA) lies
					' in the future, so the hub is skipped for now; Continue Do still evaluates
					' the loop condition.
					If TempDNRT.Ticks < 0 Then
						Continue Do
					End If
				End If
				'add hub to hubs searched list and queue key requests if needed
				AddToHubSearchedList(TheHub)
				' A query key of zero counts as having no key, so such a hub goes through the QKR
				' path again.
				If TheHub.GotQueryKey = False Or TheHub.QueryKey = Nothing Then
					'need qk, queue up qkr
					TheHub.GotQueryKey = False
					MyQueryKeyRequests.Enqueue(TheHub)
				Else
					'have qk, queue up q
					MySearchRequests.Enqueue(TheHub)
				End If
			End If
		Loop Until (Timing.TotalMS(NowTime) > MaxHubHuntTime) _
		Or ((MyQueryKeyRequested.Count + MyQueryKeyRequests.Count = MaxQKRequests) _
		Or MySearchRequests.Count = MaxQRequests)
	End Sub
	''' <summary>
	''' Records this search's GUID on the hub; a second call for the same hub adds nothing.
	''' </summary>
	Private Sub AddToHubSearchedList(ByVal TheHub As ClassHubCacheEntree)
		If TheHub.SearchesDone.IsSearched(MySearchGUID) Then Exit Sub
		TheHub.SearchesDone.Add(MySearchGUID)
	End Sub
	Private Function IsHubSearched(ByVal TheHub As ClassHubCacheEntree) As Boolean
		'return true for if a hub is already in a search's hub cache, false if not
		Return TheHub.SearchesDone.IsSearched(MySearchGUID)
	End Function

	''' <summary>
	''' Sends up to the throttle's allowance of QKRs and then, at most about once per second, drops
	''' awaited hubs whose QKA never came.
	''' </summary>
	Private Sub ProcessQueryKeys()
		'sends out QKRs to hubs that need them
		'check to make sure not many qkr packets are being sent out
		If MySearchRequests.Count = 0 Then
			Dim TheSendAmount As Integer = MyThrottle.SendAmount()
			Dim TheSendCount As Integer
			Dim TheHub As ClassHubCacheEntree
			Dim TheSent As Boolean
			For TheSendCount = 1 To TheSendAmount
				If MyQueryKeyRequests.Count = 0 Then Exit For 'nobody to send to
				TheHub = CType(MyQueryKeyRequests.Dequeue, ClassHubCacheEntree) 'the host to send to
				' A hub sent a QKR within the last 90 seconds gets no new packet but is still
				' moved to the awaiting list, so its key is expected from the earlier request.
				If Timing.TotalMS(TheHub.LastSentQueryKeyMS) > QKRPacketTimeoutFirewalledMS Then
					'this hub hasn't had a QKR sent to it in the highest possible timeout, send one now
					TheSent = SendQKR(TheHub.HostEndPoint)

					TheHub.LastSentQueryKeyMS = Timing.NowMS
				Else
					TheSent = True
				End If
				' SendQKR fails only when firewalled with no connected hub; the loop stops, and no
				' further hubs are dequeued this round.
				If Not TheSent Then Exit For
				' This timestamp is what the timeout sweep below measures against.
				TheHub.ThrottleAndTiming.LastSentQueryKey = Timing.NowMS
				MyQueryKeyRequested.Add(TheHub)
			Next
		End If

		'every once it a while, check to see if there are QKRd hubs that have timed out
		If Timing.TotalMS(LastQKRTimeoutCheckMS) > 1000 Then
			Dim TheCount As Integer
			Dim TheHub As ClassHubCacheEntree
			' The loop runs backwards so that RemoveAt does not shift entries that have not yet
			' been visited.
			For TheCount = MyQueryKeyRequested.Count - 1 To 0 Step -1
				TheHub = CType(MyQueryKeyRequested.Item(TheCount), ClassHubCacheEntree)
				' For example, when not firewalled, a hub whose QKR went out 61 seconds ago is
				' past the 60-second limit and is removed from the hub cache and from this list.
				If Timing.TotalMS(TheHub.ThrottleAndTiming.LastSentQueryKey) > QKRPacketTimeoutMS Then
					NetworkCore.HubCacheService.RemvoeHub(TheHub)
					MyQueryKeyRequested.RemoveAt(TheCount)
				End If
			Next
			LastQKRTimeoutCheckMS = Timing.NowMS
		End If
	End Sub
	''' <summary>
	''' Returns True when a packet was handed off for sending. When not firewalled it goes straight
	''' to the hub over UDP; otherwise it is wrapped with a QNA naming the hub and sent over TCP
	''' through a chosen connected hub.
	''' </summary>
	Private Function SendQKR(ByVal TheRemoteEndPoint As Net.IPEndPoint) As Boolean
		'sends a QKR packet to TheIPEndPoint
		Const MySuccess As Boolean = True
		Dim TheQKR As New ClassPacket("QKR")

		If NetworkCore.CanGetUDP Then
			'we are not firewalled, send out a normal qkr packet
			TheQKR.SetUpHeader()
			MySearchState = SearchStates.Searching
			MyStatus.IsFWSearch = False

			'this payload is just so we can bind to the ClassUTPayload here before the MessageService can bind
			Dim TheUTPayload As New ClassUTPayload
			TheUTPayload.Packet = TheQKR
			' QKRs are sent unreliable, whereas Q2s in SendQ2 are sent reliable.
			TheUTPayload.Reliable = False
			TheUTPayload.IPEndPoint = TheRemoteEndPoint
			MessageService.AddUDPTransceiverMessage(UDPTransceiver, ClassThreadMessageHandler.tMsgUDPTransceiver.SendPacket, TheUTPayload)
		Else
			MyStatus.IsFWSearch = True
			'we are firewalled, send out an indirect query request
			Dim TheQNA As ClassPacket = New ClassPacket("QNA")
			TheQKR.ChildPackets.Add(TheQNA)
			TheQNA.Parent = TheQKR
			Dim TheConnections As ArrayList = G2ConnectionService.GetConnectedSessions
			If TheConnections.Count > 0 Then
				Dim TheEndPoint As ClassConnectionSession
				Dim TheMostReliable As ClassConnectionSession = Nothing
				' With reliable hubs, only sessions whose reliability has been calculated compete,
				' and the highest QuerySuccessRate wins.
				If G2Connection.SearchPerformance.IsAnyReliable Then
					'we have reliable hubs, get the search performance of them all
					Dim TheHighestRate As Single
					For TheCount As Integer = 0 To TheConnections.Count - 1
						TheEndPoint = CType(TheConnections(TheCount), ClassConnectionSession)
						Dim TheRate As Single
						If TheEndPoint.MySearchPerformance.IsReliableCalculated Then
							TheRate = TheEndPoint.MySearchPerformance.QuerySuccessRate
							' The comparison is strict and the rate starts at zero, so a session
							' rated zero is never picked here; when no session rates above zero,
							' the random pick below is used.
							If TheRate > TheHighestRate Then
								TheHighestRate = TheRate
								TheMostReliable = TheEndPoint
							End If
						End If
					Next
					MyStatus.BestReliabilityRate = TheHighestRate
					MySearchState = SearchStates.Searching
				Else
					'no reliable hubs, get the search rate of them all
					'look for the highest search rate
					Dim TheHighestRate As Single
					For TheCount As Integer = 0 To TheConnections.Count - 1
						TheEndPoint = CType(TheConnections.Item(TheCount), ClassConnectionSession)
						Dim TheRate As Single = TheEndPoint.MySearchPerformance.QuerySuccessRate
						If TheRate > TheHighestRate Then
							TheHighestRate = TheRate
							TheMostReliable = TheEndPoint
						End If
					Next
					MyStatus.BestReliabilityRate = TheHighestRate
					MySearchState = SearchStates.Hunting
				End If
				' For example, when three sessions all have a success rate of 0, one of them is
				' chosen at random; Random.Next's upper bound is exclusive, so the index stays
				' within range.
				If TheMostReliable Is Nothing Then
					'if there is no best rated hub, then pick at random
					Dim MyRandomizer As New Random
					TheMostReliable = CType(TheConnections.Item(MyRandomizer.Next(0, TheConnections.Count)), ClassConnectionSession)
				End If
				'we have the hub to send to, send it out
				TheQNA.AddPayloadIPEndPoint(TheRemoteEndPoint)
				TheQKR.SetUpHeader()
				TheMostReliable.SendPacket(TheQKR)
				' Counts a sent query against the relaying hub; GotQKA, GotQA and GotQH2 add the
				' matching successes that feed QuerySuccessRate.
				TheMostReliable.MySearchPerformance.AddQueriesSent()
			Else
				MySearchState = SearchStates.Connecting
				Return Not MySuccess
			End If
		End If

		Return MySuccess
	End Function
	Private LastQKRTimeoutCheckMS As Integer
	''' <summary>
	''' Handles a query key answer. The key's owner is the hub named in a QNA child if there is one,
	''' otherwise the sender; when firewalled, the packet must carry a QNA, or it is ignored.
	''' </summary>
	Public Sub GotQKA(ByVal TheQKA As ClassPacket, ByVal TheIPAddress As Net.IPEndPoint)
		'got an query key, possibly a key queue acknowledgement
		Dim TheQueuedEndPoint As Net.IPEndPoint = Nothing
		Dim TheQueryKey As Integer
		Dim TheRemoteHub As ClassConnectionSession
		Dim TheSearchEndPoint As Net.IPEndPoint = Nothing

		'credit the sender's connection with a successful query
		TheRemoteHub = G2ConnectionService.GetSession(TheIPAddress.Address)
		If TheRemoteHub IsNot Nothing Then
			'we have a valid connection object to the sender
			TheRemoteHub.MySearchPerformance.AddQueriesSucceeded()
		End If

		' Leaves the endpoint as Nothing and the key at zero when the matching children are
		' absent.
		DecodeQKA(TheQKA, TheQueuedEndPoint, TheQueryKey)

		If TheQueuedEndPoint Is Nothing Then
			If NetworkCore.CanGetUDP Then
				TheSearchEndPoint = TheIPAddress
			Else
				'no queued hub in qka and firewalled, this was not a queued qka
				Exit Sub
			End If
		Else
			TheSearchEndPoint = TheQueuedEndPoint
		End If

		Dim TheHub As ClassHubCacheEntree = Nothing
		Dim WasHubQKRd As Boolean

		' Matches by address only, so the port in the QKA does not need to agree with the cached
		' one.
		For TheCount As Integer = 0 To MyQueryKeyRequested.Count - 1
			TheHub = CType(MyQueryKeyRequested.Item(TheCount), ClassHubCacheEntree)
			If TheHub.HostEndPoint.Address.Equals(TheSearchEndPoint.Address) Then
				WasHubQKRd = True
				Exit For
			End If
		Next

		If Not WasHubQKRd Then
			'check the hub cache service
			TheHub = NetworkCore.HubCacheService.GetHubAtIPAddress(TheSearchEndPoint.Address)
			If TheHub Is Nothing Then
				' An endpoint built from a 4-byte QNA has port 0, and an unknown hub cannot be
				' added without a port.
				If TheSearchEndPoint.Port = Nothing Then
					'qka in invalid, we know nothing about the reported port, but it can't be 0
					Exit Sub
				End If
				'not in hub cache service, add it
				Dim NewHub As New ClassHubCacheEntree
				NewHub.HostEndPoint = TheSearchEndPoint
				NewHub.Origin.MyOrigin = ClassHubCacheEntree.ClassHubCacheOrigin.EnumHubCacheOrigin.Gnutella2
				NewHub.LastSeen = Now
				NetworkCore.HubCacheService.AddOrUpdateHub(NewHub)
				TheHub = NewHub
			End If
		Else
			'found in qked
			MyQueryKeyRequested.Remove(TheHub)
		End If

		'add the query key
		TheHub.GotQueryKey = True
		' A key of zero leaves the hub's current key unchanged, although the hub is still marked
		' as having one.
		If TheQueryKey <> Nothing Then TheHub.QueryKey = TheQueryKey
		TheHub.LastSeen = Now
		'update the hub cache
		NetworkCore.HubCacheService.AddOrUpdateHub(TheHub)
		' Notifies the network core thread of the cache change, and the Set on the reset event
		' wakes it.
		MessageService.AddNetCoreMessage(NetworkCore, ClassThreadMessageHandler.tMsgNetCore.UpdateHubCache, TheHub)
		resetNetCore.Set()
		' The hub is queued for a Q2 even when it was never on the awaiting list, for example when
		' an unknown hub answers.
		MySearchRequests.Enqueue(TheHub)
	End Sub

	''' <summary>
	''' Reads QK and QNA children from a QKA; a QNA of 4 bytes gives an address with port 0, 6 bytes
	''' give address and port, and any other length stops the scan so that later children go unread.
	''' </summary>
	Private Sub DecodeQKA(ByVal TheQKA As ClassPacket, ByRef TheEndPoint As Net.IPEndPoint _
		, ByRef TheQueryKey As Integer)
		'TheEndPoint will be Nothing if no queued address is supplied
		TheQKA.ResetPayloadRead()
		If TheQKA.ChildPackets IsNot Nothing Then
			Dim TheChild As ClassPacket
			For TheCount As Integer = 0 To TheQKA.ChildPackets.Count - 1
				TheChild = CType(TheQKA.ChildPackets.Item(TheCount), ClassPacket)
				TheChild.ResetPayloadRead()
				If TheChild.PacketHeader.TypeName = "QK" Then
					TheQueryKey = CType(TheChild.GetPayloadInteger, Integer)
				ElseIf TheChild.PacketHeader.TypeName = "QNA" Then
					Dim TheQNA As ClassPacket = CType(TheChild, ClassPacket)
					If TheQNA.PayLoad.Length = 4 Then
						TheEndPoint = New System.Net.IPEndPoint(Net.IPAddress.Parse(TheQNA.GetPayloadIP), 0)
					ElseIf TheQNA.PayLoad.Length = 6 Then
						TheEndPoint = TheQNA.GetPayloadIPEndPoint()
					Else 'invalid QNA
						Exit For
					End If
				End If
			Next
		End If
	End Sub
	''' <summary>
	''' Sends one Q2 per throttle allowance unit, stopping early when the queue empties.
	''' </summary>
	Private Sub ProcessSearches()
		Dim TheSendAmount As Integer = MyThrottle.SendAmount
		For SearchCount As Integer = 1 To TheSendAmount
			If MySearchRequests.Count = Nothing Then Exit Sub
			Dim TheHub As ClassHubCacheEntree = CType(MySearchRequests.Dequeue, ClassHubCacheEntree)
			SendQ2(TheHub.HostEndPoint, TheHub.QueryKey)
			TheHub.ThrottleAndTiming.LastSentQuery = Now
		Next
	End Sub
	''' <summary>
	''' Builds a Q2 for one hub. The UDP child tells the hub where to send hits: this node's own
	''' endpoint, or the chosen relaying hub's host when firewalled, followed by the hub's query
	''' key.
	''' </summary>
	Private Sub SendQ2(ByVal TheIPEndPoint As Net.IPEndPoint, ByVal TheQueryKey As Integer)
		'sends a Q2 Packet
		Dim TheQ2 As New ClassPacket("Q2")
		TheQ2.AddPayloadGUID(MySearchGUID)
		Dim TheUDP As New ClassPacket("UDP")
		TheQ2.ChildPackets.Add(TheUDP)
		TheUDP.Parent = TheQ2
		If NetworkCore.CanGetUDP Then
			'not firewalled
			MySearchState = SearchStates.Searching
			MyStatus.IsFWSearch = False
			' Set on every send, so the reported firewall status follows the current UDP
			' reachability.
			TheUDP.AddPayloadIPEndPoint(NetworkCore.LocalIPEndPoint)
		Else
			'firewalled, use best hub
			MyStatus.IsFWSearch = True
			Dim TheSession As ClassConnectionSession = Nothing
			Dim TheBestSession As ClassConnectionSession = Nothing
			Dim TheConnections As ArrayList = G2ConnectionService.GetConnectedSessions
			If TheConnections.Count > 0 Then
				If G2Connection.SearchPerformance.IsAnyReliable Then
					'we have reliable hubs
					Dim TheHighestRate As Single
					For TheCount As Integer = 0 To TheConnections.Count - 1
						TheSession = CType(TheConnections.Item(TheCount), ClassConnectionSession)
						If TheSession.MySearchPerformance.IsReliableCalculated Then
							Dim TheRate As Single = TheSession.MySearchPerformance.QuerySuccessRate
							If TheRate > TheHighestRate Then
								TheHighestRate = TheRate
								TheBestSession = TheSession
							End If
						End If
					Next
					MyStatus.BestReliabilityRate = TheHighestRate
					MySearchState = SearchStates.Searching
				Else
					'no reliable hubs exist, get the best search rate
					Dim TheHighestRate As Single
					For TheCount As Integer = 0 To TheConnections.Count - 1
						TheSession = CType(TheConnections.Item(TheCount), ClassConnectionSession)
						Dim TheRate As Single = TheSession.MySearchPerformance.QuerySuccessRate
						If TheRate > TheHighestRate Then
							TheHighestRate = TheRate
							TheBestSession = TheSession
						End If
					Next
					MyStatus.BestReliabilityRate = TheHighestRate
					MySearchState = SearchStates.Hunting
				End If
				If TheBestSession Is Nothing Then
					'no best rated hub, randomly choose a search hub
					Dim MyRandomizer As New Random
					TheBestSession = CType(TheConnections.Item(MyRandomizer.Next(0, TheConnections.Count)), ClassConnectionSession)
				End If
				' The hits will then be routed back through this hub's host address instead of
				' coming straight to this node.
				TheUDP.AddPayloadIPEndPoint(TheBestSession.pHost)
				TheBestSession.MySearchPerformance.AddQueriesSent()
			Else
				MySearchState = SearchStates.Connecting
				' With no connected hub a firewalled Q2 cannot name a return route, so nothing is
				' sent, and the hub's queue entry is already used up.
				Exit Sub
			End If
		End If
		TheUDP.AddPayloadInt(TheQueryKey)
		If MyGenericSearchText <> "" Then
			Dim TheDN As New ClassPacket("DN")
			TheQ2.ChildPackets.Add(TheDN)
			TheDN.Parent = TheQ2
			' Carries the altered text, so names that echo it back can be recognised as fakes in
			' GotQH2.
			TheDN.AddPayloadString(MyGenericFakeSearchText, False)
		End If
		If MyURNs IsNot Nothing Then
			For TheCount As Integer = 0 To MyURNs.Length - 1
				Dim MyURN As URN = CType(MyURNs(TheCount), URN)
				Dim TheURN As New ClassPacket("URN")
				TheQ2.ChildPackets.Add(TheURN)
				TheURN.Parent = TheQ2
				' Each URN child holds the family name as a string followed by the raw hash bytes.
				TheURN.AddPayloadString(MyURN.URNFamily.ToString, True)
				TheURN.AddPayloadBytes(MyURN.URNBytes)
			Next
		End If
		If MyInterests IsNot Nothing Then
			For TheCount As Integer = 0 To MyInterests.Length - 1
				Dim TheInterest As String = MyInterests(TheCount)
				Dim TheI As New ClassPacket("I")
				TheQ2.ChildPackets.Add(TheI)
				TheI.Parent = TheQ2
				TheI.AddPayloadString(TheInterest, True)
			Next
		End If
		' A schema search adds its XML as an MD child; GotQH2 later filters hits against this same
		' schema.
		If MySchemaXML <> "" Then
			Dim TheMD As New ClassPacket("MD")
			TheQ2.ChildPackets.Add(TheMD)
			TheMD.Parent = TheQ2
			TheMD.AddPayloadString(MySchemaXML, False)
		End If
		TheQ2.SetUpHeader()
		Dim TheUTPayload As New ClassUTPayload
		TheUTPayload.Packet = TheQ2
		TheUTPayload.IPEndPoint = TheIPEndPoint
		TheUTPayload.Reliable = True
		MessageService.AddUDPTransceiverMessage(UDPTransceiver, ClassThreadMessageHandler.tMsgUDPTransceiver.SendPacket, TheUTPayload)
	End Sub
	''' <summary>
	''' Sends the query over an open TCP session, with no query key. Unlike SendQ2, the DN holds the
	''' unaltered search text, so hits from these hubs are never marked fake.
	''' </summary>
	Private Sub SendQ2Locally(ByVal ConnectedSession As ClassConnectionSession)
		'sends a Q2 Packet
		Dim TheQ2 As New ClassPacket("Q2")
		TheQ2.AddPayloadGUID(MySearchGUID)
		Dim TheUDP As New ClassPacket("UDP")
		TheQ2.ChildPackets.Add(TheUDP)
		TheUDP.Parent = TheQ2
		' Replies are addressed to the local endpoint even when this node is firewalled.
		TheUDP.AddPayloadIPEndPoint(NetworkCore.LocalIPEndPoint)
		If MyGenericSearchText <> "" Then
			Dim TheDN As New ClassPacket("DN")
			TheQ2.ChildPackets.Add(TheDN)
			TheDN.Parent = TheQ2
			TheDN.AddPayloadString(MyGenericSearchText, False)
		End If
		If MyURNs IsNot Nothing Then
			For TheCount As Integer = 0 To MyURNs.Length - 1
				Dim MyURN As URN = CType(MyURNs(TheCount), URN)
				Dim TheURN As New ClassPacket("URN")
				TheQ2.ChildPackets.Add(TheURN)
				TheURN.Parent = TheQ2
				TheURN.AddPayloadString(MyURN.URNFamily.ToString, True)
				TheURN.AddPayloadBytes(MyURN.URNBytes)
			Next
		End If
		If MyInterests IsNot Nothing Then
			For TheCount As Integer = 0 To MyInterests.Length - 1
				Dim TheInterest As String = MyInterests(TheCount)
				Dim TheI As New ClassPacket("I")
				TheQ2.ChildPackets.Add(TheI)
				TheI.Parent = TheQ2
				TheI.AddPayloadString(TheInterest, True)
			Next
		End If
		TheQ2.SetUpHeader()
		ConnectedSession.SendPacket(TheQ2)
		ConnectedSession.MySearchPerformance.AddQueriesSent()
	End Sub

	''' <summary>
	''' Handles a query acknowledgement from a searched hub: it records which hubs were covered,
	''' adds newly learned hubs to the cache, applies the hub's retry-after request, and marks the
	''' matching session as having acknowledged this search.
	''' </summary>
	Public Sub GotQA(ByVal TheQA As ClassPacket, ByVal TheIPEndPoint As Net.IPEndPoint)
		Dim TheChild As ClassPacket
		TheQA.ResetPayloadRead()

		'check connection for search performance
		Dim TheConnection As ClassConnectionSession = G2ConnectionService.GetSession(TheIPEndPoint.Address)
		If TheConnection IsNot Nothing Then
			'found the search performance data set for the hub
			TheConnection.MySearchPerformance.AddQueriesSucceeded()
		End If

		If TheQA.ChildPackets IsNot Nothing Then
			For TheCount As Integer = 0 To TheQA.ChildPackets.Count - 1
				TheChild = CType(TheQA.ChildPackets.Item(TheCount), ClassPacket)
				TheChild.ResetPayloadRead()
				Select Case TheChild.PacketHeader.TypeName
					Case "TS"
						Dim SearchedRealeaseTime As TimeSpan = Now.Subtract(TheChild.GetPayloadLocalDateTime)
					Case "D"
						Dim TheHubRAtedEndPoint As Net.IPEndPoint = TheChild.GetPayloadIPEndPoint
						' Each D child counts as one searched hub and adds its 16-bit leaf count
						' to the totals.
						MySearchedHubs += 1
						MySearchedLeafs += CInt(TheChild.GetPayloadInt16)
						If NetworkCore.HubCacheService.IsIPInCache(TheHubRAtedEndPoint.Address) Then
							Dim RatedHub As ClassHubCacheEntree = NetworkCore.HubCacheService.GetHubAtIPAddress(TheHubRAtedEndPoint.Address)
							RatedHub.LastSeen = Now
							NetworkCore.HubCacheService.AddOrUpdateHub(RatedHub)
							' Hubs reported as already searched are marked for this search, so
							' UpdateHubLists will not query them again.
							AddToHubSearchedList(RatedHub)
						Else
							Dim RatedHub As New ClassHubCacheEntree
							RatedHub.HostEndPoint = TheHubRAtedEndPoint
							RatedHub.Origin.MyOrigin = ClassHubCacheEntree.ClassHubCacheOrigin.EnumHubCacheOrigin.Gnutella2
							RatedHub.LastSeen = Now
							NetworkCore.HubCacheService.AddOrUpdateHub(RatedHub)
							AddToHubSearchedList(RatedHub)
						End If
					Case "S"
						Dim TheSiblingHubEndPoint As Net.IPEndPoint = CType(TheChild.GetPayloadIPEndPoint, Net.IPEndPoint)
						If Not NetworkCore.HubCacheService.IsIPInCache(TheSiblingHubEndPoint.Address) Then
							Dim NewHubInfo As New ClassHubCacheEntree
							NewHubInfo.HostEndPoint = TheSiblingHubEndPoint
							NewHubInfo.Origin.MyOrigin = ClassHubCacheEntree.ClassHubCacheOrigin.EnumHubCacheOrigin.Gnutella2
							NewHubInfo.LastSeen = Now
							NetworkCore.HubCacheService.AddOrUpdateHub(NewHubInfo)
						End If
					Case "RA"
						Dim TheQueriedHub As ClassHubCacheEntree = NetworkCore.HubCacheService.GetHubAtIPAddress(TheIPEndPoint.Address)
						If TheQueriedHub IsNot Nothing Then
							' The retry-after value is in seconds; for example, a 2-byte payload
							' of 300 sets DoNotRetryAfter to five minutes from now, and
							' UpdateHubLists then skips this hub until that time.
							Select Case TheChild.PayLoad.Length
								Case 2 'MUST SUPPORT 
									'only a short value, time to try get a successful reply
									TheQueriedHub.ThrottleAndTiming.DoNotRetryAfter = Now.Add(TimeSpan.FromSeconds(TheChild.GetPayloadInt16))
									NetworkCore.HubCacheService.AddOrUpdateHub(TheQueriedHub)
								Case 4 'MUST SUPPORT
									'get long value, add it to the DNRA field
									TheQueriedHub.ThrottleAndTiming.DoNotRetryAfter = Now.Add(TimeSpan.FromSeconds(TheChild.GetPayloadInteger))
									NetworkCore.HubCacheService.AddOrUpdateHub(TheQueriedHub) 'save it back to the cache
								Case Else
									'skip
							End Select
						End If
					Case "FR"
						' An FR child replaces the sender's address with the address it names,
						' with port 0; only the address is used in the session match below.
						TheIPEndPoint = New System.Net.IPEndPoint(System.Net.IPAddress.Parse(TheChild.GetPayloadIP), 0)
				End Select
			Next
		End If

		Dim TheConnections As ArrayList = G2ConnectionService.GetConnectedSessions
		For Each TheSession As ClassConnectionSession In TheConnections
			' Marks only sessions whose host address matches the acknowledging address, and each
			' session at most once per search.
			If Not TheSession.SearchesQAd.IsSearched(MySearchGUID) Then
				If TheIPEndPoint.Address.Equals(TheSession.pHost.Address) Then
					TheSession.SearchesQAd.Add(MySearchGUID)
				End If
			End If
		Next
	End Sub
	''' <summary>
	''' Parses a query hit packet into one result per H child. Packet-wide fields such as node
	''' address, GUID, vendor, neighbouring hubs, profile and unified metadata are copied into each
	''' result, and each result is then checked for fakes and for a schema match before it is
	''' dispatched.
	''' </summary>
	Public Sub GotQH2(ByVal TheGotPacket As ClassPacketProcessor.ClassGotPacket _
		, ByVal TheHopCount As Byte, ByVal TheGUID As Guid, ByVal TheIPEndPoint As Net.IPEndPoint)

		Dim TheQH2 As ClassPacket = TheGotPacket.Packet
		TheQH2.ResetPayloadRead()

		' A success is credited only when the hits arrived over TCP, since only then is the
		' delivering session known.
		If TheGotPacket.PacketMedia = ClassPacketProcessor.ClassGotPacket.EnumPacketMedia.TCP Then
			Dim TheSearchedHub As ClassConnectionSession = TheGotPacket.ConnectionSessionInfo.ConnectionSession
			TheSearchedHub.MySearchPerformance.AddQueriesSucceeded()
		End If

		Dim TheChild As ClassPacket = Nothing
		Dim TheSS As ClassPacket = Nothing
		Dim TheDN As ClassPacket = Nothing
		Dim TheHitGroups As New ArrayList(4)
		Dim TheGroupID As Byte

		Dim TheResult As SearchResults.StructSearchResult
		' This one list is assigned to every result from the packet, so all of them share the same
		' neighbouring-hub object.
		TheResult.NeighboringHub = New ArrayList(2)
		Dim TheResults As New ArrayList

		TheResult.HopCount = TheHopCount
		For Each TheChild In TheQH2.ChildPackets
			TheChild.ResetPayloadRead()
			Select Case TheChild.PacketHeader.TypeName
				Case "HG"
					' The first byte of the HG payload is the group ID that each SS child inside
					' it belongs to.
					Dim TheGroup As Byte = CByte(TheChild.GetPayloadByte)
					For Each TheSS In TheChild.ChildPackets
						TheSS.ResetPayloadRead()
						Select Case TheSS.PacketHeader.TypeName
							Case "SS"
								Dim StruckHitGroup As New StructHitGroup
								StruckHitGroup.ID = TheGroup
								StruckHitGroup.QueueLength = CUShort(TheSS.GetPayloadUInt16)
								StruckHitGroup.MaxTransfers = CByte(TheSS.GetPayloadByte)
								StruckHitGroup.Speed = CUInt(TheSS.GetPayloadUInt32)
								TheHitGroups.Add(StruckHitGroup)
						End Select
					Next
				Case "NA"
					TheResult.NodeAddress = CType(TheChild.GetPayloadIPEndPoint, Net.IPEndPoint)
				Case "GU"
					TheResult.NodeGUID = CType(TheChild.GetPayloadGUID, Guid)
				Case "NH"
					TheResult.NeighboringHub.Add(CType(TheChild.GetPayloadIPEndPoint, Net.IPEndPoint))
				Case "V"
					TheResult.VendorCode = CStr(TheChild.GetPayloadString)
				Case "FW"
					TheResult.IsFirewalled = True
				' Each H child becomes a separate result; TheDN is reset so that a previous hit's
				' name is not carried over.
				Case "H"
					TheDN = Nothing
					Dim TheNewResult As New SearchResults.StructSearchResult
					Dim TheCurrentResult As SearchResults.StructSearchResult = TheNewResult
					'new result
					Dim IsSizeIncluded As Boolean = False
					For Each TheChild2 As ClassPacket In TheChild.ChildPackets
						TheChild2.ResetPayloadRead()
						Select Case TheChild2.PacketHeader.TypeName
							Case "URN"
								Dim TheURNType As String = CStr(TheChild2.GetPayloadString)
								Select Case TheURNType.ToLower
									Case "sha1"
										' Reads a fixed digest length per family: 20 bytes for
										' sha1, 44 for bitprint and 24 for tiger tree; other
										' families are ignored.
										TheCurrentResult.URNsha1 = New URN(TheChild2.GetPayloadBytes(20), URN.UrnFamilies.sha1)
									Case "bp", "bitprint"
										TheCurrentResult.URNbp = New URN(TheChild2.GetPayloadBytes(44), URN.UrnFamilies.bitprint)
									Case "tree:tiger/", "ttr"
										TheCurrentResult.URNttr = New URN(TheChild2.GetPayloadBytes(24), URN.UrnFamilies.ttr)
									Case "md5"
									Case "ed2k"
									Case Else
								End Select
							Case "URL"
								If TheChild2.PayLoad IsNot Nothing Then
									TheCurrentResult.URL = CStr(TheChild2.GetPayloadString)
								End If
								' The URL child may be empty, but its presence alone sets
								' URLExists, and only hits with URLExists are dispatched.
								TheCurrentResult.URLExists = True
							Case "DN"
								'file name is in the payload of the given 'DN' packet.
								TheDN = TheChild2
							Case "MD"
								TheCurrentResult.Metadata = CStr(TheChild2.GetPayloadString)
							Case "SZ"
								IsSizeIncluded = True
								' A 4-byte or 8-byte SZ sets the size; any other length leaves it
								' at zero while still marking the size as present.
								If TheChild2.PayLoad.Length = 4 Then
									TheCurrentResult.Size = UInt64.Parse(CType(TheChild2.GetPayloadUInt32, UInteger).ToString)
								ElseIf TheChild2.PayLoad.Length = 8 Then
									TheCurrentResult.Size = CType(TheChild2.GetPayloadUInt64, ULong)
								End If
							Case "G"
								' TheGroupID is not reset per hit, so a hit without a G child
								' takes the previous hit's group, or 0 for the first hit.
								TheGroupID = CType(TheChild2.GetPayloadByte, Byte)
							Case "CSC"
								TheCurrentResult.CachedSources = CType(TheChild2.GetPayloadUInt16, UShort)
							Case "PART"
								TheCurrentResult.PartialContent = CType(TheChild2.GetPayloadUInt32, UInteger)
							Case "COM"
								TheCurrentResult.UserComment = CStr(TheChild2.GetPayloadString)
						End Select
					Next
					' Fills in the missing URN forms: sha1 and ttr digests join with a dot into a
					' bitprint, and a bitprint digest "X.Y" splits back into sha1 "X" and ttr "Y".
					If TheCurrentResult.URNbp Is Nothing And TheCurrentResult.URNsha1 IsNot Nothing _
					And TheCurrentResult.URNttr IsNot Nothing Then
						TheCurrentResult.URNbp = New URN("urn:bitprint:" & TheCurrentResult.URNsha1.URNDigest _
						& "." & TheCurrentResult.URNttr.URNDigest)
					ElseIf (TheCurrentResult.URNsha1 Is Nothing Or TheCurrentResult.URNttr Is Nothing) _
					And TheCurrentResult.URNbp IsNot Nothing Then
						Dim His As String() = Split(TheCurrentResult.URNbp.URNDigest, ".")
						If His.Length > 1 Then
							If TheCurrentResult.URNsha1 Is Nothing Then
								TheCurrentResult.URNsha1 = New URN("urn:sha1:" & His(0))
							End If
							If TheCurrentResult.URNttr Is Nothing Then
								TheCurrentResult.URNttr = New URN("urn:ttr:" & His(1))
							End If
						End If
					End If
					' Without an SZ child the DN payload is a 4-byte size followed by the name;
					' with one (as for a file past 2 GB) it is the name alone.
					If TheDN IsNot Nothing Then
						If IsSizeIncluded = True Then
							TheCurrentResult.DescriptiveName = CStr(TheDN.GetPayloadString())
						Else
							Dim theSize As UInteger = CUInt(TheDN.GetPayloadUInt32)
							TheCurrentResult.Size = UInt64.Parse(theSize.ToString)
							TheCurrentResult.DescriptiveName = CStr(TheDN.GetPayloadString)
						End If
					End If
					' Results are stored as pairs of group ID followed by result, which the loop
					' below reads with Step 2.
					TheResults.Add(TheGroupID)
					TheResults.Add(TheCurrentResult)
				Case "MD"
					TheResult.UnifiedMetadata = CStr(TheChild.GetPayloadString)
				Case "PRO"
					For Each thePRO As ClassPacket In TheChild.ChildPackets
						thePRO.ResetPayloadRead()
						Select Case thePRO.PacketHeader.TypeName
							Case "NICK"
								TheResult.UserProfile = CStr(thePRO.GetPayloadString)
						End Select
					Next
			End Select
		Next

		Dim TheGroupCount As Integer
		Dim TheGroupCount2 As Integer
		Dim TheHitGroup As StructHitGroup
		Dim TheResult2 As SearchResults.StructSearchResult
		Dim wasFound As Boolean

		' For each hit, queue length, transfer limit and speed come from the hit group with the
		' same ID; when no group matches, those fields keep their defaults.
		For TheGroupCount = 0 To TheResults.Count - 1 Step 2
			TheGroupID = CType(TheResults.Item(TheGroupCount), Byte)
			TheResult2 = CType(TheResults.Item(TheGroupCount + 1), SearchResults.StructSearchResult)
			wasFound = False
			For TheGroupCount2 = 0 To TheHitGroups.Count - 1
				TheHitGroup = CType(TheHitGroups.Item(TheGroupCount2), StructHitGroup)
				If TheHitGroup.ID = TheGroupID Then
					wasFound = True
					Exit For
				End If
			Next

			If wasFound Then
				TheResult2.QueueLength = TheHitGroup.QueueLength
				TheResult2.MaxTransfers = TheHitGroup.MaxTransfers
				TheResult2.UploadSpeed = TheHitGroup.Speed
			End If
			TheResult2.NodeAddress = TheResult.NodeAddress
			TheResult2.NodeGUID = TheResult.NodeGUID
			TheResult2.NeighboringHub = TheResult.NeighboringHub
			TheResult2.VendorCode = TheResult.VendorCode
			TheResult2.UnifiedMetadata = TheResult.UnifiedMetadata
			TheResult2.UserProfile = TheResult.UserProfile
			TheResult2.IsFirewalled = TheResult.IsFirewalled

			If TheResult2.DescriptiveName <> "" Then
				' For example, with the search "abc", a name "abc -\.mp3" becomes "[FAKE]
				' abc.mp3", and the node's port is saved in FakePort.
				If TheResult2.DescriptiveName.IndexOf(MyGenericFakeSearchText) <> -1 Then 'its a fake
					TheResult2.DescriptiveName = TheResult2.DescriptiveName.Replace(MyGenericFakeSearchText, MyGenericSearchText)
					TheResult2.DescriptiveName = TheResult2.DescriptiveName.Insert(0, "[FAKE] ")
					TheResult2.IsFake = True
					TheResult2.FakePort = TheResult2.NodeAddress.Port
				End If
			End If

			Dim TheSchemaDoesNotMatch As Boolean = False
			' When the search has a schema, a hit passes only if its own metadata, or else the
			' packet's unified metadata, parses to the same SchemaType; a hit with no metadata
			' fails.
			If MySchemaXML <> "" Then
				Dim TheXMLMetadata As String = ""
				If TheResult2.Metadata <> "" Then
					TheXMLMetadata = TheResult2.Metadata
				ElseIf TheResult2.UnifiedMetadata <> "" Then
					TheXMLMetadata = TheResult2.UnifiedMetadata
				End If
				If TheXMLMetadata = "" Then
					TheSchemaDoesNotMatch = True
				Else
					Dim TheRecievedXMLSchema As Library.Schema.Schema = Library.Schema.Schema.ParseXML(TheXMLMetadata)
					If TheRecievedXMLSchema Is Nothing Then
						TheSchemaDoesNotMatch = True
					Else
						If MySchema.SchemaType <> TheRecievedXMLSchema.SchemaType Then
							TheSchemaDoesNotMatch = True
						End If
					End If
				End If
			End If

			If TheResult2.URLExists = True And TheSchemaDoesNotMatch = False Then
				MySearchResults.Add(TheResult2)
				' Fakes are still dispatched but do not count toward MaxSearchResults.
				If Not TheResult2.IsFake Then
					MySearchResultCount += 1
				End If
			End If
		Next
	End Sub
	''' <summary>
	''' Called repeatedly by the search processor; it does nothing but refresh the status once the
	''' search is Stopped.
	''' </summary>
	Public Sub Process()
		'get the next hub in the list
		'make sure we have all hubs searched
		If MySearchState <> SearchStates.Stopped Then
			' Every connected hub must receive the TCP query before the UDP cache walk begins, and
			' the three UDP steps run in the order queue, key, query.
			If AreLocalHubsSearched() Then
				UpdateHubLists()
				ProcessQueryKeys()
				ProcessSearches()
			Else
				SearchLocalHubs()
			End If
			'check to see if the search needs to be stopped, elapsed time or number of results found
			If Timing.TotalMS(WhenSearchStartedMS) > MaxSearchTimeMS Or MySearchResultCount > MaxSearchResults Then
				MySearchState = SearchStates.Stopped
				RaiseEvent SearchStopped(Me)
			End If
		End If
		' The status is refreshed at most every two seconds, even while the search is stopped.
		If Timing.TotalMS(MyStatus.LastUpdateMS) >= 2000 Then MyStatus.Update()
	End Sub
	'sends local hubs the search query
	Private Sub SearchLocalHubs()

		' Sessions that already carry this search's GUID in SearchesSent are skipped, so each
		' connected hub gets the local query once.
		Dim ConnectedSessions As ArrayList = G2ConnectionService.GetConnectedSessions
		For Each LocalConnection As ClassConnectionSession In ConnectedSessions
			If Not LocalConnection.SearchesSent.IsSearched(MySearchGUID) Then
				SendQ2Locally(LocalConnection)
				LocalConnection.SearchesSent.Add(MySearchGUID)
				'find the hub and set it as being searched
				Dim LocalHubCache As ClassHubCacheEntree = NetworkCore.HubCacheService.GetHubAtIPAddress(LocalConnection.pHost.Address)
				If LocalHubCache IsNot Nothing Then
					AddToHubSearchedList(LocalHubCache)
				Else
					'no hubcache is found, there was no corosponding hub in the hub cache (should be, cauase we can't recv's if we don't have a hubCache found result)
					Dim LocalNewHubCache As New ClassHubCacheEntree
					LocalNewHubCache.HostEndPoint = LocalConnection.pHost
					LocalNewHubCache.Origin.MyOrigin = ClassHubCacheEntree.ClassHubCacheOrigin.EnumHubCacheOrigin.Gnutella2
					LocalNewHubCache.LastSeen = Now
					NetworkCore.HubCacheService.AddOrUpdateHub(LocalNewHubCache)
					AddToHubSearchedList(LocalNewHubCache)
				End If
			End If
		Next
	End Sub
	''' <summary>
	''' Returns False and sets Connecting when there are no sessions; with no sessions,
	''' SearchLocalHubs then does nothing until a connection appears.
	''' </summary>
	Private Function AreLocalHubsSearched() As Boolean
		Dim ConnectedSessions As ArrayList = G2ConnectionService.GetConnectedSessions
		If ConnectedSessions.Count = 0 Then
			MySearchState = SearchStates.Connecting
			Return False
		End If
		For Each LocalConnection As ClassConnectionSession In ConnectedSessions
			If Not LocalConnection.SearchesSent.IsSearched(MySearchGUID) Then
				Return False
			End If
		Next
		Return True
	End Function
	''' <summary>
	''' Starts a download of a result group chosen by key. The dispatcher passed to the constructor
	''' must be a UI dispatcher here, or the cast fails.
	''' </summary>
	Public Sub DownloadSearchItem(ByVal TheKey As String)
		Dim MySearchResultsUI As SearchResults.ClassSearchResultsUIDispatcher = CType(MySearchResults, SearchResults.ClassSearchResultsUIDispatcher)
		'lock down the item then download it
		Dim TheItem As SearchResults.ClassSearchResultGroup = MySearchResultsUI.GetResultGroupByKey(TheKey)
		Dim DLPayLoad As New MessageServiceNamespace.Payloads.Download
		DLPayLoad.FileName = TheItem.FileName
		DLPayLoad.Size = Convert.ToInt64(TheItem.FileSize)
		' The upper bound Count - 1 gives one slot per result in the group.
		DLPayLoad.SearchResults = New SearchResults.StructSearchResult(TheItem.SearchResults.Count - 1) {}
		Dim TheResults As SearchResults.StructSearchResult
		For I As Integer = 0 To TheItem.SearchResults.Count - 1
			TheResults = CType(TheItem.SearchResults(I), SearchResults.StructSearchResult)
			' Each URN form is taken from the first result in the group that has it.
			If DLPayLoad.URNSHA1 Is Nothing Then
				If TheResults.URNsha1 IsNot Nothing Then DLPayLoad.URNSHA1 = TheResults.URNsha1
			End If
			If DLPayLoad.URNBP Is Nothing Then
				If TheResults.URNbp IsNot Nothing Then DLPayLoad.URNBP = TheResults.URNbp
			End If
			If DLPayLoad.URNTTR Is Nothing Then
				If TheResults.URNttr IsNot Nothing Then DLPayLoad.URNTTR = TheResults.URNttr
			End If
			DLPayLoad.SearchResults(I) = TheResults
		Next
		MessageService.AddTransferService(TransferService, ClassThreadMessageHandler.tMsgTransferService.DownloadStart, DLPayLoad)
	End Sub
	''' <summary>
	''' Gives the search a fresh time and result budget and resumes it; hubs and sessions already
	''' marked with this GUID stay marked and are not queried again.
	''' </summary>
	Public Sub ContinueSearch()
		WhenSearchStartedMS = Timing.NowMS
		MySearchResultCount = Nothing
		MySearchState = SearchStates.Searching
	End Sub
	''' <summary>
	''' With the Conditional attribute, calls to this method are left out unless the DebugSearch
	''' symbol is defined.
	''' </summary>
	<Conditional("DebugSearch")> _
	Private Sub DebugW(ByVal Text As String)
		DebugService.Write("Search", Text, False)
	End Sub

	''' <summary>
	''' Removing the status registration takes the search out of the processor; the shared hub and
	''' session marks are left in place.
	''' </summary>
	Public Sub Dispose() Implements System.IDisposable.Dispose

		'logically remove the search from the processor 
		MyStatus.UnRegister()
	End Sub

End Class
