Imports IXTETO.UI_General

Namespace Datagrid
	Partial Class WEditSortOrder
		Inherits IXTETO.UI_Page.CMargined

#Region "Windows Form Designer generated code"

		Friend WithEvents c_cbFieldOne As New CComboBox
		Friend WithEvents c_rbOneAsc As New CRadioButton
		Friend WithEvents c_rbOneDesc As New CRadioButton
		Friend WithEvents c_cbFieldTwo As New CComboBox
		Friend WithEvents c_cbFieldThree As New CComboBox
		Friend WithEvents Label1 As New IXTETO.general.CLabel
		Friend WithEvents Label2 As New IXTETO.general.CLabel
		Friend WithEvents c_rbTwoAsc As New CRadioButton
		Friend WithEvents c_rbTwoDesc As New CRadioButton
		Friend WithEvents c_rbThreeAsc As New CRadioButton
		Friend WithEvents c_rbThreeDesc As New CRadioButton
		Friend WithEvents Label3 As New IXTETO.general.CLabel
		Friend WithEvents GroupBox1 As New CGroupBox
		Friend WithEvents GroupBox2 As New CGroupBox
		Friend WithEvents GroupBox3 As New CGroupBox

		Private Sub InitializeComponent()
			GroupBox1.SuspendLayout()
			GroupBox2.SuspendLayout()
			GroupBox3.SuspendLayout()
			Me.SuspendLayout()
			'
			'c_cbFieldOne
			'
			Me.c_cbFieldOne.Location = New System.Drawing.Point(21, 19)
			Me.c_cbFieldOne.Name = "c_cbFieldOne"
			Me.c_cbFieldOne.Size = New System.Drawing.Size(214, 21)
			Me.c_cbFieldOne.TabIndex = 0
			'
			'c_rbOneAsc
			'
			Me.c_rbOneAsc.AutoSize = True
			Me.c_rbOneAsc.Location = New System.Drawing.Point(251, 23)
			Me.c_rbOneAsc.Name = "c_rbOneAsc"
			Me.c_rbOneAsc.Size = New System.Drawing.Size(75, 17)
			Me.c_rbOneAsc.TabIndex = 1
			Me.c_rbOneAsc.Text = "Ascending"
			Me.c_rbOneAsc.UseVisualStyleBackColor = True
			'
			'c_rbOneDesc
			'
			Me.c_rbOneDesc.AutoSize = True
			Me.c_rbOneDesc.Location = New System.Drawing.Point(332, 23)
			Me.c_rbOneDesc.Name = "c_rbOneDesc"
			Me.c_rbOneDesc.Size = New System.Drawing.Size(82, 17)
			Me.c_rbOneDesc.TabIndex = 1
			Me.c_rbOneDesc.TabStop = True
			Me.c_rbOneDesc.Text = "Descending"
			Me.c_rbOneDesc.UseVisualStyleBackColor = True
			'
			'c_cbFieldTwo
			'
			Me.c_cbFieldTwo.Location = New System.Drawing.Point(21, 19)
			Me.c_cbFieldTwo.Name = "c_cbFieldTwo"
			Me.c_cbFieldTwo.Size = New System.Drawing.Size(214, 21)
			Me.c_cbFieldTwo.TabIndex = 0
			'
			'c_cbFieldThree
			'
			Me.c_cbFieldThree.Location = New System.Drawing.Point(21, 18)
			Me.c_cbFieldThree.Name = "c_cbFieldThree"
			Me.c_cbFieldThree.Size = New System.Drawing.Size(214, 21)
			Me.c_cbFieldThree.TabIndex = 0
			'
			'Label1
			'
			Me.Label1.AutoSize = True
			Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
			Me.Label1.Location = New System.Drawing.Point(27, 71)
			Me.Label1.Name = "Label1"
			Me.Label1.Size = New System.Drawing.Size(54, 25)
			Me.Label1.TabIndex = 2
			Me.Label1.Text = "then"
			'
			'Label2
			'
			Me.Label2.AutoSize = True
			Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
			Me.Label2.Location = New System.Drawing.Point(27, 131)
			Me.Label2.Name = "Label2"
			Me.Label2.Size = New System.Drawing.Size(54, 25)
			Me.Label2.TabIndex = 2
			Me.Label2.Text = "then"
			'
			'c_rbTwoAsc
			'
			Me.c_rbTwoAsc.AutoSize = True
			Me.c_rbTwoAsc.Location = New System.Drawing.Point(251, 19)
			Me.c_rbTwoAsc.Name = "c_rbTwoAsc"
			Me.c_rbTwoAsc.Size = New System.Drawing.Size(75, 17)
			Me.c_rbTwoAsc.TabIndex = 2
			Me.c_rbTwoAsc.Text = "Ascending"
			Me.c_rbTwoAsc.UseVisualStyleBackColor = True
			'
			'c_rbTwoDesc
			'
			Me.c_rbTwoDesc.AutoSize = True
			Me.c_rbTwoDesc.Location = New System.Drawing.Point(332, 19)
			Me.c_rbTwoDesc.Name = "c_rbTwoDesc"
			Me.c_rbTwoDesc.Size = New System.Drawing.Size(82, 17)
			Me.c_rbTwoDesc.TabIndex = 2
			Me.c_rbTwoDesc.Text = "Descending"
			Me.c_rbTwoDesc.UseVisualStyleBackColor = True
			'
			'c_rbThreeAsc
			'
			Me.c_rbThreeAsc.AutoSize = True
			Me.c_rbThreeAsc.p_Checked = True
			Me.c_rbThreeAsc.Location = New System.Drawing.Point(251, 19)
			Me.c_rbThreeAsc.Name = "c_rbThreeAsc"
			Me.c_rbThreeAsc.Size = New System.Drawing.Size(75, 17)
			Me.c_rbThreeAsc.TabIndex = 3
			Me.c_rbThreeAsc.TabStop = True
			Me.c_rbThreeAsc.Text = "Ascending"
			Me.c_rbThreeAsc.UseVisualStyleBackColor = True
			'
			'c_rbThreeDesc
			'
			Me.c_rbThreeDesc.AutoSize = True
			Me.c_rbThreeDesc.Location = New System.Drawing.Point(332, 19)
			Me.c_rbThreeDesc.Name = "c_rbThreeDesc"
			Me.c_rbThreeDesc.Size = New System.Drawing.Size(82, 17)
			Me.c_rbThreeDesc.TabIndex = 3
			Me.c_rbThreeDesc.Text = "Descending"
			Me.c_rbThreeDesc.UseVisualStyleBackColor = True
			'
			'Label3
			'
			Me.Label3.AutoSize = True
			Me.Label3.Font = New System.Drawing.Font("Microsoft Sans Serif", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
			Me.Label3.Location = New System.Drawing.Point(1, 19)
			Me.Label3.Name = "Label3"
			Me.Label3.Size = New System.Drawing.Size(80, 25)
			Me.Label3.TabIndex = 2
			Me.Label3.Text = "Sort by"
			'
			'GroupBox1
			'
			Me.GroupBox1.Controls.Add(Me.c_cbFieldOne)
			Me.GroupBox1.Controls.Add(Me.c_rbOneAsc)
			Me.GroupBox1.Controls.Add(Me.c_rbOneDesc)
			Me.GroupBox1.Location = New System.Drawing.Point(87, 3)
			Me.GroupBox1.Name = "GroupBox1"
			Me.GroupBox1.Size = New System.Drawing.Size(449, 51)
			Me.GroupBox1.TabIndex = 4
			Me.GroupBox1.TabStop = False
			'
			'GroupBox2
			'
			Me.GroupBox2.Controls.Add(Me.c_cbFieldTwo)
			Me.GroupBox2.Controls.Add(Me.c_rbTwoAsc)
			Me.GroupBox2.Controls.Add(Me.c_rbTwoDesc)
			Me.GroupBox2.Location = New System.Drawing.Point(87, 60)
			Me.GroupBox2.Name = "GroupBox2"
			Me.GroupBox2.Size = New System.Drawing.Size(449, 51)
			Me.GroupBox2.TabIndex = 4
			Me.GroupBox2.TabStop = False
			'
			'GroupBox3
			'
			Me.GroupBox3.Controls.Add(Me.c_cbFieldThree)
			Me.GroupBox3.Controls.Add(Me.c_rbThreeAsc)
			Me.GroupBox3.Controls.Add(Me.c_rbThreeDesc)
			Me.GroupBox3.Location = New System.Drawing.Point(87, 117)
			Me.GroupBox3.Name = "GroupBox3"
			Me.GroupBox3.Size = New System.Drawing.Size(449, 51)
			Me.GroupBox3.TabIndex = 4
			Me.GroupBox3.TabStop = False
			'
			'WEditSortOrder
			'
			Me.Controls.Add(Me.GroupBox3)
			Me.Controls.Add(Me.GroupBox2)
			Me.Controls.Add(Me.GroupBox1)
			Me.Controls.Add(Me.Label2)
			Me.Controls.Add(Me.Label3)
			Me.Controls.Add(Me.Label1)
			Me.Name = "WEditSortOrder"
			Me.Size = New System.Drawing.Size(545, 178)
			GroupBox1.ResumeLayout(False)
			GroupBox1.PerformLayout()
			GroupBox2.ResumeLayout(False)
			GroupBox2.PerformLayout()
			GroupBox3.ResumeLayout(False)
			GroupBox3.PerformLayout()
			Me.ResumeLayout(False)
			Me.PerformLayout()

		End Sub

#End Region

	End Class
End Namespace
