' Folds a download's counters and flags into one CurrentStatusEnum value and reports changes
' through StatusChanged. Each Add or Remove method saves the old status, adjusts its counter,
' recomputes via GetCurrentStatus and raises the event only if the result differs. The Set methods
' raise the event every time. Queued sources are kept in a list sorted by queue position, so the
' lowest position and length can be read from its head. Process throttles progress reporting to
' once a second and raises the event when the rounded percentage or the source count has changed.
' A lock guards the downloaded-bytes counter.
Imports _Module.DebugService

Namespace Transfers.Downloads

    Public Class Status

        Public Event StatusChanged(ByVal NewStatus As CurrentStatusEnum)

        Public CurrentStatus As CurrentStatusEnum

        Public SourceCount As Integer
        Private LastSourceCount As Integer
        Public ConnectingSources As Integer
        Public DownloadingSources As Integer
        Private LastDownloadAtProp As Date = Now
        Public QueuedSources As Integer
        Public IsSearching As Boolean
        Public LastSearchAt As Date
        Public IsInitialized As Boolean
        Public IsVerifying As Boolean
        Public IsPaused As Boolean
        Public LowestQueuePosition As Integer
        Public LowestQueueLength As Integer

        Public Property LastDownloadAt() As Date
            Get
                ' While any source is downloading, the getter reports the current time; the stored
                ' value only matters once all sources have stopped.
                If DownloadingSources = 0 Then
                    Return LastDownloadAtProp
                Else
                    Return Now
                End If
            End Get
            Set(ByVal Value As Date)
                LastDownloadAtProp = Value
            End Set
        End Property

        ''' <summary>
        ''' Queued sources in ascending queue position, kept sorted by AddQueued so index 0 holds
        ''' the lowest position.
        ''' </summary>
        Private QueuePositions As New ArrayList(10)
        Private Class QueueItem
            Implements IComparable

            Public Key As Source
            Public Position As Integer
            Public Length As Integer

            Public Sub New()

            End Sub

            Public Sub New(ByVal Thekey As Source, ByVal ThePosition As Integer, ByVal TheLength As Integer)
                Key = Thekey
                Position = ThePosition
                Length = TheLength
            End Sub

            ''' <summary>
            ''' Orders items by Position alone; Length and Key do not affect placement.
            ''' </summary>
            Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
                Dim Other As QueueItem = obj
                Return Position.CompareTo(Other.Position)
            End Function
        End Class

        Public Enum CurrentStatusEnum As Integer
            Initializing
            Verifying
            Waiting
            Searching
            Connecting
            Queued
            Downloading
            Paused
        End Enum

        ''' <summary>
        ''' Checks run in priority order: verifying beats paused, paused beats downloading, and so
        ''' on down to initializing. For example, a paused download with two active sources reports
        ''' Paused.
        ''' </summary>
        Private Function GetCurrentStatus() As CurrentStatusEnum
            If IsVerifying = True Then Return CurrentStatusEnum.Verifying
            If IsPaused = True Then Return CurrentStatusEnum.Paused
            If DownloadingSources > 0 Then Return CurrentStatusEnum.Downloading
            If IsSearching = True Then Return CurrentStatusEnum.Searching
            If QueuedSources > 0 Then Return CurrentStatusEnum.Queued
            If ConnectingSources > 0 Then Return CurrentStatusEnum.Connecting
            If IsInitialized = True Then Return CurrentStatusEnum.Waiting
            Return CurrentStatusEnum.Initializing
        End Function

        ''' <summary>
        ''' Shared scratch field holding the status from before each change, compared afterwards so
        ''' the counter methods raise StatusChanged only on a real change.
        ''' </summary>
        Private OldStatus As CurrentStatusEnum

        Public Sub AddConnecting()
            OldStatus = CurrentStatus
            ' Any connection activity marks the download initialized, so once all counts fall back
            ' to zero it reports Waiting instead of Initializing.
            IsInitialized = True
            ConnectingSources += 1
            CurrentStatus = GetCurrentStatus()
            If CurrentStatus = OldStatus Then Exit Sub
            RaiseEvent StatusChanged(CurrentStatus)
        End Sub

        Public Sub RemoveConnecting()
            OldStatus = CurrentStatus
            ConnectingSources -= 1
            CurrentStatus = GetCurrentStatus()
            If CurrentStatus = OldStatus Then Exit Sub
            RaiseEvent StatusChanged(CurrentStatus)
        End Sub

        Public Sub AddDownloading()
            OldStatus = CurrentStatus
            IsInitialized = True
            DownloadingSources += 1
            ' Stamped when a download starts and when it stops; while any download is running, the
            ' getter ignores the stamp and returns Now.
            LastDownloadAt = Now
            CurrentStatus = GetCurrentStatus()
            If CurrentStatus = OldStatus Then Exit Sub
            RaiseEvent StatusChanged(CurrentStatus)
        End Sub

        Public Sub RemoveDownloading()
            OldStatus = CurrentStatus
            DownloadingSources -= 1
            LastDownloadAt = Now
            CurrentStatus = GetCurrentStatus()
            If CurrentStatus = OldStatus Then Exit Sub
            RaiseEvent StatusChanged(CurrentStatus)
        End Sub

        Public Sub AddSource()
            ' A change in source count raises no event here; ProcessForce reports it when the
            ' count differs from LastSourceCount.
            SourceCount += 1
        End Sub

        Public Sub RemoveSource()
            SourceCount -= 1
        End Sub

        Public Sub AddQueued(ByVal Key As Source, ByVal Position As Integer, ByVal Length As Integer)
            OldStatus = CurrentStatus
            IsInitialized = True

            Dim MyQueueItem As New QueueItem(Key, Position, Length)

            'find where the item belongs in the list sorted by queue position
            Dim Index As Integer = QueuePositions.BinarySearch(0, QueuePositions.Count, MyQueueItem, Nothing)

            Dim Added As Boolean

            If Index < 0 Then
                'no item has the same position, the complement of index is the next highest item

                If (Not Index) = QueuePositions.Count Then
                    'the new item belongs at the end of the list
                    QueuePositions.Add(MyQueueItem)
                    Added = True
                Else
                    'add the item in at the proper place in the list
                    QueuePositions.Insert((Not Index), MyQueueItem)
                    Added = True
                End If
            Else
                'an item with the same position is already in the list so add the new one beside it
                QueuePositions.Insert(Index, MyQueueItem)

                Added = True
            End If

            ' Every branch above sets Added, so the lowest queue values and the queued count are
            ' always refreshed.
            If Added = True Then

                LowestQueuePosition = CType(QueuePositions(0), QueueItem).Position
                LowestQueueLength = CType(QueuePositions(0), QueueItem).Length

                QueuedSources += 1

            End If

            CurrentStatus = GetCurrentStatus()
            If CurrentStatus = OldStatus Then Exit Sub
            RaiseEvent StatusChanged(CurrentStatus)
        End Sub

        Public Sub RemoveQueued(ByVal Key As Source)
            OldStatus = CurrentStatus
            Dim X As Integer
            Dim Found As Boolean
            For X = 0 To QueuePositions.Count - 1
                ' Matches by reference, and Exit For leaves X at the match. If the source is
                ' absent, neither the queue nor the lowest values change.
                If Key Is CType(QueuePositions(X), QueueItem).Key Then
                    Found = True
                    Exit For
                End If
            Next
            If Found = True Then
                QueuePositions.RemoveAt(X)
                QueuedSources -= 1
                If QueuedSources = 0 Then
                    ' Int32.MaxValue marks the queue as empty.
                    LowestQueuePosition = Int32.MaxValue
                    LowestQueueLength = Int32.MaxValue
                Else
                    LowestQueuePosition = CType(QueuePositions(0), QueueItem).Position
                    LowestQueueLength = CType(QueuePositions(0), QueueItem).Length
                End If
            End If

            CurrentStatus = GetCurrentStatus()
            If CurrentStatus = OldStatus Then Exit Sub
            RaiseEvent StatusChanged(CurrentStatus)
        End Sub

        ''' <summary>
        ''' Unlike the counter methods, the Set methods raise StatusChanged even when the status is
        ''' unchanged.
        ''' </summary>
        Public Sub SetIsSearching(ByVal NewState As Boolean)
            IsSearching = NewState

            CurrentStatus = GetCurrentStatus()
            RaiseEvent StatusChanged(CurrentStatus)
        End Sub

        Public Sub SetIsInitialized(ByVal NewState As Boolean)
            IsInitialized = NewState

            CurrentStatus = GetCurrentStatus()
            RaiseEvent StatusChanged(CurrentStatus)
        End Sub

        Public Sub SetIsVerifying(ByVal NewState As Boolean)
            IsVerifying = NewState

            CurrentStatus = GetCurrentStatus()
            RaiseEvent StatusChanged(CurrentStatus)
        End Sub

        Private LastProcess As Date
        Public Sub Process()
            ' LastProcess starts at its default minimum date, so the first call always runs; later
            ' calls made within a second of the last run are skipped.
            Dim TS As TimeSpan = Now.Subtract(LastProcess)
            If TS.TotalSeconds < 1 Then Exit Sub
            ProcessForce()
        End Sub

        Public Sub ProcessForce()
            LastProcess = Now

            ' -1 means SetDownloadSize has not been called, so progress shows 0.
            If DownloadedLength = -1 Then
                DownloadedPercent = 0
            Else
                SyncLock SyncDownloadCount
                    ' The / operator yields a Double here, so 512 of 2048 bytes gives 25.0 after
                    ' rounding to one decimal.
                    DownloadedPercent = Math.Round(DownloadedSoFar / DownloadedLength * 100, 1)
                End SyncLock
            End If
            ' Raises only when the rounded percentage or the source count has moved since the last
            ' report, which limits events during a steady transfer.
            If LastDownloadedPercent = DownloadedPercent And LastSourceCount = SourceCount Then
                Exit Sub
            End If
            LastSourceCount = SourceCount
            LastDownloadedPercent = DownloadedPercent
            RaiseEvent StatusChanged(CurrentStatus)
        End Sub

        Public DownloadedPercent As Single
        Private LastDownloadedPercent As Single
        Private DownloadedLength As Integer = -1
        Private DownloadedSoFar As Integer
        ''' <summary>
        ''' The same object locks every update of DownloadedSoFar and its read in ProcessForce.
        ''' </summary>
        Private SyncDownloadCount As String = "SyncDownloadCount"

        Public Sub AddDownloadedSoFar(ByVal HowMuch As Integer)
            SyncLock SyncDownloadCount
                DownloadedSoFar += HowMuch
            End SyncLock
        End Sub

        Public Sub SubtractDownloadedSoFar(ByVal HowMuch As Integer)
            SyncLock SyncDownloadCount
                DownloadedSoFar -= HowMuch
            End SyncLock
        End Sub

        Public Sub SetDownloadSize(ByVal TheSize As Integer)
            DownloadedLength = TheSize
        End Sub

        Public Sub SetPaused(ByVal NewState As Boolean)
            IsPaused = NewState
            ' Resuming stamps LastDownloadAt, so time spent paused is not counted as time since
            ' the last download.
            If IsPaused = False Then LastDownloadAt = Now

            CurrentStatus = GetCurrentStatus()
            RaiseEvent StatusChanged(CurrentStatus)
        End Sub

        ''' <summary>
        ''' Calls are compiled in only when the DebugDownloadStatus symbol is defined.
        ''' </summary>
        <Conditional("DebugDownloadStatus")> _
        Private Sub DebugWrite(ByVal Text As String)
            DebugService.Write("Transters.DL.Status", Text, False)
        End Sub

    End Class

End Namespace
