Namespace UI_Format
Partial Class WFormat_Duration
	Inherits IXTETO.UI_Page.CMargined

	Friend WithEvents Label13 As IXTETO.general.CLabel
	Friend WithEvents c_cbPresets As IXTETO.UI_General.CComboBox
	Friend WithEvents Label2 As IXTETO.general.CLabel
	Friend WithEvents Label3 As IXTETO.general.CLabel
	Friend WithEvents GroupBox1 As IXTETO.UI_General.CGroupBox
    Friend WithEvents Label4 As IXTETO.general.CLabel
    Friend WithEvents c_cbWeeks As IXTETO.UI_General.CCheckBox
    Friend WithEvents c_cbDays As IXTETO.UI_General.CCheckBox
    Friend WithEvents c_cbHours As IXTETO.UI_General.CCheckBox
    Friend WithEvents c_cbMinutes As IXTETO.UI_General.CCheckBox
    Friend WithEvents c_cbSeconds As IXTETO.UI_General.CCheckBox
    Friend WithEvents c_cbDecPlMax As IXTETO.UI_General.CComboBox
    Friend WithEvents c_cbDecPlMin As IXTETO.UI_General.CComboBox
    Friend WithEvents c_lbExample As IXTETO.general.CLabel
    Friend WithEvents c_cbAbreviations As IXTETO.UI_General.CCheckBox

    Private Sub InitializeComponent()
        Me.Label13 = New IXTETO.general.CLabel()
        Me.c_cbPresets = New IXTETO.UI_General.CComboBox()
        Me.Label2 = New IXTETO.general.CLabel()
        Me.Label3 = New IXTETO.general.CLabel()
        Me.GroupBox1 = New IXTETO.UI_General.CGroupBox()
        Me.Label4 = New IXTETO.general.CLabel()
        Me.c_cbWeeks = New IXTETO.UI_General.CCheckBox()
        Me.c_cbDays = New IXTETO.UI_General.CCheckBox()
        Me.c_cbHours = New IXTETO.UI_General.CCheckBox()
        Me.c_cbMinutes = New IXTETO.UI_General.CCheckBox()
        Me.c_cbSeconds = New IXTETO.UI_General.CCheckBox()
        Me.c_cbDecPlMax = New IXTETO.UI_General.CComboBox()
        Me.c_cbDecPlMin = New IXTETO.UI_General.CComboBox()
        Me.c_lbExample = New IXTETO.general.CLabel()
        Me.c_cbAbreviations = New IXTETO.UI_General.CCheckBox()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'Label13
        '
        Me.Label13.Location = New System.Drawing.Point(0, 16)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(144, 24)
        Me.Label13.TabIndex = 7
        Me.Label13.Text = "Preset Date Time Formats"
        Me.Label13.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'c_cbPresets
        '
        Me.c_cbPresets.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.c_cbPresets.Location = New System.Drawing.Point(144, 16)
        Me.c_cbPresets.Name = "c_cbPresets"
        Me.c_cbPresets.Size = New System.Drawing.Size(264, 21)
        Me.c_cbPresets.TabIndex = 6
        Me.c_cbPresets.p_BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        '
        'c_cbWeeks
        '
        Me.c_cbWeeks.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.c_cbWeeks.Location = New System.Drawing.Point(48, 56)
        Me.c_cbWeeks.Name = "c_cbWeeks"
        Me.c_cbWeeks.Size = New System.Drawing.Size(80, 24)
        Me.c_cbWeeks.TabIndex = 10
        Me.c_cbWeeks.Text = "Weeks"
        Me.c_cbWeeks.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'c_cbDays
        '
        Me.c_cbDays.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.c_cbDays.Location = New System.Drawing.Point(48, 80)
        Me.c_cbDays.Name = "c_cbDays"
        Me.c_cbDays.Size = New System.Drawing.Size(80, 24)
        Me.c_cbDays.TabIndex = 10
        Me.c_cbDays.Text = "Days"
        Me.c_cbDays.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'c_cbHours
        '
        Me.c_cbHours.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.c_cbHours.Location = New System.Drawing.Point(48, 104)
        Me.c_cbHours.Name = "c_cbHours"
        Me.c_cbHours.Size = New System.Drawing.Size(80, 24)
        Me.c_cbHours.TabIndex = 10
        Me.c_cbHours.Text = "Hours"
        Me.c_cbHours.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'c_cbMinutes
        '
        Me.c_cbMinutes.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.c_cbMinutes.Location = New System.Drawing.Point(48, 128)
        Me.c_cbMinutes.Name = "c_cbMinutes"
        Me.c_cbMinutes.Size = New System.Drawing.Size(80, 24)
        Me.c_cbMinutes.TabIndex = 10
        Me.c_cbMinutes.Text = "Minutes"
        Me.c_cbMinutes.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'c_cbSeconds
        '
        Me.c_cbSeconds.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.c_cbSeconds.Location = New System.Drawing.Point(48, 152)
        Me.c_cbSeconds.Name = "c_cbSeconds"
        Me.c_cbSeconds.Size = New System.Drawing.Size(80, 24)
        Me.c_cbSeconds.TabIndex = 10
        Me.c_cbSeconds.Text = "Seconds"
        Me.c_cbSeconds.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'c_cbAbreviations
        '
        Me.c_cbAbreviations.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.c_cbAbreviations.Location = New System.Drawing.Point(232, 152)
        Me.c_cbAbreviations.Name = "c_cbAbreviations"
        Me.c_cbAbreviations.Size = New System.Drawing.Size(112, 24)
        Me.c_cbAbreviations.TabIndex = 10
        Me.c_cbAbreviations.Text = "Use Abbreviations"
        Me.c_cbAbreviations.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'c_cbDecPlMax
        '
        Me.c_cbDecPlMax.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.c_cbDecPlMax.Items.AddRange(New Object() {"0", "1", "2", "3", "4", "5", "6"})
        Me.c_cbDecPlMax.Location = New System.Drawing.Point(72, 24)
        Me.c_cbDecPlMax.Name = "c_cbDecPlMax"
        Me.c_cbDecPlMax.Size = New System.Drawing.Size(120, 21)
        Me.c_cbDecPlMax.TabIndex = 6
        Me.c_cbDecPlMax.p_BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(8, 24)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(56, 24)
        Me.Label2.TabIndex = 7
        Me.Label2.Text = "Maximum "
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'c_cbDecPlMin
        '
        Me.c_cbDecPlMin.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.c_cbDecPlMin.Items.AddRange(New Object() {"0", "1", "2", "3", "4", "5", "6"})
        Me.c_cbDecPlMin.Location = New System.Drawing.Point(72, 56)
        Me.c_cbDecPlMin.Name = "c_cbDecPlMin"
        Me.c_cbDecPlMin.Size = New System.Drawing.Size(120, 21)
        Me.c_cbDecPlMin.TabIndex = 6
        Me.c_cbDecPlMin.p_BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(8, 56)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(56, 24)
        Me.Label3.TabIndex = 7
        Me.Label3.Text = "Minimum"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.c_cbDecPlMin)
        Me.GroupBox1.Controls.Add(Me.c_cbDecPlMax)
        Me.GroupBox1.Controls.Add(Me.Label2)
        Me.GroupBox1.Controls.Add(Me.Label3)
        Me.GroupBox1.Location = New System.Drawing.Point(144, 56)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(200, 88)
        Me.GroupBox1.TabIndex = 11
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Decimal Places in Final Number"
        '
        'Label4
        '
        Me.Label4.Location = New System.Drawing.Point(0, 192)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(48, 24)
        Me.Label4.TabIndex = 7
        Me.Label4.Text = "Example"
        Me.Label4.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'c_lbExample
        '
        Me.c_lbExample.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.c_lbExample.Location = New System.Drawing.Point(56, 184)
        Me.c_lbExample.Name = "c_lbExample"
        Me.c_lbExample.Size = New System.Drawing.Size(352, 40)
        Me.c_lbExample.TabIndex = 12
        Me.c_lbExample.Text = "3 millenia 2 centuries 467 weeks 13345532.456 thousandths"
        Me.c_lbExample.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'WFormat_Duration
        '
        Me.Controls.Add(Me.c_lbExample)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.Label13)
        Me.Controls.Add(Me.c_cbPresets)
        Me.Controls.Add(Me.c_cbWeeks)
        Me.Controls.Add(Me.c_cbDays)
        Me.Controls.Add(Me.c_cbHours)
        Me.Controls.Add(Me.c_cbMinutes)
        Me.Controls.Add(Me.c_cbSeconds)
        Me.Controls.Add(Me.c_cbAbreviations)
        Me.Controls.Add(Me.Label4)
        Me.Name = "WFormat_Duration"
        Me.Size = New System.Drawing.Size(432, 240)
        Me.GroupBox1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class

End Namespace
