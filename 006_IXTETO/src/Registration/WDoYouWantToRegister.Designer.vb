Namespace Registration
    <Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
    Partial Class WDoYouWantToRegister
        Inherits System.Windows.Forms.Form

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
        Friend WithEvents Label2 As System.Windows.Forms.Label
        Friend WithEvents TransImage2 As RegVerLib.TransImage
        Friend WithEvents TransImage1 As RegVerLib.TransImage

        Private components As System.ComponentModel.IContainer

        <System.Diagnostics.DebuggerStepThrough()> _
        Private Sub InitializeComponent()
            Me.Label2 = New System.Windows.Forms.Label
            Me.Label1 = New System.Windows.Forms.Label
            Me.c_btnSkipRegistration = New System.Windows.Forms.Button
            Me.c_btnRegisterNow = New System.Windows.Forms.Button
            Me.TransImage1 = New RegVerLib.TransImage
            Me.TransImage2 = New RegVerLib.TransImage
            Me.SuspendLayout()
            '
            'Label2
            '
            Me.Label2.BackColor = System.Drawing.Color.Transparent
            Me.Label2.Font = New System.Drawing.Font("Arial", 14.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, CType(0, Byte))
            Me.Label2.Location = New System.Drawing.Point(105, 106)
            Me.Label2.Name = "Label2"
            Me.Label2.Size = New System.Drawing.Size(347, 63)
            Me.Label2.TabIndex = 3
            Me.Label2.Text = "No information is sent about you or your computer.   No salesman will contact you.  This process just lets us know what's going on."
            '
            'Label1
            '
            Me.Label1.BackColor = System.Drawing.Color.Transparent
            Me.Label1.Font = New System.Drawing.Font("Arial", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
            Me.Label1.Location = New System.Drawing.Point(104, 19)
            Me.Label1.Name = "Label1"
            Me.Label1.Size = New System.Drawing.Size(378, 77)
            Me.Label1.TabIndex = 1
            Me.Label1.Text = "Please help us track how many people are downloading this free trial version of Brabevik."
            '
            'c_btnSkipRegistration
            '
            Me.c_btnSkipRegistration.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
            Me.c_btnSkipRegistration.BackgroundImage = My.Resources.WaspVignette_300
            Me.c_btnSkipRegistration.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
            Me.c_btnSkipRegistration.Location = New System.Drawing.Point(402, 172)
            Me.c_btnSkipRegistration.Name = "c_btnSkipRegistration"
            Me.c_btnSkipRegistration.Size = New System.Drawing.Size(97, 23)
            Me.c_btnSkipRegistration.TabIndex = 0
            Me.c_btnSkipRegistration.Text = "Don't Contact Us"
            Me.c_btnSkipRegistration.UseVisualStyleBackColor = True
            '
            'c_btnRegisterNow
            '
            Me.c_btnRegisterNow.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
            Me.c_btnRegisterNow.BackgroundImage = My.Resources.WaspVignette_300
            Me.c_btnRegisterNow.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
            Me.c_btnRegisterNow.Location = New System.Drawing.Point(299, 172)
            Me.c_btnRegisterNow.Name = "c_btnRegisterNow"
            Me.c_btnRegisterNow.Size = New System.Drawing.Size(97, 23)
            Me.c_btnRegisterNow.TabIndex = 0
            Me.c_btnRegisterNow.Text = "Contact Us Now"
            Me.c_btnRegisterNow.UseVisualStyleBackColor = True
            '
            'TransImage1
            '
            Me.TransImage1.BackColor = System.Drawing.Color.Transparent
            Me.TransImage1.Image = My.Resources.Wasp_80_png
            Me.TransImage1.Location = New System.Drawing.Point(13, 11)
            Me.TransImage1.Name = "TransImage1"
            Me.TransImage1.Size = New System.Drawing.Size(89, 92)
            Me.TransImage1.TabIndex = 7
            '
            'TransImage2
            '
            Me.TransImage2.BackColor = System.Drawing.Color.Transparent
            Me.TransImage2.Image = My.Resources.TitleLogo200_png
            Me.TransImage2.Location = New System.Drawing.Point(3, 172)
            Me.TransImage2.Name = "TransImage2"
            Me.TransImage2.Size = New System.Drawing.Size(205, 30)
            Me.TransImage2.TabIndex = 8
            '
            'WDoYouWantToRegister
            '
            Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
            Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
            Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(246, Byte), Integer), CType(CType(206, Byte), Integer), CType(CType(131, Byte), Integer))
            Me.BackgroundImage = My.Resources.WaspVignette
            Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
            Me.ClientSize = New System.Drawing.Size(511, 207)
            Me.ControlBox = False
            Me.Controls.Add(Me.TransImage2)
            Me.Controls.Add(Me.TransImage1)
            Me.Controls.Add(Me.Label1)
            Me.Controls.Add(Me.Label2)
            Me.Controls.Add(Me.c_btnSkipRegistration)
            Me.Controls.Add(Me.c_btnRegisterNow)
            Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
            Me.MaximizeBox = False
            Me.MinimizeBox = False
            Me.Name = "WDoYouWantToRegister"
            Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
            Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
            Me.TopMost = True
            Me.ResumeLayout(False)

        End Sub
        Friend WithEvents Label1 As System.Windows.Forms.Label
        Friend WithEvents c_btnSkipRegistration As System.Windows.Forms.Button
        Friend WithEvents c_btnRegisterNow As System.Windows.Forms.Button
    End Class
End Namespace
