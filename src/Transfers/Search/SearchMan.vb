Imports DalbeBex.Transfers.Downloads
Imports System.Threading
Imports DalbeBex.SearchResults

Namespace Transfers.Search
Public Class SearchMan

    Const SearchCheckIntervalSecs As Integer = 10 '10 seconds between search checks

    Const SearchMaxLengthSecs As Integer = 300 ' 5 minutes MAX for a search
    Const SearchMaxResults As Integer = 20 'Upper bound on how many search results to download
    Const SearchMinSources As Integer = 10 'A search will begin on a download with less than this many sources
    Const SearchMaxLastDownloadMins As Integer = 1 'Searches will only begin for downloads whose last download was at least this many minutes ago
    Const SearchRepeatMins As Integer = 10 'Will repeat a search in this many minutes at the most

    Dim MyDownloadSessions As ArrayList
    Dim SearchingSession As DownloadSession
    Dim SearchDispatcher As SearchResultsDLDispatcher
    Dim SearchGUID As Guid
    Dim SearchStarted As Date
    Dim LastCheck As Date
    Dim IncomingSearchResults As Queue
    Public Sub New(ByVal TheDLSessions As ArrayList)
        MyDownloadSessions = TheDLSessions
        ' This is only the initial capacity. The queue grows as needed.
        IncomingSearchResults = New Queue(SearchMinSources)
    End Sub

    Public Sub Process()

        'Check for any downloads which we should initiate searches for,
        '   or perform maintenenace on an already started search

        If Now.Subtract(LastCheck).TotalSeconds > SearchCheckIntervalSecs Then 'Only do this check/maintenance every so many seconds
            ' LastCheck starts as the minimum Date, so the first call always passes the interval
            ' test.
            LastCheck = Now

            ' Only one download session is searched for at a time. SearchingSession decides
            ' whether this call starts a search or maintains one.
            If SearchingSession Is Nothing Then 'We are not searching for any sources (*Potentially* initialize a search)

                Dim HighestDLSes As DownloadSession = Nothing
                Dim HighestSesID As Integer

                Dim InitSearch As Boolean

                Do
                    InitSearch = False

                    ' The lock covers only the scan. StartSearch runs after it is released.
                    SyncLock MyDownloadSessions.SyncRoot
                        For HighestSesID = 0 To MyDownloadSessions.Count - 1
                            HighestDLSes = MyDownloadSessions(HighestSesID)

                            ' Paused sessions and files with no BP, SHA1 or TTR are skipped,
                            ' because the search is by URN.
                            If HighestDLSes.MyStatus.IsPaused = False AndAlso (HighestDLSes.MyFile.BP IsNot Nothing Or HighestDLSes.MyFile.SHA1 IsNot Nothing Or HighestDLSes.MyFile.TTR IsNot Nothing) Then

                                ' Cases are tested top-down: 0 sources, then 1 to 9, then 10 to
                                ' 19. A session with 20 or more sources never starts a search.
                                Select Case HighestDLSes.MyStatus.SourceCount
                                    Case 0 'No sources
                                        ' An unset LastSearchAt is the minimum Date, so the
                                        ' elapsed minutes are huge and a session with no sources
                                        ' searches on the first check.
                                        If Now.Subtract(HighestDLSes.MyStatus.LastSearchAt).TotalMinutes >= SearchRepeatMins Then
                                            InitSearch = True
                                        End If
                                    Case Is < SearchMinSources 'Must have less than 10 results
                                        If HighestDLSes.MyStatus.LastSearchAt = Nothing Then
                                            'Do a search automatically for any item that had less than xx sources coming in... unless there are no sources or struggling
                                            'The download transfer should not search unless it is time to do so (e.g. has waited 10-15 minutes)... it is here we will decide
                                            'this.... we should check in on this every x minutes, and we should do a search here if it has been 15 minutes since the last
                                            'search for this download automatically
                                            HighestDLSes.MyStatus.LastSearchAt = Now.Subtract(TimeSpan.FromMinutes(SearchRepeatMins - 1)) 'So the first search will occur in just one more minute... allowing the download transfer to start
                                        Else
                                            If Now.Subtract(HighestDLSes.MyStatus.LastSearchAt).TotalMinutes >= SearchRepeatMins Then
                                                InitSearch = True
                                            End If
                                        End If

                                    Case Is < SearchMaxResults 'Need more sources

                                        ' An unset LastDownloadAt also gives a huge elapsed time
                                        ' and does not block the search. Continue For skips only
                                        ' this session and keeps scanning the others.
                                        If Now.Subtract(HighestDLSes.MyStatus.LastDownloadAt).TotalMinutes < SearchMaxLastDownloadMins Then 'Only search if the last download attempt was at least xx minutes ago
                                            Continue For
                                        End If

                                        If Now.Subtract(HighestDLSes.MyStatus.LastSearchAt).TotalMinutes >= SearchRepeatMins Then
                                            InitSearch = True
                                        End If


                                End Select

                                ' Exit For leaves HighestDLSes on the chosen session. After a full
                                ' scan it holds the last item but is not used, because InitSearch
                                ' is False.
                                If InitSearch Then
                                    Exit For
                                End If
                            End If
                        Next
                    End SyncLock

                    If InitSearch Then
                        ' Loops again only when the search could not start.
                        InitSearch = StartSearch(HighestDLSes) = False
                    End If

                Loop While InitSearch

            Else 'We are searching (*Potentially* end a search)
                'Add any queued up search results to the download file

                SyncLock IncomingSearchResults.SyncRoot
                    ' A nonzero Count converts to True. The queue is drained completely under the
                    ' lock.
                    While IncomingSearchResults.Count
                        Dim AnItem As StructSearchResult = IncomingSearchResults.Dequeue
                        ' A result is added only when all three of its URNs pass IsRightURN. And
                        ' evaluates every call.
                        If SearchingSession.IsRightURN(AnItem.URNbp) And SearchingSession.IsRightURN(AnItem.URNsha1) And SearchingSession.IsRightURN(AnItem.URNttr) Then
                            SearchingSession.AddMoreSources(AnItem)
                        End If
                    End While
                End SyncLock


                If SearchingSession.AllDone = False Then
                    ' Checked at most once every 10 seconds, so a search can run up to about 310
                    ' seconds. It ends when the session is AllDone, reaches 20 sources, hits the
                    ' 300 second limit, or is paused.
                    If SearchingSession.SourceCount >= SearchMaxResults Or Now.Subtract(SearchStarted).TotalSeconds >= SearchMaxLengthSecs Or SearchingSession.MyStatus.IsPaused Then 'Has this search exceeded MAX search time? If so, end it
                        EndSearch()
                    End If
                Else
                    EndSearch()
                End If

            End If
        End If


    End Sub

    Private Function StartSearch(ByVal TheDLSes As DownloadSession) As Boolean
        TheDLSes.MyStatus.SetIsSearching(True)

        Dim NewSearch As New ClassPLBeginSearch
        Dim TheSearchDispatcher As New SearchResultsDLDispatcher
        AddHandler TheSearchDispatcher.NewSearchResult, AddressOf NewSearchResult
        NewSearch.SearchDispatcher = TheSearchDispatcher
        SearchGUID = PocketGuid.NewGuid
        NewSearch.GUID = SearchGUID

        'Do we have SHA1? BP? TTR? (just add them in order) If we lack a URN, do not search

        Dim TotalURNs As Integer
        ' The counting pass sizes URNs exactly. With SHA1 and TTR present, TotalURNs is 2 and the
        ' array is 0 to 1.
        If TheDLSes.MyFile.SHA1 IsNot Nothing Then
            TotalURNs += 1
        End If
        If TheDLSes.MyFile.BP IsNot Nothing Then
            TotalURNs += 1
        End If
        If TheDLSes.MyFile.TTR IsNot Nothing Then
            TotalURNs += 1
        End If

        ' Returns False with no URN so Process can rescan.
        If TotalURNs = 0 Then Return False

        ReDim NewSearch.URNs(TotalURNs - 1)

        Dim CurrentURN As Integer
        ' Must test the same fields in the same order as the count above (SHA1, BP, TTR), or the
        ' index overruns the array.
        If TheDLSes.MyFile.SHA1 IsNot Nothing Then
            NewSearch.URNs(CurrentURN) = TheDLSes.MyFile.SHA1
            CurrentURN += 1
        End If
        If TheDLSes.MyFile.BP IsNot Nothing Then
            NewSearch.URNs(CurrentURN) = TheDLSes.MyFile.BP
            CurrentURN += 1
        End If
        If TheDLSes.MyFile.TTR IsNot Nothing Then
            NewSearch.URNs(CurrentURN) = TheDLSes.MyFile.TTR
            CurrentURN += 1
        End If


        ReDim NewSearch.Interest(0)
        NewSearch.Interest(0) = "URL"

        SearchingSession = TheDLSes
        SearchDispatcher = TheSearchDispatcher

        SearchStarted = Now

        ' Results arrive through the dispatcher's NewSearchResult event and are queued until
        ' Process drains them.
        MessageService.AddSearchServiceMessage(SearchService, ClassThreadMessageHandler.tMsgSearchService.BeginSearch, NewSearch)

        Return True
    End Function

    Private Sub EndSearch()
        SearchingSession.MyStatus.SetIsSearching(False)
        ' Restarts the 10 minute repeat wait for this session.
        SearchingSession.MyStatus.LastSearchAt = Now

        ' Clearing SearchingSession lets the next check scan for a new session to search.
        SearchingSession = Nothing
        SearchDispatcher = Nothing
        SearchStarted = Nothing

        Dim WhichSearch As New ClassPLWhichSearch
        WhichSearch.GUID = SearchGUID
        SearchGUID = Nothing
        MessageService.AddSearchServiceMessage(SearchService, ClassThreadMessageHandler.tMsgSearchService.EndSearch, WhichSearch)
    End Sub

    Private Sub NewSearchResult(ByVal NewSearchResult As StructSearchResult)
        'We must lock this class's incoming search url queue! If we don't, something will go WRONG!
        'In here, we store incoming search results, and in the process thing, we process them
        SyncLock IncomingSearchResults.SyncRoot
            IncomingSearchResults.Enqueue(NewSearchResult)
        End SyncLock


    End Sub

End Class

End Namespace
