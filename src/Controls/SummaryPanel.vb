Option Explicit On
Option Strict On

Imports System.Drawing
Imports System.Windows.Forms

Namespace Controls
    ''' <summary>
    ''' The Home summary: holds the status labels and stacks them top to bottom in the order they
    ''' were added (Controls.Add), each as wide as the panel less a margin. A label keeps the height
    ''' it has; with AutoHeight it grows or shrinks on paint, and the labels under it move with it.
    ''' The background picture is drawn by the panel and, so it shows behind their text, by every
    ''' Label on it at the same place.
    ''' </summary>
    Public Class SummaryPanel
        Inherits Control

        Private MyBackground As Bitmap
        ''' <summary>
        ''' Top left corner of the background in panel coordinates; it is drawn at its own size.
        ''' </summary>
        Private MyBackgroundPoint As Point
        ''' <summary>
        ''' Set while ArrangeLabels moves the labels, whose Resize events would call it again.
        ''' </summary>
        Private Arranging As Boolean

        ''' <summary>
        ''' Nothing removes the picture.
        ''' </summary>
        Public Sub SetBackground(ByVal TheBackground As Bitmap, ByVal ThePoint As Point)
            MyBackground = TheBackground
            MyBackgroundPoint = ThePoint
            ArrangeLabels(True)
            Me.Invalidate()
        End Sub

        ''' <summary>
        ''' Places every child below the one before it. When a child moves, or when Force is set,
        ''' a Label is given the background again, offset by its own position.
        ''' </summary>
        Private Sub ArrangeLabels(ByVal Force As Boolean)
            If Arranging Then Exit Sub
            Arranging = True
            Try
                Dim Margin As Integer = _Module.Scale.X(4)
                Dim Gap As Integer = _Module.Scale.Y(6)
                Dim NextTop As Integer = _Module.Scale.Y(4)

                For Each Child As Control In Me.Controls
                    Dim Moved As Boolean = Child.Left <> Margin Or Child.Top <> NextTop
                    Child.SetBounds(Margin, NextTop, Me.ClientSize.Width - Margin * 2, Child.Height)

                    If (Moved Or Force) And TypeOf Child Is Label Then
                        If MyBackground Is Nothing Then
                            DirectCast(Child, Label).ClearBackPicture()
                        Else
                            DirectCast(Child, Label).SetBackPicture(MyBackground, MyBackgroundPoint.X - Child.Left, MyBackgroundPoint.Y - Child.Top)
                        End If
                    End If

                    NextTop += Child.Height + Gap
                Next
            Finally
                Arranging = False
            End Try
        End Sub

        Private Sub Child_Resize(ByVal sender As Object, ByVal e As System.EventArgs)
            ArrangeLabels(False)
        End Sub

        Protected Overrides Sub OnControlAdded(ByVal e As ControlEventArgs)
            AddHandler e.Control.Resize, AddressOf Child_Resize
            ArrangeLabels(True)
            MyBase.OnControlAdded(e)
        End Sub

        Protected Overrides Sub OnControlRemoved(ByVal e As ControlEventArgs)
            RemoveHandler e.Control.Resize, AddressOf Child_Resize
            ArrangeLabels(False)
            MyBase.OnControlRemoved(e)
        End Sub

        Protected Overrides Sub OnResize(ByVal e As System.EventArgs)
            ArrangeLabels(False)
            Me.Invalidate()
            MyBase.OnResize(e)
        End Sub

        ''' <summary>
        ''' OnPaint fills the whole control, so erasing the background first would only add flicker.
        ''' </summary>
        Protected Overrides Sub OnPaintBackground(ByVal e As PaintEventArgs)
        End Sub

        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            Dim GX As Graphics = Graphics.FromImage(_Module.BackBuffer.GetBitmap)
            GX.Clip = New Region(e.ClipRectangle)

            GX.FillRectangle(New SolidBrush(Me.BackColor), 0, 0, Me.Width, Me.Height)
            If Not MyBackground Is Nothing Then
                ' Pixel for pixel, as Label draws its back picture, whatever the image's resolution.
                GX.DrawImage(MyBackground, New Rectangle(MyBackgroundPoint.X, MyBackgroundPoint.Y, MyBackground.Width, MyBackground.Height), New Rectangle(0, 0, MyBackground.Width, MyBackground.Height), GraphicsUnit.Pixel)
            End If
            GX.Dispose()

            e.Graphics.DrawImage(_Module.BackBuffer.GetBitmap, 0, 0)
            MyBase.OnPaint(e)
        End Sub
    End Class
End Namespace
