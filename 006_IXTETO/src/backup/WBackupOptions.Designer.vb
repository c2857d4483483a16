Namespace backup
Partial Public Class WBackupOptions

  Friend WithEvents c_cbBackupEnabled As New UI_General.CCheckBox
  Friend WithEvents c_cbNotParticipating As New UI_General.CCheckBox
  Friend WithEvents Label1 As New general.CLabel

  Private Sub InitializeComponent()
    Me.SuspendLayout()
    '
    'cbBackupEnabled
    '
    Me.c_cbBackupEnabled.AutoSize = True
    Me.c_cbBackupEnabled.Location = New System.Drawing.Point(23, 8)
    Me.c_cbBackupEnabled.Name = "c_cbBackupEnabled"
    Me.c_cbBackupEnabled.Size = New System.Drawing.Size(258, 17)
    Me.c_cbBackupEnabled.TabIndex = 0
    Me.c_cbBackupEnabled.Text = "Daily Automatic Backup Enabled "
    '
    'cbNotParticipating
    '
    Me.c_cbNotParticipating.AutoSize = True
    Me.c_cbNotParticipating.Location = New System.Drawing.Point(23, 43)
    Me.c_cbNotParticipating.Name = "c_cbNotParticipating"
    Me.c_cbNotParticipating.Size = New System.Drawing.Size(426, 17)
    Me.c_cbNotParticipating.TabIndex = 0
    Me.c_cbNotParticipating.Text = "Disable local participation in Automatic Backup"
    '
    'Label1
    '
    Me.Label1.Location = New System.Drawing.Point(23, 73)
    Me.Label1.Name = "Label1"
    Me.Label1.Size = New System.Drawing.Size(426, 35)
    Me.Label1.TabIndex = 1
    Me.Label1.Text = "See the help links below for an explanation of these options and a general explana" & _
        "tion of backup and restore."
    '
    'BackupOptions
    '
    Me.Controls.Add(Me.Label1)
    Me.Controls.Add(Me.c_cbNotParticipating)
    Me.Controls.Add(Me.c_cbBackupEnabled)
    Me.Name = "BackupOptions"
    Me.Size = New System.Drawing.Size(471, 127)
    Me.ResumeLayout(False)
    Me.PerformLayout()

  End Sub

End Class
End Namespace
