' A cell holds either a TextCell or a Bitmap, and Type says which one; the constructors that take
' content set Type to match it.
Namespace Controls.AdvListView
    Public Class Cell
        Public Enum Types
            TextCell
            Bitmap
        End Enum

        Public Type As Types
        Public Image As Bitmap
        Public TextCell As TextCell

        ''' <summary>
        ''' Sets only the type, so both Image and TextCell stay Nothing.
        ''' </summary>
        Public Sub New(ByVal TheType As Types)
            Type = TheType
        End Sub

        Public Sub New(ByVal TheTextCell As TextCell)
            Type = Types.TextCell
            Me.TextCell = TheTextCell
            Me.TextCell.BackColor = Color.Transparent
        End Sub

        Public Sub New(ByVal TheImage As Bitmap)
            Type = Types.Bitmap
            Image = TheImage
        End Sub
    End Class
End Namespace
