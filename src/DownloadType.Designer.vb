Partial Public Class DownloadType
    Inherits System.Windows.Forms.Form

    Private WithEvents Choice1 As DalbeBex.Controls.AdvButton
    Private WithEvents Choice2 As DalbeBex.Controls.AdvButton
    Private WithEvents Cancel As DalbeBex.Controls.AdvButton
    Private WithEvents Desc1, Desc2 As DalbeBex.Controls.Label

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Private Sub InitializeComponent()
        '
        'DownloadType
        '
        Me.ClientSize = New System.Drawing.Size(240, 294)
        Me.ControlBox = False
        Me.MinimizeBox = False
        Me.Text = "DownloadType"

    End Sub

End Class
