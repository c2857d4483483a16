Namespace UI_Format
Partial Class WFormat_None

    Friend WithEvents Label1 As New IXTETO.general.CLabel

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Private Sub InitializeComponent()
        Me.SuspendLayout()
        'Label1
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 20.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel)
        Me.Label1.ForeColor = System.Drawing.SystemColors.ControlDarkDark
        Me.Label1.AutoSize = False
        Me.Label1.Name = "Label1"
        Me.Label1.TabIndex = 0
        Me.Label1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Label1.Text = "No Format Information"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        'WFormat_None
        Me.Controls.Add(Me.Label1)
        Me.Name = "WFormat_None"
        Me.Size = New System.Drawing.Size(400, 200)
        Me.ResumeLayout(False)

    End Sub

End Class
End Namespace
