' Entry is one row: a key plus a growable array of cells, where Count tracks how many slots are in
' use. Entries groups entries with their integer counters.
Namespace Controls.AdvListView
    Public Class Entry
        Public Cells() As Cell
        Public Key As Object

        Private InitialSize As Integer
        Private Count As Integer

        Public Sub New(ByVal TheCellCount As Integer)
            InitialSize = TheCellCount
            Clear()
        End Sub

        Public Sub AddCell(ByVal TheCell As Cell)
            ' When the array is full, its capacity doubles (4 slots become 8), and an empty array
            ' grows to one slot.
            If Count = Cells.Length Then
                If Cells.Length = 0 Then
                    ReDim Cells(0)
                Else
                    ReDim Preserve Cells(Cells.Length * 2 - 1)
                End If
            End If

            Cells(Count) = TheCell
            Count += 1
        End Sub

        Public Sub Clear()
            Count = 0
            ReDim Cells(InitialSize - 1)
        End Sub

        Public Sub Consolidate()
            ' Trims Cells to exactly Count slots; with Count 0 the array becomes empty. Length
            ' then equals Count, so the next AddCell grows it.
            ReDim Preserve Cells(Count - 1)
        End Sub
    End Class

    Public Class Entries
        Public Entries As New ArrayList
        Public TopIndex As Integer
        Public DisplayedCount As Integer
        Public ItemsPerScreen As Integer
        Public TotalCount As Integer
    End Class
End Namespace
