Namespace UI_Format
Partial Public Class WFormat_Number
    Inherits IXTETO.UI_Page.CMargined

    Friend WithEvents Label1 As New IXTETO.general.CLabel
    Friend WithEvents GroupBox1 As New IXTETO.UI_General.CGroupBox
    Friend WithEvents c_chbThousands As New IXTETO.UI_General.CCheckBox
    Friend WithEvents c_cbBeforeMin As New IXTETO.UI_General.CComboBox
    Friend WithEvents GroupBox2 As New IXTETO.UI_General.CGroupBox
    Friend WithEvents Label3 As New IXTETO.general.CLabel
    Friend WithEvents c_cbAfterMin As New IXTETO.UI_General.CComboBox
    Friend WithEvents Label4 As New IXTETO.general.CLabel
    Friend WithEvents c_cbAfterMax As New IXTETO.UI_General.CComboBox
    Friend WithEvents GroupBox3 As New IXTETO.UI_General.CGroupBox
    Friend WithEvents c_tbHeader As New IXTETO.UI_General.CText
    Friend WithEvents GroupBox4 As New IXTETO.UI_General.CGroupBox
    Friend WithEvents c_tbTrailer As New IXTETO.UI_General.CText
    Friend WithEvents Label2 As New IXTETO.general.CLabel
    Friend WithEvents c_cbPresets As New IXTETO.UI_General.CComboBox
    Friend WithEvents Label5 As New IXTETO.general.CLabel
    Friend WithEvents c_cmDecMultiplier As New IXTETO.UI_General.CComboBox
    Friend WithEvents GroupBox5 As New IXTETO.UI_General.CGroupBox
    Friend WithEvents c_lbExample As New IXTETO.general.CLabel
    Friend WithEvents c_cbExample As New IXTETO.UI_General.CComboBox

    'Required by the Windows Form Designer
    Private Sub InitializeComponent()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.GroupBox4.SuspendLayout()
        Me.GroupBox5.SuspendLayout()
        Me.SuspendLayout()
        '
        'c_chbThousands
        '
        Me.c_chbThousands.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.c_chbThousands.Location = New System.Drawing.Point(256, 200)
        Me.c_chbThousands.Name = "c_chbThousands"
        Me.c_chbThousands.Size = New System.Drawing.Size(192, 24)
        Me.c_chbThousands.TabIndex = 0
        Me.c_chbThousands.Text = "Thousand Separator (000,000)"
        Me.c_chbThousands.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'c_cbBeforeMin
        '
        Me.c_cbBeforeMin.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.c_cbBeforeMin.Items.AddRange(New Object() {"0", "1", "2", "3", "4", "5", "6", "7", "8", "9", "10", "11", "12", "13", "14", "15", "16", "17"})
        Me.c_cbBeforeMin.Location = New System.Drawing.Point(88, 24)
        Me.c_cbBeforeMin.Name = "c_cbBeforeMin"
        Me.c_cbBeforeMin.Size = New System.Drawing.Size(88, 21)
        Me.c_cbBeforeMin.TabIndex = 1
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(24, 24)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(56, 24)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "Minimum "
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Controls.Add(Me.c_cbBeforeMin)
        Me.GroupBox1.Location = New System.Drawing.Point(16, 40)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(216, 88)
        Me.GroupBox1.TabIndex = 3
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Digits BEFORE the Decimal Point"
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.Label3)
        Me.GroupBox2.Controls.Add(Me.c_cbAfterMin)
        Me.GroupBox2.Controls.Add(Me.Label4)
        Me.GroupBox2.Controls.Add(Me.c_cbAfterMax)
        Me.GroupBox2.Location = New System.Drawing.Point(240, 40)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(216, 88)
        Me.GroupBox2.TabIndex = 3
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Digits AFTER the Decimal Point"
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(16, 24)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(56, 24)
        Me.Label3.TabIndex = 2
        Me.Label3.Text = "Minimum "
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'c_cbAfterMin
        '
        Me.c_cbAfterMin.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.c_cbAfterMin.Items.AddRange(New Object() {"0", "1", "2", "3", "4", "5", "6", "7", "8", "9", "10", "11", "12", "13", "14", "15", "16", "17"})
        Me.c_cbAfterMin.Location = New System.Drawing.Point(80, 24)
        Me.c_cbAfterMin.Name = "c_cbAfterMin"
        Me.c_cbAfterMin.Size = New System.Drawing.Size(88, 21)
        Me.c_cbAfterMin.TabIndex = 1
        '
        'Label4
        '
        Me.Label4.Location = New System.Drawing.Point(16, 56)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(56, 24)
        Me.Label4.TabIndex = 2
        Me.Label4.Text = "Maximum"
        Me.Label4.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'c_cbAfterMax
        '
        Me.c_cbAfterMax.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.c_cbAfterMax.Items.AddRange(New Object() {"0", "1", "2", "3", "4", "5", "6", "7", "8", "9", "10", "11", "12", "13", "14", "15", "16", "17"})
        Me.c_cbAfterMax.Location = New System.Drawing.Point(80, 56)
        Me.c_cbAfterMax.Name = "c_cbAfterMax"
        Me.c_cbAfterMax.Size = New System.Drawing.Size(88, 21)
        Me.c_cbAfterMax.TabIndex = 1
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.c_tbHeader)
        Me.GroupBox3.Location = New System.Drawing.Point(16, 136)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(216, 56)
        Me.GroupBox3.TabIndex = 5
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "Leading Text"
        '
        'c_tbHeader
        '
        Me.c_tbHeader.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                        Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.c_tbHeader.Location = New System.Drawing.Point(8, 24)
        Me.c_tbHeader.Name = "c_tbHeader"
        Me.c_tbHeader.Size = New System.Drawing.Size(200, 20)
        Me.c_tbHeader.TabIndex = 4
        Me.c_tbHeader.Text = ""
        '
        'GroupBox4
        '
        Me.GroupBox4.Controls.Add(Me.c_tbTrailer)
        Me.GroupBox4.Location = New System.Drawing.Point(240, 136)
        Me.GroupBox4.Name = "GroupBox4"
        Me.GroupBox4.Size = New System.Drawing.Size(216, 56)
        Me.GroupBox4.TabIndex = 5
        Me.GroupBox4.TabStop = False
        Me.GroupBox4.Text = "Trailing Text"
        '
        'c_tbTrailer
        '
        Me.c_tbTrailer.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                        Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.c_tbTrailer.Location = New System.Drawing.Point(8, 24)
        Me.c_tbTrailer.Name = "c_tbTrailer"
        Me.c_tbTrailer.Size = New System.Drawing.Size(200, 20)
        Me.c_tbTrailer.TabIndex = 4
        Me.c_tbTrailer.Text = ""
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(32, 8)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(176, 24)
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "Preset Formats"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'c_cbPresets
        '
        Me.c_cbPresets.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.c_cbPresets.Location = New System.Drawing.Point(224, 8)
        Me.c_cbPresets.Name = "c_cbPresets"
        Me.c_cbPresets.Size = New System.Drawing.Size(232, 21)
        Me.c_cbPresets.TabIndex = 1
        '
        'Label5
        '
        Me.Label5.Location = New System.Drawing.Point(16, 200)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(112, 24)
        Me.Label5.TabIndex = 2
        Me.Label5.Text = "Multiplier(*10)"
        Me.Label5.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'c_cmDecMultiplier
        '
        Me.c_cmDecMultiplier.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.c_cmDecMultiplier.Items.AddRange(New Object() {"-6", "-5", "-4", "-3", "-2", "-1", "0", "1", "2", "3", "4", "5", "6"})
        Me.c_cmDecMultiplier.Location = New System.Drawing.Point(136, 200)
        Me.c_cmDecMultiplier.Name = "c_cmDecMultiplier"
        Me.c_cmDecMultiplier.Size = New System.Drawing.Size(88, 21)
        Me.c_cmDecMultiplier.TabIndex = 1
        '
        'GroupBox5
        '
        Me.GroupBox5.Controls.Add(Me.c_cbExample)
        Me.GroupBox5.Controls.Add(Me.c_lbExample)
        Me.GroupBox5.Location = New System.Drawing.Point(8, 240)
        Me.GroupBox5.Name = "GroupBox5"
        Me.GroupBox5.Size = New System.Drawing.Size(440, 56)
        Me.GroupBox5.TabIndex = 6
        Me.GroupBox5.TabStop = False
        Me.GroupBox5.Text = "Example"
        '
        'c_lbExample
        '
        Me.c_lbExample.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.c_lbExample.Location = New System.Drawing.Point(144, 24)
        Me.c_lbExample.Name = "c_lbExample"
        Me.c_lbExample.Size = New System.Drawing.Size(288, 24)
        Me.c_lbExample.TabIndex = 1
        Me.c_lbExample.Text = "Label6"
        Me.c_lbExample.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'c_cbExample
        '
        Me.c_cbExample.Items.AddRange(New Object() {"1234.56", "0.12", "1234567.89", "0.0001234"})
        Me.c_cbExample.Location = New System.Drawing.Point(8, 24)
        Me.c_cbExample.Name = "c_cbExample"
        Me.c_cbExample.Size = New System.Drawing.Size(128, 21)
        Me.c_cbExample.TabIndex = 2
        Me.c_cbExample.Text = "1234.56"
        '
        'WFormat_Number
        '
        Me.c_cbBeforeMin.p_BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.c_cbAfterMin.p_BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.c_cbAfterMax.p_BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.c_tbHeader.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.c_tbTrailer.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.c_cbPresets.p_BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.c_cmDecMultiplier.p_BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.c_cbExample.p_BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Controls.Add(Me.GroupBox5)
        Me.Controls.Add(Me.GroupBox3)
        Me.Controls.Add(Me.c_chbThousands)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox4)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.c_cbPresets)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.c_cmDecMultiplier)
        Me.Name = "WFormat_Number"
        Me.Size = New System.Drawing.Size(464, 304)
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox4.ResumeLayout(False)
        Me.GroupBox5.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
End Namespace
