Namespace UI_calc
Partial Class WListWizard_Base
    Inherits IXTETO.UI_Page.CMargined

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

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label1.Font = New System.Drawing.Font("Arial", 14.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel)
        Me.Label1.Location = New System.Drawing.Point(5, 26)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(433, 66)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Select a base list from the drop down options.  You will be able to filter and/or summarize the list later."
        '
        'c_lblTitle
        '
        Me.c_lblTitle.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.c_lblTitle.AutoSize = True
        Me.c_lblTitle.Font = New System.Drawing.Font("Arial", 18.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, CType(0, Byte))
        Me.c_lblTitle.Location = New System.Drawing.Point(-4, 0)
        Me.c_lblTitle.Name = "c_lblTitle"
        Me.c_lblTitle.Size = New System.Drawing.Size(84, 21)
        Me.c_lblTitle.TabIndex = 6
        Me.c_lblTitle.Text = "Base List"
        '
        'c_rbPreset
        '
        Me.c_rbPreset.AutoSize = True
        Me.c_rbPreset.p_Checked = True
        Me.c_rbPreset.Location = New System.Drawing.Point(44, 96)
        Me.c_rbPreset.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.c_rbPreset.Name = "c_rbPreset"
        Me.c_rbPreset.Size = New System.Drawing.Size(281, 20)
        Me.c_rbPreset.TabIndex = 9
        Me.c_rbPreset.TabStop = True
        Me.c_rbPreset.Text = "Select from a list of preset options (simple)"
        Me.c_rbPreset.UseVisualStyleBackColor = True
        '
        'c_rbExpression
        '
        Me.c_rbExpression.AutoSize = True
        Me.c_rbExpression.Location = New System.Drawing.Point(44, 193)
        Me.c_rbExpression.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.c_rbExpression.Name = "c_rbExpression"
        Me.c_rbExpression.Size = New System.Drawing.Size(268, 20)
        Me.c_rbExpression.TabIndex = 9
        Me.c_rbExpression.Text = "Enter a list expression directly (advanced)"
        Me.c_rbExpression.UseVisualStyleBackColor = True
        '
        'c_gbExpression
        '
        Me.c_gbExpression.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.c_gbExpression.Location = New System.Drawing.Point(44, 222)
        Me.c_gbExpression.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.c_gbExpression.Name = "c_gbExpression"
        Me.c_gbExpression.Padding = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.c_gbExpression.Size = New System.Drawing.Size(347, 63)
        Me.c_gbExpression.TabIndex = 8
        Me.c_gbExpression.TabStop = False
        Me.c_gbExpression.Text = "Expression"
        '
        'c_gbPreset
        '
        Me.c_gbPreset.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.c_gbPreset.Location = New System.Drawing.Point(44, 124)
        Me.c_gbPreset.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.c_gbPreset.Name = "c_gbPreset"
        Me.c_gbPreset.Padding = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.c_gbPreset.Size = New System.Drawing.Size(347, 61)
        Me.c_gbPreset.TabIndex = 8
        Me.c_gbPreset.TabStop = False
        Me.c_gbPreset.Text = "Presets"
        '
        'WListWizard_Base
        '
        Me.Controls.Add(Me.c_rbExpression)
        Me.Controls.Add(Me.c_gbExpression)
        Me.Controls.Add(Me.c_rbPreset)
        Me.Controls.Add(Me.c_gbPreset)
        Me.Controls.Add(Me.c_lblTitle)
        Me.Controls.Add(Me.Label1)
        Me.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.Name = "WListWizard_Base"
        Me.Size = New System.Drawing.Size(441, 316)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents Label1 As New IXTETO.general.CLabel
    Friend WithEvents c_lblTitle As New IXTETO.general.CLabel
    Friend WithEvents c_rbPreset As New IXTETO.UI_General.CRadioButton
    Friend WithEvents c_rbExpression As New IXTETO.UI_General.CRadioButton
    Friend WithEvents c_gbExpression As New IXTETO.UI_General.CGroupBox
    Friend WithEvents c_gbPreset As New IXTETO.UI_General.CGroupBox
    Friend WithEvents c_cbPresets As New IXTETO.UI_General.CComboBox
End Class
End Namespace
