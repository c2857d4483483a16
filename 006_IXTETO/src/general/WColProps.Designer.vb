Imports IXTETO.UI_General

Namespace general

	Partial Friend Class WColProps

		Friend WithEvents GroupBox1 As New CGroupBox
		Friend WithEvents c_chb_Link As New IXTETO.UI_General.CCheckBox
		Friend WithEvents Label1 As New CLabel

		Private Sub InitializeComponent()
			Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(WColProps))
			Me.GroupBox1.SuspendLayout()
			Me.SuspendLayout()
			'
			'GroupBox1
			'
			Me.GroupBox1.Controls.Add(Me.c_chb_Link)
			Me.GroupBox1.Controls.Add(Me.Label1)
			Me.GroupBox1.Dock = System.Windows.Forms.DockStyle.Fill
			Me.GroupBox1.Location = New System.Drawing.Point(0, 0)
			Me.GroupBox1.Name = "GroupBox1"
			Me.GroupBox1.Size = New System.Drawing.Size(480, 114)
			Me.GroupBox1.TabIndex = 3
			Me.GroupBox1.TabStop = False
			Me.GroupBox1.Text = "HyperLink - browse to underlying row"
			'
			'c_chb_Link
			'
			Me.c_chb_Link.Location = New System.Drawing.Point(8, 16)
			Me.c_chb_Link.Name = "c_chb_Link"
			Me.c_chb_Link.Size = New System.Drawing.Size(136, 24)
			Me.c_chb_Link.TabIndex = 0
			Me.c_chb_Link.Text = "Enable hypertext link"
			'
			'Label1
			'
			Me.Label1.Anchor = (CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
											Or System.Windows.Forms.AnchorStyles.Left) _
											Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles))
			Me.Label1.Location = New System.Drawing.Point(8, 40)
			Me.Label1.Name = "Label1"
			Me.Label1.Size = New System.Drawing.Size(464, 66)
			Me.Label1.TabIndex = 1
			Me.Label1.Text = resources.GetString("Label1.Text")
			'
			'WColProps
			'
			Me.Controls.Add(Me.GroupBox1)
			Me.Name = "WColProps"
			Me.Size = New System.Drawing.Size(480, 114)
			Me.GroupBox1.ResumeLayout(False)
			Me.ResumeLayout(False)

		End Sub

	End Class

End Namespace
