Namespace Registration
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class WRegisterNow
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
    Friend WithEvents OK_Button As System.Windows.Forms.Button
    Friend WithEvents Cancel_Button As System.Windows.Forms.Button
    Friend WithEvents c_tbEmail As System.Windows.Forms.TextBox
    Friend WithEvents c_cbReferredFrom As System.Windows.Forms.ComboBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents c_lblWhereHear As System.Windows.Forms.Label
    Friend WithEvents c_tbPurpose As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents c_cbHowManyPeople As System.Windows.Forms.ComboBox
    Friend WithEvents c_cbHowManyRows As System.Windows.Forms.ComboBox
    Friend WithEvents c_cbDownloadReasons As System.Windows.Forms.ComboBox
    Friend WithEvents c_lblDownloadReason As System.Windows.Forms.Label
    Friend WithEvents TransImage1 As RegVerLib.TransImage
    Friend WithEvents TransImage2 As RegVerLib.TransImage
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''NOTE: The following procedure is required by the Windows Form Designer
    ''It can be modified using the Windows Form Designer.  
    ''Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(WRegisterNow))
        Me.Label3 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.c_lblWhereHear = New System.Windows.Forms.Label
        Me.OK_Button = New System.Windows.Forms.Button
        Me.Cancel_Button = New System.Windows.Forms.Button
        Me.c_tbEmail = New System.Windows.Forms.TextBox
        Me.c_cbReferredFrom = New System.Windows.Forms.ComboBox
        Me.c_tbPurpose = New System.Windows.Forms.TextBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.Label4 = New System.Windows.Forms.Label
        Me.Label5 = New System.Windows.Forms.Label
        Me.c_cbHowManyPeople = New System.Windows.Forms.ComboBox
        Me.c_cbHowManyRows = New System.Windows.Forms.ComboBox
        Me.c_cbDownloadReasons = New System.Windows.Forms.ComboBox
        Me.c_lblDownloadReason = New System.Windows.Forms.Label
        Me.TransImage1 = New RegVerLib.TransImage
        Me.TransImage2 = New RegVerLib.TransImage
        Me.Label6 = New System.Windows.Forms.Label
        Me.Label7 = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'Label3
        '
        Me.Label3.BackColor = System.Drawing.Color.Transparent
        Me.Label3.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(12, 389)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(319, 33)
        Me.Label3.TabIndex = 8
        Me.Label3.Text = "Email address. (If you want to receive the occasional email about our products.)"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label2
        '
        Me.Label2.BackColor = System.Drawing.Color.Transparent
        Me.Label2.Font = New System.Drawing.Font("Arial", 18.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(98, 114)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(557, 34)
        Me.Label2.TabIndex = 8
        Me.Label2.Text = "Just leave the answers blank if you don't want to answer."
        '
        'c_lblWhereHear
        '
        Me.c_lblWhereHear.BackColor = System.Drawing.Color.Transparent
        Me.c_lblWhereHear.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, CType(0, Byte))
        Me.c_lblWhereHear.Location = New System.Drawing.Point(99, 148)
        Me.c_lblWhereHear.Name = "c_lblWhereHear"
        Me.c_lblWhereHear.Size = New System.Drawing.Size(232, 23)
        Me.c_lblWhereHear.TabIndex = 8
        Me.c_lblWhereHear.Text = "Where did you hear about BrabeVik?"
        Me.c_lblWhereHear.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'OK_Button
        '
        Me.OK_Button.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.OK_Button.BackgroundImage = CType(resources.GetObject("OK_Button.BackgroundImage"), System.Drawing.Image)
        Me.OK_Button.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.OK_Button.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.OK_Button.Location = New System.Drawing.Point(402, 433)
        Me.OK_Button.Name = "OK_Button"
        Me.OK_Button.Size = New System.Drawing.Size(161, 63)
        Me.OK_Button.TabIndex = 0
        Me.OK_Button.Text = "Send acknowledgement of installation over the internet."
        '
        'Cancel_Button
        '
        Me.Cancel_Button.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Cancel_Button.BackgroundImage = CType(resources.GetObject("Cancel_Button.BackgroundImage"), System.Drawing.Image)
        Me.Cancel_Button.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.Cancel_Button.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Cancel_Button.Location = New System.Drawing.Point(298, 473)
        Me.Cancel_Button.Name = "Cancel_Button"
        Me.Cancel_Button.Size = New System.Drawing.Size(98, 23)
        Me.Cancel_Button.TabIndex = 1
        Me.Cancel_Button.Text = "Do Not Send"
        '
        'c_tbEmail
        '
        Me.c_tbEmail.Location = New System.Drawing.Point(340, 396)
        Me.c_tbEmail.Name = "c_tbEmail"
        Me.c_tbEmail.Size = New System.Drawing.Size(223, 20)
        Me.c_tbEmail.TabIndex = 6
        '
        'c_cbReferredFrom
        '
        Me.c_cbReferredFrom.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.c_cbReferredFrom.FormattingEnabled = True
        Me.c_cbReferredFrom.Location = New System.Drawing.Point(340, 150)
        Me.c_cbReferredFrom.Name = "c_cbReferredFrom"
        Me.c_cbReferredFrom.Size = New System.Drawing.Size(223, 21)
        Me.c_cbReferredFrom.TabIndex = 11
        '
        'c_tbPurpose
        '
        Me.c_tbPurpose.Location = New System.Drawing.Point(340, 199)
        Me.c_tbPurpose.Name = "c_tbPurpose"
        Me.c_tbPurpose.Size = New System.Drawing.Size(223, 20)
        Me.c_tbPurpose.TabIndex = 12
        '
        'Label1
        '
        Me.Label1.BackColor = System.Drawing.Color.Transparent
        Me.Label1.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(14, 190)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(317, 36)
        Me.Label1.TabIndex = 8
        Me.Label1.Text = "What application(s) do you need a database for? (CRM, project management etc.) "
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label4
        '
        Me.Label4.BackColor = System.Drawing.Color.Transparent
        Me.Label4.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, CType(0, Byte))
        Me.Label4.Location = New System.Drawing.Point(12, 291)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(319, 32)
        Me.Label4.TabIndex = 8
        Me.Label4.Text = "Approximately how many people would you envisage using the database?"
        Me.Label4.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label5
        '
        Me.Label5.BackColor = System.Drawing.Color.Transparent
        Me.Label5.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, CType(0, Byte))
        Me.Label5.Location = New System.Drawing.Point(11, 340)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(320, 32)
        Me.Label5.TabIndex = 8
        Me.Label5.Text = "Approximately how many rows does your application require?"
        Me.Label5.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'c_cbHowManyPeople
        '
        Me.c_cbHowManyPeople.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.c_cbHowManyPeople.FormattingEnabled = True
        Me.c_cbHowManyPeople.Location = New System.Drawing.Point(340, 298)
        Me.c_cbHowManyPeople.Name = "c_cbHowManyPeople"
        Me.c_cbHowManyPeople.Size = New System.Drawing.Size(223, 21)
        Me.c_cbHowManyPeople.TabIndex = 11
        '
        'c_cbHowManyRows
        '
        Me.c_cbHowManyRows.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.c_cbHowManyRows.FormattingEnabled = True
        Me.c_cbHowManyRows.Location = New System.Drawing.Point(340, 347)
        Me.c_cbHowManyRows.Name = "c_cbHowManyRows"
        Me.c_cbHowManyRows.Size = New System.Drawing.Size(223, 21)
        Me.c_cbHowManyRows.TabIndex = 11
        '
        'c_cbDownloadReasons
        '
        Me.c_cbDownloadReasons.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.c_cbDownloadReasons.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, CType(0, Byte))
        Me.c_cbDownloadReasons.FormattingEnabled = True
        Me.c_cbDownloadReasons.Location = New System.Drawing.Point(340, 247)
        Me.c_cbDownloadReasons.Name = "c_cbDownloadReasons"
        Me.c_cbDownloadReasons.Size = New System.Drawing.Size(223, 23)
        Me.c_cbDownloadReasons.TabIndex = 13
        '
        'c_lblDownloadReason
        '
        Me.c_lblDownloadReason.BackColor = System.Drawing.Color.Transparent
        Me.c_lblDownloadReason.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, CType(0, Byte))
        Me.c_lblDownloadReason.Location = New System.Drawing.Point(9, 235)
        Me.c_lblDownloadReason.Name = "c_lblDownloadReason"
        Me.c_lblDownloadReason.Size = New System.Drawing.Size(322, 45)
        Me.c_lblDownloadReason.TabIndex = 14
        Me.c_lblDownloadReason.Text = "What - if anything - is your main dissatisfaction with contemporary information m" & _
            "anagement systems?" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10)
        Me.c_lblDownloadReason.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'TransImage1
        '
        Me.TransImage1.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.TransImage1.BackColor = System.Drawing.Color.Transparent
        Me.TransImage1.Image = Global.IXTETO.My.Resources.Resources.TitleLogo200_png
        Me.TransImage1.Location = New System.Drawing.Point(6, 467)
        Me.TransImage1.Name = "TransImage1"
        Me.TransImage1.Size = New System.Drawing.Size(230, 29)
        Me.TransImage1.TabIndex = 16
        '
        'TransImage2
        '
        Me.TransImage2.BackColor = System.Drawing.Color.Transparent
        Me.TransImage2.Image = Global.IXTETO.My.Resources.Resources.Wasp_80_png
        Me.TransImage2.Location = New System.Drawing.Point(6, 11)
        Me.TransImage2.Name = "TransImage2"
        Me.TransImage2.Size = New System.Drawing.Size(87, 87)
        Me.TransImage2.TabIndex = 17
        '
        'Label6
        '
        Me.Label6.BackColor = System.Drawing.Color.Transparent
        Me.Label6.Font = New System.Drawing.Font("Arial", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label6.Location = New System.Drawing.Point(98, 11)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(469, 59)
        Me.Label6.TabIndex = 18
        Me.Label6.Text = "Please help us track how many people are downloading this free trial version of Da" & _
            "tawasp."
        '
        'Label7
        '
        Me.Label7.BackColor = System.Drawing.Color.Transparent
        Me.Label7.Font = New System.Drawing.Font("Arial", 14.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, CType(0, Byte))
        Me.Label7.Location = New System.Drawing.Point(99, 70)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(464, 44)
        Me.Label7.TabIndex = 19
        Me.Label7.Text = "No information is sent about you or your computer.   No salesman will contact you" & _
            ".  This process simply lets us know what's going on."
        '
        'WRegisterNow
        '
        Me.AcceptButton = Me.OK_Button
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.BackgroundImage = Global.IXTETO.My.Resources.Resources.WaspVignette
        Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.CancelButton = Me.Cancel_Button
        Me.ClientSize = New System.Drawing.Size(576, 502)
        Me.Controls.Add(Me.Cancel_Button)
        Me.Controls.Add(Me.OK_Button)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.TransImage2)
        Me.Controls.Add(Me.TransImage1)
        Me.Controls.Add(Me.c_cbDownloadReasons)
        Me.Controls.Add(Me.c_lblDownloadReason)
        Me.Controls.Add(Me.c_tbPurpose)
        Me.Controls.Add(Me.c_cbHowManyRows)
        Me.Controls.Add(Me.c_cbHowManyPeople)
        Me.Controls.Add(Me.c_cbReferredFrom)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.c_lblWhereHear)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.c_tbEmail)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "WRegisterNow"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Please acknowledge installation over the internet."
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub


End Class
End Namespace
