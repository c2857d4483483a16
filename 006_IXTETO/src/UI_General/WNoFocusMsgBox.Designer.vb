Namespace UI_General
Partial Class WNoFocusMsgBox
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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

    Friend WithEvents c_OK As System.Windows.Forms.Button
    Friend WithEvents c_lblMsg As System.Windows.Forms.Label

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.c_OK = New System.Windows.Forms.Button
        Me.c_lblMsg = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'c_OK
        '
        Me.c_OK.Location = New System.Drawing.Point(320, 120)
        Me.c_OK.Name = "c_OK"
        Me.c_OK.Size = New System.Drawing.Size(72, 24)
        Me.c_OK.TabIndex = 0
        Me.c_OK.Text = "OK"
        '
        'c_lblMsg
        '
        Me.c_lblMsg.Location = New System.Drawing.Point(0, 0)
        Me.c_lblMsg.Name = "c_lblMsg"
        Me.c_lblMsg.Size = New System.Drawing.Size(408, 104)
        Me.c_lblMsg.TabIndex = 1
        Me.c_lblMsg.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'WNoFocusMsgBox
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(408, 158)
        Me.Controls.Add(Me.c_lblMsg)
        Me.Controls.Add(Me.c_OK)
        Me.Name = "WNoFocusMsgBox"
        Me.ResumeLayout(False)

    End Sub

End Class
End Namespace
