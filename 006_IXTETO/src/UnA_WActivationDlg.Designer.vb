<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class UnA_WActivationDlg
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(UnA_WActivationDlg))
        Me.c_tbLicenceKey = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.c_btnSubmit = New System.Windows.Forms.Button()
        Me.c_btnCancel = New System.Windows.Forms.Button()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.c_tbComment = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.c_btnManualActivation = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'c_tbLicenceKey
        '
        Me.c_tbLicenceKey.Location = New System.Drawing.Point(106, 19)
        Me.c_tbLicenceKey.Name = "c_tbLicenceKey"
        Me.c_tbLicenceKey.Size = New System.Drawing.Size(252, 20)
        Me.c_tbLicenceKey.TabIndex = 0
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(11, 19)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(89, 20)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "Licence Key."
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'c_btnSubmit
        '
        Me.c_btnSubmit.Font = New System.Drawing.Font("Microsoft Sans Serif", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.c_btnSubmit.Location = New System.Drawing.Point(106, 253)
        Me.c_btnSubmit.Name = "c_btnSubmit"
        Me.c_btnSubmit.Size = New System.Drawing.Size(167, 67)
        Me.c_btnSubmit.TabIndex = 2
        Me.c_btnSubmit.Text = "Submit online"
        Me.c_btnSubmit.UseVisualStyleBackColor = True
        '
        'c_btnCancel
        '
        Me.c_btnCancel.Location = New System.Drawing.Point(451, 331)
        Me.c_btnCancel.Name = "c_btnCancel"
        Me.c_btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.c_btnCancel.TabIndex = 2
        Me.c_btnCancel.Text = "Close"
        Me.c_btnCancel.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(106, 42)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(302, 37)
        Me.Label2.TabIndex = 3
        Me.Label2.Text = "Your licence key is the short string of letters and digits you were given when yo" & _
            "u bought your licence."
        '
        'c_tbComment
        '
        Me.c_tbComment.Location = New System.Drawing.Point(106, 82)
        Me.c_tbComment.Multiline = True
        Me.c_tbComment.Name = "c_tbComment"
        Me.c_tbComment.Size = New System.Drawing.Size(420, 93)
        Me.c_tbComment.TabIndex = 0
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(11, 82)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(89, 20)
        Me.Label3.TabIndex = 1
        Me.Label3.Text = "Comment."
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label4
        '
        Me.Label4.Location = New System.Drawing.Point(106, 178)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(420, 24)
        Me.Label4.TabIndex = 3
        Me.Label4.Text = "This comment should be used to describe the computer being activated."
        '
        'Label5
        '
        Me.Label5.Location = New System.Drawing.Point(106, 202)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(420, 48)
        Me.Label5.TabIndex = 3
        Me.Label5.Text = resources.GetString("Label5.Text")
        '
        'c_btnManualActivation
        '
        Me.c_btnManualActivation.Location = New System.Drawing.Point(303, 253)
        Me.c_btnManualActivation.Name = "c_btnManualActivation"
        Me.c_btnManualActivation.Size = New System.Drawing.Size(166, 67)
        Me.c_btnManualActivation.TabIndex = 4
        Me.c_btnManualActivation.Text = "Start Manual Activation - if you cannot connect to the web."
        Me.c_btnManualActivation.UseVisualStyleBackColor = True
        '
        'UnA_WActivationDlg
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(538, 366)
        Me.Controls.Add(Me.c_btnManualActivation)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.c_btnCancel)
        Me.Controls.Add(Me.c_btnSubmit)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.c_tbComment)
        Me.Controls.Add(Me.c_tbLicenceKey)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "UnA_WActivationDlg"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Activation"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents c_tbLicenceKey As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents c_btnSubmit As System.Windows.Forms.Button
    Friend WithEvents c_btnCancel As System.Windows.Forms.Button
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents c_tbComment As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents c_btnManualActivation As System.Windows.Forms.Button
End Class
