<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class WActivationOptionsDlg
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(WActivationOptionsDlg))
        Me.Label1 = New System.Windows.Forms.Label
        Me.c_lbDaysTogo = New System.Windows.Forms.Label
        Me.c_btnActivateNow = New System.Windows.Forms.Button
        Me.c_btnOpenSite = New System.Windows.Forms.Button
        Me.c_btnCompleteManualActivation = New System.Windows.Forms.Button
        Me.c_btnContinue = New System.Windows.Forms.Button
        Me.c_btnExit = New System.Windows.Forms.Button
        Me.TransImage2 = New RegVerLib.TransImage
        Me.TransImage1 = New RegVerLib.TransImage
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label1.BackColor = System.Drawing.Color.Transparent
        Me.Label1.Font = New System.Drawing.Font("Arial", 18.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(100, 9)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(448, 22)
        Me.Label1.TabIndex = 9
        Me.Label1.Text = "This seat is not activated."
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'c_lbDaysTogo
        '
        Me.c_lbDaysTogo.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.c_lbDaysTogo.BackColor = System.Drawing.Color.Transparent
        Me.c_lbDaysTogo.Font = New System.Drawing.Font("Arial", 14.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, CType(0, Byte))
        Me.c_lbDaysTogo.Location = New System.Drawing.Point(104, 37)
        Me.c_lbDaysTogo.Name = "c_lbDaysTogo"
        Me.c_lbDaysTogo.Size = New System.Drawing.Size(444, 23)
        Me.c_lbDaysTogo.TabIndex = 10
        Me.c_lbDaysTogo.Text = "Number of days remaining in free trial period : 0"
        Me.c_lbDaysTogo.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'c_btnActivateNow
        '
        Me.c_btnActivateNow.BackgroundImage = My.Resources.Resources.WaspVignette_300
        Me.c_btnActivateNow.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.c_btnActivateNow.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, CType(0, Byte))
        Me.c_btnActivateNow.Location = New System.Drawing.Point(104, 134)
        Me.c_btnActivateNow.Name = "c_btnActivateNow"
        Me.c_btnActivateNow.Size = New System.Drawing.Size(138, 59)
        Me.c_btnActivateNow.TabIndex = 11
        Me.c_btnActivateNow.Text = "Activate Now"
        Me.c_btnActivateNow.UseVisualStyleBackColor = True
        '
        'c_btnOpenSite
        '
        Me.c_btnOpenSite.BackgroundImage = CType(resources.GetObject("c_btnOpenSite.BackgroundImage"), System.Drawing.Image)
        Me.c_btnOpenSite.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.c_btnOpenSite.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, CType(0, Byte))
        Me.c_btnOpenSite.Location = New System.Drawing.Point(104, 264)
        Me.c_btnOpenSite.Name = "c_btnOpenSite"
        Me.c_btnOpenSite.Size = New System.Drawing.Size(138, 62)
        Me.c_btnOpenSite.TabIndex = 8
        Me.c_btnOpenSite.Text = "Goto WWW.Brabevik.com"
        Me.c_btnOpenSite.UseVisualStyleBackColor = True
        '
        'c_btnCompleteManualActivation
        '
        Me.c_btnCompleteManualActivation.BackgroundImage = CType(resources.GetObject("c_btnCompleteManualActivation.BackgroundImage"), System.Drawing.Image)
        Me.c_btnCompleteManualActivation.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.c_btnCompleteManualActivation.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, CType(0, Byte))
        Me.c_btnCompleteManualActivation.Location = New System.Drawing.Point(104, 199)
        Me.c_btnCompleteManualActivation.Name = "c_btnCompleteManualActivation"
        Me.c_btnCompleteManualActivation.Size = New System.Drawing.Size(138, 59)
        Me.c_btnCompleteManualActivation.TabIndex = 7
        Me.c_btnCompleteManualActivation.Text = "Complete Manual Activation."
        Me.c_btnCompleteManualActivation.UseVisualStyleBackColor = True
        '
        'c_btnContinue
        '
        Me.c_btnContinue.BackgroundImage = My.Resources.Resources.WaspVignette_300
        Me.c_btnContinue.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.c_btnContinue.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Pixel, CType(0, Byte))
        Me.c_btnContinue.Location = New System.Drawing.Point(104, 66)
        Me.c_btnContinue.Name = "c_btnContinue"
        Me.c_btnContinue.Size = New System.Drawing.Size(138, 62)
        Me.c_btnContinue.TabIndex = 3
        Me.c_btnContinue.Text = "Continue without activation."
        Me.c_btnContinue.UseVisualStyleBackColor = True
        '
        'c_btnExit
        '
        Me.c_btnExit.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.c_btnExit.BackgroundImage = My.Resources.Resources.WaspVignette_300
        Me.c_btnExit.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.c_btnExit.FlatAppearance.BorderColor = System.Drawing.Color.Silver
        Me.c_btnExit.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, CType(0, Byte))
        Me.c_btnExit.Location = New System.Drawing.Point(313, 322)
        Me.c_btnExit.Name = "c_btnExit"
        Me.c_btnExit.Size = New System.Drawing.Size(122, 31)
        Me.c_btnExit.TabIndex = 4
        Me.c_btnExit.Text = "Exit aplication."
        Me.c_btnExit.UseVisualStyleBackColor = True
        '
        'TransImage2
        '
        Me.TransImage2.BackColor = System.Drawing.Color.Transparent
        Me.TransImage2.Image = My.Resources.Resources.TitleLogo200_png
        Me.TransImage2.Location = New System.Drawing.Point(8, 332)
        Me.TransImage2.Name = "TransImage2"
        Me.TransImage2.Size = New System.Drawing.Size(234, 25)
        Me.TransImage2.TabIndex = 17
        '
        'TransImage1
        '
        Me.TransImage1.BackColor = System.Drawing.Color.Transparent
        Me.TransImage1.Image = My.Resources.Resources.Wasp_80_png
        Me.TransImage1.Location = New System.Drawing.Point(12, 9)
        Me.TransImage1.Name = "TransImage1"
        Me.TransImage1.Size = New System.Drawing.Size(86, 92)
        Me.TransImage1.TabIndex = 13
        '
        'WActivationOptionsDlg
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.BackgroundImage = My.Resources.Resources.WaspVignette
        Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.ClientSize = New System.Drawing.Size(447, 360)
        Me.ControlBox = False
        Me.Controls.Add(Me.TransImage2)
        Me.Controls.Add(Me.TransImage1)
        Me.Controls.Add(Me.c_btnActivateNow)
        Me.Controls.Add(Me.c_lbDaysTogo)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.c_btnCompleteManualActivation)
        Me.Controls.Add(Me.c_btnOpenSite)
        Me.Controls.Add(Me.c_btnContinue)
        Me.Controls.Add(Me.c_btnExit)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "WActivationOptionsDlg"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents c_lbDaysTogo As System.Windows.Forms.Label
    Friend WithEvents c_btnActivateNow As System.Windows.Forms.Button
    Friend WithEvents c_btnOpenSite As System.Windows.Forms.Button
    Friend WithEvents c_btnCompleteManualActivation As System.Windows.Forms.Button
    Friend WithEvents c_btnContinue As System.Windows.Forms.Button
    Friend WithEvents c_btnExit As System.Windows.Forms.Button
    Friend WithEvents TransImage1 As RegVerLib.TransImage
    Friend WithEvents TransImage2 As RegVerLib.TransImage
End Class
