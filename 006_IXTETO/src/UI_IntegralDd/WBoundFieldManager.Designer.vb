Namespace UI_IntegralDd
Partial Class WBoundFieldManager
	Inherits IXTETO.UI_Page.CMargined

	Friend WithEvents c_lbBound As New IXTETO.general.CListBox
	Friend WithEvents c_btnUnBind As New IXTETO.UI_General.CButton
	Friend WithEvents c_btnBind As New IXTETO.UI_General.CButton
	Friend WithEvents c_btnSelectAll_bound As New IXTETO.UI_General.CButton
	Friend WithEvents c_btnSelectAll As New IXTETO.UI_General.CButton
	Friend WithEvents Label1 As New IXTETO.general.CLabel
	Friend WithEvents Label2 As New IXTETO.general.CLabel
	Friend WithEvents Label3 As New IXTETO.general.CLabel
	Friend WithEvents c_btnDeselectAll As New IXTETO.UI_General.CButton
	Friend WithEvents c_btnDeselectAll_Bound As New IXTETO.UI_General.CButton
	Friend WithEvents c_lbUnbound As New IXTETO.general.CListBox
	Friend WithEvents c_lblBoundTo As New IXTETO.general.CLabel

	Private components As System.ComponentModel.IContainer

	<System.Diagnostics.DebuggerNonUserCode()> _
	Protected Overrides Sub Dispose(ByVal disposing As Boolean)
		Try
			If disposing AndAlso components IsNot Nothing Then
				components.Dispose()
			End If
		Finally
			MyBase.Dispose(disposing)
		End Try
	End Sub

	<System.Diagnostics.DebuggerStepThrough()> _
	Private Sub InitializeComponent()
		Me.SuspendLayout()
		'
		'c_lbUnbound
		'
		Me.c_lbUnbound.Location = New System.Drawing.Point(6, 81)
		Me.c_lbUnbound.Name = "c_lbUnbound"
		Me.c_lbUnbound.SelectionMode = IXTETO.general.ESelectionMode.Multiple
		Me.c_lbUnbound.Size = New System.Drawing.Size(174, 225)
		Me.c_lbUnbound.TabIndex = 0
		Me.c_lbUnbound.SetBorder(1, System.Drawing.Color.Black)
		Me.c_lbUnbound.p_InactiveSelectionColorMode = IXTETO.general.CListBox.EInactiveSelectionColorMode.Grey
		'
		'c_lbBound
		'
		Me.c_lbBound.Location = New System.Drawing.Point(289, 81)
		Me.c_lbBound.Name = "c_lbBound"
		Me.c_lbBound.SelectionMode = IXTETO.general.ESelectionMode.Multiple
		Me.c_lbBound.Size = New System.Drawing.Size(174, 225)
		Me.c_lbBound.TabIndex = 0
		Me.c_lbBound.SetBorder(1, System.Drawing.Color.Black)
		Me.c_lbBound.p_InactiveSelectionColorMode = IXTETO.general.CListBox.EInactiveSelectionColorMode.Grey
		'
		'c_btnUnBind
		'
		Me.c_btnUnBind.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.c_btnUnBind.Location = New System.Drawing.Point(185, 225)
		Me.c_btnUnBind.Name = "c_btnUnBind"
		Me.c_btnUnBind.Size = New System.Drawing.Size(98, 26)
		Me.c_btnUnBind.TabIndex = 1
		Me.c_btnUnBind.Text = "<< (unbind)"
		Me.c_btnUnBind.UseVisualStyleBackColor = True
		'
		'c_btnBind
		'
		Me.c_btnBind.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.c_btnBind.Location = New System.Drawing.Point(185, 136)
		Me.c_btnBind.Name = "c_btnBind"
		Me.c_btnBind.Size = New System.Drawing.Size(98, 26)
		Me.c_btnBind.TabIndex = 1
		Me.c_btnBind.Text = ">> (bind)"
		Me.c_btnBind.UseVisualStyleBackColor = True
		'
		'c_btnSelectAll_bound
		'
		Me.c_btnSelectAll_bound.Location = New System.Drawing.Point(289, 312)
		Me.c_btnSelectAll_bound.Name = "c_btnSelectAll_bound"
		Me.c_btnSelectAll_bound.Size = New System.Drawing.Size(74, 26)
		Me.c_btnSelectAll_bound.TabIndex = 1
		Me.c_btnSelectAll_bound.Text = "Select All"
		Me.c_btnSelectAll_bound.UseVisualStyleBackColor = True
		'
		'c_btnSelectAll
		'
		Me.c_btnSelectAll.Location = New System.Drawing.Point(6, 312)
		Me.c_btnSelectAll.Name = "c_btnSelectAll"
		Me.c_btnSelectAll.Size = New System.Drawing.Size(74, 26)
		Me.c_btnSelectAll.TabIndex = 1
		Me.c_btnSelectAll.Text = "Select All"
		Me.c_btnSelectAll.UseVisualStyleBackColor = True
		'
		'Label1
		'
		Me.Label1.AutoSize = True
		Me.Label1.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label1.Location = New System.Drawing.Point(2, 59)
		Me.Label1.Name = "Label1"
		Me.Label1.Size = New System.Drawing.Size(151, 19)
		Me.Label1.TabIndex = 2
		Me.Label1.Text = "Unbound Columns"
		'
		'Label2
		'
		Me.Label2.AutoSize = True
		Me.Label2.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label2.Location = New System.Drawing.Point(285, 59)
		Me.Label2.Name = "Label2"
		Me.Label2.Size = New System.Drawing.Size(131, 19)
		Me.Label2.TabIndex = 2
		Me.Label2.Text = "Bound Columns"
		'
		'Label3
		'
		Me.Label3.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label3.Location = New System.Drawing.Point(3, 36)
		Me.Label3.Name = "Label3"
		Me.Label3.Size = New System.Drawing.Size(456, 23)
		Me.Label3.TabIndex = 3
		Me.Label3.Text = "Bound columns are visible in the view and can be edited."
		'
		'c_btnDeselectAll
		'
		Me.c_btnDeselectAll.Location = New System.Drawing.Point(86, 312)
		Me.c_btnDeselectAll.Name = "c_btnDeselectAll"
		Me.c_btnDeselectAll.Size = New System.Drawing.Size(74, 26)
		Me.c_btnDeselectAll.TabIndex = 1
		Me.c_btnDeselectAll.Text = "Deselect All"
		Me.c_btnDeselectAll.UseVisualStyleBackColor = True
		'
		'c_btnDeselectAll_Bound
		'
		Me.c_btnDeselectAll_Bound.Location = New System.Drawing.Point(369, 312)
		Me.c_btnDeselectAll_Bound.Name = "c_btnDeselectAll_Bound"
		Me.c_btnDeselectAll_Bound.Size = New System.Drawing.Size(74, 26)
		Me.c_btnDeselectAll_Bound.TabIndex = 1
		Me.c_btnDeselectAll_Bound.Text = "Deselect All"
		Me.c_btnDeselectAll_Bound.UseVisualStyleBackColor = True
		'
		'c_lblBoundTo
		'
		Me.c_lblBoundTo.Font = New System.Drawing.Font("Arial", 20.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, CType(0, Byte))
		Me.c_lblBoundTo.Location = New System.Drawing.Point(2, 4)
		Me.c_lblBoundTo.Name = "c_lblBoundTo"
		Me.c_lblBoundTo.Size = New System.Drawing.Size(461, 32)
		Me.c_lblBoundTo.TabIndex = 4
		Me.c_lblBoundTo.Text = "c_lblBoundTo"
		'
		'WBoundFieldManager
		'
		Me.Controls.Add(Me.c_lblBoundTo)
		Me.Controls.Add(Me.Label3)
		Me.Controls.Add(Me.Label2)
		Me.Controls.Add(Me.Label1)
		Me.Controls.Add(Me.c_btnDeselectAll_Bound)
		Me.Controls.Add(Me.c_btnDeselectAll)
		Me.Controls.Add(Me.c_btnSelectAll)
		Me.Controls.Add(Me.c_btnSelectAll_bound)
		Me.Controls.Add(Me.c_btnBind)
		Me.Controls.Add(Me.c_btnUnBind)
		Me.Controls.Add(Me.c_lbBound)
		Me.Controls.Add(Me.c_lbUnbound)
		Me.Name = "WBoundFieldManager"
		Me.Size = New System.Drawing.Size(471, 348)
		Me.ResumeLayout(False)
		Me.PerformLayout()

	End Sub
End Class
End Namespace
