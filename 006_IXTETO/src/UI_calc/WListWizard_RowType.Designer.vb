Namespace UI_calc
Partial Class WListWizard_RowType
	Inherits IXTETO.UI_Page.CMargined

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

	Private components As System.ComponentModel.IContainer
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.  
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> _
	Private Sub InitializeComponent()
		Me.SuspendLayout()
		'
		'c_gbRotType
		'
		Me.c_gbRotType.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
					Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.c_gbRotType.Location = New System.Drawing.Point(7, 53)
		Me.c_gbRotType.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
		Me.c_gbRotType.Name = "c_gbRotType"
		Me.c_gbRotType.Padding = New System.Windows.Forms.Padding(3, 4, 3, 4)
		Me.c_gbRotType.Size = New System.Drawing.Size(299, 62)
		Me.c_gbRotType.TabIndex = 11
		Me.c_gbRotType.TabStop = False
		Me.c_gbRotType.Text = "Row types"
		'
		'c_lblTitle
		'
		Me.c_lblTitle.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
					Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.c_lblTitle.AutoSize = True
		Me.c_lblTitle.Font = New System.Drawing.Font("Arial", 18.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, CType(0, Byte))
		Me.c_lblTitle.Location = New System.Drawing.Point(3, 0)
		Me.c_lblTitle.Name = "c_lblTitle"
		Me.c_lblTitle.Size = New System.Drawing.Size(90, 21)
		Me.c_lblTitle.TabIndex = 10
		Me.c_lblTitle.Text = "Row Type"
		'
		'Label1
		'
		Me.Label1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
					Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.Label1.Font = New System.Drawing.Font("Arial", 14.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel)
		Me.Label1.Location = New System.Drawing.Point(5, 26)
		Me.Label1.Name = "Label1"
		Me.Label1.Size = New System.Drawing.Size(301, 23)
		Me.Label1.TabIndex = 9
		Me.Label1.Text = "What kind of rows do you want to list?"
		'
		'WListWizard_RowType
		'
		Me.Controls.Add(Me.c_gbRotType)
		Me.Controls.Add(Me.c_lblTitle)
		Me.Controls.Add(Me.Label1)
		Me.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
		Me.Name = "WListWizard_RowType"
		Me.Size = New System.Drawing.Size(310, 127)
		Me.ResumeLayout(False)
		Me.PerformLayout()

	End Sub
	Friend WithEvents c_gbRotType As New IXTETO.UI_General.CGroupBox
	Friend WithEvents c_lblTitle As New IXTETO.general.CLabel
	Friend WithEvents Label1 As New IXTETO.general.CLabel
	Friend WithEvents c_cbRowType As New IXTETO.UI_General.CComboBox
End Class
End Namespace
