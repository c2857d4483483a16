Namespace UI_calc
    Partial Class WDualExpEditor
        Inherits IXTETO.UI_Page.CMargined

        'UserControl overrides dispose to clean up the component list.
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

        ' Required by the Windows Form Designer
        Private components As System.ComponentModel.IContainer

        ' NOTE: The following procedure is required by the Windows Form Designer
        ' It can be modified using the Windows Form Designer.  
        ' Do not modify it using the code editor.
        <System.Diagnostics.DebuggerStepThrough()> _
        Private Sub InitializeComponent()
            Me.c_lblTerm = New System.Windows.Forms.TextBox
            Me.SuspendLayout()
            '
            'c_btnExpressionEditor
            '
            Me.c_btnExpressionEditor.Anchor = System.Windows.Forms.AnchorStyles.Top
            Me.c_btnExpressionEditor.Location = New System.Drawing.Point(105, 4)
            Me.c_btnExpressionEditor.Name = "c_btnExpressionEditor"
            Me.c_btnExpressionEditor.Size = New System.Drawing.Size(168, 23)
            Me.c_btnExpressionEditor.TabIndex = 0
            Me.c_btnExpressionEditor.Text = "General Expression Editor"
            Me.c_btnExpressionEditor.UseVisualStyleBackColor = True
            '
            'c_btnListSummaryWizard
            '
            Me.c_btnListSummaryWizard.Anchor = System.Windows.Forms.AnchorStyles.Top
            Me.c_btnListSummaryWizard.Location = New System.Drawing.Point(105, 33)
            Me.c_btnListSummaryWizard.Name = "c_btnListSummaryWizard"
            Me.c_btnListSummaryWizard.Size = New System.Drawing.Size(168, 23)
            Me.c_btnListSummaryWizard.TabIndex = 0
            Me.c_btnListSummaryWizard.Text = "List Expression Wizard"
            Me.c_btnListSummaryWizard.UseVisualStyleBackColor = True
            '
            'c_lblTerm
            '
            Me.c_lblTerm.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                        Or System.Windows.Forms.AnchorStyles.Left) _
                        Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
            Me.c_lblTerm.Location = New System.Drawing.Point(0, 62)
            Me.c_lblTerm.Multiline = True
            Me.c_lblTerm.Name = "c_lblTerm"
            Me.c_lblTerm.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
            Me.c_lblTerm.Size = New System.Drawing.Size(376, 121)
            Me.c_lblTerm.TabIndex = 3
            '
            'WDualExpEditor
            '
            Me.BackColor = System.Drawing.Color.White
            Me.Controls.Add(Me.c_lblTerm)
            Me.Controls.Add(Me.c_btnListSummaryWizard)
            Me.Controls.Add(Me.c_btnExpressionEditor)
            Me.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, CType(0, Byte))
            Me.Name = "WDualExpEditor"
            Me.Size = New System.Drawing.Size(376, 183)
            Me.ResumeLayout(False)
            Me.PerformLayout()

        End Sub

        Friend WithEvents c_btnExpressionEditor As New UI_General.CButton
        Friend WithEvents c_btnListSummaryWizard As New UI_General.CButton
        Friend WithEvents c_lblTerm As System.Windows.Forms.TextBox

    End Class
End Namespace
