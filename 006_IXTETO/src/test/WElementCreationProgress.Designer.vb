Namespace test
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class WElementCreationProgress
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
        Me.c_btnCancel = New System.Windows.Forms.Button
        Me.c_lblProgress = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'c_btnCancel
        '
        Me.c_btnCancel.Location = New System.Drawing.Point(190, 96)
        Me.c_btnCancel.Name = "c_btnCancel"
        Me.c_btnCancel.Size = New System.Drawing.Size(90, 23)
        Me.c_btnCancel.TabIndex = 0
        Me.c_btnCancel.Text = "Stop"
        Me.c_btnCancel.UseVisualStyleBackColor = True
        '
        'c_lblProgress
        '
        Me.c_lblProgress.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.c_lblProgress.Location = New System.Drawing.Point(12, 9)
        Me.c_lblProgress.Name = "c_lblProgress"
        Me.c_lblProgress.Size = New System.Drawing.Size(276, 84)
        Me.c_lblProgress.TabIndex = 1
        Me.c_lblProgress.Text = "Label1"
        '
        'WElementCreationProgress
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(292, 124)
        Me.Controls.Add(Me.c_lblProgress)
        Me.Controls.Add(Me.c_btnCancel)
        Me.Name = "WElementCreationProgress"
        Me.Text = "Progress"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents c_btnCancel As System.Windows.Forms.Button
    Friend WithEvents c_lblProgress As System.Windows.Forms.Label
End Class
End Namespace
