<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class WManagedProperties
#Region " Windows Form Designer generated code "

	Friend WithEvents c_cbTable_X As New IXTETO.UI_General.CComboBox
	Friend WithEvents c_gbFirst As New IXTETO.UI_General.CGroupBox
	Friend WithEvents Label2 As New IXTETO.general.CLabel
	Friend WithEvents c_cbRef_X As New IXTETO.UI_General.CComboBox
	Friend WithEvents Label3 As New IXTETO.general.CLabel
	Friend WithEvents c_gbSecond As New IXTETO.UI_General.CGroupBox
	Friend WithEvents c_cbRef_Y As New IXTETO.UI_General.CComboBox
	Friend WithEvents Label4 As New IXTETO.general.CLabel
	Friend WithEvents c_cbTable_Y As New IXTETO.UI_General.CComboBox
	Friend WithEvents Label5 As New IXTETO.general.CLabel
	Friend WithEvents c_cbSparse As New IXTETO.UI_General.CCheckBox
	Friend WithEvents c_hTableX As IXTETO.UI_Help.HelpRondel
	Friend WithEvents c_hRefX As IXTETO.UI_Help.HelpRondel
	Friend WithEvents c_hTableY As IXTETO.UI_Help.HelpRondel
	Friend WithEvents c_hRefY As IXTETO.UI_Help.HelpRondel
	Friend WithEvents c_hSparse As IXTETO.UI_Help.HelpRondel

	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer

	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.  
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerNonUserCode()> _
	Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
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

	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		Me.c_hSparse = New IXTETO.UI_Help.HelpRondel
		Me.c_hTableY = New IXTETO.UI_Help.HelpRondel
		Me.c_hRefY = New IXTETO.UI_Help.HelpRondel
		Me.c_hTableX = New IXTETO.UI_Help.HelpRondel
		Me.c_hRefX = New IXTETO.UI_Help.HelpRondel
		Me.c_gbFirst.SuspendLayout()
		Me.c_gbSecond.SuspendLayout()
		Me.SuspendLayout()
		'
		'c_cbTable_X
		'
		Me.c_cbTable_X.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
						Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.c_cbTable_X.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
		Me.c_cbTable_X.Location = New System.Drawing.Point(76, 21)
		Me.c_cbTable_X.Margin = New System.Windows.Forms.Padding(5, 4, 5, 4)
		Me.c_cbTable_X.Name = "c_cbTable_X"
		Me.c_cbTable_X.Size = New System.Drawing.Size(204, 23)
		Me.c_cbTable_X.TabIndex = 0
		'
		'c_gbFirst
		'
		Me.c_gbFirst.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
						Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.c_gbFirst.Controls.Add(Me.c_hTableX)
		Me.c_gbFirst.Controls.Add(Me.c_hRefX)
		Me.c_gbFirst.Controls.Add(Me.c_cbRef_X)
		Me.c_gbFirst.Controls.Add(Me.Label3)
		Me.c_gbFirst.Controls.Add(Me.c_cbTable_X)
		Me.c_gbFirst.Controls.Add(Me.Label2)
		Me.c_gbFirst.ForeColor = System.Drawing.Color.Black
		Me.c_gbFirst.Location = New System.Drawing.Point(3, 83)
		Me.c_gbFirst.Name = "c_gbFirst"
		Me.c_gbFirst.Size = New System.Drawing.Size(304, 84)
		Me.c_gbFirst.TabIndex = 2
		Me.c_gbFirst.TabStop = False
		Me.c_gbFirst.Text = "Second Feeder (X) - Optional"
		'
		'c_cbRef_X
		'
		Me.c_cbRef_X.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
						Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.c_cbRef_X.Location = New System.Drawing.Point(76, 51)
		Me.c_cbRef_X.Margin = New System.Windows.Forms.Padding(5, 4, 5, 4)
		Me.c_cbRef_X.Name = "c_cbRef_X"
		Me.c_cbRef_X.Size = New System.Drawing.Size(204, 23)
		Me.c_cbRef_X.TabIndex = 0
		'
		'Label3
		'
		Me.Label3.Location = New System.Drawing.Point(8, 48)
		Me.Label3.Margin = New System.Windows.Forms.Padding(5, 0, 5, 0)
		Me.Label3.Name = "Label3"
		Me.Label3.Size = New System.Drawing.Size(68, 29)
		Me.Label3.TabIndex = 1
		Me.Label3.Text = "Reference"
		Me.Label3.TextAlign = System.Drawing.ContentAlignment.MiddleRight
		'
		'Label2
		'
		Me.Label2.Location = New System.Drawing.Point(8, 18)
		Me.Label2.Margin = New System.Windows.Forms.Padding(5, 0, 5, 0)
		Me.Label2.Name = "Label2"
		Me.Label2.Size = New System.Drawing.Size(68, 29)
		Me.Label2.TabIndex = 1
		Me.Label2.Text = "Table"
		Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleRight
		'
		'c_gbSecond
		'
		Me.c_gbSecond.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
						Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.c_gbSecond.Controls.Add(Me.c_hTableY)
		Me.c_gbSecond.Controls.Add(Me.c_hRefY)
		Me.c_gbSecond.Controls.Add(Me.c_cbRef_Y)
		Me.c_gbSecond.Controls.Add(Me.Label4)
		Me.c_gbSecond.Controls.Add(Me.c_cbTable_Y)
		Me.c_gbSecond.Controls.Add(Me.Label5)
		Me.c_gbSecond.ForeColor = System.Drawing.Color.Black
		Me.c_gbSecond.Location = New System.Drawing.Point(3, 3)
		Me.c_gbSecond.Name = "c_gbSecond"
		Me.c_gbSecond.Size = New System.Drawing.Size(304, 79)
		Me.c_gbSecond.TabIndex = 2
		Me.c_gbSecond.TabStop = False
		Me.c_gbSecond.Text = "Feeder One (Y) "
		'
		'c_cbRef_Y
		'
		Me.c_cbRef_Y.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
						Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.c_cbRef_Y.Location = New System.Drawing.Point(76, 51)
		Me.c_cbRef_Y.Margin = New System.Windows.Forms.Padding(5, 4, 5, 4)
		Me.c_cbRef_Y.Name = "c_cbRef_Y"
		Me.c_cbRef_Y.Size = New System.Drawing.Size(204, 23)
		Me.c_cbRef_Y.TabIndex = 0
		'
		'Label4
		'
		Me.Label4.Location = New System.Drawing.Point(8, 48)
		Me.Label4.Margin = New System.Windows.Forms.Padding(5, 0, 5, 0)
		Me.Label4.Name = "Label4"
		Me.Label4.Size = New System.Drawing.Size(68, 29)
		Me.Label4.TabIndex = 1
		Me.Label4.Text = "Reference"
		Me.Label4.TextAlign = System.Drawing.ContentAlignment.MiddleRight
		'
		'c_cbTable_Y
		'
		Me.c_cbTable_Y.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
						Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.c_cbTable_Y.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
		Me.c_cbTable_Y.Location = New System.Drawing.Point(76, 21)
		Me.c_cbTable_Y.Margin = New System.Windows.Forms.Padding(5, 4, 5, 4)
		Me.c_cbTable_Y.Name = "c_cbTable_Y"
		Me.c_cbTable_Y.Size = New System.Drawing.Size(204, 23)
		Me.c_cbTable_Y.TabIndex = 0
		'
		'Label5
		'
		Me.Label5.Location = New System.Drawing.Point(8, 18)
		Me.Label5.Margin = New System.Windows.Forms.Padding(5, 0, 5, 0)
		Me.Label5.Name = "Label5"
		Me.Label5.Size = New System.Drawing.Size(68, 29)
		Me.Label5.TabIndex = 1
		Me.Label5.Text = "Table"
		Me.Label5.TextAlign = System.Drawing.ContentAlignment.MiddleRight
		'
		'c_cbSparse
		'
		Me.c_cbSparse.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
						Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.c_cbSparse.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
		Me.c_cbSparse.Location = New System.Drawing.Point(79, 174)
		Me.c_cbSparse.Name = "c_cbSparse"
		Me.c_cbSparse.Size = New System.Drawing.Size(204, 25)
		Me.c_cbSparse.TabIndex = 3
		Me.c_cbSparse.Text = "Sparse"
		Me.c_cbSparse.TextAlign = System.Drawing.ContentAlignment.MiddleRight
		'
		'c_hSparse
		'
		Me.c_hSparse.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.c_hSparse.BackColor = System.Drawing.Color.Transparent
		Me.c_hSparse.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
		Me.c_hSparse.Location = New System.Drawing.Point(287, 177)
		Me.c_hSparse.Margin = New System.Windows.Forms.Padding(0)
		Me.c_hSparse.MaximumSize = New System.Drawing.Size(16, 16)
		Me.c_hSparse.MinimumSize = New System.Drawing.Size(16, 16)
		Me.c_hSparse.Name = "c_hSparse"
		Me.c_hSparse.Size = New System.Drawing.Size(16, 16)
		Me.c_hSparse.TabIndex = 4
		'
		'c_hTableY
		'
		Me.c_hTableY.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.c_hTableY.BackColor = System.Drawing.Color.Transparent
		Me.c_hTableY.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
		Me.c_hTableY.Location = New System.Drawing.Point(284, 27)
		Me.c_hTableY.Margin = New System.Windows.Forms.Padding(0)
		Me.c_hTableY.MaximumSize = New System.Drawing.Size(16, 16)
		Me.c_hTableY.MinimumSize = New System.Drawing.Size(16, 16)
		Me.c_hTableY.Name = "c_hTableY"
		Me.c_hTableY.Size = New System.Drawing.Size(16, 16)
		Me.c_hTableY.TabIndex = 4
		'
		'c_hRefY
		'
		Me.c_hRefY.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.c_hRefY.BackColor = System.Drawing.Color.Transparent
		Me.c_hRefY.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
		Me.c_hRefY.Location = New System.Drawing.Point(284, 53)
		Me.c_hRefY.Margin = New System.Windows.Forms.Padding(0)
		Me.c_hRefY.MaximumSize = New System.Drawing.Size(16, 16)
		Me.c_hRefY.MinimumSize = New System.Drawing.Size(16, 16)
		Me.c_hRefY.Name = "c_hRefY"
		Me.c_hRefY.Size = New System.Drawing.Size(16, 16)
		Me.c_hRefY.TabIndex = 4
		'
		'c_hTableX
		'
		Me.c_hTableX.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.c_hTableX.BackColor = System.Drawing.Color.Transparent
		Me.c_hTableX.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
		Me.c_hTableX.Location = New System.Drawing.Point(284, 24)
		Me.c_hTableX.Margin = New System.Windows.Forms.Padding(0)
		Me.c_hTableX.MaximumSize = New System.Drawing.Size(16, 16)
		Me.c_hTableX.MinimumSize = New System.Drawing.Size(16, 16)
		Me.c_hTableX.Name = "c_hTableX"
		Me.c_hTableX.Size = New System.Drawing.Size(16, 16)
		Me.c_hTableX.TabIndex = 4
		'
		'c_hRefX
		'
		Me.c_hRefX.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
		Me.c_hRefX.BackColor = System.Drawing.Color.Transparent
		Me.c_hRefX.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
		Me.c_hRefX.Location = New System.Drawing.Point(284, 55)
		Me.c_hRefX.Margin = New System.Windows.Forms.Padding(0)
		Me.c_hRefX.MaximumSize = New System.Drawing.Size(16, 16)
		Me.c_hRefX.MinimumSize = New System.Drawing.Size(16, 16)
		Me.c_hRefX.Name = "c_hRefX"
		Me.c_hRefX.Size = New System.Drawing.Size(16, 16)
		Me.c_hRefX.TabIndex = 4
		'
		'WManagedProperties
		'
		Me.Controls.Add(Me.c_hSparse)
		Me.Controls.Add(Me.c_cbSparse)
		Me.Controls.Add(Me.c_gbSecond)
		Me.Controls.Add(Me.c_gbFirst)
		Me.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel)
		Me.Margin = New System.Windows.Forms.Padding(5, 4, 5, 4)
		Me.MaximumSize = New System.Drawing.Size(1000, 200)
		Me.MinimumSize = New System.Drawing.Size(200, 200)
		Me.Name = "WManagedProperties"
		Me.Size = New System.Drawing.Size(310, 200)
		Me.c_gbFirst.ResumeLayout(False)
		Me.c_gbSecond.ResumeLayout(False)
		Me.ResumeLayout(False)

	End Sub

#End Region

End Class
