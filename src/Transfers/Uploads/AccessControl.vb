' Holds upload slot and waiting-queue state, and decides whether a new request is sent at once,
' queued or refused. Callers report slot use through AddConnected and RemoveConnected and enter or
' leave the queue through AddQueued and RemoveQueued. GetAcceptMode, GetQueuePosition and
' ShouldStartQueuedXfer read that state, and GetQueueRetryMetrics maps a queue position to a
' polling window.
Option Explicit On
Option Strict On

Namespace Transfers.Uploads

Public Class AccessControl

    Private Const MaxConnections As Integer = 1
    ''' <summary>
    ''' The list's initial capacity does not cap it; the limit is applied only through GetAcceptMode
    ''' returning Busy.
    ''' </summary>
    Private Const MaxQueued As Integer = 6
    Private Const MinPollSecs As Integer = 45
    Private Const MaxPollSecs As Integer = 135
    Private Const PollVarianceSecs As Integer = 15


    Private Connected As Integer
    Private Queue As New ArrayList(MaxQueued)

    Public Enum AcceptModes
        Send
        Queue
        Busy
    End Enum

    Public Function GetQueueLength() As Integer
        Return Queue.Count
    End Function

    Public Sub AddConnected()
        Connected += 1
    End Sub

    Public Sub RemoveConnected()
        Connected -= 1
    End Sub

    Public Sub AddQueued(ByVal TheCon As UploadConnection)
        Queue.Add(TheCon)
    End Sub

    Public Sub RemoveQueued(ByVal TheCon As UploadConnection)
        Queue.Remove(TheCon)
    End Sub

    Public Structure QueueRetryMetrics
        Public PollMin As Integer
        Public PollMax As Integer
    End Structure

    Public Function GetQueueRetryMetrics(ByVal Position As Integer) As QueueRetryMetrics
        Dim tr As New QueueRetryMetrics
        ' The centre moves linearly from 45 s at position 1 to 135 s at position 6. Example:
        ' position 3 gives 45 + 90 × 0.4 = 81, so the window is 66 to 96 seconds.
        Dim i As Integer = CType(MinPollSecs + ((MaxPollSecs - MinPollSecs) * ((Position - 1) / 5)), Integer)
        tr.PollMin = i - PollVarianceSecs
        tr.PollMax = i + PollVarianceSecs
        Return tr
    End Function

    Public Function GetAcceptMode() As AcceptModes

        If Connected >= MaxConnections Then
            If Queue.Count >= MaxQueued Then
                Return AcceptModes.Busy
            Else
                Return AcceptModes.Queue
            End If
        ElseIf Queue.Count > 0 Then
            If Queue.Count >= MaxQueued Then
                Return AcceptModes.Busy
            Else
                Return AcceptModes.Queue
            End If
        Else
            Return AcceptModes.Send
        End If
    End Function

    Public Function GetQueuePosition(ByVal TheCon As UploadConnection) As Integer
        ' One-based; a connection not in the queue gets 0, since IndexOf returns -1.
        GetQueuePosition = Queue.IndexOf(TheCon) + 1
    End Function

    Public Function ShouldStartQueuedXfer() As Boolean
        If Connected >= MaxConnections Then
            Return False
        Else
            Return True
        End If
    End Function

End Class
End Namespace
