Namespace UI_Page
Partial Class WNameAndHint

    Friend WithEvents Label2 As New IXTETO.general.CLabel
    Friend WithEvents c_tbName As New IXTETO.UI_General.CText
    Friend WithEvents Label3 As New IXTETO.general.CLabel
    Friend WithEvents GroupBox1 As New IXTETO.UI_General.CGroupBox
    Friend WithEvents c_tbHint As New IXTETO.UI_General.CText
    Friend WithEvents Label5 As New IXTETO.general.CLabel

    Private Sub InitializeComponent()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(16, 8)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(56, 16)
        Me.Label2.TabIndex = 44
        Me.Label2.Text = "Name"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'c_tbName
        '
        Me.c_tbName.Location = New System.Drawing.Point(88, 8)
        Me.c_tbName.Name = "c_tbName"
        Me.c_tbName.Size = New System.Drawing.Size(176, 20)
        Me.c_tbName.TabIndex = 41
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(16, 40)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(56, 16)
        Me.Label3.TabIndex = 43
        Me.Label3.Text = "Hint"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'GroupBox1
        '
        Me.GroupBox1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBox1.Controls.Add(Me.c_tbHint)
        Me.GroupBox1.Controls.Add(Me.Label5)
        Me.GroupBox1.Location = New System.Drawing.Point(88, 40)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(495, 115)
        Me.GroupBox1.TabIndex = 49
        Me.GroupBox1.TabStop = False
        '
        'c_tbHint
        '
        Me.c_tbHint.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.c_tbHint.Location = New System.Drawing.Point(6, 40)
        Me.c_tbHint.Multiline = True
        Me.c_tbHint.Name = "c_tbHint"
        Me.c_tbHint.Size = New System.Drawing.Size(483, 69)
        Me.c_tbHint.TabIndex = 51
        '
        'Label5
        '
        Me.Label5.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label5.Location = New System.Drawing.Point(6, 16)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(471, 21)
        Me.Label5.TabIndex = 50
        Me.Label5.Text = "The hint appears with the view item whenever it appears."
        '
        'WNameAndHint
        '
        Me.c_tbName.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.c_tbHint.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.c_tbName)
        Me.Controls.Add(Me.Label3)
        Me.Name = "WNameAndHint"
        Me.Size = New System.Drawing.Size(591, 158)
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
End Namespace
