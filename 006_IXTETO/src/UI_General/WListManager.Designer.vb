Namespace UI_General
   Partial Friend Class WListManager
      Inherits System.Windows.Forms.UserControl

      Friend WithEvents c_listbox As System.Windows.Forms.ListBox
      Friend WithEvents c_btnNew As System.Windows.Forms.Button
      Friend WithEvents c_btnDelete As System.Windows.Forms.Button
      Friend WithEvents c_btnEdit As System.Windows.Forms.Button
      Private components As System.ComponentModel.IContainer

   Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
      If disposing Then
         If Not (components Is Nothing) Then
            components.Dispose()
         End If
      End If
      MyBase.Dispose(disposing)
   End Sub

   <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
   Me.c_listbox = New System.Windows.Forms.ListBox()
   Me.c_btnNew = New System.Windows.Forms.Button()
   Me.c_btnDelete = New System.Windows.Forms.Button()
   Me.c_btnEdit = New System.Windows.Forms.Button()
   Me.SuspendLayout()
   '
   'c_listbox
   '
   Me.c_listbox.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
         Or System.Windows.Forms.AnchorStyles.Left) _
         Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
   Me.c_listbox.Location = New System.Drawing.Point(16, 16)
   Me.c_listbox.Name = "c_listbox"
   Me.c_listbox.Size = New System.Drawing.Size(272, 355)
   Me.c_listbox.TabIndex = 0
   '
   'c_btnNew
   '
   Me.c_btnNew.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
   Me.c_btnNew.Location = New System.Drawing.Point(304, 16)
   Me.c_btnNew.Name = "c_btnNew"
   Me.c_btnNew.Size = New System.Drawing.Size(104, 24)
   Me.c_btnNew.TabIndex = 1
   Me.c_btnNew.Text = "New"
   '
   'c_btnDelete
   '
   Me.c_btnDelete.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
   Me.c_btnDelete.Location = New System.Drawing.Point(304, 48)
   Me.c_btnDelete.Name = "c_btnDelete"
   Me.c_btnDelete.Size = New System.Drawing.Size(104, 24)
   Me.c_btnDelete.TabIndex = 1
   Me.c_btnDelete.Text = "Delete"
   '
   'c_btnEdit
   '
   Me.c_btnEdit.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
   Me.c_btnEdit.Location = New System.Drawing.Point(304, 80)
   Me.c_btnEdit.Name = "c_btnEdit"
   Me.c_btnEdit.Size = New System.Drawing.Size(104, 24)
   Me.c_btnEdit.TabIndex = 1
   Me.c_btnEdit.Text = "Edit"
   '
   'WListManager
   '
   Me.Controls.Add(Me.c_btnNew)
   Me.Controls.Add(Me.c_listbox)
   Me.Controls.Add(Me.c_btnDelete)
   Me.Controls.Add(Me.c_btnEdit)
   Me.Name = "WListManager"
   Me.Size = New System.Drawing.Size(424, 384)
   Me.ResumeLayout(False)

End Sub

   End Class
End Namespace
