Namespace UI_Format
Partial Class WFormat_Boolean

    Friend WithEvents c_tbTrue As New UI_General.CText
    Friend WithEvents GroupBox1 As New UI_General.CGroupBox
    Friend WithEvents GroupBox2 As New UI_General.CGroupBox
    Friend WithEvents c_tbFalse As New UI_General.CText
    Friend WithEvents c_cbPresets As New UI_General.CComboBox
    Friend WithEvents Label1 As New IXTETO.general.CLabel

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.SuspendLayout()
        'c_tbTrue
        Me.c_tbTrue.Location = New System.Drawing.Point(8, 16)
        Me.c_tbTrue.Name = "c_tbTrue"
        Me.c_tbTrue.Size = New System.Drawing.Size(208, 20)
        Me.c_tbTrue.TabIndex = 0
        Me.c_tbTrue.Text = "TextBox1"
        'GroupBox1
        Me.GroupBox1.Controls.Add(Me.c_tbTrue)
        Me.GroupBox1.Location = New System.Drawing.Point(32, 64)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(232, 48)
        Me.GroupBox1.TabIndex = 1
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "TRUE"
        'GroupBox2
        Me.GroupBox2.Controls.Add(Me.c_tbFalse)
        Me.GroupBox2.Location = New System.Drawing.Point(32, 128)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(232, 48)
        Me.GroupBox2.TabIndex = 1
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "FALSE"
        'c_tbFalse
        Me.c_tbFalse.Location = New System.Drawing.Point(8, 16)
        Me.c_tbFalse.Name = "c_tbFalse"
        Me.c_tbFalse.Size = New System.Drawing.Size(208, 20)
        Me.c_tbFalse.TabIndex = 0
        Me.c_tbFalse.Text = "TextBox1"
        'c_cbPresets
        Me.c_cbPresets.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.c_cbPresets.Location = New System.Drawing.Point(96, 24)
        Me.c_cbPresets.Name = "c_cbPresets"
        Me.c_cbPresets.Size = New System.Drawing.Size(168, 21)
        Me.c_cbPresets.TabIndex = 2
        'Label1
        Me.Label1.Location = New System.Drawing.Point(32, 24)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(48, 16)
        Me.Label1.TabIndex = 3
        Me.Label1.Text = "Presets"
        'WFormat_Boolean
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.c_cbPresets)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.GroupBox2)
        Me.Name = "WFormat_Boolean"
        Me.Size = New System.Drawing.Size(296, 200)
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox2.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
End Namespace
