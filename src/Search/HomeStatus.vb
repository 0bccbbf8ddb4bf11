' Exposes one summary item, the number of searches held by the search service, to a dispatcher.
' The service calls ItemChanged(0) on MyDispatcher when its searches change, and the value can
' then be read back through GetItemAt.
Imports DalbeBex.Controls.Dispatchers
Imports System.Threading.Timer

Namespace Search
    Public Class HomeStatus
        Implements IDispatchable

        Private MySearchSvc As ClassSearchService
        Public MyDispatcher As Dispatcher

        Public Sub New(ByVal TheSearchSvc As ClassSearchService)
            MySearchSvc = TheSearchSvc
        End Sub

        Public Structure SearchStatusStruct
            Public OpenSearches As Integer
        End Structure

        Public Function GetItemAt(ByVal Index As Integer) As Object Implements IDispatchable.GetItemAt
            ' Only index 0 exists, matching GetItemCount; any other index gives Nothing.
            If Index <> 0 Then Return Nothing

            Dim OpenSearches As Integer
            ' Counts each entry in the service's list, so with three searches OpenSearches is 3.
            For i As Integer = 0 To Me.MySearchSvc.Searches.Count - 1
                Dim ts As ClassSearch = Me.MySearchSvc.Searches.Item(i)
                OpenSearches += 1
            Next i
            Dim ss As New SearchStatusStruct
            ss.OpenSearches = OpenSearches
            Return ss


        End Function

        Public Function GetItemCount() As Integer Implements IDispatchable.GetItemCount
            Return 1
        End Function

        Public Sub Register(ByVal TheDispatcher As DalbeBex.Controls.Dispatchers.Dispatcher) Implements IDispatchable.Register
            ' Registering publishes the current count straight away.
            Me.MyDispatcher = TheDispatcher
            TheDispatcher.ItemChanged(0)
        End Sub

        Public Sub UnRegister() Implements IDispatchable.UnRegister
            Me.MyDispatcher = Nothing
        End Sub

    End Class

End Namespace
