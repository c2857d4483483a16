Namespace UI_Step

    Partial Class WStep
        Inherits System.Windows.Forms.UserControl

        'This control overrides dispose to clean up the component list.
        <System.Diagnostics.DebuggerNonUserCode()> _
        Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing AndAlso Not (components Is Nothing) Then
                components.Dispose()
            End If
            MyBase.Dispose(disposing)
        End Sub

        'Required for Windows Form Designer
        Private components As System.ComponentModel.IContainer

        ' NOTE: The following procedure is required by the Windows Form Designer
        ' It can be modified using the Windows Form Designer.  
        ' Do not modify it using the code editor.
        <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
            Me.c_vsb = New System.Windows.Forms.VScrollBar
            Me.SuspendLayout()
            '
            'c_vsb
            '
            Me.c_vsb.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                        Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
            Me.c_vsb.Location = New System.Drawing.Point(549, 0)
            Me.c_vsb.Name = "c_vsb"
            Me.c_vsb.Size = New System.Drawing.Size(19, 375)
            Me.c_vsb.TabIndex = 1
            Me.c_vsb.Visible = False
            '
            'WStep
            '
            Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
            Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
            Me.Controls.Add(Me.c_vsb)
            Me.DoubleBuffered = True
            Me.Name = "WStep"
            Me.Size = New System.Drawing.Size(568, 375)
            Me.ResumeLayout(False)

        End Sub

        Friend WithEvents c_vsb As System.Windows.Forms.VScrollBar

    End Class

End Namespace
