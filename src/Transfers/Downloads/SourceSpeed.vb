' Measures a source's transfer rate from the tick counts taken around one download and turns it
' into a cap on how many bytes to request next. Callers bracket a transfer with StartedDownload
' and EndedDownload, then call CalculateSpeed with the byte count. UpdatePartSize trims a range to
' the size GetMaxPartSize allows.
Imports _Module.DebugService

Namespace Transfers.Downloads

    Public Class SourceSpeed

        Const InitialPart As Integer = 1024 * 64

        Const MaxDLSecondsPerPart As Integer = 60

        Public MyBps As Single

        Private T1 As Integer
        Private T2 As Integer

        Private CurrentInitialPart As Integer = InitialPart
        Private DidDownload As Boolean
        Public Sub StartedDownload()
            T1 = Environment.TickCount
        End Sub

        Public Sub EndedDownload()
            T2 = Environment.TickCount
            DidDownload = True
        End Sub

        Public Sub CalculateSpeed(ByVal ReceivedBytes As Integer)
            Util.Timing.Timing.NormalizeSysTicks(T1, T2)
            Dim DownloadEndTotalSeconds As Double
            Try
                DownloadEndTotalSeconds = TimeSpan.FromMilliseconds(T2 - T1).TotalSeconds
            Catch ex As OverflowException
                DownloadEndTotalSeconds = 0
            End Try
            ' Durations under a second count as zero, so the division below gives positive
            ' infinity for any nonzero byte count, which GetMaxPartSize treats as having no
            ' measured rate.
            If DownloadEndTotalSeconds < 1 Then
                DownloadEndTotalSeconds = 0
            End If
            MyBps = CSng(ReceivedBytes / DownloadEndTotalSeconds)
        End Sub

        Public Function GetMaxPartSize() As Integer
            ' Without a usable rate, part sizes start at 64 KiB and triple after each download
            ' ends: 65536, then 196608, then 589824 bytes.
            If MyBps = 0 Or MyBps = Single.PositiveInfinity Then
                Dim RetVal As Integer = CurrentInitialPart
                If DidDownload Then
                    CurrentInitialPart *= 3
                    DidDownload = False
                End If
                Return RetVal
            Else
                ' Enough bytes for MaxDLSecondsPerPart seconds at the measured rate; 10,000 bytes
                ' per second gives 600,000 bytes.
                Dim RetVal As Integer = MyBps * MaxDLSecondsPerPart
                Return RetVal
            End If
        End Function

        Public Function UpdatePartSize(ByVal ThePart As DataStructures.Sets.SetRange) As DataStructures.Sets.SetRange
            ' High is inclusive, so a range 0 to 999,999 with a 65,536 cap is trimmed to 0 to
            ' 65,535, exactly MaxSize bytes.
            Dim Size As Integer = ThePart.High - ThePart.Low
            Dim MaxSize As Integer = GetMaxPartSize()
            If Size > MaxSize Then
                ThePart.High = ThePart.Low + MaxSize - 1
            End If
            Return ThePart
        End Function

        <Conditional("DebugSourceSpeed")> _
        Private Sub DebugWrite(ByVal Text As String)
            DebugService.Write("SourceSpeed." & GetHashCode.ToString, Text, False)
        End Sub

    End Class

End Namespace
