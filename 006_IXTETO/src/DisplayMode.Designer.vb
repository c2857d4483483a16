Option Strict On
Option Explicit On
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class DisplayMode
  Inherits System.Windows.Forms.UserControl

  Friend WithEvents c_rbLists As System.Windows.Forms.RadioButton
  Friend WithEvents c_rbPages As System.Windows.Forms.RadioButton
  Friend WithEvents c_rbCombined As System.Windows.Forms.RadioButton
  Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox

  'UserControl1 overrides dispose to clean up the component list.
  <System.Diagnostics.DebuggerNonUserCode()> _
  Protected Overrides Sub Dispose(ByVal disposing As Boolean)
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
  <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
    Me.c_rbLists = New System.Windows.Forms.RadioButton
    Me.c_rbPages = New System.Windows.Forms.RadioButton
    Me.c_rbCombined = New System.Windows.Forms.RadioButton
    Me.GroupBox1 = New System.Windows.Forms.GroupBox
    Me.GroupBox1.SuspendLayout()
    Me.SuspendLayout()
    '
    'c_rbLists
    '
    Me.c_rbLists.AutoSize = True
    Me.c_rbLists.Location = New System.Drawing.Point(6, 19)
    Me.c_rbLists.Name = "c_rbLists"
    Me.c_rbLists.Size = New System.Drawing.Size(41, 17)
    Me.c_rbLists.TabIndex = 0
    Me.c_rbLists.Text = "List"
    Me.c_rbLists.UseVisualStyleBackColor = True
    '
    'c_rbPages
    '
    Me.c_rbPages.AutoSize = True
    Me.c_rbPages.Checked = True
    Me.c_rbPages.Location = New System.Drawing.Point(53, 19)
    Me.c_rbPages.Name = "c_rbPages"
    Me.c_rbPages.Size = New System.Drawing.Size(50, 17)
    Me.c_rbPages.TabIndex = 0
    Me.c_rbPages.TabStop = True
    Me.c_rbPages.Text = "Page"
    Me.c_rbPages.UseVisualStyleBackColor = True
    '
    'c_rbCombined
    '
    Me.c_rbCombined.AutoSize = True
    Me.c_rbCombined.Location = New System.Drawing.Point(109, 19)
    Me.c_rbCombined.Name = "c_rbCombined"
    Me.c_rbCombined.Size = New System.Drawing.Size(47, 17)
    Me.c_rbCombined.TabIndex = 0
    Me.c_rbCombined.Text = "Both"
    Me.c_rbCombined.UseVisualStyleBackColor = True
    '
    'GroupBox1
    '
    Me.GroupBox1.BackColor = System.Drawing.SystemColors.Control
    Me.GroupBox1.Controls.Add(Me.c_rbPages)
    Me.GroupBox1.Controls.Add(Me.c_rbCombined)
    Me.GroupBox1.Controls.Add(Me.c_rbLists)
    Me.GroupBox1.Dock = System.Windows.Forms.DockStyle.Fill
    Me.GroupBox1.ForeColor = System.Drawing.Color.Black
    Me.GroupBox1.Location = New System.Drawing.Point(0, 0)
    Me.GroupBox1.Name = "GroupBox1"
    Me.GroupBox1.Size = New System.Drawing.Size(296, 43)
    Me.GroupBox1.TabIndex = 1
    Me.GroupBox1.TabStop = False
    Me.GroupBox1.Text = "DisplayMode"
    '
    'DisplayMode
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.Controls.Add(Me.GroupBox1)
    Me.Name = "DisplayMode"
    Me.Size = New System.Drawing.Size(296, 43)
    Me.GroupBox1.ResumeLayout(False)
    Me.GroupBox1.PerformLayout()
    Me.ResumeLayout(False)

  End Sub

End Class
