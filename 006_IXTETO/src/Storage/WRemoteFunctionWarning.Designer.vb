Imports IXTETO.general
Imports IXTETO.UI_General

Namespace Storage
   Partial Class WRemoteFunctionWarning
      Inherits System.Windows.Forms.Form

      Friend WithEvents Label1 As New CLabel
      Friend WithEvents c_btnCancel As New CButton
      Friend WithEvents c_btnDisconnect As New CButton
      Friend WithEvents c_timer As New Windows.Forms.Timer

      'NOTE: The following procedure is required by the Windows Form Designer
      'It can be modified using the Windows Form Designer.  
      'Do not modify it using the code editor.
      Private Sub InitializeComponent()
         Me.SuspendLayout()
         '
         'Label1
         '
         Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
         Label1.Location = New System.Drawing.Point(24, 24)
         Label1.Name = "Label1"
         Label1.Size = New System.Drawing.Size(280, 48)
         Label1.TabIndex = 0
         Label1.Text = "Accessing the data base. Please wait..."
         Label1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
         '
         'c_btnCancel
         '
         c_btnCancel.FlatStyle = System.Windows.Forms.FlatStyle.Popup
         c_btnCancel.Location = New System.Drawing.Point(107, 88)
         c_btnCancel.Name = "c_btnCancel"
         c_btnCancel.Size = New System.Drawing.Size(114, 24)
         c_btnCancel.TabIndex = 1
         c_btnCancel.Text = "Cancel Operation."
         '
         'c_btnDisconnect
         '
         c_btnDisconnect.FlatStyle = System.Windows.Forms.FlatStyle.Popup
         c_btnDisconnect.Location = New System.Drawing.Point(107, 123)
         c_btnDisconnect.Name = "c_btnDisconnect"
         c_btnDisconnect.Size = New System.Drawing.Size(114, 24)
         c_btnDisconnect.TabIndex = 1
         c_btnDisconnect.Text = "Disconnect."
         '
         'WModalWarning
         '
         Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
         Me.BackColor = System.Drawing.SystemColors.Window
         Me.ClientSize = New System.Drawing.Size(334, 170)
         Me.ControlBox = False
         Me.Controls.Add(c_btnCancel)
         Me.Controls.Add(c_btnDisconnect)
         Me.Controls.Add(Label1)
         Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
         Me.Name = "WModalWarning"
         Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
         Me.ResumeLayout(False)

      End Sub
   End Class
End Namespace
