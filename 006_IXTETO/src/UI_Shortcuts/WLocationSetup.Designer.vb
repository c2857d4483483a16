Namespace UI_Shortcuts
Partial Class WLocationSetup

    Friend WithEvents c_rbLocal As New IXTETO.UI_General.CRadioButton
    Friend WithEvents c_rbGlobal As New IXTETO.UI_General.CRadioButton
    Friend WithEvents c_groupbox As New IXTETO.UI_General.CGroupBox
    Friend WithEvents Label1 As New IXTETO.general.CLabel
    Friend WithEvents Label2 As New IXTETO.general.CLabel
    Friend WithEvents c_tnName As New IXTETO.UI_General.CTextBox(System.Windows.Forms.BorderStyle.None)

    Private Sub InitializeComponent()
        Me.c_groupbox.SuspendLayout()
        Me.SuspendLayout()
        '
        'c_rbLocal
        '
        Me.c_rbLocal.Location = New System.Drawing.Point(6, 19)
        Me.c_rbLocal.Name = "c_rbLocal"
        Me.c_rbLocal.Size = New System.Drawing.Size(128, 24)
        Me.c_rbLocal.TabIndex = 0
        Me.c_rbLocal.Text = "Local"
        '
        'c_rbGlobal
        '
        Me.c_rbGlobal.Location = New System.Drawing.Point(6, 49)
        Me.c_rbGlobal.Name = "c_rbGlobal"
        Me.c_rbGlobal.Size = New System.Drawing.Size(144, 24)
        Me.c_rbGlobal.TabIndex = 0
        Me.c_rbGlobal.Text = "Global"
        '
        'c_groupbox
        '
        Me.c_groupbox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.c_groupbox.Controls.Add(Me.c_rbGlobal)
        Me.c_groupbox.Controls.Add(Me.c_rbLocal)
        Me.c_groupbox.Location = New System.Drawing.Point(16, 56)
        Me.c_groupbox.Name = "c_groupbox"
        Me.c_groupbox.Size = New System.Drawing.Size(440, 88)
        Me.c_groupbox.TabIndex = 1
        Me.c_groupbox.TabStop = False
        Me.c_groupbox.Text = "Should 'Shortcut' By made local or global?"
        '
        'Label1
        '
        Me.Label1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label1.Location = New System.Drawing.Point(16, 152)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(432, 29)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "If a Shortcut is made global then it will appear in the 'Locations' menu of all u" & _
        "sers of the data base. If it is made local it will only appear in your own Locat" & _
        "ions' menu."
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(16, 20)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(102, 24)
        Me.Label2.TabIndex = 3
        Me.Label2.Text = "Shortcut Name"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'c_tnName
        '
        Me.c_tnName.Location = New System.Drawing.Point(116, 24)
        Me.c_tnName.Name = "c_tnName"
        Me.c_tnName.Size = New System.Drawing.Size(340, 20)
        Me.c_tnName.TabIndex = 4
        Me.c_tnName.Text = "TextBox1"
        Me.c_tnName.p_BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        '
        'WLocationSetup
        '
        Me.Controls.Add(Me.c_tnName)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.c_groupbox)
        Me.Name = "WLocationSetup"
        Me.Size = New System.Drawing.Size(464, 194)
        Me.c_groupbox.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
End Namespace
