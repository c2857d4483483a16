<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class WServer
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
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(WServer))
        Me.c_tbSystemPath = New System.Windows.Forms.TextBox
        Me.c_btnDatabasePath = New System.Windows.Forms.Button
        Me.c_gbPassword = New System.Windows.Forms.GroupBox
        Me.c_rbSpecifyPassword = New System.Windows.Forms.RadioButton
        Me.c_rbNoPassword = New System.Windows.Forms.RadioButton
        Me.c_tbPassword = New System.Windows.Forms.TextBox
        Me.c_gbPort = New System.Windows.Forms.GroupBox
        Me.c_rbSpecifyPort = New System.Windows.Forms.RadioButton
        Me.c_rbDefaultPort = New System.Windows.Forms.RadioButton
        Me.c_tbPort = New System.Windows.Forms.TextBox
        Me.c_gbSystemFolder = New System.Windows.Forms.GroupBox
        Me.c_btnListen = New System.Windows.Forms.Button
        Me.c_btnStopListening = New System.Windows.Forms.Button
        Me.c_btnQuit = New System.Windows.Forms.Button
        Me.c_lblCount = New System.Windows.Forms.Label
        Me.c_tbLog = New System.Windows.Forms.TextBox
        Me.c_btnSaveLog = New System.Windows.Forms.Button
        Me.c_btnClearLog = New System.Windows.Forms.Button
        Me.c_timerLog = New System.Windows.Forms.Timer(Me.components)
        Me.c_chAutostart = New System.Windows.Forms.CheckBox
        Me.c_gbPassword.SuspendLayout()
        Me.c_gbPort.SuspendLayout()
        Me.c_gbSystemFolder.SuspendLayout()
        Me.SuspendLayout()
        '
        'c_tbSystemPath
        '
        Me.c_tbSystemPath.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.c_tbSystemPath.Location = New System.Drawing.Point(6, 19)
        Me.c_tbSystemPath.Name = "c_tbSystemPath"
        Me.c_tbSystemPath.Size = New System.Drawing.Size(375, 20)
        Me.c_tbSystemPath.TabIndex = 1
        '
        'c_btnDatabasePath
        '
        Me.c_btnDatabasePath.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.c_btnDatabasePath.Location = New System.Drawing.Point(387, 18)
        Me.c_btnDatabasePath.Name = "c_btnDatabasePath"
        Me.c_btnDatabasePath.Size = New System.Drawing.Size(81, 21)
        Me.c_btnDatabasePath.TabIndex = 2
        Me.c_btnDatabasePath.Text = "Browse..."
        Me.c_btnDatabasePath.UseVisualStyleBackColor = True
        '
        'c_gbPassword
        '
        Me.c_gbPassword.Controls.Add(Me.c_rbSpecifyPassword)
        Me.c_gbPassword.Controls.Add(Me.c_rbNoPassword)
        Me.c_gbPassword.Controls.Add(Me.c_tbPassword)
        Me.c_gbPassword.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.c_gbPassword.ForeColor = System.Drawing.Color.Black
        Me.c_gbPassword.Location = New System.Drawing.Point(244, 47)
        Me.c_gbPassword.Name = "c_gbPassword"
        Me.c_gbPassword.Size = New System.Drawing.Size(243, 69)
        Me.c_gbPassword.TabIndex = 7
        Me.c_gbPassword.TabStop = False
        Me.c_gbPassword.Text = "BrabeVik Server Password"
        '
        'c_rbSpecifyPassword
        '
        Me.c_rbSpecifyPassword.AutoSize = True
        Me.c_rbSpecifyPassword.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.c_rbSpecifyPassword.Location = New System.Drawing.Point(6, 39)
        Me.c_rbSpecifyPassword.Name = "c_rbSpecifyPassword"
        Me.c_rbSpecifyPassword.Size = New System.Drawing.Size(60, 17)
        Me.c_rbSpecifyPassword.TabIndex = 1
        Me.c_rbSpecifyPassword.Text = "Specify"
        Me.c_rbSpecifyPassword.UseVisualStyleBackColor = True
        '
        'c_rbNoPassword
        '
        Me.c_rbNoPassword.AutoSize = True
        Me.c_rbNoPassword.Checked = True
        Me.c_rbNoPassword.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.c_rbNoPassword.Location = New System.Drawing.Point(6, 19)
        Me.c_rbNoPassword.Name = "c_rbNoPassword"
        Me.c_rbNoPassword.Size = New System.Drawing.Size(126, 17)
        Me.c_rbNoPassword.TabIndex = 1
        Me.c_rbNoPassword.TabStop = True
        Me.c_rbNoPassword.Text = "No password needed"
        Me.c_rbNoPassword.UseVisualStyleBackColor = True
        '
        'c_tbPassword
        '
        Me.c_tbPassword.Enabled = False
        Me.c_tbPassword.Location = New System.Drawing.Point(76, 38)
        Me.c_tbPassword.Name = "c_tbPassword"
        Me.c_tbPassword.Size = New System.Drawing.Size(161, 20)
        Me.c_tbPassword.TabIndex = 0
        '
        'c_gbPort
        '
        Me.c_gbPort.Controls.Add(Me.c_rbSpecifyPort)
        Me.c_gbPort.Controls.Add(Me.c_rbDefaultPort)
        Me.c_gbPort.Controls.Add(Me.c_tbPort)
        Me.c_gbPort.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.c_gbPort.ForeColor = System.Drawing.Color.Black
        Me.c_gbPort.Location = New System.Drawing.Point(12, 47)
        Me.c_gbPort.Name = "c_gbPort"
        Me.c_gbPort.Size = New System.Drawing.Size(226, 69)
        Me.c_gbPort.TabIndex = 6
        Me.c_gbPort.TabStop = False
        Me.c_gbPort.Text = "Port Number"
        '
        'c_rbSpecifyPort
        '
        Me.c_rbSpecifyPort.AutoSize = True
        Me.c_rbSpecifyPort.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.c_rbSpecifyPort.Location = New System.Drawing.Point(10, 42)
        Me.c_rbSpecifyPort.Name = "c_rbSpecifyPort"
        Me.c_rbSpecifyPort.Size = New System.Drawing.Size(60, 17)
        Me.c_rbSpecifyPort.TabIndex = 1
        Me.c_rbSpecifyPort.Text = "Specify"
        Me.c_rbSpecifyPort.UseVisualStyleBackColor = True
        '
        'c_rbDefaultPort
        '
        Me.c_rbDefaultPort.AutoSize = True
        Me.c_rbDefaultPort.Checked = True
        Me.c_rbDefaultPort.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.c_rbDefaultPort.Location = New System.Drawing.Point(10, 19)
        Me.c_rbDefaultPort.Name = "c_rbDefaultPort"
        Me.c_rbDefaultPort.Size = New System.Drawing.Size(118, 17)
        Me.c_rbDefaultPort.TabIndex = 1
        Me.c_rbDefaultPort.TabStop = True
        Me.c_rbDefaultPort.Text = "Use the default port"
        Me.c_rbDefaultPort.UseVisualStyleBackColor = True
        '
        'c_tbPort
        '
        Me.c_tbPort.Enabled = False
        Me.c_tbPort.Location = New System.Drawing.Point(82, 38)
        Me.c_tbPort.Name = "c_tbPort"
        Me.c_tbPort.Size = New System.Drawing.Size(138, 20)
        Me.c_tbPort.TabIndex = 0
        '
        'c_gbSystemFolder
        '
        Me.c_gbSystemFolder.Controls.Add(Me.c_tbSystemPath)
        Me.c_gbSystemFolder.Controls.Add(Me.c_btnDatabasePath)
        Me.c_gbSystemFolder.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.c_gbSystemFolder.ForeColor = System.Drawing.Color.Black
        Me.c_gbSystemFolder.Location = New System.Drawing.Point(12, 122)
        Me.c_gbSystemFolder.Name = "c_gbSystemFolder"
        Me.c_gbSystemFolder.Size = New System.Drawing.Size(475, 48)
        Me.c_gbSystemFolder.TabIndex = 6
        Me.c_gbSystemFolder.TabStop = False
        Me.c_gbSystemFolder.Text = "Databases folder"
        '
        'c_btnListen
        '
        Me.c_btnListen.Location = New System.Drawing.Point(12, 203)
        Me.c_btnListen.Name = "c_btnListen"
        Me.c_btnListen.Size = New System.Drawing.Size(145, 27)
        Me.c_btnListen.TabIndex = 8
        Me.c_btnListen.Text = "Listen For Connections"
        Me.c_btnListen.UseVisualStyleBackColor = True
        '
        'c_btnStopListening
        '
        Me.c_btnStopListening.Enabled = False
        Me.c_btnStopListening.Location = New System.Drawing.Point(177, 203)
        Me.c_btnStopListening.Name = "c_btnStopListening"
        Me.c_btnStopListening.Size = New System.Drawing.Size(153, 27)
        Me.c_btnStopListening.TabIndex = 8
        Me.c_btnStopListening.Text = "Stop Listning"
        Me.c_btnStopListening.UseVisualStyleBackColor = True
        '
        'c_btnQuit
        '
        Me.c_btnQuit.Location = New System.Drawing.Point(354, 203)
        Me.c_btnQuit.Name = "c_btnQuit"
        Me.c_btnQuit.Size = New System.Drawing.Size(133, 27)
        Me.c_btnQuit.TabIndex = 8
        Me.c_btnQuit.Text = "Quit"
        Me.c_btnQuit.UseVisualStyleBackColor = True
        '
        'c_lblCount
        '
        Me.c_lblCount.Location = New System.Drawing.Point(13, 6)
        Me.c_lblCount.Name = "c_lblCount"
        Me.c_lblCount.Size = New System.Drawing.Size(467, 29)
        Me.c_lblCount.TabIndex = 9
        Me.c_lblCount.Text = "This server runs in the system tray. Closing this dialog does not shut down the se" & _
            "rver unless you click the 'Quit' button or select 'Quit' from the system tray ic" & _
            "on."
        '
        'c_tbLog
        '
        Me.c_tbLog.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.c_tbLog.BackColor = System.Drawing.Color.White
        Me.c_tbLog.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.c_tbLog.Location = New System.Drawing.Point(12, 246)
        Me.c_tbLog.Multiline = True
        Me.c_tbLog.Name = "c_tbLog"
        Me.c_tbLog.ReadOnly = True
        Me.c_tbLog.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.c_tbLog.Size = New System.Drawing.Size(475, 478)
        Me.c_tbLog.TabIndex = 10
        '
        'c_btnSaveLog
        '
        Me.c_btnSaveLog.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.c_btnSaveLog.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.c_btnSaveLog.Location = New System.Drawing.Point(361, 730)
        Me.c_btnSaveLog.Name = "c_btnSaveLog"
        Me.c_btnSaveLog.Size = New System.Drawing.Size(125, 21)
        Me.c_btnSaveLog.TabIndex = 2
        Me.c_btnSaveLog.Text = "Save Log File As ..."
        Me.c_btnSaveLog.UseVisualStyleBackColor = True
        '
        'c_btnClearLog
        '
        Me.c_btnClearLog.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.c_btnClearLog.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.c_btnClearLog.Location = New System.Drawing.Point(230, 730)
        Me.c_btnClearLog.Name = "c_btnClearLog"
        Me.c_btnClearLog.Size = New System.Drawing.Size(125, 21)
        Me.c_btnClearLog.TabIndex = 2
        Me.c_btnClearLog.Text = "Clear Log"
        Me.c_btnClearLog.UseVisualStyleBackColor = True
        '
        'c_timerLog
        '
        Me.c_timerLog.Enabled = True
        Me.c_timerLog.Interval = 500
        '
        'c_chAutostart
        '
        Me.c_chAutostart.AutoSize = True
        Me.c_chAutostart.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.c_chAutostart.Location = New System.Drawing.Point(12, 176)
        Me.c_chAutostart.Name = "c_chAutostart"
        Me.c_chAutostart.Size = New System.Drawing.Size(109, 17)
        Me.c_chAutostart.TabIndex = 1
        Me.c_chAutostart.Text = "Autostart at logon"
        Me.c_chAutostart.UseVisualStyleBackColor = True
        '
        'WServer
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(498, 754)
        Me.Controls.Add(Me.c_chAutostart)
        Me.Controls.Add(Me.c_tbLog)
        Me.Controls.Add(Me.c_btnClearLog)
        Me.Controls.Add(Me.c_btnSaveLog)
        Me.Controls.Add(Me.c_lblCount)
        Me.Controls.Add(Me.c_btnQuit)
        Me.Controls.Add(Me.c_btnStopListening)
        Me.Controls.Add(Me.c_btnListen)
        Me.Controls.Add(Me.c_gbPassword)
        Me.Controls.Add(Me.c_gbSystemFolder)
        Me.Controls.Add(Me.c_gbPort)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MinimumSize = New System.Drawing.Size(506, 461)
        Me.Name = "WServer"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Show
        Me.Text = "WServer"
        Me.c_gbPassword.ResumeLayout(False)
        Me.c_gbPassword.PerformLayout()
        Me.c_gbPort.ResumeLayout(False)
        Me.c_gbPort.PerformLayout()
        Me.c_gbSystemFolder.ResumeLayout(False)
        Me.c_gbSystemFolder.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents c_tbSystemPath As System.Windows.Forms.TextBox
    Friend WithEvents c_btnDatabasePath As System.Windows.Forms.Button
    Friend WithEvents c_gbPassword As System.Windows.Forms.GroupBox
    Friend WithEvents c_rbSpecifyPassword As System.Windows.Forms.RadioButton
    Friend WithEvents c_rbNoPassword As System.Windows.Forms.RadioButton
    Friend WithEvents c_tbPassword As System.Windows.Forms.TextBox
    Friend WithEvents c_gbPort As System.Windows.Forms.GroupBox
    Friend WithEvents c_rbSpecifyPort As System.Windows.Forms.RadioButton
    Friend WithEvents c_rbDefaultPort As System.Windows.Forms.RadioButton
    Friend WithEvents c_tbPort As System.Windows.Forms.TextBox
    Friend WithEvents c_gbSystemFolder As System.Windows.Forms.GroupBox
    Friend WithEvents c_btnListen As System.Windows.Forms.Button
    Friend WithEvents c_btnStopListening As System.Windows.Forms.Button
    Friend WithEvents c_btnQuit As System.Windows.Forms.Button
    Friend WithEvents c_lblCount As System.Windows.Forms.Label
    Friend WithEvents c_tbLog As System.Windows.Forms.TextBox
    Friend WithEvents c_btnSaveLog As System.Windows.Forms.Button
    Friend WithEvents c_btnClearLog As System.Windows.Forms.Button
    Friend WithEvents c_timerLog As System.Windows.Forms.Timer
    Friend WithEvents c_chAutostart As System.Windows.Forms.CheckBox
End Class
