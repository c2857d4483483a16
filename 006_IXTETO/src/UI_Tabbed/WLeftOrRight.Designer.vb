Namespace UI_Tabbed
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class WLeftOrRight
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.c_btnLeft = New System.Windows.Forms.Button
        Me.c_btnRight = New System.Windows.Forms.Button
        Me.Label1 = New System.Windows.Forms.Label
        Me.c_btnCancel = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'c_btnLeft
        '
        Me.c_btnLeft.Location = New System.Drawing.Point(28, 89)
        Me.c_btnLeft.Name = "c_btnLeft"
        Me.c_btnLeft.Size = New System.Drawing.Size(99, 25)
        Me.c_btnLeft.TabIndex = 0
        Me.c_btnLeft.Text = "Left"
        Me.c_btnLeft.UseVisualStyleBackColor = True
        '
        'c_btnRight
        '
        Me.c_btnRight.Location = New System.Drawing.Point(151, 89)
        Me.c_btnRight.Name = "c_btnRight"
        Me.c_btnRight.Size = New System.Drawing.Size(99, 25)
        Me.c_btnRight.TabIndex = 0
        Me.c_btnRight.Text = "Right"
        Me.c_btnRight.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.Font = New System.Drawing.Font("Arial", 14.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(31, 15)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(335, 60)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "Do you want to print the left half of the display or the right?"
        '
        'c_btnCancel
        '
        Me.c_btnCancel.Location = New System.Drawing.Point(269, 89)
        Me.c_btnCancel.Name = "c_btnCancel"
        Me.c_btnCancel.Size = New System.Drawing.Size(99, 25)
        Me.c_btnCancel.TabIndex = 0
        Me.c_btnCancel.Text = "Cancel"
        Me.c_btnCancel.UseVisualStyleBackColor = True
        '
        'WLeftOrRight
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(396, 134)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.c_btnCancel)
        Me.Controls.Add(Me.c_btnRight)
        Me.Controls.Add(Me.c_btnLeft)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "WLeftOrRight"
        Me.Text = "Print"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents c_btnLeft As System.Windows.Forms.Button
    Friend WithEvents c_btnRight As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents c_btnCancel As System.Windows.Forms.Button
End Class
End Namespace
