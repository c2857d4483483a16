<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class WCheckError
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
        Me.Panel1 = New System.Windows.Forms.Panel
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer
        Me.c_CheckState1 = New WCheckState
        Me.c_CheckState2 = New WCheckState
        Me.c_btnYes = New System.Windows.Forms.Button
        Me.c_tbnNo = New System.Windows.Forms.Button
        Me.c_lbMsg = New System.Windows.Forms.Label
        Me.c_btnAbort = New System.Windows.Forms.Button
        Me.Label1 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.c_btnAccept = New System.Windows.Forms.Button
        Me.c_btnAccept_1 = New System.Windows.Forms.Button
        Me.c_btnAccept_2 = New System.Windows.Forms.Button
        Me.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        Me.SuspendLayout()
        '
        'Panel1
        '
        Me.Panel1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.Panel1.Controls.Add(Me.SplitContainer1)
        Me.Panel1.Location = New System.Drawing.Point(12, 36)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(711, 574)
        Me.Panel1.TabIndex = 0
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer1.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer1.Name = "SplitContainer1"
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.c_CheckState1)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.c_CheckState2)
        Me.SplitContainer1.Size = New System.Drawing.Size(711, 574)
        Me.SplitContainer1.SplitterDistance = 365
        Me.SplitContainer1.TabIndex = 0
        '
        'c_CheckState1
        '
        Me.c_CheckState1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.c_CheckState1.Location = New System.Drawing.Point(0, 0)
        Me.c_CheckState1.Name = "c_CheckState1"
        Me.c_CheckState1.Size = New System.Drawing.Size(365, 574)
        Me.c_CheckState1.TabIndex = 0
        '
        'c_CheckState2
        '
        Me.c_CheckState2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.c_CheckState2.Location = New System.Drawing.Point(0, 0)
        Me.c_CheckState2.Name = "c_CheckState2"
        Me.c_CheckState2.Size = New System.Drawing.Size(342, 574)
        Me.c_CheckState2.TabIndex = 0
        '
        'c_btnYes
        '
        Me.c_btnYes.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.c_btnYes.Location = New System.Drawing.Point(335, 621)
        Me.c_btnYes.Name = "c_btnYes"
        Me.c_btnYes.Size = New System.Drawing.Size(125, 31)
        Me.c_btnYes.TabIndex = 1
        Me.c_btnYes.Text = "Save And Contine"
        Me.c_btnYes.UseVisualStyleBackColor = False
        '
        'c_tbnNo
        '
        Me.c_tbnNo.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.c_tbnNo.Location = New System.Drawing.Point(466, 621)
        Me.c_tbnNo.Name = "c_tbnNo"
        Me.c_tbnNo.Size = New System.Drawing.Size(125, 31)
        Me.c_tbnNo.TabIndex = 1
        Me.c_tbnNo.Text = "Continue"
        Me.c_tbnNo.UseVisualStyleBackColor = False
        '
        'c_lbMsg
        '
        Me.c_lbMsg.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.c_lbMsg.Location = New System.Drawing.Point(14, 621)
        Me.c_lbMsg.Name = "c_lbMsg"
        Me.c_lbMsg.Size = New System.Drawing.Size(315, 79)
        Me.c_lbMsg.TabIndex = 2
        Me.c_lbMsg.Text = "Label1"
        '
        'c_btnAbort
        '
        Me.c_btnAbort.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.c_btnAbort.Location = New System.Drawing.Point(597, 621)
        Me.c_btnAbort.Name = "c_btnAbort"
        Me.c_btnAbort.Size = New System.Drawing.Size(125, 31)
        Me.c_btnAbort.TabIndex = 1
        Me.c_btnAbort.Text = "Abort"
        Me.c_btnAbort.UseVisualStyleBackColor = False
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(12, 8)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(111, 24)
        Me.Label1.TabIndex = 3
        Me.Label1.Text = "Script Value"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(377, 8)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(142, 24)
        Me.Label2.TabIndex = 3
        Me.Label2.Text = "Returned Value"
        '
        'c_btnAccept
        '
        Me.c_btnAccept.Location = New System.Drawing.Point(335, 657)
        Me.c_btnAccept.Name = "c_btnAccept"
        Me.c_btnAccept.Size = New System.Drawing.Size(124, 30)
        Me.c_btnAccept.TabIndex = 4
        Me.c_btnAccept.Text = "Accept"
        Me.c_btnAccept.UseVisualStyleBackColor = True
        '
        'c_btnAccept_1
        '
        Me.c_btnAccept_1.Location = New System.Drawing.Point(467, 657)
        Me.c_btnAccept_1.Name = "c_btnAccept_1"
        Me.c_btnAccept_1.Size = New System.Drawing.Size(124, 30)
        Me.c_btnAccept_1.TabIndex = 4
        Me.c_btnAccept_1.Text = "Aceept Parent"
        Me.c_btnAccept_1.UseVisualStyleBackColor = True
        '
        'c_btnAccept_2
        '
        Me.c_btnAccept_2.Location = New System.Drawing.Point(597, 658)
        Me.c_btnAccept_2.Name = "c_btnAccept_2"
        Me.c_btnAccept_2.Size = New System.Drawing.Size(124, 30)
        Me.c_btnAccept_2.TabIndex = 4
        Me.c_btnAccept_2.Text = "Accept Grandparent"
        Me.c_btnAccept_2.UseVisualStyleBackColor = True
        '
        'WCheckError
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(735, 712)
        Me.Controls.Add(Me.c_btnAccept_2)
        Me.Controls.Add(Me.c_btnAccept_1)
        Me.Controls.Add(Me.c_btnAccept)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.c_lbMsg)
        Me.Controls.Add(Me.c_btnAbort)
        Me.Controls.Add(Me.c_tbnNo)
        Me.Controls.Add(Me.c_btnYes)
        Me.Controls.Add(Me.Panel1)
        Me.Name = "WCheckError"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "WCheckError"
        Me.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        Me.SplitContainer1.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents SplitContainer1 As System.Windows.Forms.SplitContainer
    Friend WithEvents c_CheckState1 As Global.TestScript.WCheckState
    Friend WithEvents c_CheckState2 As Global.TestScript.WCheckState
    Friend WithEvents c_btnYes As System.Windows.Forms.Button
    Friend WithEvents c_tbnNo As System.Windows.Forms.Button
    Friend WithEvents c_lbMsg As System.Windows.Forms.Label
    Friend WithEvents c_btnAbort As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents c_btnAccept As System.Windows.Forms.Button
    Friend WithEvents c_btnAccept_1 As System.Windows.Forms.Button
    Friend WithEvents c_btnAccept_2 As System.Windows.Forms.Button
End Class
