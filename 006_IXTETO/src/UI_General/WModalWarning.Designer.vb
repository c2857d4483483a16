Imports IXTETO.general

Namespace UI_General
Partial Public Class WModalWarning
    Inherits System.Windows.Forms.Form

    Friend WithEvents Label1 As New CLabel
    Friend WithEvents c_btnCancel As New CButton
    Friend WithEvents c_timer As New System.Windows.Forms.Timer

    Private Sub InitializeComponent()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(24, 24)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(280, 48)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Accessing the data base. Please wait..."
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'c_btnCancel
        '
        Me.c_btnCancel.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.c_btnCancel.Location = New System.Drawing.Point(112, 88)
        Me.c_btnCancel.Name = "c_btnCancel"
        Me.c_btnCancel.Size = New System.Drawing.Size(104, 24)
        Me.c_btnCancel.TabIndex = 1
        Me.c_btnCancel.Text = "Cancel"
        '
        'WModalWarning
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.BackColor = System.Drawing.SystemColors.Window
        Me.ClientSize = New System.Drawing.Size(334, 134)
        Me.ControlBox = False
        Me.Controls.Add(Me.c_btnCancel)
        Me.Controls.Add(Me.Label1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.Name = "WModalWarning"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.ResumeLayout(False)

    End Sub 'InitializeComponent

End Class
End Namespace
