Namespace UI_Clause
''' <summary>
''' Help panel with a fixed prompt, shown in the middle of a view that shows no row.
''' </summary>
Friend Class WContextHlpPnl_Page_Bind
    Inherits System.Windows.Forms.UserControl

    Friend WithEvents Label1 As System.Windows.Forms.Label

    Public Sub New()
        Me.Label1 = New System.Windows.Forms.Label
        ' Layout is suspended while the label and panel are set up; ResumeLayout(False) at the end
        ' resumes without forcing a layout pass.
        Me.SuspendLayout()
        ' Unanchored and centred by its margins, 18 pixels left and right and 40 top and bottom,
        ' the label keeps to the middle of the panel when the panel is resized.
        Me.Label1.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.Label1.Location = New System.Drawing.Point(18, 40)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(402, 150)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "This view is not showing a row. Select a row to see its view items here."
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        ' Transparent, so whatever lies behind the panel shows around the prompt.
        Me.BackColor = System.Drawing.Color.Transparent
        Me.Controls.Add(Me.Label1)
        Me.Font = New System.Drawing.Font("Arial", 20.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, CType(0, Byte))
        Me.Name = "WContextHlpPnl_Page_Bind"
        Me.Size = New System.Drawing.Size(438, 230)
        Me.ResumeLayout(False)
    End Sub
End Class
End Namespace
