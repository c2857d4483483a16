Imports IXTETO.general
Imports IXTETO.UI_Page

Namespace backup


Partial Class WRestore
    Inherits CMargined

    Friend WithEvents c_lbBackups As New CListBox
    Friend WithEvents Label1 As New CLabel

    Private Sub InitializeComponent()
        Me.SuspendLayout()
        '
        'c_lbBackups
        '
        Me.c_lbBackups.Location = New System.Drawing.Point(15, 43)
        Me.c_lbBackups.Name = "c_lbBackups"
        Me.c_lbBackups.Size = New System.Drawing.Size(246, 212)
        Me.c_lbBackups.TabIndex = 0
        Me.c_lbBackups.p_BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.c_lbBackups.p_HeightMultiplier = 1.2
        Me.c_lbBackups.p_iLeftMargin = 3
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 18)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(161, 13)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "Choose a back up to restore from."
        '
        'WRestore
        '
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.c_lbBackups)
        Me.Name = "WRestore"
        Me.Size = New System.Drawing.Size(278, 271)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class


End Namespace
