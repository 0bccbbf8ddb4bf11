' Runs the program's searches. A caller invokes Process repeatedly: it first drains this service's
' queued messages from the module's message service, then, at most once per second, lets each
' search in Searches do its own periodic work. BeginSearch messages build a search with a schema
' picked from the payload's schema type, and add it to the list. ContinueSearch,
' DownloadSearchItem and EndSearch find searches by GUID. Received packets are routed by header
' type name to a matching search or to the search responder. Whenever searches are added, removed,
' continued or stopped, HomeStatus's dispatcher, if one is registered, is told that item 0
' changed.
Imports System.Threading.Timer
Imports DalbeBex.SearchResults
Imports DalbeBex.Library
Imports DalbeBex.Library.Schema
Imports DalbeBex.UIHelpers

Public Class ClassSearchService

    ''' <summary>
    ''' Searches in progress, which HomeStatus also reads to count open searches; entries are added
    ''' on BeginSearch and removed only on EndSearch.
    ''' </summary>
    Public Searches As New ArrayList(1)
    Public Status As Search.HomeStatus
    ''' <summary>
    ''' Receives Q2 packets whole, instead of routing them to a search.
    ''' </summary>
    Private MySearchResponder As New Search.SearchResponder
    Private QuitService As Boolean

    Public Sub New()
        Me.Status = New DalbeBex.Search.HomeStatus(Me)
    End Sub

    Public Sub Process()
        ' Static locals keep their values between calls, so LastProcessed holds the time of the
        ' last search pass; it starts at DateTime's minimum value, so the first call always runs
        ' the pass.
        Static LastProcessed As DateTime
        Static ts As ClassSearch

        ' Messages are handled on every call, while the searches' own processing is limited by the
        ' check below.
        Me.ProcessMessages()

        ' For example, with calls 0.4s, 0.9s and 1.1s after the last pass, only the third reaches
        ' a full second and processes the searches.
        If (Now.Subtract(LastProcessed).TotalSeconds >= 1) Then
            LastProcessed = Now

            For Each ts In Me.Searches
                ts.Process()
            Next ts
        End If
    End Sub

    Private Sub ProcessMessages()

        ' Loops until this service's queue is empty, so one Process call may handle many messages.
        While [Module].MessageService.isMessageWaiting(Me)

            Dim TheMsg As ClassThreadMessageHandler.tMsgSearchService

            Dim Payload As Object = Nothing

            ' The payload comes back by reference and its runtime type depends on the message
            ' kind, which is why each case casts it to its own payload class.
            TheMsg = [Module].MessageService.GetSearchServiceMessage(Me, Payload)
            Select Case TheMsg

                Case ClassThreadMessageHandler.tMsgSearchService.BeginSearch
                    Dim BeginSearchPayload As ClassPLBeginSearch = Payload
                    Dim Dispatcher As ClassSearchResultsDispatcher
                    Dispatcher = BeginSearchPayload.SearchDispatcher
                    Dim MySchema As Library.Schema.Schema = Nothing
                    ' A schema type not listed here leaves MySchema as Nothing, and that is passed
                    ' to the new search unchanged.
                    Select Case BeginSearchPayload.SchemaType
                        Case Library.Schema.Schema.SchemaTypes.Application
                            MySchema = New Library.Schema.Application
                        Case Library.Schema.Schema.SchemaTypes.Audio
                            MySchema = New Library.Schema.Audio
                        Case Library.Schema.Schema.SchemaTypes.Book
                            MySchema = New Library.Schema.Book
                        Case Library.Schema.Schema.SchemaTypes.Image
                            MySchema = New Library.Schema.Image
                        Case Library.Schema.Schema.SchemaTypes.Rom
                            MySchema = New Library.Schema.Rom
                        Case Library.Schema.Schema.SchemaTypes.Video
                            MySchema = New Library.Schema.Video
                        Case Library.Schema.Schema.SchemaTypes.WordProcessing
                            MySchema = New Library.Schema.WordProcessing
                    End Select
                    Dim s As New ClassSearch(BeginSearchPayload.GUID, BeginSearchPayload.GenericSearchText, MySchema, BeginSearchPayload.URNs, BeginSearchPayload.Interest, Dispatcher)
                    ' Lets a search report that it stopped, so the home status can be refreshed
                    ' through SearchStopped below.
                    AddHandler s.SearchStopped, AddressOf Me.SearchStopped
                    Dim sd As SearchDispatcher = BeginSearchPayload.StatusDispatcher
                    ' A status dispatcher is optional; without one the search's status object is
                    ' not registered anywhere.
                    If Not sd Is Nothing Then
                        sd.Register(s.MyStatus)
                    End If
                    Me.Searches.Add(s)
                    Dispatcher.SearchStarted()
                    If Not Me.Status.MyDispatcher Is Nothing Then
                        Me.Status.MyDispatcher.ItemChanged(0)
                    End If


                Case ClassThreadMessageHandler.tMsgSearchService.ContinueSearch
                    Dim WhichSearchPayload As ClassPLWhichSearch = Payload
                    ' Every search whose GUID matches is continued; if none matches, only the home
                    ' status refresh happens.
                    For Each ts As ClassSearch In Me.Searches
                        If ts.MySearchGUID.Equals(WhichSearchPayload.GUID) Then
                            ts.ContinueSearch()
                        End If
                    Next ts
                    If Not Me.Status.MyDispatcher Is Nothing Then
                        Me.Status.MyDispatcher.ItemChanged(0)
                    End If

                Case ClassThreadMessageHandler.tMsgSearchService.EndSearch
                    Dim WhichSearchPayload As ClassPLWhichSearch = Payload
                    ' The list is changed while it is being enumerated, and Exit For leaves the
                    ' loop right away afterwards; the handler is detached before disposal so this
                    ' service no longer receives SearchStopped from that search.
                    For Each ts As ClassSearch In Me.Searches
                        If ts.MySearchGUID.Equals(WhichSearchPayload.GUID) Then
                            RemoveHandler ts.SearchStopped, AddressOf Me.SearchStopped
                            Me.Searches.Remove(ts)
                            ts.Dispose()
                            Exit For
                        End If
                    Next ts
                    If Not Me.Status.MyDispatcher Is Nothing Then
                        Me.Status.MyDispatcher.ItemChanged(0)
                    End If
                    GC.Collect()

                Case ClassThreadMessageHandler.tMsgSearchService.DownloadSearchItem
                    Dim DownloadSearchPayload As ClassPLDownloadSearch = Payload
                    For Each ts As ClassSearch In Me.Searches
                        If ts.MySearchGUID.Equals(DownloadSearchPayload.GUID) Then
                            ts.DownloadSearchItem(DownloadSearchPayload.Key)
                        End If
                    Next ts
            End Select

        End While
    End Sub

    ''' <summary>
    ''' The stopped search is not used; only the home status is refreshed.
    ''' </summary>
    Private Sub SearchStopped(ByVal TheSearch As ClassSearch)
        If Not Me.Status.MyDispatcher Is Nothing Then
            Me.Status.MyDispatcher.ItemChanged(0)
        End If
    End Sub

    Public Sub Quit()
        QuitService = True
    End Sub

    Public Sub ProcessPacket(ByVal TheGotPacket As ClassPacketProcessor.ClassGotPacket)
        ' Rewinds the payload read position so the payload reads below start at the beginning.
        TheGotPacket.Packet.ResetPayloadRead()
        Select Case TheGotPacket.Packet.PacketHeader.TypeName
            Case "QKA"
                'Identify for "Query Key Answer" tag
                For Each ts As ClassSearch In Me.Searches
                    ' Every search gets each QKA packet; no GUID check is made here.
                    ts.GotQKA(TheGotPacket.Packet, TheGotPacket.IPEndPoint)
                Next ts
            Case "QA"
                ' QA and QH2 compare GUIDs by their string forms and stop at the first match.
                Dim TheSearchGUID As Guid = TheGotPacket.Packet.GetPayloadGUID
                For Each ts As ClassSearch In Me.Searches
                    If ts.MySearchGUID.ToString.Equals(TheSearchGUID.ToString) Then
                        ts.GotQA(TheGotPacket.Packet, TheGotPacket.IPEndPoint)
                        Exit For
                    End If
                Next ts
            Case "QH2"
                ' The hop count byte is read before the GUID, since the payload reads consume the
                ' packet in order.
                Dim HopCount As Byte = TheGotPacket.Packet.GetPayloadByte
                Dim TheSearchGUID As Guid = TheGotPacket.Packet.GetPayloadGUID
                For Each ts As ClassSearch In Me.Searches
                    If ts.MySearchGUID.ToString.Equals(TheSearchGUID.ToString) Then
                        ts.GotQH2(TheGotPacket, HopCount, TheSearchGUID, TheGotPacket.IPEndPoint)
                        Exit For
                    End If
                Next ts
            Case "Q2"
                MySearchResponder.ProcessQ2(TheGotPacket)
        End Select
    End Sub

End Class
