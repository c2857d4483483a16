Option Strict On
Option Explicit On 
Namespace UI_User
    Partial Friend Class WLogOn
        Inherits IXTETO.UI_Page.CMargined

        '*************************************************
        '    Control Declaration

        Friend WithEvents Label1 As IXTETO.general.CLabel = New IXTETO.general.CLabel()
        Friend WithEvents c_cmbUsers As IXTETO.UI_General.CComboBox = New IXTETO.UI_General.CComboBox()
        Friend WithEvents labelPassword As IXTETO.general.CLabel = New IXTETO.general.CLabel()
        Friend WithEvents c_tbPassword As IXTETO.UI_General.CTextBox = New IXTETO.UI_General.CTextBox(System.Windows.Forms.BorderStyle.None)
        Friend WithEvents c_cbRememberPassword As IXTETO.UI_General.CCheckBox = New IXTETO.UI_General.CCheckBox()

        'NOTE: The following procedure is required by the Windows Form Designer
        'It can be modified using the Windows Form Designer.  
        'Do not modify it using the code editor.
        Private Sub InitializeComponent()
            Me.SuspendLayout()
            '
            'Label1
            '
            Me.Label1.Location = New System.Drawing.Point(8, 35)
            Me.Label1.Name = "Label1"
            Me.Label1.AutoSize = False
            Me.Label1.Size = New System.Drawing.Size(70, 20)
            Me.Label1.TabIndex = 0
            Me.Label1.Text = "User"
            Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleRight
            '
            'LabelPassord
            '
            Me.labelPassword.Location = New System.Drawing.Point(8, 62)
            Me.labelPassword.Name = "LabelPassord"
            Me.labelPassword.AutoSize = False
            Me.labelPassword.Size = New System.Drawing.Size(70, 20)
            Me.labelPassword.TabIndex = 1
            Me.labelPassword.Text = "Password"
            Me.labelPassword.TextAlign = System.Drawing.ContentAlignment.MiddleRight
            '
            'c_cmbUsers
            ' 
            Me.c_cmbUsers.Location = New System.Drawing.Point(86, 34)
            Me.c_cmbUsers.Name = "c_cmbUsers"
            Me.c_cmbUsers.Size = New System.Drawing.Size(195, 20)
            Me.c_cmbUsers.TabIndex = 2
            Me.c_cmbUsers.Text = "ComboBox1"
            Me.c_cmbUsers.p_bIsTextEditable = False
            Me.c_cmbUsers.TabStop = True
            '
            'c_tbPassword
            '
            Me.c_tbPassword.Location = New System.Drawing.Point(86, 62)
            Me.c_tbPassword.Name = "c_tbPassword"
            Me.c_tbPassword.Size = New System.Drawing.Size(200, 20)
            Me.c_tbPassword.TabIndex = 3
            Me.c_tbPassword.TabStop = True
            Me.c_tbPassword.p_bIsPassword = True
            '
            'c_cbRememberPassword
            '
            Me.c_cbRememberPassword.Location = New System.Drawing.Point(85, 90)
            Me.c_cbRememberPassword.Name = "c_cbRememberPassword"
            Me.c_cbRememberPassword.Size = New System.Drawing.Size(200, 20)
            Me.c_cbRememberPassword.Text = "Remember password."
            Me.c_cbRememberPassword.TabIndex = 4
            Me.c_cbRememberPassword.TabStop = True
            '
            'WLogOn
            '
            Me.Controls.Add(Me.c_cmbUsers)
            Me.Controls.Add(Me.Label1)
            Me.Controls.Add(Me.c_tbPassword)
            Me.Controls.Add(Me.labelPassword)
            Me.Controls.Add(Me.c_cbRememberPassword)
            Me.Name = "WLogOn"
            Me.Size = New System.Drawing.Size(320, 130)
            Me.ResumeLayout(False)

        End Sub

    End Class
End Namespace
