' Reads the screen's horizontal and vertical DPI through coredll once, at construction. It turns
' them into whole-number multiples of 96 DPI, which X and Y apply to coordinates.
Namespace VGA
Public Class Scale


	Private Const BaseDPI As Integer = 96
	Private Const LOGPIXELSX As Long = 88
	Private Const LOGPIXELSY As Long = 90

	Private Declare Function GetDC Lib "coredll.dll" (ByVal hWnd As Integer) As Integer
	Private Declare Function ReleaseDC Lib "coredll.dll" (ByVal hWnd As Integer, ByVal hDC As Integer) As Integer
	Private Declare Function GetDeviceCaps Lib "Coredll.dll" (ByVal hdc As Integer, ByVal nIndex As Integer) As Integer

	Private MyXScale As Integer
	Private MyYScale As Integer
	Public IsHIDPI As Boolean

	Public Sub New()

		Dim h As Integer = GetDC(0)

		' Integer division: 192 DPI gives 2 while 131 gives 1, so only 192 or more counts as high
		' DPI.
		MyXScale = GetDeviceCaps(h, LOGPIXELSX) \ BaseDPI
		MyYScale = GetDeviceCaps(h, LOGPIXELSY) \ BaseDPI
		ReleaseDC(0, h)

		If MyXScale > 1 Or MyYScale > 1 Then
			IsHIDPI = True
		End If

    End Sub

	Public Function X(ByVal TheX As Integer) As Integer

		Return TheX * MyXScale

    End Function

	Public Function Y(ByVal TheY As Integer) As Integer

		Return TheY * MyYScale

    End Function

End Class

End Namespace
