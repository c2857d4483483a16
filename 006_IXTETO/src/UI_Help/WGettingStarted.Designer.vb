Namespace UI_Help
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class WGettingStarted
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(WGettingStarted))
        Me.TransImage1 = New RegVerLib.TransImage()
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.TabPage1 = New System.Windows.Forms.TabPage()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.Button2 = New System.Windows.Forms.Button()
        Me.Button3 = New System.Windows.Forms.Button()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.TabPage2 = New System.Windows.Forms.TabPage()
        Me.c_lbTutorials = New System.Windows.Forms.ListBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.c_btnStartTutorial = New System.Windows.Forms.Button()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.c_cbShowAtDisconnect = New System.Windows.Forms.CheckBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.TabControl1.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.TabPage2.SuspendLayout()
        Me.SuspendLayout()
        '
        'TransImage1
        '
        Me.TransImage1.BackColor = System.Drawing.Color.Transparent
        Me.TransImage1.Image = My.Resources.Resources.Wasp_80_png
        Me.TransImage1.Location = New System.Drawing.Point(4, 10)
        Me.TransImage1.Name = "TransImage1"
        Me.TransImage1.Size = New System.Drawing.Size(80, 84)
        Me.TransImage1.TabIndex = 12
        '
        'TabControl1
        '
        Me.TabControl1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                        Or System.Windows.Forms.AnchorStyles.Left) _
                        Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TabControl1.Controls.Add(Me.TabPage1)
        Me.TabControl1.Controls.Add(Me.TabPage2)
        Me.TabControl1.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, CType(0, Byte))
        Me.TabControl1.Location = New System.Drawing.Point(95, 84)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(485, 269)
        Me.TabControl1.TabIndex = 11
        '
        'TabPage1
        '
        Me.TabPage1.BackgroundImage = My.Resources.Resources.WaspVignette
        Me.TabPage1.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.TabPage1.Controls.Add(Me.Button1)
        Me.TabPage1.Controls.Add(Me.Button2)
        Me.TabPage1.Controls.Add(Me.Button3)
        Me.TabPage1.Controls.Add(Me.Label2)
        Me.TabPage1.Controls.Add(Me.Label4)
        Me.TabPage1.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel)
        Me.TabPage1.Location = New System.Drawing.Point(4, 24)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.Size = New System.Drawing.Size(477, 241)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "Populated Example Databases"
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        'Button1
        '
        Me.Button1.BackgroundImage = CType(resources.GetObject("Button1.BackgroundImage"), System.Drawing.Image)
        Me.Button1.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.Button1.Font = New System.Drawing.Font("Arial", 16.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, CType(0, Byte))
        Me.Button1.Location = New System.Drawing.Point(48, 43)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(250, 33)
        Me.Button1.TabIndex = 3
        Me.Button1.Text = "Job Ticketing"
        Me.Button1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.Button1.UseVisualStyleBackColor = True
        '
        'Button2
        '
        Me.Button2.BackgroundImage = CType(resources.GetObject("Button2.BackgroundImage"), System.Drawing.Image)
        Me.Button2.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.Button2.Font = New System.Drawing.Font("Arial", 16.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, CType(0, Byte))
        Me.Button2.Location = New System.Drawing.Point(48, 82)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(250, 33)
        Me.Button2.TabIndex = 3
        Me.Button2.Text = "Time Sheets"
        Me.Button2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.Button2.UseVisualStyleBackColor = True
        '
        'Button3
        '
        Me.Button3.BackgroundImage = My.Resources.Resources.WaspVignette
        Me.Button3.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.Button3.Font = New System.Drawing.Font("Arial", 16.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, CType(0, Byte))
        Me.Button3.Location = New System.Drawing.Point(48, 121)
        Me.Button3.Name = "Button3"
        Me.Button3.Size = New System.Drawing.Size(250, 34)
        Me.Button3.TabIndex = 3
        Me.Button3.Text = "Issues and Tasks management"
        Me.Button3.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.Button3.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.BackColor = System.Drawing.Color.Transparent
        Me.Label2.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel)
        Me.Label2.Location = New System.Drawing.Point(45, 167)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(401, 52)
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "Templates are available for the example databases and other designs via the 'Syst" & _
            "em - Merge Template' menu item so you can make your own new databases with these" & _
            " designs."
        '
        'Label4
        '
        Me.Label4.BackColor = System.Drawing.Color.Transparent
        Me.Label4.Font = New System.Drawing.Font("Arial", 18.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel)
        Me.Label4.Location = New System.Drawing.Point(6, 10)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(401, 26)
        Me.Label4.TabIndex = 1
        Me.Label4.Text = "Populated Example Databases"
        '
        'TabPage2
        '
        Me.TabPage2.BackgroundImage = My.Resources.Resources.WaspVignette
        Me.TabPage2.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.TabPage2.Controls.Add(Me.c_lbTutorials)
        Me.TabPage2.Controls.Add(Me.Label7)
        Me.TabPage2.Controls.Add(Me.c_btnStartTutorial)
        Me.TabPage2.Controls.Add(Me.Label6)
        Me.TabPage2.Controls.Add(Me.Label5)
        Me.TabPage2.Location = New System.Drawing.Point(4, 24)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage2.Size = New System.Drawing.Size(477, 241)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Text = "Tutorials"
        Me.TabPage2.UseVisualStyleBackColor = True
        '
        'c_lbTutorials
        '
        Me.c_lbTutorials.Font = New System.Drawing.Font("Arial", 16.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, CType(0, Byte))
        Me.c_lbTutorials.FormattingEnabled = True
        Me.c_lbTutorials.ItemHeight = 18
        Me.c_lbTutorials.Location = New System.Drawing.Point(55, 71)
        Me.c_lbTutorials.Name = "c_lbTutorials"
        Me.c_lbTutorials.Size = New System.Drawing.Size(210, 94)
        Me.c_lbTutorials.TabIndex = 13
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.BackColor = System.Drawing.Color.Transparent
        Me.Label7.Font = New System.Drawing.Font("Arial", 16.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, CType(0, Byte))
        Me.Label7.Location = New System.Drawing.Point(52, 36)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(222, 18)
        Me.Label7.TabIndex = 12
        Me.Label7.Text = "Select a tutorial the click 'Start'."
        '
        'c_btnStartTutorial
        '
        Me.c_btnStartTutorial.BackgroundImage = My.Resources.Resources.WaspVignette_300
        Me.c_btnStartTutorial.Font = New System.Drawing.Font("Arial", 16.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, CType(0, Byte))
        Me.c_btnStartTutorial.Location = New System.Drawing.Point(287, 132)
        Me.c_btnStartTutorial.Name = "c_btnStartTutorial"
        Me.c_btnStartTutorial.Size = New System.Drawing.Size(157, 33)
        Me.c_btnStartTutorial.TabIndex = 11
        Me.c_btnStartTutorial.Text = "Start"
        Me.c_btnStartTutorial.UseVisualStyleBackColor = True
        '
        'Label6
        '
        Me.Label6.BackColor = System.Drawing.Color.Transparent
        Me.Label6.Font = New System.Drawing.Font("Arial", 18.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel)
        Me.Label6.Location = New System.Drawing.Point(5, 10)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(401, 26)
        Me.Label6.TabIndex = 9
        Me.Label6.Text = "Tutorials"
        '
        'Label5
        '
        Me.Label5.BackColor = System.Drawing.Color.Transparent
        Me.Label5.Font = New System.Drawing.Font("Arial", 16.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, CType(0, Byte))
        Me.Label5.Location = New System.Drawing.Point(52, 188)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(392, 37)
        Me.Label5.TabIndex = 5
        Me.Label5.Text = "All these tutorials can all be found under 'Help' - 'One Minute tutorials' in the" & _
            " main menu."
        '
        'c_cbShowAtDisconnect
        '
        Me.c_cbShowAtDisconnect.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.c_cbShowAtDisconnect.AutoSize = True
        Me.c_cbShowAtDisconnect.BackColor = System.Drawing.Color.Transparent
        Me.c_cbShowAtDisconnect.Checked = True
        Me.c_cbShowAtDisconnect.CheckState = System.Windows.Forms.CheckState.Checked
        Me.c_cbShowAtDisconnect.Location = New System.Drawing.Point(99, 373)
        Me.c_cbShowAtDisconnect.Name = "c_cbShowAtDisconnect"
        Me.c_cbShowAtDisconnect.Size = New System.Drawing.Size(202, 17)
        Me.c_cbShowAtDisconnect.TabIndex = 10
        Me.c_cbShowAtDisconnect.Text = "Show this dialog whilst disconnected."
        Me.c_cbShowAtDisconnect.UseVisualStyleBackColor = False
        '
        'Label3
        '
        Me.Label3.BackColor = System.Drawing.Color.Transparent
        Me.Label3.Font = New System.Drawing.Font("Arial", 22.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(90, 10)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(475, 31)
        Me.Label3.TabIndex = 7
        Me.Label3.Text = "Getting Started With Brabevik"
        '
        'Label1
        '
        Me.Label1.BackColor = System.Drawing.Color.Transparent
        Me.Label1.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel)
        Me.Label1.Location = New System.Drawing.Point(92, 41)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(477, 40)
        Me.Label1.TabIndex = 8
        Me.Label1.Text = "The fastest way to understand Brabevik is to play with the populated example data" & _
            "bases and flick thru some tutorials."
        '
        'WGettingStarted
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackgroundImage = My.Resources.Resources.WaspVignette
        Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.Controls.Add(Me.TransImage1)
        Me.Controls.Add(Me.TabControl1)
        Me.Controls.Add(Me.c_cbShowAtDisconnect)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label1)
        Me.Name = "WGettingStarted"
        Me.Size = New System.Drawing.Size(596, 403)
        Me.TabControl1.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.TabPage2.ResumeLayout(False)
        Me.TabPage2.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents TransImage1 As RegVerLib.TransImage
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents Button2 As System.Windows.Forms.Button
    Friend WithEvents Button3 As System.Windows.Forms.Button
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents TabPage2 As System.Windows.Forms.TabPage
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents c_cbShowAtDisconnect As System.Windows.Forms.CheckBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents c_btnStartTutorial As System.Windows.Forms.Button
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents c_lbTutorials As System.Windows.Forms.ListBox

End Class
End Namespace
