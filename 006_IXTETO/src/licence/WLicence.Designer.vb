Imports IXTETO.UI_General

Namespace licence
Partial Class WLicence

    Friend WithEvents c_lblFreeTrial As System.Windows.Forms.LinkLabel
    Friend WithEvents c_lblBuy As System.Windows.Forms.LinkLabel
    Friend WithEvents c_lblHome As System.Windows.Forms.LinkLabel
    Friend WithEvents c_lblNag As IXTETO.general.CLabel = New IXTETO.general.CLabel
    Friend WithEvents c_txtKey1 As UI_General.CTextBox = New IXTETO.UI_General.CTextBox(System.Windows.Forms.BorderStyle.None)
    Friend WithEvents c_txtKey2 As UI_General.CTextBox = New IXTETO.UI_General.CTextBox(System.Windows.Forms.BorderStyle.None)
    Friend WithEvents c_txtKey3 As UI_General.CTextBox = New IXTETO.UI_General.CTextBox(System.Windows.Forms.BorderStyle.None)
    Friend WithEvents c_txtKey4 As UI_General.CTextBox = New IXTETO.UI_General.CTextBox(System.Windows.Forms.BorderStyle.None)
    Friend WithEvents c_txtKey5 As UI_General.CTextBox = New IXTETO.UI_General.CTextBox(System.Windows.Forms.BorderStyle.None)
    Friend WithEvents Label1 As IXTETO.general.CLabel = New IXTETO.general.CLabel
    Friend WithEvents LicenceKey As CGroupBox = New CGroupBox
    Friend WithEvents Label2 As IXTETO.general.CLabel = New IXTETO.general.CLabel
    Friend WithEvents c_btnClearnLicenceKey As CButton = New CButton

#Region " Windows Form Designer generated code "

    ' NOTE: The following procedure is required by the Windows Form Designer
    ' It can be modified using the Windows Form Designer.
    ' Do not modify it using the code editor.
    Private Sub InitializeComponent()
        Me.c_lblFreeTrial = New System.Windows.Forms.LinkLabel
        Me.c_lblBuy = New System.Windows.Forms.LinkLabel
        Me.c_lblHome = New System.Windows.Forms.LinkLabel
        Me.LicenceKey.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblFreeTrial
        '
        Me.c_lblFreeTrial.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.c_lblFreeTrial.Location = New System.Drawing.Point(8, 264)
        Me.c_lblFreeTrial.Name = "c_lblFreeTrial"
        Me.c_lblFreeTrial.Size = New System.Drawing.Size(384, 16)
        Me.c_lblFreeTrial.TabIndex = 5
        Me.c_lblFreeTrial.TabStop = True
        Me.c_lblFreeTrial.Text = "Get a free trial period licence key from  'www.shop.example/freetrial'"
        Me.c_lblFreeTrial.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblNag
        '
        Me.c_lblNag.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.c_lblNag.Location = New System.Drawing.Point(8, 8)
        Me.c_lblNag.Name = "c_lblNag"
        Me.c_lblNag.Size = New System.Drawing.Size(376, 80)
        Me.c_lblNag.TabIndex = 3
        Me.c_lblNag.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblBuy
        '
        Me.c_lblBuy.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.c_lblBuy.Location = New System.Drawing.Point(8, 288)
        Me.c_lblBuy.Name = "c_lblBuy"
        Me.c_lblBuy.Size = New System.Drawing.Size(368, 16)
        Me.c_lblBuy.TabIndex = 4
        Me.c_lblBuy.TabStop = True
        Me.c_lblBuy.Text = "Go to the licence key order page at 'www.shop.example/order'"
        Me.c_lblBuy.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'c_txtKey1
        '
        Me.c_txtKey1.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.c_txtKey1.Location = New System.Drawing.Point(8, 56)
        Me.c_txtKey1.MaxLength = 0
        Me.c_txtKey1.Name = "c_txtKey1"
        Me.c_txtKey1.Size = New System.Drawing.Size(56, 20)
        Me.c_txtKey1.TabIndex = 6
        Me.c_txtKey1.Text = ""
        '
        'c_txtKey2
        '
        Me.c_txtKey2.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.c_txtKey2.Location = New System.Drawing.Point(72, 56)
        Me.c_txtKey2.MaxLength = 4
        Me.c_txtKey2.Name = "c_txtKey2"
        Me.c_txtKey2.Size = New System.Drawing.Size(56, 20)
        Me.c_txtKey2.TabIndex = 7
        Me.c_txtKey2.Text = ""
        '
        'c_txtKey3
        '
        Me.c_txtKey3.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.c_txtKey3.Location = New System.Drawing.Point(136, 56)
        Me.c_txtKey3.MaxLength = 4
        Me.c_txtKey3.Name = "c_txtKey3"
        Me.c_txtKey3.Size = New System.Drawing.Size(56, 20)
        Me.c_txtKey3.TabIndex = 8
        Me.c_txtKey3.Text = ""
        '
        'c_txtKey4
        '
        Me.c_txtKey4.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.c_txtKey4.Location = New System.Drawing.Point(200, 56)
        Me.c_txtKey4.MaxLength = 4
        Me.c_txtKey4.Name = "c_txtKey4"
        Me.c_txtKey4.Size = New System.Drawing.Size(56, 20)
        Me.c_txtKey4.TabIndex = 9
        Me.c_txtKey4.Text = ""
        '
        'c_txtKey5
        '
        Me.c_txtKey5.CharacterCasing = System.Windows.Forms.CharacterCasing.Upper
        Me.c_txtKey5.Location = New System.Drawing.Point(264, 56)
        Me.c_txtKey5.MaxLength = 4
        Me.c_txtKey5.Name = "c_txtKey5"
        Me.c_txtKey5.Size = New System.Drawing.Size(56, 20)
        Me.c_txtKey5.TabIndex = 10
        Me.c_txtKey5.Text = ""
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(8, 88)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(312, 24)
        Me.Label1.TabIndex = 7
        Me.Label1.Text = "The licence key is case insensitve. It does not matter if you use capitals or not" & _
        "."
        '
        'LicenceKey
        '
        Me.LicenceKey.Controls.Add(Me.c_btnClearnLicenceKey)
        Me.LicenceKey.Controls.Add(Me.c_txtKey5)
        Me.LicenceKey.Controls.Add(Me.c_txtKey3)
        Me.LicenceKey.Controls.Add(Me.c_txtKey2)
        Me.LicenceKey.Controls.Add(Me.Label1)
        Me.LicenceKey.Controls.Add(Me.c_txtKey4)
        Me.LicenceKey.Controls.Add(Me.c_txtKey1)
        Me.LicenceKey.Controls.Add(Me.Label2)
        Me.LicenceKey.Location = New System.Drawing.Point(8, 96)
        Me.LicenceKey.Name = "LicenceKey"
        Me.LicenceKey.Size = New System.Drawing.Size(376, 152)
        Me.LicenceKey.TabIndex = 8
        Me.LicenceKey.TabStop = False
        Me.LicenceKey.Text = "Licence Key"
        '
        'c_btnClearnLicenceKey
        '
        Me.c_btnClearnLicenceKey.Location = New System.Drawing.Point(240, 120)
        Me.c_btnClearnLicenceKey.Name = "c_btnClearnLicenceKey"
        Me.c_btnClearnLicenceKey.Size = New System.Drawing.Size(120, 24)
        Me.c_btnClearnLicenceKey.TabIndex = 11
        Me.c_btnClearnLicenceKey.Text = "Clear Licence Key"
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(8, 24)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(312, 24)
        Me.Label2.TabIndex = 7
        Me.Label2.Text = "If you have a licence key, enter it here."
        '
        'c_lblHome
        '
        Me.c_lblHome.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.c_lblHome.Location = New System.Drawing.Point(8, 312)
        Me.c_lblHome.Name = "c_lblHome"
        Me.c_lblHome.Size = New System.Drawing.Size(360, 16)
        Me.c_lblHome.TabIndex = 4
        Me.c_lblHome.TabStop = True
        Me.c_lblHome.Text = "Go to the 'Lists' home website home page at 'www.shop.example'"
        Me.c_lblHome.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'WLicence
        '
        Me.Controls.Add(Me.LicenceKey)
        Me.Controls.Add(Me.c_lblFreeTrial)
        Me.Controls.Add(Me.c_lblNag)
        Me.Controls.Add(Me.c_lblBuy)
        Me.Controls.Add(Me.c_lblHome)
        Me.Name = "WLicence"
        Me.Size = New System.Drawing.Size(392, 344)
        Me.LicenceKey.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

#End Region

End Class
End Namespace
