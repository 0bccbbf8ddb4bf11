Partial Class Indemnification
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Friend WithEvents ButtonAccept As System.Windows.Forms.Button
    Friend WithEvents ButtonReject As System.Windows.Forms.Button
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.ButtonAccept = New System.Windows.Forms.Button
        Me.ButtonReject = New System.Windows.Forms.Button
        '
        'ButtonAccept
        '
        Me.ButtonAccept.Location = New System.Drawing.Point(8, 24)
        Me.ButtonAccept.Size = New System.Drawing.Size(96, 20)
        Me.ButtonAccept.Text = "I Agree"
        '
        'ButtonReject
        '
        Me.ButtonReject.Location = New System.Drawing.Point(112, 24)
        Me.ButtonReject.Size = New System.Drawing.Size(96, 20)
        Me.ButtonReject.Text = "I Don't Agree"
        '
        'Indemnification
        '
        Me.ClientSize = New System.Drawing.Size(214, 64)
        Me.Controls.Add(Me.ButtonAccept)
        Me.Controls.Add(Me.ButtonReject)
        Me.Text = "Share Responsibly"

    End Sub

End Class
