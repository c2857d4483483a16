Namespace UI_Table
Partial Public Class WColumnSettings
    Inherits IXTETO.UI_Page.CMargined

    Friend WithEvents c_pnl As New IXTETO.UI_General.CPanel

#Region " Windows Form Designer generated code "

    ' Required by the Windows Form Designer
    Private Sub InitializeComponent()
        Me.SuspendLayout()
        '
        'c_pnl
        '
        Me.c_pnl.Location = New System.Drawing.Point(56, 72)
        Me.c_pnl.Name = "c_pnl"
        Me.c_pnl.Size = New System.Drawing.Size(432, 160)
        Me.c_pnl.TabIndex = 3
        Me.Controls.Add(Me.c_pnl)
        Me.Name = "WColumnSettings"
        Me.Size = New System.Drawing.Size(544, 328)
        Me.ResumeLayout(False)

    End Sub

#End Region

End Class
End Namespace
