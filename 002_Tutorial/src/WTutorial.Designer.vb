<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class WTutorial
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.c_btnNext = New System.Windows.Forms.Button()
        Me.c_btnPrev = New System.Windows.Forms.Button()
        Me.c_lbPages = New System.Windows.Forms.ListBox()
        Me.c_pnlStep = New System.Windows.Forms.Panel()
        Me.SuspendLayout()
        '
        'c_btnNext
        '
        Me.c_btnNext.BackColor = System.Drawing.Color.Gold
        Me.c_btnNext.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.c_btnNext.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.c_btnNext.Location = New System.Drawing.Point(8, 29)
        Me.c_btnNext.Name = "c_btnNext"
        Me.c_btnNext.Size = New System.Drawing.Size(62, 23)
        Me.c_btnNext.TabIndex = 4
        Me.c_btnNext.Text = "Next"
        Me.c_btnNext.UseVisualStyleBackColor = False
        '
        'c_btnPrev
        '
        Me.c_btnPrev.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.c_btnPrev.Location = New System.Drawing.Point(8, 2)
        Me.c_btnPrev.Name = "c_btnPrev"
        Me.c_btnPrev.Size = New System.Drawing.Size(62, 23)
        Me.c_btnPrev.TabIndex = 5
        Me.c_btnPrev.Text = "Prev"
        Me.c_btnPrev.UseVisualStyleBackColor = False
        '
        'c_lbPages
        '
        Me.c_lbPages.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.c_lbPages.BackColor = System.Drawing.Color.Ivory
        Me.c_lbPages.FormattingEnabled = True
        Me.c_lbPages.IntegralHeight = False
        Me.c_lbPages.Location = New System.Drawing.Point(1, 58)
        Me.c_lbPages.Name = "c_lbPages"
        Me.c_lbPages.Size = New System.Drawing.Size(83, 334)
        Me.c_lbPages.TabIndex = 3
        '
        'c_pnlStep
        '
        Me.c_pnlStep.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.c_pnlStep.Location = New System.Drawing.Point(90, 1)
        Me.c_pnlStep.Name = "c_pnlStep"
        Me.c_pnlStep.Size = New System.Drawing.Size(651, 390)
        Me.c_pnlStep.TabIndex = 6
        '
        'WTutorial
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.Ivory
        Me.ClientSize = New System.Drawing.Size(743, 393)
        Me.Controls.Add(Me.c_pnlStep)
        Me.Controls.Add(Me.c_btnNext)
        Me.Controls.Add(Me.c_btnPrev)
        Me.Controls.Add(Me.c_lbPages)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "WTutorial"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.TopMost = True
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents c_btnNext As System.Windows.Forms.Button
    Friend WithEvents c_btnPrev As System.Windows.Forms.Button
    Friend WithEvents c_lbPages As System.Windows.Forms.ListBox
    Friend WithEvents c_pnlStep As System.Windows.Forms.Panel

End Class
