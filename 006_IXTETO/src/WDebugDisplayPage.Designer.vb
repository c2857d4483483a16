<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class WDebugDisplayPage
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.c_tbPage = New System.Windows.Forms.TextBox
        Me.SuspendLayout()
        '
        'c_tbPage
        '
        Me.c_tbPage.Dock = System.Windows.Forms.DockStyle.Fill
        Me.c_tbPage.Location = New System.Drawing.Point(0, 0)
        Me.c_tbPage.Multiline = True
        Me.c_tbPage.Name = "c_tbPage"
        Me.c_tbPage.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.c_tbPage.Size = New System.Drawing.Size(292, 262)
        Me.c_tbPage.TabIndex = 0
        '
        'WDebugDisplayPage
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(292, 262)
        Me.Controls.Add(Me.c_tbPage)
        Me.Name = "WDebugDisplayPage"
        Me.Text = "WDebugDisplayPage"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents c_tbPage As System.Windows.Forms.TextBox
End Class
