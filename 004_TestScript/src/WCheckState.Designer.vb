<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class WCheckState
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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
        Me.c_tree = New System.Windows.Forms.TreeView
        Me.SuspendLayout()
        '
        'c_tree
        '
        Me.c_tree.Dock = System.Windows.Forms.DockStyle.Fill
        Me.c_tree.Location = New System.Drawing.Point(0, 0)
        Me.c_tree.Name = "c_tree"
        Me.c_tree.Size = New System.Drawing.Size(442, 408)
        Me.c_tree.TabIndex = 0
        '
        'WCheckState
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.c_tree)
        Me.Name = "WCheckState"
        Me.Size = New System.Drawing.Size(442, 408)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents c_tree As System.Windows.Forms.TreeView

End Class
