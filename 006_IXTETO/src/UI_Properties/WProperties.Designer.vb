Namespace UI_Properties
Partial Class WProperties
    Inherits IXTETO.UI_Page.CMargined

    Friend WithEvents c_lblTitle As New IXTETO.general.CLabel  'this label describes the rows
    Friend WithEvents c_pnlProperties As New IXTETO.UI_General.CPanel()
    Private WithEvents c_wlblHint As New IXTETO.general.WLabel  'this label provides the hint for the current edit paragraph
    Private WithEvents c_HelpPnl As New IXTETO.UI_Help.WHelpLinksPanel

    'NOTE: The following procedure is required by the Windows Form Designer
    Private Sub InitializeComponent()
        Me.SuspendLayout()
        '
        'c_pnlProperties
        '
        Me.c_pnlProperties.Location = New System.Drawing.Point(0, 40)
        Me.c_pnlProperties.Name = "c_pnlProperties"
        Me.c_pnlProperties.Size = New System.Drawing.Size(560, 573)
        Me.c_pnlProperties.TabIndex = 13
        '
        'c_lblTitle
        '
        Me.c_lblTitle.Font = New System.Drawing.Font("Microsoft Sans Serif", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.c_lblTitle.Location = New System.Drawing.Point(0, 0)
        Me.c_lblTitle.Name = "c_lblTitle"
        Me.c_lblTitle.Size = New System.Drawing.Size(560, 40)
        Me.c_lblTitle.TabIndex = 10
        Me.c_lblTitle.Text = "Row Type"
        Me.c_lblTitle.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'WProperties
        '
        Me.Controls.Add(Me.c_lblTitle)
        Me.Controls.Add(Me.c_pnlProperties)
        Me.Controls.Add(Me.c_HelpPnl)
        Me.Controls.Add(Me.c_wlblHint)
        Me.Controls.Add(Me.c_pnlProperties)
        Me.Name = "WProperties"
        Me.Size = New System.Drawing.Size(560, 648)
        Me.ResumeLayout(False)

    End Sub

End Class
End Namespace
