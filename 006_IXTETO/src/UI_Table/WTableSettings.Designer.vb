Namespace UI_Table
    Partial Class WTableSettings
        Inherits UI_Page.CMargined
        Friend WithEvents c_pnl As New UI_General.CPanel
        Friend WithEvents c_cbRowHeaders As New UI_General.CCheckBox
        Friend WithEvents c_cbColHeaders As New UI_General.CCheckBox
        Friend WithEvents c_cbVGridLines As New UI_General.CCheckBox
        Friend WithEvents c_cbHGridLines As New UI_General.CCheckBox

        Private Sub InitializeComponent()
            Me.c_pnl.SuspendLayout()
            Me.SuspendLayout()
            '
            'c_pnl
            '
            Me.c_pnl.Controls.Add(Me.c_cbRowHeaders)
            Me.c_pnl.Controls.Add(Me.c_cbVGridLines)
            Me.c_pnl.Controls.Add(Me.c_cbColHeaders)
            Me.c_pnl.Controls.Add(Me.c_cbHGridLines)
            Me.c_pnl.Location = New System.Drawing.Point(56, 72)
            Me.c_pnl.Name = "c_pnl"
            Me.c_pnl.Size = New System.Drawing.Size(432, 160)
            Me.c_pnl.TabIndex = 3
            '
            'c_cbRowHeaders
            '
            Me.c_cbRowHeaders.Location = New System.Drawing.Point(64, 88)
            Me.c_cbRowHeaders.Name = "c_cbRowHeaders"
            Me.c_cbRowHeaders.Size = New System.Drawing.Size(192, 24)
            Me.c_cbRowHeaders.TabIndex = 0
            Me.c_cbRowHeaders.Text = "Row Headers"
            '
            'c_cbVGridLines
            '
            Me.c_cbVGridLines.Location = New System.Drawing.Point(64, 24)
            Me.c_cbVGridLines.Name = "c_cbVGridLines"
            Me.c_cbVGridLines.Size = New System.Drawing.Size(192, 24)
            Me.c_cbVGridLines.TabIndex = 0
            Me.c_cbVGridLines.Text = "Vertical GridLines"
            '
            'c_cbColHeaders
            '
            Me.c_cbColHeaders.Location = New System.Drawing.Point(64, 120)
            Me.c_cbColHeaders.Name = "c_cbColHeaders"
            Me.c_cbColHeaders.Size = New System.Drawing.Size(192, 24)
            Me.c_cbColHeaders.TabIndex = 0
            Me.c_cbColHeaders.Text = "Column Headers"
            '
            'c_cbHGridLines
            '
            Me.c_cbHGridLines.Location = New System.Drawing.Point(64, 56)
            Me.c_cbHGridLines.Name = "c_cbHGridLines"
            Me.c_cbHGridLines.Size = New System.Drawing.Size(192, 24)
            Me.c_cbHGridLines.TabIndex = 0
            Me.c_cbHGridLines.Text = "Horizontal GridLines"
            '
            'WTableSettings
            '
            Me.Controls.Add(Me.c_pnl)
            Me.Name = "WTableSettings"
            Me.Size = New System.Drawing.Size(544, 328)
            Me.c_pnl.ResumeLayout(False)
            Me.ResumeLayout(False)

        End Sub
    End Class
End Namespace
