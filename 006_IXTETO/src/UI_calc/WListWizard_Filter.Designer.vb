Namespace UI_calc
Partial Class WListWizard_Filter
  Inherits UI_Page.CMargined

  <System.Diagnostics.DebuggerNonUserCode()> _
  Protected Overrides Sub Dispose(ByVal disposing As Boolean)
    Try
      If disposing Then
        If Not (components Is Nothing) Then
          components.Dispose()
        End If
      End If
    Finally
      MyBase.Dispose(disposing)
    End Try
  End Sub

#Region "Windows Form Designer generated code"
  Private components As System.ComponentModel.IContainer

  Friend WithEvents c_cbSorted As New UI_General.CCheckBox
  Friend WithEvents c_lblTitle As New general.CLabel
  Friend WithEvents c_gbExpression As New UI_General.CGroupBox
  Friend WithEvents c_rbAll As New UI_General.CRadioButton
  Friend WithEvents c_rbExpression As New UI_General.CRadioButton
  Friend WithEvents c_rbComparison As New UI_General.CRadioButton
  Friend WithEvents GroupBox1 As New UI_General.CGroupBox
  Friend WithEvents GroupBox2 As New UI_General.CGroupBox
  Friend WithEvents GroupBox3 As New UI_General.CGroupBox
  Friend WithEvents c_rbPreset As New UI_General.CRadioButton
  Friend WithEvents g_gbPresets As New UI_General.CGroupBox
  Friend WithEvents c_cbOp As New CCombo_Op
  Friend WithEvents c_cbMember As New UI_General.CComboBox
  Friend WithEvents c_cbComparison As New UI_General.CComboBox
  Friend WithEvents c_cbPresets As New UI_General.CComboBox
  Friend WithEvents m_Exp As CTermEdit_StandardSetup

  Friend WithEvents c_tlpComparison As System.Windows.Forms.TableLayoutPanel
#End Region

  <System.Diagnostics.DebuggerStepThrough()> _
  Private Sub InitializeComponent()
    Me.c_tlpComparison = New System.Windows.Forms.TableLayoutPanel
    Me.c_tlpComparison.SuspendLayout()
    Me.SuspendLayout()

    Dim iTop As Integer = 0
    Dim iPresetIndent As Integer = 3
    Dim iLeft As Integer = 35
    '
    'c_lblTitle
    '
    Me.c_lblTitle.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.c_lblTitle.AutoSize = True
    Me.c_lblTitle.Font = New System.Drawing.Font("Arial", 18.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, CType(0, Byte))
    Me.c_lblTitle.Name = "c_lblTitle"
    Me.c_lblTitle.Size = New System.Drawing.Size(50, 21)
    Me.c_lblTitle.TabIndex = 5
    Me.c_lblTitle.Text = "Filter"
    Me.Locate(Me.c_lblTitle, -1, iTop)

    '
    'c_cbSorted
    '
    Me.c_cbSorted.Font = New System.Drawing.Font("Arial", 14.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, CType(0, Byte))
    Me.c_cbSorted.Name = "c_cbSorted"
    Me.c_cbSorted.Size = New System.Drawing.Size(238, 20)
    Me.c_cbSorted.TabIndex = 2
    Me.c_cbSorted.TabStop = True
    Me.c_cbSorted.Text = "Sort the list."
    '
    'c_rbAll
    '
    Me.c_rbAll.AutoSize = True
    Me.c_rbAll.Font = New System.Drawing.Font("Arial", 14.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, CType(0, Byte))
    Me.c_rbAll.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
    Me.c_rbAll.Name = "c_rbAll"
    Me.c_rbAll.Size = New System.Drawing.Size(238, 20)
    Me.c_rbAll.TabIndex = 2
    Me.c_rbAll.TabStop = True
    Me.c_rbAll.Text = "Include all rows from the base list."
    Me.c_rbAll.UseVisualStyleBackColor = True
    Me.Locate(Me.c_rbAll, iPresetIndent, iTop)
    '
    'c_rbPreset
    '
    Me.c_rbPreset.AutoSize = True
    Me.c_rbPreset.Font = New System.Drawing.Font("Arial", 14.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, CType(0, Byte))
    Me.c_rbPreset.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
    Me.c_rbPreset.Name = "c_rbPreset"
    Me.c_rbPreset.Size = New System.Drawing.Size(419, 20)
    Me.c_rbPreset.TabIndex = 2
    Me.c_rbPreset.TabStop = True
    Me.c_rbPreset.Text = "Select a subset of rows using a common preset filter condition."
    Me.c_rbPreset.UseVisualStyleBackColor = True
    Me.Locate(Me.c_rbPreset, iPresetIndent, iTop)
    '
    'GroupBox4
    '
    Me.g_gbPresets.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, CType(0, Byte))
    Me.g_gbPresets.ForeColor = System.Drawing.Color.Black
    Me.g_gbPresets.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
    Me.g_gbPresets.Name = "g_gbPresets"
    Me.g_gbPresets.Padding = New System.Windows.Forms.Padding(3, 4, 3, 4)
    Me.g_gbPresets.Size = New System.Drawing.Size(347, 53)
    Me.g_gbPresets.TabIndex = 6
    Me.g_gbPresets.TabStop = False
    Me.g_gbPresets.Text = "Conditions"
    Me.Locate(Me.g_gbPresets, iLeft, iTop)
    '
    'c_rbComparison
    '
    Me.c_rbComparison.AutoSize = True
    Me.c_rbComparison.Font = New System.Drawing.Font("Arial", 14.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, CType(0, Byte))
    Me.c_rbComparison.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
    Me.c_rbComparison.Name = "c_rbComparison"
    Me.c_rbComparison.Size = New System.Drawing.Size(378, 20)
    Me.c_rbComparison.TabIndex = 2
    Me.c_rbComparison.TabStop = True
    Me.c_rbComparison.Text = "Select a subset of rows using a simple filter comparison."
    Me.c_rbComparison.UseVisualStyleBackColor = True
    Me.Locate(Me.c_rbComparison, iPresetIndent, iTop)
    '
    'c_tlpComparison
    '
    Me.c_tlpComparison.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.c_tlpComparison.ColumnCount = 3
    Me.c_tlpComparison.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
    Me.c_tlpComparison.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 100.0!))
    Me.c_tlpComparison.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
    Me.c_tlpComparison.Controls.Add(Me.GroupBox1, 0, 0)
    Me.c_tlpComparison.Controls.Add(Me.GroupBox2, 2, 0)
    Me.c_tlpComparison.Controls.Add(Me.GroupBox3, 1, 0)
    Me.c_tlpComparison.Name = "c_tlpComparison"
    Me.c_tlpComparison.RowCount = 1
    Me.c_tlpComparison.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
    Me.c_tlpComparison.Size = New System.Drawing.Size(472, 53)
    Me.c_tlpComparison.TabIndex = 8
    Me.Locate(Me.c_tlpComparison, iLeft, iTop)
    '
    'c_rbExpression
    '
    Me.c_rbExpression.AutoSize = True
    Me.c_rbExpression.Font = New System.Drawing.Font("Arial", 14.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, CType(0, Byte))
    Me.c_rbExpression.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
    Me.c_rbExpression.Name = "c_rbExpression"
    Me.c_rbExpression.Size = New System.Drawing.Size(351, 20)
    Me.c_rbExpression.TabIndex = 2
    Me.c_rbExpression.TabStop = True
    Me.c_rbExpression.Text = "Select a subset of rows using a full filter expression."
    Me.c_rbExpression.UseVisualStyleBackColor = True
    Me.Locate(Me.c_rbExpression, iPresetIndent, iTop)
    '
    'c_gbExpression
    '
    Me.c_gbExpression.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, CType(0, Byte))
    Me.c_gbExpression.ForeColor = System.Drawing.Color.Black
    Me.c_gbExpression.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
    Me.c_gbExpression.Name = "c_gbExpression"
    Me.c_gbExpression.Padding = New System.Windows.Forms.Padding(3, 4, 3, 4)
    Me.c_gbExpression.Size = New System.Drawing.Size(346, 53)
    Me.c_gbExpression.TabIndex = 6
    Me.c_gbExpression.TabStop = False
    Me.c_gbExpression.Text = "Filter expression"
    Me.Locate(Me.c_gbExpression, iLeft, iTop)
    '
    'GroupBox1
    '
    Me.GroupBox1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.GroupBox1.Location = New System.Drawing.Point(3, 3)
    Me.GroupBox1.Name = "GroupBox1"
    Me.GroupBox1.Size = New System.Drawing.Size(180, 47)
    Me.GroupBox1.TabIndex = 0
    Me.GroupBox1.TabStop = False
    Me.GroupBox1.Text = "Member to be tested"
    '
    'GroupBox2
    '
    Me.GroupBox2.Dock = System.Windows.Forms.DockStyle.Fill
    Me.GroupBox2.Location = New System.Drawing.Point(289, 3)
    Me.GroupBox2.Name = "GroupBox2"
    Me.GroupBox2.Size = New System.Drawing.Size(180, 47)
    Me.GroupBox2.TabIndex = 1
    Me.GroupBox2.TabStop = False
    Me.GroupBox2.Text = "Comparison Value"
    '
    'GroupBox3
    '
    Me.GroupBox3.Dock = System.Windows.Forms.DockStyle.Fill
    Me.GroupBox3.Location = New System.Drawing.Point(189, 3)
    Me.GroupBox3.Name = "GroupBox3"
    Me.GroupBox3.Size = New System.Drawing.Size(94, 47)
    Me.GroupBox3.TabIndex = 2
    Me.GroupBox3.TabStop = False
    Me.GroupBox3.Text = "Comparison"
    '
    'WListWizard_Filter
    '
    Me.Controls.Add(Me.c_tlpComparison)
    Me.Controls.Add(Me.g_gbPresets)
    Me.Controls.Add(Me.c_gbExpression)
    Me.Controls.Add(Me.c_lblTitle)
    Me.Controls.Add(Me.c_rbComparison)
    Me.Controls.Add(Me.c_rbPreset)
    Me.Controls.Add(Me.c_rbExpression)
    Me.Controls.Add(Me.c_rbAll)
    Me.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
    Me.Name = "WListWizard_Filter"
    Me.Size = New System.Drawing.Size(540, 314)
    Me.c_tlpComparison.ResumeLayout(False)
    Me.ResumeLayout(False)
    Me.PerformLayout()

  End Sub

End Class
End Namespace
