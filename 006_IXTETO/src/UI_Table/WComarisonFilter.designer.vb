Namespace UI_Table
Partial Class WComarisonFilter
#Region " Windows Form Designer generated code "

    Friend WithEvents c_tbValuePrimary As New IXTETO.UI_General.CText
    Friend WithEvents c_tbValueSecondary As New IXTETO.UI_General.CText
    Friend WithEvents c_rbLeft_NotEqual As New IXTETO.UI_General.CRadioButton
    Friend WithEvents c_rbLeft_Gr As New IXTETO.UI_General.CRadioButton
    Friend WithEvents c_rbLeft_GrEqu As New IXTETO.UI_General.CRadioButton
    Friend WithEvents c_rbRight_Less As New IXTETO.UI_General.CRadioButton
    Friend WithEvents c_rbRight_LessEqu As New IXTETO.UI_General.CRadioButton
    Friend WithEvents c_rbRight_Equ As New IXTETO.UI_General.CRadioButton
    Friend WithEvents GroupBox1 As New IXTETO.UI_General.CGroupBox
    Friend WithEvents GroupBox2 As New IXTETO.UI_General.CGroupBox
    Friend WithEvents c_lblAnd As New IXTETO.general.CLabel
    Friend WithEvents c_lblFilterName As New IXTETO.general.CLabel

    Public Overrides Overloads Sub SetWinName(ByVal sWinName As String)
        MyBase.SetWinName(sWinName)
        c_rbLeft_NotEqual.SetWinName(sWinName & ".rbNotEqual")

        c_tbValuePrimary.SetWinName(sWinName & ".tbValuePrimary")
        c_tbValueSecondary.SetWinName(sWinName & ".tbValueSecondary")
        c_rbLeft_Gr.SetWinName(sWinName & ".rbLeft_Gr")
        c_rbLeft_GrEqu.SetWinName(sWinName & ".rbLeft_GrEqu")
        c_rbRight_Less.SetWinName(sWinName & ".rbRight_Less")
        c_rbRight_LessEqu.SetWinName(sWinName & ".rbRight_LessEqu")
        c_rbRight_Equ.SetWinName(sWinName & ".rbRight_Equ")
        GroupBox1.SetWinName(sWinName & ".GroupBox1")
        GroupBox2.SetWinName(sWinName & ".GroupBox2")
        c_lblAnd.SetWinName(sWinName & ".c_lblAnd")
        c_lblFilterName.SetWinName(sWinName & ".c_lblFilterName")
    End Sub

    Public Overrides Overloads Sub ClearWinName()
        MyBase.ClearWinName()
        c_rbLeft_NotEqual.ClearWinName()

        c_tbValuePrimary.ClearWinName()
        c_tbValueSecondary.ClearWinName()
        c_rbLeft_Gr.ClearWinName()
        c_rbLeft_GrEqu.ClearWinName()
        c_rbRight_Less.ClearWinName()
        c_rbRight_LessEqu.ClearWinName()
        c_rbRight_Equ.ClearWinName()
        GroupBox1.ClearWinName()
        GroupBox2.ClearWinName()
        c_lblAnd.ClearWinName()
        c_lblFilterName.ClearWinName()
    End Sub


    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Private Sub InitializeComponent()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.SuspendLayout()
        '
        'c_tbValuePrimary
        '
        Me.c_tbValuePrimary.Location = New System.Drawing.Point(153, 19)
        Me.c_tbValuePrimary.Name = "c_tbValuePrimary"
        Me.c_tbValuePrimary.Size = New System.Drawing.Size(137, 20)
        Me.c_tbValuePrimary.TabIndex = 1
        Me.c_tbValuePrimary.TabStop = False
        '
        'c_tbValueSecondary
        '
        Me.c_tbValueSecondary.Location = New System.Drawing.Point(145, 19)
        Me.c_tbValueSecondary.Name = "c_tbValueSecondary"
        Me.c_tbValueSecondary.Size = New System.Drawing.Size(138, 20)
        Me.c_tbValueSecondary.TabIndex = 1
        '
        'c_rbLeft_Gr
        '
        Me.c_rbLeft_Gr.AutoSize = True
        Me.c_rbLeft_Gr.Checked = True
        Me.c_rbLeft_Gr.Location = New System.Drawing.Point(6, 9)
        Me.c_rbLeft_Gr.Name = "c_rbLeft_Gr"
        Me.c_rbLeft_Gr.Size = New System.Drawing.Size(78, 17)
        Me.c_rbLeft_Gr.TabIndex = 1
        Me.c_rbLeft_Gr.TabStop = True
        Me.c_rbLeft_Gr.Text = "Greater than"
        Me.c_rbLeft_Gr.UseVisualStyleBackColor = True
        '
        'c_rbLeft_GrEqu
        '
        Me.c_rbLeft_GrEqu.AutoSize = True
        Me.c_rbLeft_GrEqu.Location = New System.Drawing.Point(6, 32)
        Me.c_rbLeft_GrEqu.Name = "c_rbLeft_GrEqu"
        Me.c_rbLeft_GrEqu.Size = New System.Drawing.Size(137, 17)
        Me.c_rbLeft_GrEqu.TabIndex = 1
        Me.c_rbLeft_GrEqu.TabStop = True
        Me.c_rbLeft_GrEqu.Text = "Greater than or equal to"
        Me.c_rbLeft_GrEqu.UseVisualStyleBackColor = True
        '
        'c_rbLeft_NotEqual
        '
        Me.c_rbLeft_NotEqual.AutoSize = True
        Me.c_rbLeft_NotEqual.Location = New System.Drawing.Point(6, 55)
        Me.c_rbLeft_NotEqual.Name = "c_rbLeft_NotEqual"
        Me.c_rbLeft_NotEqual.Size = New System.Drawing.Size(137, 17)
        Me.c_rbLeft_NotEqual.TabIndex = 1
        Me.c_rbLeft_NotEqual.TabStop = True
        Me.c_rbLeft_NotEqual.Text = "Not equal to"
        Me.c_rbLeft_NotEqual.UseVisualStyleBackColor = True
        '
        'c_rbRight_Less
        '
        Me.c_rbRight_Less.AutoSize = True
        Me.c_rbRight_Less.Location = New System.Drawing.Point(6, 32)
        Me.c_rbRight_Less.Name = "c_rbRight_Less"
        Me.c_rbRight_Less.Size = New System.Drawing.Size(71, 17)
        Me.c_rbRight_Less.TabIndex = 3
        Me.c_rbRight_Less.TabStop = True
        Me.c_rbRight_Less.Text = "Less than"
        Me.c_rbRight_Less.UseVisualStyleBackColor = True
        '
        'c_rbRight_LessEqu
        '
        Me.c_rbRight_LessEqu.AutoSize = True
        Me.c_rbRight_LessEqu.Location = New System.Drawing.Point(6, 55)
        Me.c_rbRight_LessEqu.Name = "c_rbRight_LessEqu"
        Me.c_rbRight_LessEqu.Size = New System.Drawing.Size(124, 17)
        Me.c_rbRight_LessEqu.TabIndex = 3
        Me.c_rbRight_LessEqu.TabStop = True
        Me.c_rbRight_LessEqu.Text = "Less than or equal to"
        Me.c_rbRight_LessEqu.UseVisualStyleBackColor = True
        '
        'c_rbRight_Equ
        '
        Me.c_rbRight_Equ.AutoSize = True
        Me.c_rbRight_Equ.Checked = True
        Me.c_rbRight_Equ.Location = New System.Drawing.Point(6, 9)
        Me.c_rbRight_Equ.Name = "c_rbRight_Equ"
        Me.c_rbRight_Equ.Size = New System.Drawing.Size(64, 17)
        Me.c_rbRight_Equ.TabIndex = 3
        Me.c_rbRight_Equ.TabStop = True
        Me.c_rbRight_Equ.Text = "Equal to"
        Me.c_rbRight_Equ.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.c_tbValuePrimary)
        Me.GroupBox1.Controls.Add(Me.c_rbLeft_Gr)
        Me.GroupBox1.Controls.Add(Me.c_rbLeft_GrEqu)
        Me.GroupBox1.Controls.Add(Me.c_rbLeft_NotEqual)
        Me.GroupBox1.Location = New System.Drawing.Point(3, 7)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(301, 79)
        Me.GroupBox1.TabIndex = 4
        Me.GroupBox1.TabStop = False
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.c_tbValueSecondary)
        Me.GroupBox2.Controls.Add(Me.c_rbRight_Less)
        Me.GroupBox2.Controls.Add(Me.c_rbRight_LessEqu)
        Me.GroupBox2.Controls.Add(Me.c_rbRight_Equ)
        Me.GroupBox2.Location = New System.Drawing.Point(382, 7)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(296, 79)
        Me.GroupBox2.TabIndex = 4
        Me.GroupBox2.TabStop = False
        '
        'c_lblAnd
        '
        Me.c_lblAnd.AutoSize = True
        Me.c_lblAnd.Font = New System.Drawing.Font("Microsoft Sans Serif", 18.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.c_lblAnd.Location = New System.Drawing.Point(310, 25)
        Me.c_lblAnd.Name = "c_lblAnd"
        Me.c_lblAnd.Size = New System.Drawing.Size(66, 29)
        Me.c_lblAnd.TabIndex = 5
        Me.c_lblAnd.Text = "AND"
        '
        'c_lblFilterName
        '
        Me.c_lblFilterName.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.c_lblFilterName.Font = New System.Drawing.Font("Microsoft Sans Serif", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.c_lblFilterName.Location = New System.Drawing.Point(143, 94)
        Me.c_lblFilterName.Name = "c_lblFilterName"
        Me.c_lblFilterName.Size = New System.Drawing.Size(391, 25)
        Me.c_lblFilterName.TabIndex = 6
        Me.c_lblFilterName.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'WComarisonFilter
        '
        Me.Controls.Add(Me.c_lblFilterName)
        Me.Controls.Add(Me.c_lblAnd)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.Name = "WComarisonFilter"
        Me.Size = New System.Drawing.Size(682, 130)
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

#End Region

End Class
End Namespace
