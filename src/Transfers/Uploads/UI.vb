' Supplies upload display and pacing helpers. UIDispatcher turns each upload connection into a
' three-column list row. Status holds one upload's display state under a lock and raises
' StatusChanged when it changes, at most once per second through Process. SpeedLimit delays sends
' to hold a byte rate. ULStatus exposes a single summary item, the open upload count, to a
' dispatcher.
Option Explicit On
Option Strict On

Imports DalbeBex.Controls
Imports DalbeBex.Controls.Dispatchers
Imports System.Net
Imports System.Threading
Imports DalbeBex.Util.Timing

Namespace Transfers.Uploads

Public Class UIDispatcher
    Inherits Dispatcher

    Public Sub New(ByVal TheUIForm As FormMain, ByVal TheDispatchToObject As IDispatchTo, ByVal TheDispatchableObject As IDispatchable)
        MyBase.New(TheUIForm, TheDispatchToObject, TheDispatchableObject)
    End Sub

    ''' <summary>
    ''' The row is keyed by the connection itself. Its columns are the client name, or the host
    ''' endpoint when no client name is known, then the status text, then the file name.
    ''' </summary>
    Protected Overrides Function BuildItem(ByVal TheItem As Object) As Object
        Dim TheUL As UploadConnection
        TheUL = CType(TheItem, UploadConnection)

        Dim TextFont As New System.Drawing.Font("Tahoma", 8, Drawing.FontStyle.Regular)
        Dim Ent As New DalbeBex.Controls.AdvListView.Entry(3)
        Ent.Key = TheUL

        Dim TheCell As New DalbeBex.Controls.AdvListView.Cell(DalbeBex.Controls.AdvListView.Cell.Types.TextCell)
        If TheUL.MyStatus.Client = "" Then
            TheCell.TextCell = New DalbeBex.Controls.TextCell(TheUL.MyStatus.Host.ToString, TextFont)
        Else
            TheCell.TextCell = New DalbeBex.Controls.TextCell(TheUL.MyStatus.Client, TextFont)
        End If
        Ent.AddCell(TheCell)

        TheCell = New DalbeBex.Controls.AdvListView.Cell(New DalbeBex.Controls.TextCell(TheUL.MyStatus.GetCurrentStatus, TextFont))
        Ent.AddCell(TheCell)

        TheCell = New DalbeBex.Controls.AdvListView.Cell(New DalbeBex.Controls.TextCell(TheUL.MyStatus.FileName, TextFont))
        Ent.AddCell(TheCell)

        Return Ent
    End Function

End Class

Public Class Status

    Public Event StatusChanged(ByVal NewStatus As String)

    Private CurrentStatus As CurrentStatusEnum

    Private LastProcess As Date

    Private HostProp As IPEndPoint
    Private ClientProp As String = ""
    Private FileNameProp As String = ""
    Private QueuePosProp As Integer
    ''' <summary>
    ''' Set only by the Host setter and SetCurrentStatus; ProcessForce clears it when it reports.
    ''' </summary>
    Private StatusWasChanged As Boolean

    Public Enum CurrentStatusEnum
        Connecting
        Uploading
        Queued
    End Enum

    Public Property Host() As IPEndPoint
        Get
            SyncLock Me
                Return HostProp
            End SyncLock
        End Get
        Set(ByVal Value As IPEndPoint)
            SyncLock Me
                HostProp = Value
                StatusWasChanged = True
            End SyncLock
        End Set
    End Property

    Public Property FileName() As String
        Get
            SyncLock Me
                Return FileNameProp
            End SyncLock
        End Get
        Set(ByVal Value As String)
            SyncLock Me
                FileNameProp = Value
            End SyncLock
        End Set
    End Property

    Public Property Client() As String
        Get
            SyncLock Me
                Return ClientProp
            End SyncLock
        End Get
        Set(ByVal Value As String)
            SyncLock Me
                ClientProp = Value
            End SyncLock
        End Set
    End Property

    Public Property QueuePos() As Integer
        Get
            SyncLock Me
                Return QueuePosProp
            End SyncLock
        End Get
        Set(ByVal Value As Integer)
            SyncLock Me
                QueuePosProp = Value
            End SyncLock
        End Set
    End Property

    Public Function GetCurrentStatus() As String
        SyncLock Me
            If CurrentStatus = CurrentStatusEnum.Queued Then
                ' Example: Queued at position 3 reads "Queued 3"; other states show only the enum
                ' name.
                Return CurrentStatus.ToString & " " & QueuePosProp.ToString
            Else
                Return CurrentStatus.ToString
            End If
        End SyncLock
    End Function

    Public Sub SetCurrentStatus(ByVal TheNewStatus As CurrentStatusEnum)
        SyncLock Me
            CurrentStatus = TheNewStatus
            StatusWasChanged = True
        End SyncLock
    End Sub

    ''' <summary>
    ''' Throttles reporting so StatusChanged fires at most about once per second, however often this
    ''' is called.
    ''' </summary>
    Public Sub Process()
        Dim td As TimeSpan = Now.Subtract(LastProcess)
        If td.TotalSeconds >= 1 Then
            ProcessForce()
        End If
    End Sub

    Public Sub ProcessForce()
        Dim Changed As Boolean
        Dim TheStatus As String = ""
        ' The flag is read and cleared in one locked step, so a change is reported once.
        ' GetCurrentStatus takes the same lock again, which is allowed because SyncLock is
        ' re-entrant on one thread.
        SyncLock Me
            LastProcess = Now
            Changed = StatusWasChanged
            StatusWasChanged = False
            If Changed Then TheStatus = GetCurrentStatus()
        End SyncLock
        ' The event is raised after the lock is released, so handlers never run while holding this
        ' object's lock.
        If Changed Then
            RaiseEvent StatusChanged(TheStatus)
        End If
    End Sub

    '********************
    'TAGGED TRACE STATEMENTS
    '********************

    <Conditional("DebugUploadStatus")> _
    Private Sub DebugWrite(ByVal [Text] As String)
        ' Runs only in builds that define DebugUploadStatus, since the Conditional attribute drops
        ' calls otherwise.
        _Module.DebugService.Write("Transters.UL.Status", [Text], False)
    End Sub

End Class

''''''''''''''''''''''''''''
''' SPEED LIMIT CALSS
''''''''''''''''''''''''''''
Public Class SpeedLimit
    ''' <summary>
    ''' Stored as bytes per millisecond. Example: 10000 bytes per second becomes 10.
    ''' </summary>
    Private MyLimit As Double
    Private LastSendBytes As Integer
    Private LastSendMS As Integer

    Public Sub New(ByVal TheBytesPerS As Double)
        MyLimit = TheBytesPerS / 1000
    End Sub

    ''' <summary>
    ''' Sets the timing base; call before the first SendBytes so pacing starts from now.
    ''' </summary>
    Public Sub Reset()
        LastSendMS = Timing.NowMS
        LastSendBytes = 0
    End Sub

    ''' <summary>
    ''' Each call waits for the time earned by the previous call's byte count, not the current one.
    ''' Example: at 10 bytes/ms, a previous 5000 bytes gives 500 ms past LastSendMS. The schedule
    ''' advances by that 500 ms rather than jumping to the current time, so time lost to a slow
    ''' caller is made up by skipping later sleeps.
    ''' </summary>
    Public Sub SendBytes(ByVal ByteCount As Integer)
        ' LastSendBytes is the # of bytes sent from the last call to SendBytes
        ' Divide that by MyLimit to get the # of ms to sleep
        Dim i As Integer = CType(LastSendBytes / MyLimit, Integer)
        ' Sleep for a while so we can go slower
        ' Make sure we remember to sleep the right # of MS
        Dim LastSleep As Integer = LastSendMS + i - Timing.NowMS
        If LastSleep > 0 Then
            Thread.Sleep(LastSleep)
        End If
        LastSendBytes = ByteCount
        LastSendMS += i
    End Sub

    '********************
    '  TAGGED TRACING
    '********************
    <Conditional("DebugUploadSpeedLimit")> _
    Private Sub DebugWrite(ByVal [Text] As String)
        _Module.DebugService.Write("Transfers.UL.SpeedLimit", [Text], False)
    End Sub

End Class

Public Class ULStatus
    Implements IDispatchable

    Private MyUploadSvr As UploadServer
    Public MyDispatcher As Dispatcher

    Public Structure ULStatusStruct
        Public OpenUploads As Integer
    End Structure

    Public Sub New(ByVal theUploadSvr As UploadServer)
        MyUploadSvr = theUploadSvr
    End Sub

    ''' <summary>
    ''' Only index 0 exists; any other index yields Nothing.
    ''' </summary>
    Public Function GetItemAt(ByVal Index As Integer) As Object _
     Implements IDispatchable.GetItemAt
        If Index <> 0 Then Return Nothing

        Dim TheUplStatus As New ULStatusStruct
        ' Reads the live count from the upload server each time, so values are never cached.
        TheUplStatus.OpenUploads = MyUploadSvr.GetItemCount
        Return TheUplStatus
    End Function

    Public Function GetItemCount() As Integer Implements IDispatchable.GetItemCount
        Return 1
    End Function

    Public Sub Register(ByVal TheDispatcher As Dispatcher) Implements IDispatchable.Register
        MyDispatcher = TheDispatcher
        ' Signals item 0 right away so the new dispatcher shows the current count without waiting
        ' for a change.
        TheDispatcher.ItemChanged(0)
    End Sub

    Public Sub UnRegister() Implements IDispatchable.UnRegister
        MyDispatcher = Nothing
    End Sub

End Class
End Namespace
