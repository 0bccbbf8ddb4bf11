Partial Public Class FormExiting
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Friend WithEvents LabelExiting As System.Windows.Forms.Label

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.LabelExiting = New System.Windows.Forms.Label
        '
        'LabelExiting
        '
        Me.LabelExiting.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Bold)
        Me.LabelExiting.Location = New System.Drawing.Point(16, 16)
        Me.LabelExiting.Size = New System.Drawing.Size(160, 16)
        Me.LabelExiting.Text = "Exiting DalbeBex Pro"
        Me.LabelExiting.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'FormExiting
        '
        Me.BackColor = System.Drawing.Color.FromArgb(232, 232, 255)
        Me.ClientSize = New System.Drawing.Size(192, 48)
        Me.ControlBox = False
        Me.Controls.Add(Me.LabelExiting)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.MaximizeBox = False
        Me.MinimizeBox = False

    End Sub

End Class
