Namespace UI_Format
  Partial Public Class WFormat_Date

    Friend WithEvents Label9 As New general.CLabel
    Friend WithEvents Label11 As New general.CLabel
    Friend WithEvents c_cb24Hour As New UI_General.CCheckBox
    Friend WithEvents c_cbDateFormat As New UI_General.CComboBox
    Friend WithEvents c_lbExample As New general.CLabel
    Friend WithEvents GroupBox1 As New UI_General.CGroupBox
    Friend WithEvents GroupBox2 As New UI_General.CGroupBox
    Friend WithEvents c_cbTimeFormat As New UI_General.CComboBox
    Friend WithEvents Label1 As New general.CLabel

    Private Sub InitializeComponent()
      Me.GroupBox1.SuspendLayout()
      Me.GroupBox2.SuspendLayout()
      Me.SuspendLayout()
      '
      'cb24Hour
      '
      Me.c_cb24Hour.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
      Me.c_cb24Hour.Location = New System.Drawing.Point(304, 16)
      Me.c_cb24Hour.Name = "c_cb24Hour"
      Me.c_cb24Hour.Size = New System.Drawing.Size(120, 24)
      Me.c_cb24Hour.TabIndex = 2
      Me.c_cb24Hour.Text = "24 Hour Clock"
      Me.c_cb24Hour.TextAlign = System.Drawing.ContentAlignment.MiddleRight
      '
      'cbDateFormat
      '
      Me.c_cbDateFormat.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
      Me.c_cbDateFormat.Location = New System.Drawing.Point(64, 16)
      Me.c_cbDateFormat.Name = "c_cbDateFormat"
      Me.c_cbDateFormat.Size = New System.Drawing.Size(224, 24)
      Me.c_cbDateFormat.TabIndex = 0
      Me.c_cbDateFormat.p_BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
      '
      'Label9
      '
      Me.Label9.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
      Me.Label9.Location = New System.Drawing.Point(8, 16)
      Me.Label9.Name = "Label9"
      Me.Label9.Size = New System.Drawing.Size(48, 24)
      Me.Label9.TabIndex = 1
      Me.Label9.Text = "Format"
      Me.Label9.TextAlign = System.Drawing.ContentAlignment.MiddleRight
      '
      'Label11
      '
      Me.Label11.Location = New System.Drawing.Point(16, 128)
      Me.Label11.Name = "Label11"
      Me.Label11.Size = New System.Drawing.Size(48, 24)
      Me.Label11.TabIndex = 4
      Me.Label11.Text = "Example"
      Me.Label11.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
      '
      'lbExample
      '
      Me.c_lbExample.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
      Me.c_lbExample.Location = New System.Drawing.Point(72, 128)
      Me.c_lbExample.Name = "c_lbExample"
      Me.c_lbExample.Size = New System.Drawing.Size(368, 24)
      Me.c_lbExample.TabIndex = 5
      Me.c_lbExample.Text = "02:January:2005 06:40:27.5555555 A.M"
      Me.c_lbExample.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
      '
      'GroupBox1
      '
      Me.GroupBox1.Controls.Add(Me.c_cbDateFormat)
      Me.GroupBox1.Controls.Add(Me.Label9)
      Me.GroupBox1.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
      Me.GroupBox1.Location = New System.Drawing.Point(16, 8)
      Me.GroupBox1.Name = "GroupBox1"
      Me.GroupBox1.Size = New System.Drawing.Size(432, 48)
      Me.GroupBox1.TabIndex = 6
      Me.GroupBox1.TabStop = False
      Me.GroupBox1.Text = "Date"
      '
      'GroupBox2
      '
      Me.GroupBox2.Controls.Add(Me.c_cbTimeFormat)
      Me.GroupBox2.Controls.Add(Me.Label1)
      Me.GroupBox2.Controls.Add(Me.c_cb24Hour)
      Me.GroupBox2.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
      Me.GroupBox2.Location = New System.Drawing.Point(16, 64)
      Me.GroupBox2.Name = "GroupBox2"
      Me.GroupBox2.Size = New System.Drawing.Size(432, 56)
      Me.GroupBox2.TabIndex = 6
      Me.GroupBox2.TabStop = False
      Me.GroupBox2.Text = "Time"
      '
      'cbTimeFormat
      '
      Me.c_cbTimeFormat.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
      Me.c_cbTimeFormat.Location = New System.Drawing.Point(64, 16)
      Me.c_cbTimeFormat.Name = "c_cbTimeFormat"
      Me.c_cbTimeFormat.Size = New System.Drawing.Size(224, 24)
      Me.c_cbTimeFormat.TabIndex = 0
      Me.c_cbTimeFormat.p_BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
      '
      'Label1
      '
      Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
      Me.Label1.Location = New System.Drawing.Point(8, 16)
      Me.Label1.Name = "Label1"
      Me.Label1.Size = New System.Drawing.Size(48, 24)
      Me.Label1.TabIndex = 1
      Me.Label1.Text = "Format"
      Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleRight
      '
      'WFormat_Date
      '
      Me.Controls.Add(Me.GroupBox1)
      Me.Controls.Add(Me.c_lbExample)
      Me.Controls.Add(Me.Label11)
      Me.Controls.Add(Me.GroupBox2)
      Me.Name = "WFormat_Date"
      Me.Size = New System.Drawing.Size(464, 160)
      Me.GroupBox1.ResumeLayout(False)
      Me.GroupBox2.ResumeLayout(False)
      Me.ResumeLayout(False)

    End Sub

  End Class
End Namespace
