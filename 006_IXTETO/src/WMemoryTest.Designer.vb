<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class WMemoryTest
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
    Me.c_btnAdd = New System.Windows.Forms.Button()
    Me.c_btnRemove = New System.Windows.Forms.Button()
    Me.c_lblComment = New System.Windows.Forms.Label()
    Me.c_btnGarbageCollect = New System.Windows.Forms.Button()
    Me.SuspendLayout()
    '
    'c_btnAdd
    '
    Me.c_btnAdd.Location = New System.Drawing.Point(49, 32)
    Me.c_btnAdd.Name = "c_btnAdd"
    Me.c_btnAdd.Size = New System.Drawing.Size(136, 38)
    Me.c_btnAdd.TabIndex = 0
    Me.c_btnAdd.Text = "Add"
    Me.c_btnAdd.UseVisualStyleBackColor = True
    '
    'c_btnRemove
    '
    Me.c_btnRemove.Location = New System.Drawing.Point(49, 87)
    Me.c_btnRemove.Name = "c_btnRemove"
    Me.c_btnRemove.Size = New System.Drawing.Size(136, 38)
    Me.c_btnRemove.TabIndex = 0
    Me.c_btnRemove.Text = "Destroy"
    Me.c_btnRemove.UseVisualStyleBackColor = True
    '
    'c_lblComment
    '
    Me.c_lblComment.AutoSize = True
    Me.c_lblComment.Location = New System.Drawing.Point(55, 185)
    Me.c_lblComment.Name = "c_lblComment"
    Me.c_lblComment.Size = New System.Drawing.Size(39, 13)
    Me.c_lblComment.TabIndex = 1
    Me.c_lblComment.Text = "Label1"
    '
    'c_btnGarbageCollect
    '
    Me.c_btnGarbageCollect.Location = New System.Drawing.Point(51, 137)
    Me.c_btnGarbageCollect.Name = "c_btnGarbageCollect"
    Me.c_btnGarbageCollect.Size = New System.Drawing.Size(133, 38)
    Me.c_btnGarbageCollect.TabIndex = 2
    Me.c_btnGarbageCollect.Text = "GarbageCollect"
    Me.c_btnGarbageCollect.UseVisualStyleBackColor = True
    '
    'WMemoryTest
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.ClientSize = New System.Drawing.Size(292, 262)
    Me.Controls.Add(Me.c_btnGarbageCollect)
    Me.Controls.Add(Me.c_lblComment)
    Me.Controls.Add(Me.c_btnRemove)
    Me.Controls.Add(Me.c_btnAdd)
    Me.Name = "WMemoryTest"
    Me.Text = "Form4"
    Me.ResumeLayout(False)
    Me.PerformLayout()

  End Sub
  Friend WithEvents c_btnAdd As System.Windows.Forms.Button
  Friend WithEvents c_btnRemove As System.Windows.Forms.Button
  Friend WithEvents c_lblComment As System.Windows.Forms.Label
  Friend WithEvents c_btnGarbageCollect As System.Windows.Forms.Button
End Class
