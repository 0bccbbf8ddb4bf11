' Exposes one item, a structure holding the transfer service's count of open download sessions, to
' a dispatcher through IDispatchable. Register stores the dispatcher and at once reports item 0 as
' changed, so the dispatcher can pull the current count; UnRegister drops the reference.
Imports DalbeBex.Controls.Dispatchers

Namespace Transfers
Public Class DLStatus
    Implements IDispatchable

    Private MyTransferSvc As ClassTransfersService
    Public MyDispatcher As Dispatcher

    Public Structure DLStatusStruct
        Public OpenDownloads As Integer
    End Structure

    Public Sub New(ByVal TheTransferSvc As ClassTransfersService)
        MyTransferSvc = TheTransferSvc
    End Sub

    ''' <summary>
    ''' Only index 0 exists, matching GetItemCount; the count is read fresh from the service on each
    ''' call, and any other index returns Nothing.
    ''' </summary>
    Public Function GetItemAt(ByVal Index As Integer) As Object Implements IDispatchable.GetItemAt
        If Index = 0 Then
            Dim TheStatus As DLStatusStruct
            TheStatus.OpenDownloads = MyTransferSvc.GetDLSesCount

            Return TheStatus
        Else
            Return Nothing
        End If

    End Function

    Public Function GetItemCount() As Integer Implements IDispatchable.GetItemCount
        Return 1
    End Function

    Public Sub Register(ByVal TheDispatcher As Controls.Dispatchers.Dispatcher) Implements IDispatchable.Register
        MyDispatcher = TheDispatcher
        TheDispatcher.ItemChanged(0)
    End Sub

    Public Sub UnRegister() Implements IDispatchable.UnRegister

        MyDispatcher = Nothing
    End Sub

End Class
End Namespace
