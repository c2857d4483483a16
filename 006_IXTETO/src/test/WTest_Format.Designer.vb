Namespace test
Partial Public Class WTest_Format
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Friend WithEvents c_Duration As System.Windows.Forms.RadioButton
    Friend WithEvents c_rbNumber As System.Windows.Forms.RadioButton
    Friend WithEvents c_rbBool As System.Windows.Forms.RadioButton
    Friend WithEvents c_rbDateTime As System.Windows.Forms.RadioButton
    Friend WithEvents c_btnLaunchDialog As System.Windows.Forms.Button
    Friend WithEvents c_tbFormat As System.Windows.Forms.TextBox
    Friend WithEvents c_btnFormat As System.Windows.Forms.Button
    Friend WithEvents c_tbInput As System.Windows.Forms.TextBox
    Friend WithEvents c_tbFormatted As System.Windows.Forms.TextBox
    Friend WithEvents c_btnUnformat As System.Windows.Forms.Button
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents c_rbPercent As System.Windows.Forms.RadioButton
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.c_tbFormat = New System.Windows.Forms.TextBox
        Me.c_Duration = New System.Windows.Forms.RadioButton
        Me.c_rbNumber = New System.Windows.Forms.RadioButton
        Me.c_rbBool = New System.Windows.Forms.RadioButton
        Me.c_rbDateTime = New System.Windows.Forms.RadioButton
        Me.c_btnFormat = New System.Windows.Forms.Button
        Me.c_btnLaunchDialog = New System.Windows.Forms.Button
        Me.c_tbInput = New System.Windows.Forms.TextBox
        Me.c_tbFormatted = New System.Windows.Forms.TextBox
        Me.c_btnUnformat = New System.Windows.Forms.Button
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.c_rbPercent = New System.Windows.Forms.RadioButton
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'c_tbFormat
        '
        Me.c_tbFormat.Dock = System.Windows.Forms.DockStyle.Fill
        Me.c_tbFormat.Location = New System.Drawing.Point(3, 16)
        Me.c_tbFormat.Name = "c_tbFormat"
        Me.c_tbFormat.Size = New System.Drawing.Size(282, 20)
        Me.c_tbFormat.TabIndex = 1
        Me.c_tbFormat.Text = "TextBox1"
        '
        'c_Duration
        '
        Me.c_Duration.Location = New System.Drawing.Point(8, 56)
        Me.c_Duration.Name = "c_Duration"
        Me.c_Duration.Size = New System.Drawing.Size(88, 24)
        Me.c_Duration.TabIndex = 2
        Me.c_Duration.Text = "Duration"
        '
        'c_rbNumber
        '
        Me.c_rbNumber.Location = New System.Drawing.Point(8, 80)
        Me.c_rbNumber.Name = "c_rbNumber"
        Me.c_rbNumber.Size = New System.Drawing.Size(88, 24)
        Me.c_rbNumber.TabIndex = 2
        Me.c_rbNumber.Text = "Number"
        '
        'c_rbBool
        '
        Me.c_rbBool.Location = New System.Drawing.Point(8, 32)
        Me.c_rbBool.Name = "c_rbBool"
        Me.c_rbBool.Size = New System.Drawing.Size(88, 24)
        Me.c_rbBool.TabIndex = 2
        Me.c_rbBool.Text = "Boolean"
        '
        'c_rbDateTime
        '
        Me.c_rbDateTime.Location = New System.Drawing.Point(8, 8)
        Me.c_rbDateTime.Name = "c_rbDateTime"
        Me.c_rbDateTime.Size = New System.Drawing.Size(88, 24)
        Me.c_rbDateTime.TabIndex = 2
        Me.c_rbDateTime.Text = "Date Time"
        '
        'c_btnFormat
        '
        Me.c_btnFormat.Location = New System.Drawing.Point(208, 136)
        Me.c_btnFormat.Name = "c_btnFormat"
        Me.c_btnFormat.Size = New System.Drawing.Size(136, 24)
        Me.c_btnFormat.TabIndex = 3
        Me.c_btnFormat.Text = ">>"
        '
        'c_btnLaunchDialog
        '
        Me.c_btnLaunchDialog.Location = New System.Drawing.Point(112, 48)
        Me.c_btnLaunchDialog.Name = "c_btnLaunchDialog"
        Me.c_btnLaunchDialog.Size = New System.Drawing.Size(136, 24)
        Me.c_btnLaunchDialog.TabIndex = 3
        Me.c_btnLaunchDialog.Text = "Launch  Dialog"
        '
        'c_tbInput
        '
        Me.c_tbInput.Location = New System.Drawing.Point(16, 152)
        Me.c_tbInput.Name = "c_tbInput"
        Me.c_tbInput.Size = New System.Drawing.Size(176, 20)
        Me.c_tbInput.TabIndex = 4
        Me.c_tbInput.Text = "TextBox1"
        '
        'c_tbFormatted
        '
        Me.c_tbFormatted.Location = New System.Drawing.Point(352, 96)
        Me.c_tbFormatted.Multiline = True
        Me.c_tbFormatted.Name = "c_tbFormatted"
        Me.c_tbFormatted.Size = New System.Drawing.Size(216, 136)
        Me.c_tbFormatted.TabIndex = 4
        Me.c_tbFormatted.Text = "TextBox1"
        '
        'c_btnUnformat
        '
        Me.c_btnUnformat.Location = New System.Drawing.Point(208, 168)
        Me.c_btnUnformat.Name = "c_btnUnformat"
        Me.c_btnUnformat.Size = New System.Drawing.Size(136, 24)
        Me.c_btnUnformat.TabIndex = 3
        Me.c_btnUnformat.Text = "<<"
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.c_tbFormat)
        Me.GroupBox1.Location = New System.Drawing.Point(280, 32)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(288, 48)
        Me.GroupBox1.TabIndex = 5
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Format"
        '
        'c_rbPercent
        '
        Me.c_rbPercent.Location = New System.Drawing.Point(8, 104)
        Me.c_rbPercent.Name = "c_rbPercent"
        Me.c_rbPercent.Size = New System.Drawing.Size(88, 24)
        Me.c_rbPercent.TabIndex = 2
        Me.c_rbPercent.Text = "Percent"
        '
        'WTest_Format
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(584, 246)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.c_tbInput)
        Me.Controls.Add(Me.c_btnFormat)
        Me.Controls.Add(Me.c_Duration)
        Me.Controls.Add(Me.c_rbNumber)
        Me.Controls.Add(Me.c_rbBool)
        Me.Controls.Add(Me.c_rbDateTime)
        Me.Controls.Add(Me.c_btnLaunchDialog)
        Me.Controls.Add(Me.c_tbFormatted)
        Me.Controls.Add(Me.c_btnUnformat)
        Me.Controls.Add(Me.c_rbPercent)
        Me.Name = "WTest_Format"
        Me.Text = "WTest_Format"
        Me.GroupBox1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
End Namespace
