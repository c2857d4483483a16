<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Un_WAskForLicenceKey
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
        Me.Label1 = New System.Windows.Forms.Label
        Me.c_tbLicenceKey = New System.Windows.Forms.TextBox
        Me.c_btnOK = New System.Windows.Forms.Button
        Me.c_btnCancel = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(4, 31)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(186, 20)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Please Enter licence key."
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'c_tbLicenceKey
        '
        Me.c_tbLicenceKey.Location = New System.Drawing.Point(196, 31)
        Me.c_tbLicenceKey.Name = "c_tbLicenceKey"
        Me.c_tbLicenceKey.Size = New System.Drawing.Size(254, 20)
        Me.c_tbLicenceKey.TabIndex = 1
        '
        'c_btnOK
        '
        Me.c_btnOK.Location = New System.Drawing.Point(329, 80)
        Me.c_btnOK.Name = "c_btnOK"
        Me.c_btnOK.Size = New System.Drawing.Size(75, 23)
        Me.c_btnOK.TabIndex = 2
        Me.c_btnOK.Text = "OK"
        Me.c_btnOK.UseVisualStyleBackColor = True
        '
        'c_btnCancel
        '
        Me.c_btnCancel.Location = New System.Drawing.Point(410, 80)
        Me.c_btnCancel.Name = "c_btnCancel"
        Me.c_btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.c_btnCancel.TabIndex = 3
        Me.c_btnCancel.Text = "Cancel"
        Me.c_btnCancel.UseVisualStyleBackColor = True
        '
        'WAskForLicenceKey
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(497, 115)
        Me.Controls.Add(Me.c_btnCancel)
        Me.Controls.Add(Me.c_btnOK)
        Me.Controls.Add(Me.c_tbLicenceKey)
        Me.Controls.Add(Me.Label1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Name = "WAskForLicenceKey"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Enter Licence Key"
        Me.ResumeLayout(False)
        Me.PerformLayout()
        Me.Icon = GetWaspIcon
    End Sub
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents c_tbLicenceKey As System.Windows.Forms.TextBox
    Friend WithEvents c_btnOK As System.Windows.Forms.Button
    Friend WithEvents c_btnCancel As System.Windows.Forms.Button
End Class
