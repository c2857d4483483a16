<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class WManualActivation_Completion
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
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.c_tbActivationKey = New System.Windows.Forms.TextBox()
        Me.c_btnFinish = New System.Windows.Forms.Button()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(126, 50)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(302, 37)
        Me.Label2.TabIndex = 6
        Me.Label2.Text = "Enter the code you got from the Manual Activation Web page."
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(31, 27)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(89, 20)
        Me.Label1.TabIndex = 5
        Me.Label1.Text = "Activation Key."
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'c_tbActivationKey
        '
        Me.c_tbActivationKey.Location = New System.Drawing.Point(126, 27)
        Me.c_tbActivationKey.Name = "c_tbActivationKey"
        Me.c_tbActivationKey.Size = New System.Drawing.Size(272, 20)
        Me.c_tbActivationKey.TabIndex = 4
        '
        'c_btnFinish
        '
        Me.c_btnFinish.Location = New System.Drawing.Point(300, 85)
        Me.c_btnFinish.Name = "c_btnFinish"
        Me.c_btnFinish.Size = New System.Drawing.Size(75, 23)
        Me.c_btnFinish.TabIndex = 7
        Me.c_btnFinish.Text = "Activate"
        Me.c_btnFinish.UseVisualStyleBackColor = True
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(381, 85)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(75, 23)
        Me.Button1.TabIndex = 7
        Me.Button1.Text = "Cancel"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'WManualActivation_Completion
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(468, 120)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.c_btnFinish)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.c_tbActivationKey)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "WManualActivation_Completion"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Complete Manual Activation."
        Me.ResumeLayout(False)
        Me.PerformLayout()
        Me.Icon = modClient_public.GetWaspIcon()

    End Sub
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents c_tbActivationKey As System.Windows.Forms.TextBox
    Friend WithEvents c_btnFinish As System.Windows.Forms.Button
    Friend WithEvents Button1 As System.Windows.Forms.Button
End Class
