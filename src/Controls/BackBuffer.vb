' Owns one bitmap of the requested size; SetSize disposes the old bitmap before replacing it, so
' bitmaps returned earlier become unusable.
Namespace Controls
	Public Class BackBuffer
		Dim MyBMP As Bitmap

		Public Sub New(ByVal X As Integer, ByVal Y As Integer)
			SetSize(X, Y)
		End Sub 'New

		Public Sub SetSize(ByVal X As Integer, ByVal Y As Integer)
			If MyBMP IsNot Nothing Then MyBMP.Dispose()
			MyBMP = New Bitmap(X, Y)
		End Sub

		Public Function GetBitmap() As Bitmap
			Return MyBMP
		End Function
	End Class
End Namespace
