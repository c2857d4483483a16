Namespace UI_Format
Partial Class WFormat_String
    Inherits IXTETO.UI_Page.CMargined

    Friend WithEvents c_rbMultiLine As New IXTETO.UI_General.CRadioButton
    Friend WithEvents c_rbSingleLine As New IXTETO.UI_General.CRadioButton
    Friend WithEvents c_rbAutomatic As New IXTETO.UI_General.CRadioButton

    Private Sub InitializeComponent()
        Me.SuspendLayout()
        '
        'c_rbAutomatic
        '
        Me.c_rbAutomatic.AutoSize = True
        Me.c_rbAutomatic.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.c_rbAutomatic.Location = New System.Drawing.Point(49, 12)
        Me.c_rbAutomatic.Name = "c_rbAutomatic"
        Me.c_rbAutomatic.Size = New System.Drawing.Size(163, 28)
        Me.c_rbAutomatic.TabIndex = 0
        Me.c_rbAutomatic.Text = "Automatic Size"
        '
        'c_rbMultiLine
        '
        Me.c_rbMultiLine.AutoSize = True
        Me.c_rbMultiLine.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.c_rbMultiLine.Location = New System.Drawing.Point(49, 46)
        Me.c_rbMultiLine.Name = "c_rbMultiLine"
        Me.c_rbMultiLine.Size = New System.Drawing.Size(163, 28)
        Me.c_rbMultiLine.TabIndex = 1
        Me.c_rbMultiLine.Text = "Multiple Line Text"
        '
        'c_rbSingleLine
        '
        Me.c_rbSingleLine.AutoSize = True
        Me.c_rbSingleLine.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.c_rbSingleLine.Location = New System.Drawing.Point(49, 80)
        Me.c_rbSingleLine.Name = "c_rbSingleLine"
        Me.c_rbSingleLine.Size = New System.Drawing.Size(163, 28)
        Me.c_rbSingleLine.TabIndex = 2
        Me.c_rbSingleLine.Text = "Single Line Text"
        '
        'WFormat_String
        '
        Me.Controls.Add(Me.c_rbAutomatic)
        Me.Controls.Add(Me.c_rbMultiLine)
        Me.Controls.Add(Me.c_rbSingleLine)
        Me.Name = "WFormat_String"
        Me.Size = New System.Drawing.Size(248, 123)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class
End Namespace
