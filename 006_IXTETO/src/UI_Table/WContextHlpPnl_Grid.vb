Namespace UI_Table
    ''' <summary>
    ''' Help panel a view grid shows in design mode while it has no columns.
    ''' </summary>
    Friend Class WContextHlpPnl_GridNoColumns
        Inherits System.Windows.Forms.UserControl
        Friend WithEvents Label1 As System.Windows.Forms.Label

        Public Sub New()
            SetUpHelpPanel(Me, Label1, "Use the 'Add Column' button at the bottom of the table to add columns to this view.")
        End Sub

        Friend Shared Sub SetUpHelpPanel(ByVal pnl As System.Windows.Forms.UserControl, ByRef lbl As System.Windows.Forms.Label, ByVal sText As String)
            lbl = New System.Windows.Forms.Label
            lbl.BackColor = System.Drawing.Color.Transparent
            lbl.Location = New System.Drawing.Point(0, 0)
            lbl.Size = New System.Drawing.Size(390, 84)
            lbl.Text = sText
            lbl.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
            pnl.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
            pnl.BackColor = System.Drawing.Color.Transparent
            pnl.Font = New System.Drawing.Font("Arial", 20.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, CType(0, Byte))
            pnl.Size = New System.Drawing.Size(390, 84)
            pnl.Controls.Add(lbl)
        End Sub
    End Class

    ''' <summary>
    ''' Help panel an empty storage grid shows.
    ''' </summary>
    Friend Class WContextHlpPnl_GridNoRows
        Inherits System.Windows.Forms.UserControl
        Friend WithEvents Label1 As System.Windows.Forms.Label

        Public Sub New()
            WContextHlpPnl_GridNoColumns.SetUpHelpPanel(Me, Label1, "This table has no rows yet. Use the 'Add Row' button at the bottom of the table to add one.")
        End Sub
    End Class

    ''' <summary>
    ''' Help panel a storage grid shows in storage design mode while it has no storage columns.
    ''' </summary>
    Friend Class WContextHlpPnl_GridNoStrgCols
        Inherits System.Windows.Forms.UserControl
        Friend WithEvents Label1 As System.Windows.Forms.Label

        Public Sub New()
            WContextHlpPnl_GridNoColumns.SetUpHelpPanel(Me, Label1, "Use the 'Add Column' button at the bottom of the table to add storage columns to this table.")
        End Sub
    End Class
End Namespace
