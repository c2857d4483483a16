Namespace UI_calc
Partial Class WListWizard_Summary
    Inherits IXTETO.UI_Page.CMargined

    'Component overrides dispose to clean up the component list.
    'Probably doesn't need to be modified.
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

    'Required by designer.
    Private components As System.ComponentModel.IContainer

    'Required by designer; probably doesn't need to be modified.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.SuspendLayout()
        '
        'rbAsis
        '
        Me.c_rbAsis.AutoSize = True
        Me.c_rbAsis.Font = New System.Drawing.Font("Arial", 14.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, CType(0, Byte))
        Me.c_rbAsis.Location = New System.Drawing.Point(8, 30)
        Me.c_rbAsis.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.c_rbAsis.Name = "c_rbAsis"
        Me.c_rbAsis.Size = New System.Drawing.Size(260, 20)
        Me.c_rbAsis.TabIndex = 4
        Me.c_rbAsis.TabStop = True
        Me.c_rbAsis.Text = "Return the filtered list unsummarized."
        Me.c_rbAsis.UseVisualStyleBackColor = True
        '
        'lblTitle
        '
        Me.c_lblTitle.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.c_lblTitle.AutoSize = True
        Me.c_lblTitle.Font = New System.Drawing.Font("Arial", 18.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, CType(0, Byte))
        Me.c_lblTitle.Location = New System.Drawing.Point(3, 0)
        Me.c_lblTitle.Name = "c_lblTitle"
        Me.c_lblTitle.Size = New System.Drawing.Size(85, 21)
        Me.c_lblTitle.TabIndex = 6
        Me.c_lblTitle.Text = "Summary"
        '
        'rbCount
        '
        Me.c_rbCount.AutoSize = True
        Me.c_rbCount.Font = New System.Drawing.Font("Arial", 14.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, CType(0, Byte))
        Me.c_rbCount.Location = New System.Drawing.Point(8, 58)
        Me.c_rbCount.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.c_rbCount.Name = "c_rbCount"
        Me.c_rbCount.Size = New System.Drawing.Size(305, 20)
        Me.c_rbCount.TabIndex = 4
        Me.c_rbCount.TabStop = True
        Me.c_rbCount.Text = "Return the number of rows in the filtered list."
        Me.c_rbCount.UseVisualStyleBackColor = True
        '
        'rbSummarize
        '
        Me.c_rbSummarize.AutoSize = True
        Me.c_rbSummarize.Font = New System.Drawing.Font("Arial", 14.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, CType(0, Byte))
        Me.c_rbSummarize.Location = New System.Drawing.Point(8, 86)
        Me.c_rbSummarize.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.c_rbSummarize.Name = "c_rbSummarize"
        Me.c_rbSummarize.Size = New System.Drawing.Size(330, 20)
        Me.c_rbSummarize.TabIndex = 4
        Me.c_rbSummarize.TabStop = True
        Me.c_rbSummarize.Text = "Summarize one of the columns in the filtered list."
        Me.c_rbSummarize.UseVisualStyleBackColor = True
        '
        'gbColumn
        '
        Me.c_gbColumn.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.c_gbColumn.Location = New System.Drawing.Point(5, 114)
        Me.c_gbColumn.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.c_gbColumn.Name = "c_gbColumn"
        Me.c_gbColumn.Padding = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.c_gbColumn.Size = New System.Drawing.Size(276, 57)
        Me.c_gbColumn.TabIndex = 8
        Me.c_gbColumn.TabStop = False
        Me.c_gbColumn.Text = "Select a column to summarize."
        '
        'gbFunction
        '
        Me.c_gbFunction.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.c_gbFunction.Location = New System.Drawing.Point(296, 114)
        Me.c_gbFunction.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.c_gbFunction.Name = "c_gbFunction"
        Me.c_gbFunction.Padding = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.c_gbFunction.Size = New System.Drawing.Size(276, 57)
        Me.c_gbFunction.TabIndex = 8
        Me.c_gbFunction.TabStop = False
        Me.c_gbFunction.Text = "Select a summary type."
        '
        'WListWizard_Summary
        '
        Me.Controls.Add(Me.c_gbFunction)
        Me.Controls.Add(Me.c_gbColumn)
        Me.Controls.Add(Me.c_lblTitle)
        Me.Controls.Add(Me.c_rbSummarize)
        Me.Controls.Add(Me.c_rbCount)
        Me.Controls.Add(Me.c_rbAsis)
        Me.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.Name = "WListWizard_Summary"
        Me.Size = New System.Drawing.Size(585, 182)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents c_rbAsis As IXTETO.UI_General.CRadioButton = New IXTETO.UI_General.CRadioButton()
    Friend WithEvents c_lblTitle As IXTETO.general.CLabel = New IXTETO.general.CLabel()
    Friend WithEvents c_rbCount As IXTETO.UI_General.CRadioButton = New IXTETO.UI_General.CRadioButton()
    Friend WithEvents c_rbSummarize As IXTETO.UI_General.CRadioButton = New IXTETO.UI_General.CRadioButton()
    Friend WithEvents c_gbFunction As IXTETO.UI_General.CGroupBox = New IXTETO.UI_General.CGroupBox()
    Friend WithEvents c_gbColumn As IXTETO.UI_General.CGroupBox = New IXTETO.UI_General.CGroupBox()
    Friend WithEvents c_cbColumn As IXTETO.UI_General.CComboBox = New IXTETO.UI_General.CComboBox()
    Friend WithEvents c_cbFunction As IXTETO.UI_General.CComboBox = New IXTETO.UI_General.CComboBox()
End Class
End Namespace
