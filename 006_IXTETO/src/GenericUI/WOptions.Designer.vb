Namespace GenericUI
Partial Public Class WOptions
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

    Friend WithEvents c_btnOK As System.Windows.Forms.Button
    Friend WithEvents c_cbDBReconect As System.Windows.Forms.CheckBox
    Friend WithEvents c_btnCancel As System.Windows.Forms.Button
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.c_btnOK = New System.Windows.Forms.Button
        Me.c_cbDBReconect = New System.Windows.Forms.CheckBox
        Me.c_btnCancel = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'c_btnOK
        '
        Me.c_btnOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.c_btnOK.Location = New System.Drawing.Point(256, 434)
        Me.c_btnOK.Name = "c_btnOK"
        Me.c_btnOK.Size = New System.Drawing.Size(88, 24)
        Me.c_btnOK.TabIndex = 4
        Me.c_btnOK.Text = "OK"
        '
        'c_cbDBReconect
        '
        Me.c_cbDBReconect.Location = New System.Drawing.Point(16, 18)
        Me.c_cbDBReconect.Name = "c_cbDBReconect"
        Me.c_cbDBReconect.Size = New System.Drawing.Size(392, 32)
        Me.c_cbDBReconect.TabIndex = 2
        Me.c_cbDBReconect.Text = "Reconnect To Most Recent Database on startup."
        '
        'c_btnCancel
        '
        Me.c_btnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.c_btnCancel.Location = New System.Drawing.Point(360, 434)
        Me.c_btnCancel.Name = "c_btnCancel"
        Me.c_btnCancel.Size = New System.Drawing.Size(88, 24)
        Me.c_btnCancel.TabIndex = 3
        Me.c_btnCancel.Text = "Cancel"
        '
        'WOptions
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(464, 477)
        Me.Controls.Add(Me.c_btnOK)
        Me.Controls.Add(Me.c_cbDBReconect)
        Me.Controls.Add(Me.c_btnCancel)
        Me.Name = "WOptions"
        Me.Text = "Options"
        Me.ResumeLayout(False)

    End Sub

End Class
End Namespace
