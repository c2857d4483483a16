Namespace UI_Properties
Partial Class WRelational

    Friend WithEvents c_lblName As IXTETO.general.CLabel = New IXTETO.general.CLabel
    Friend WithEvents c_btnState As IXTETO.UI_General.CBtn_Expander = New IXTETO.UI_General.CBtn_Expander()
    Friend WithEvents c_pnlButtons As CButtonPanel = New CButtonPanel()

    Private Sub InitializeComponent()
        Me.c_pnlButtons.SuspendLayout()
        Me.SuspendLayout()
        '
        'c_lblName
        '
        Me.c_lblName.BackColor = System.Drawing.SystemColors.ActiveCaption
        Me.c_lblName.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.c_lblName.ForeColor = System.Drawing.SystemColors.ActiveCaptionText
        Me.c_lblName.Location = New System.Drawing.Point(15, 0)
        Me.c_lblName.Name = "c_lblName"
        Me.c_lblName.Size = New System.Drawing.Size(134, 22)
        Me.c_lblName.TabIndex = 0
        CType(Me.c_lblName, System.Windows.Forms.Label).Text = "Label1"
        Me.c_lblName.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'c_btnState
        '
        Me.c_btnState.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.c_btnState.Location = New System.Drawing.Point(160, 5)
        Me.c_btnState.Name = "c_btnState"
        Me.c_btnState.Size = New System.Drawing.Size(12, 12)
        Me.c_btnState.TabIndex = 1
        '
        'c_pnlButtons
        '
        Me.c_pnlButtons.Location = New System.Drawing.Point(0, 68)
        Me.c_pnlButtons.Name = "c_pnlButtons"
        Me.c_pnlButtons.Size = New System.Drawing.Size(175, 67)
        Me.c_pnlButtons.TabIndex = 4
        '
        'WRelational
        '
        Me.Name = "WRelational"
        Me.Size = New System.Drawing.Size(177, 237)
        Me.Controls.Add(Me.c_lblName)
        Me.c_lblName.Controls.Add(Me.c_btnState)
        Me.Controls.Add(Me.c_pnlButtons)
        Me.c_pnlButtons.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
End Namespace
