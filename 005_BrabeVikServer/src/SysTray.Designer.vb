<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SysTray
	Inherits System.Windows.Forms.Form

	'Form overrides dispose to clean up the component list.
	<System.Diagnostics.DebuggerNonUserCode()> _
	Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
		If Disposing Then
			If Not components Is Nothing Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(Disposing)
	End Sub

	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer

	'NOTE: The following procedure is required by the Windows Form Designer
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		Me.components = New System.ComponentModel.Container()
		Me.Label1 = New System.Windows.Forms.Label()
		Me.c_NotifyIcon = New System.Windows.Forms.NotifyIcon(Me.components)
		Me.c_ContextMenuStrip = New System.Windows.Forms.ContextMenuStrip(Me.components)
		Me.SuspendLayout()
		'
		'Label1
		'
		Me.Label1.Dock = System.Windows.Forms.DockStyle.Top
		Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 24.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label1.Location = New System.Drawing.Point(0, 0)
		Me.Label1.Name = "Label1"
		Me.Label1.Size = New System.Drawing.Size(271, 54)
		Me.Label1.TabIndex = 0
		Me.Label1.Text = "BrabeVik Server"
		'
		'c_NotifyIcon
		'
		Me.c_NotifyIcon.BalloonTipText = "BrabeVik Server"
		Me.c_NotifyIcon.ContextMenuStrip = Me.c_ContextMenuStrip
		Me.c_NotifyIcon.Text = "Brabevik"
		Me.c_NotifyIcon.Visible = True
		'
		'c_ContextMenuStrip
		'
		Me.c_ContextMenuStrip.Name = "c_ContextMenuStrip"
		Me.c_ContextMenuStrip.Size = New System.Drawing.Size(61, 4)
		'
		'SysTray
		'
		Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.BackColor = System.Drawing.Color.White
		Me.ClientSize = New System.Drawing.Size(271, 39)
		Me.ControlBox = False
		Me.Controls.Add(Me.Label1)
		Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
		Me.MaximizeBox = False
		Me.MinimizeBox = False
		Me.Name = "SysTray"
		Me.ShowIcon = False
		Me.ShowInTaskbar = False
		Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
		Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
		Me.WindowState = System.Windows.Forms.FormWindowState.Minimized
		Me.ResumeLayout(False)

	End Sub
	Friend WithEvents Label1 As System.Windows.Forms.Label
	Friend WithEvents c_NotifyIcon As System.Windows.Forms.NotifyIcon
	Friend WithEvents c_ContextMenuStrip As System.Windows.Forms.ContextMenuStrip

End Class
