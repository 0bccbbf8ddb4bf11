Option Explicit On
Option Strict On

Imports System.Drawing
Imports System.Windows.Forms

Namespace Controls
    ''' <summary>
    ''' A horizontal rule between two parts of a panel: a dark line with a light one under it,
    ''' across the whole width and centred in the height. The owner sets the size; the line is
    ''' Scale.Y(1) thick each.
    ''' </summary>
    Public Class Separator
        Inherits Control

        Private DarkColor As Color = Color.FromArgb(160, 160, 160)
        Private LightColor As Color = Color.White

        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            Dim Thickness As Integer = _Module.Scale.Y(1)
            ' For example, a height of 8 puts the dark line on row 3 and the light one on row 4.
            Dim LineTop As Integer = (Me.Height - Thickness * 2) \ 2

            e.Graphics.FillRectangle(New SolidBrush(Me.BackColor), 0, 0, Me.Width, Me.Height)
            e.Graphics.FillRectangle(New SolidBrush(DarkColor), 0, LineTop, Me.Width, Thickness)
            e.Graphics.FillRectangle(New SolidBrush(LightColor), 0, LineTop + Thickness, Me.Width, Thickness)
            MyBase.OnPaint(e)
        End Sub

        ''' <summary>
        ''' OnPaint fills the whole control, so erasing the background first would only add flicker.
        ''' </summary>
        Protected Overrides Sub OnPaintBackground(ByVal e As PaintEventArgs)
        End Sub

        ''' <summary>
        ''' The line depends on the size, so a resize repaints all of it.
        ''' </summary>
        Protected Overrides Sub OnResize(ByVal e As System.EventArgs)
            Me.Invalidate()
            MyBase.OnResize(e)
        End Sub
    End Class
End Namespace
