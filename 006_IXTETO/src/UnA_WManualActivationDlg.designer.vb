<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class UnA_WManualActivationDlg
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(UnA_WManualActivationDlg))
        Me.TextBox2 = New System.Windows.Forms.TextBox
        Me.c_btnSubmit = New System.Windows.Forms.Button
        Me.Label2 = New System.Windows.Forms.Label
        Me.Label3 = New System.Windows.Forms.Label
        Me.Label5 = New System.Windows.Forms.Label
        Me.Label6 = New System.Windows.Forms.Label
        Me.Label7 = New System.Windows.Forms.Label
        Me.c_tbActvationRequestCode = New System.Windows.Forms.TextBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.c_btnClose = New System.Windows.Forms.Button
        Me.LinkLabel1 = New System.Windows.Forms.LinkLabel
        Me.SuspendLayout()
        '
        'TextBox2
        '
        Me.TextBox2.BackColor = System.Drawing.Color.White
        Me.TextBox2.Location = New System.Drawing.Point(135, 64)
        Me.TextBox2.Name = "TextBox2"
        Me.TextBox2.ReadOnly = True
        Me.TextBox2.Size = New System.Drawing.Size(162, 20)
        Me.TextBox2.TabIndex = 1
        Me.TextBox2.Text = "www.Brabevik.com/Activate"
        '
        'c_btnSubmit
        '
        Me.c_btnSubmit.Location = New System.Drawing.Point(135, 176)
        Me.c_btnSubmit.Name = "c_btnSubmit"
        Me.c_btnSubmit.Size = New System.Drawing.Size(203, 23)
        Me.c_btnSubmit.TabIndex = 3
        Me.c_btnSubmit.Text = "Complete Manual Activation"
        Me.c_btnSubmit.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(12, 9)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(448, 43)
        Me.Label2.TabIndex = 4
        Me.Label2.Text = "The application was unable to access the Licence Server. You will have to visit t" & _
            "he Manual Activation Web site and enter the Activation Request Code (below) and" & _
            " your licence key."
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(12, 64)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(117, 36)
        Me.Label3.TabIndex = 5
        Me.Label3.Text = "The manual activation web site is at"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'Label5
        '
        Me.Label5.Location = New System.Drawing.Point(12, 139)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(448, 34)
        Me.Label5.TabIndex = 5
        Me.Label5.Text = "When the Manual Activation Web site gives you an 'Activation Key' click the butto" & _
            "n below to enter your Activation Key and complete the activation process."
        '
        'Label6
        '
        Me.Label6.Location = New System.Drawing.Point(12, 213)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(448, 45)
        Me.Label6.TabIndex = 5
        Me.Label6.Text = resources.GetString("Label6.Text")
        '
        'Label7
        '
        Me.Label7.Location = New System.Drawing.Point(12, 267)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(448, 31)
        Me.Label7.TabIndex = 5
        Me.Label7.Text = "If it all goes wrong you can try again as many times as you want without using up" & _
            " your seats."
        '
        'c_tbActvationRequestCode
        '
        Me.c_tbActvationRequestCode.BackColor = System.Drawing.Color.White
        Me.c_tbActvationRequestCode.Location = New System.Drawing.Point(135, 103)
        Me.c_tbActvationRequestCode.Name = "c_tbActvationRequestCode"
        Me.c_tbActvationRequestCode.ReadOnly = True
        Me.c_tbActvationRequestCode.Size = New System.Drawing.Size(301, 20)
        Me.c_tbActvationRequestCode.TabIndex = 1
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(12, 103)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(117, 36)
        Me.Label1.TabIndex = 5
        Me.Label1.Text = "Your Activation Request Code is "
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'c_btnClose
        '
        Me.c_btnClose.Location = New System.Drawing.Point(385, 301)
        Me.c_btnClose.Name = "c_btnClose"
        Me.c_btnClose.Size = New System.Drawing.Size(75, 23)
        Me.c_btnClose.TabIndex = 6
        Me.c_btnClose.Text = "Close"
        Me.c_btnClose.UseVisualStyleBackColor = True
        '
        'LinkLabel1
        '
        Me.LinkLabel1.AutoSize = True
        Me.LinkLabel1.Location = New System.Drawing.Point(303, 67)
        Me.LinkLabel1.Name = "LinkLabel1"
        Me.LinkLabel1.Size = New System.Drawing.Size(149, 13)
        Me.LinkLabel1.TabIndex = 7
        Me.LinkLabel1.TabStop = True
        Me.LinkLabel1.Text = "www.Brabevik.com/Activate"
        '
        'UnA_WManualActivationDlg
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(472, 332)
        Me.Controls.Add(Me.LinkLabel1)
        Me.Controls.Add(Me.c_btnClose)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.c_btnSubmit)
        Me.Controls.Add(Me.c_tbActvationRequestCode)
        Me.Controls.Add(Me.TextBox2)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "UnA_WManualActivationDlg"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Manual Activation"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents TextBox2 As System.Windows.Forms.TextBox
    Friend WithEvents c_btnSubmit As System.Windows.Forms.Button
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents c_tbActvationRequestCode As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents c_btnClose As System.Windows.Forms.Button
    Friend WithEvents LinkLabel1 As System.Windows.Forms.LinkLabel
End Class
