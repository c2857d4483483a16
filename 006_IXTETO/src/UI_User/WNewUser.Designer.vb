Namespace UI_User
Partial Class WNewUser

    Friend WithEvents Label1 As New IXTETO.general.CLabel
    Friend WithEvents c_tbName As New IXTETO.UI_General.CTextBox(System.Windows.Forms.BorderStyle.None)
    Friend WithEvents Label2 As New IXTETO.general.CLabel
    Friend WithEvents c_tbPassword As New IXTETO.UI_General.CTextBox(System.Windows.Forms.BorderStyle.None)
    Friend WithEvents Label3 As New IXTETO.general.CLabel
    Friend WithEvents Label4 As New IXTETO.general.CLabel
    Friend WithEvents c_tbPasswordDuplicate As New IXTETO.UI_General.CTextBox(System.Windows.Forms.BorderStyle.None)
    Friend WithEvents Label5 As New IXTETO.general.CLabel

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing Then
                If Not (components Is Nothing) Then
                    components.Dispose()
                End If
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(4, 39)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(100, 23)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Name"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'c_tbName
        '
        Me.c_tbName.Location = New System.Drawing.Point(128, 62)
        Me.c_tbName.Name = "c_tbName"
        Me.c_tbName.TabStop = True
        Me.c_tbName.Size = New System.Drawing.Size(139, 20)
        Me.c_tbName.TabIndex = 1
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(22, 88)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(100, 23)
        Me.Label2.TabIndex = 0
        Me.Label2.Text = "Password"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label5
        '
        Me.Label5.Location = New System.Drawing.Point(22, 115)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(100, 23)
        Me.Label5.TabIndex = 0
        Me.Label5.Text = "Password Again"
        Me.Label5.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'c_tbPassword
        '
        Me.c_tbPassword.Location = New System.Drawing.Point(128, 88)
        Me.c_tbPassword.Name = "c_tbPassword"
        Me.c_tbPassword.TabStop = True
        Me.c_tbPassword.Size = New System.Drawing.Size(139, 20)
        Me.c_tbPassword.TabIndex = 2
        '
        'c_tbPasswordDuplicate
        '
        Me.c_tbPasswordDuplicate.Location = New System.Drawing.Point(128, 115)
        Me.c_tbPasswordDuplicate.Name = "c_tbPasswordDuplicate"
        Me.c_tbPasswordDuplicate.TabStop = True
        Me.c_tbPasswordDuplicate.Size = New System.Drawing.Size(139, 20)
        Me.c_tbPasswordDuplicate.TabIndex = 3
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(14, 9)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(312, 65)
        Me.Label3.TabIndex = 0
        Me.Label3.Text = "Please enter the new user's name and password.  You can leave the password blank." & _
            " A user's password can be changed at any time when they are logged in."
        '
        'Label4
        '
        Me.Label4.Location = New System.Drawing.Point(22, 59)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(100, 23)
        Me.Label4.TabIndex = 0
        Me.Label4.Text = "Name"
        Me.Label4.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'WNewUser
        '
        Me.Controls.Add(Me.c_tbPassword)
        Me.Controls.Add(Me.c_tbPasswordDuplicate)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.c_tbName)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label1)
        Me.Name = "WNewUser"
        Me.Size = New System.Drawing.Size(338, 148)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
End Namespace
