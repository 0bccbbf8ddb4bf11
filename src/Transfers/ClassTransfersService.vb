Imports DalbeBex.Transfers.Downloads
Imports DalbeBex.Transfers.Search
Imports DalbeBex.Transfers.Uploads


Namespace Transfers
Public Class ClassTransfersService

#Region "Declarations"
    ''' <summary>
    ''' Parsed while the object is being constructed, so the settings store must already hold this
    ''' key.
    ''' </summary>
    Private MaxDownloads As Integer = Integer.Parse(SettingsService.ReadWrite("Transfers.Downloads.MaxDownloadingSessions"))

    Public Initialized As New System.Threading.ManualResetEvent(False)
    Public StoppedRunning As New System.Threading.ManualResetEvent(False)

    Public DLStatus As DLStatus

#Region "Downloads"
    Private MyDownloadSessions As New ArrayList
    Private MyDownloadUIDispatcher As Downloads.UIDispatcher


    Private MyDownloadIDIndex As Integer
#End Region
#Region "Uploads"
    Public MyUploadServer As UploadServer
    Private MyUploadUIDispatcher As Uploads.UIDispatcher
#End Region


    Private MyPower As Power
    Private MySearchMan As SearchMan

#End Region

#Region "Parameters"
    ''' <summary>
    ''' Each session re-reads its own limits; the loop runs under the list's SyncRoot.
    ''' </summary>
    Public Sub ResetSettings()
        MaxDownloads = Integer.Parse(SettingsService.ReadWrite("Transfers.Downloads.MaxDownloadingSessions"))
        SyncLock MyDownloadSessions.SyncRoot
            For I As Integer = 0 To MyDownloadSessions.Count - 1
                Dim TheDLSes As DownloadSession = CType(MyDownloadSessions(I), DownloadSession)
                TheDLSes.ResetSettings()
            Next
        End SyncLock
    End Sub
#End Region

#Region "Methods"
    Public Sub New()
    End Sub

#Region "Downloads"
    ''' <summary>
    ''' Index must be from 0 to GetDLSesCount - 1, or ArrayList throws ArgumentOutOfRangeException.
    ''' </summary>
    Public Function GetDLSesAt(ByVal Index As Integer) As DownloadSession
        Return CType(MyDownloadSessions.Item(Index), DownloadSession)
    End Function
    Public Function GetDLSesCount() As Integer
        Return MyDownloadSessions.Count
    End Function
    Private Sub DLStatusChanged(ByVal TheDLSession As DownloadSession, ByVal TheNewStatus As Status.CurrentStatusEnum)

        ' IndexOf gives -1 once the session is no longer in the list, and that -1 is passed to the
        ' dispatcher unchanged.
        Dim ItemIndex As Integer = MyDownloadSessions.IndexOf(TheDLSession)

        MyDownloadUIDispatcher.ItemChanged(ItemIndex)
    End Sub
    Private Sub DLSizeChanged(ByVal TheDLSession As DownloadSession, ByVal TheNewSize As Int64)

        Dim ItemIndex As Integer = MyDownloadSessions.IndexOf(TheDLSession)

        MyDownloadUIDispatcher.ItemChanged(ItemIndex)
    End Sub
#End Region

#End Region

#Region "Debug.Writes"

    ''' <summary>
    ''' The call, including building its argument, is dropped unless the DebugTranfer symbol is
    ''' defined at compile time.
    ''' </summary>
    <Diagnostics.Conditional("DebugTranfer")> _
    Private Sub DebugWrite(ByVal Text As String)
        DebugService.Write("TransferService", Text, False)
    End Sub

    <Diagnostics.Conditional("DebugTranferSpeed")> _
    Private Sub DebugWritePref(ByVal Text As String)
        ' Static locals keep their values between calls. mFrequency holds the counter read at the
        ' end of the previous call, so the printed number is the ticks since that call returned;
        ' the first call prints the raw counter.
        Static mCounter As Long
        Static mFrequency As Long
        QueryPerformanceCounter(mCounter)
        DebugService.Write("TransferService.SPEED", "(" & mCounter - mFrequency & ") " & vbTab & vbTab & Text, True)
        QueryPerformanceCounter(mFrequency)
    End Sub
#End Region
End Class
End Namespace
