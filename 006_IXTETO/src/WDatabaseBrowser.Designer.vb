Friend Partial Class WDatabaseBrowser
    Inherits IXTETO.UI_Page.CMargined


    Friend WithEvents GroupBox1 As New IXTETO.UI_General.CGroupBox()
    Friend WithEvents c_cbServerAddress As New IXTETO.UI_General.CComboBox()
    Friend WithEvents c_lbDatabases As New IXTETO.general.CListBox()
    Friend WithEvents c_btnFetchDatabaseList As New IXTETO.UI_General.CButton()
    Friend WithEvents c_gbPort As New IXTETO.UI_General.CGroupBox()
    Friend WithEvents c_rbSpecifyPort As New IXTETO.UI_General.CRadioButton()
    Friend WithEvents c_rbDefaultPort As New IXTETO.UI_General.CRadioButton()
    Friend WithEvents c_tbPort As New IXTETO.UI_General.CTextBox(System.Windows.Forms.BorderStyle.None)
    Friend WithEvents Label1 As New IXTETO.general.CLabel()
    Friend WithEvents GroupBox2 As New IXTETO.UI_General.CGroupBox()
    Friend WithEvents c_rbSpecifyPassword As New IXTETO.UI_General.CRadioButton()
    Friend WithEvents c_rbNoPassword As New IXTETO.UI_General.CRadioButton()
    Friend WithEvents c_tbPassword As New IXTETO.UI_General.CTextBox(System.Windows.Forms.BorderStyle.None)
    Friend WithEvents c_cbDatabase As New IXTETO.UI_General.CComboBox()
    Friend WithEvents Label2 As New IXTETO.general.CLabel()
    Friend WithEvents GroupBox3 As New IXTETO.UI_General.CGroupBox()

    Private components As System.ComponentModel.IContainer

    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso Not (components Is Nothing) Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private Sub InitializeComponent()
        Me.GroupBox1.SuspendLayout()
        Me.c_gbPort.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupBox1
        '
        Me.GroupBox1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Controls.Add(Me.c_cbServerAddress)
        Me.GroupBox1.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GroupBox1.ForeColor = System.Drawing.Color.Black
        Me.GroupBox1.Location = New System.Drawing.Point(3, 3)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(390, 82)
        Me.GroupBox1.TabIndex = 2
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Enter Domain-Name or IP address"
        '
        'Label1
        '
        Me.Label1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(6, 50)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(379, 29)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "Enter the domain-name of the target computer  (e.g. \\Server1 or server1.example) or its I" & _
            "P address (e.g. 192.168.3.4)"
        '
        'c_cbServerAddress
        '
        Me.c_cbServerAddress.Dock = System.Windows.Forms.DockStyle.Fill
        Me.c_cbServerAddress.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.c_cbServerAddress.Location = New System.Drawing.Point(3, 22)
        Me.c_cbServerAddress.Name = "c_cbServerAddress"
        Me.c_cbServerAddress.Size = New System.Drawing.Size(384, 24)
        Me.c_cbServerAddress.TabIndex = 0
        '
        'c_lbDatabases
        '
        Me.c_lbDatabases.Dock = System.Windows.Forms.DockStyle.Fill
        Me.c_lbDatabases.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.c_lbDatabases.Location = New System.Drawing.Point(3, 16)
        Me.c_lbDatabases.Name = "c_lbDatabases"
        Me.c_lbDatabases.Size = New System.Drawing.Size(387, 251)
        Me.c_lbDatabases.TabIndex = 3
        '
        'c_btnFetchDatabaseList
        '
        Me.c_btnFetchDatabaseList.Location = New System.Drawing.Point(47, 184)
        Me.c_btnFetchDatabaseList.Name = "c_btnFetchDatabaseList"
        Me.c_btnFetchDatabaseList.Size = New System.Drawing.Size(304, 29)
        Me.c_btnFetchDatabaseList.TabIndex = 4
        Me.c_btnFetchDatabaseList.Text = "Fetch List of databases from the server at this address"
        Me.c_btnFetchDatabaseList.UseVisualStyleBackColor = True
        '
        'c_gbPort
        '
        Me.c_gbPort.Controls.Add(Me.c_rbSpecifyPort)
        Me.c_gbPort.Controls.Add(Me.c_rbDefaultPort)
        Me.c_gbPort.Controls.Add(Me.c_tbPort)
        Me.c_gbPort.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.c_gbPort.ForeColor = System.Drawing.Color.Black
        Me.c_gbPort.Location = New System.Drawing.Point(3, 98)
        Me.c_gbPort.Name = "c_gbPort"
        Me.c_gbPort.Size = New System.Drawing.Size(194, 69)
        Me.c_gbPort.TabIndex = 5
        Me.c_gbPort.TabStop = False
        Me.c_gbPort.Text = "Port Number"
        '
        'c_rbSpecifyPort
        '
        Me.c_rbSpecifyPort.AutoSize = True
        Me.c_rbSpecifyPort.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.c_rbSpecifyPort.Location = New System.Drawing.Point(10, 42)
        Me.c_rbSpecifyPort.Name = "c_rbSpecifyPort"
        Me.c_rbSpecifyPort.Size = New System.Drawing.Size(60, 17)
        Me.c_rbSpecifyPort.TabIndex = 1
        Me.c_rbSpecifyPort.Text = "Specify"
        Me.c_rbSpecifyPort.UseVisualStyleBackColor = True
        '
        'c_rbDefaultPort
        '
        Me.c_rbDefaultPort.AutoSize = True
        Me.c_rbDefaultPort.Checked = True
        Me.c_rbDefaultPort.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.c_rbDefaultPort.Location = New System.Drawing.Point(10, 19)
        Me.c_rbDefaultPort.Name = "c_rbDefaultPort"
        Me.c_rbDefaultPort.Size = New System.Drawing.Size(118, 17)
        Me.c_rbDefaultPort.TabIndex = 1
        Me.c_rbDefaultPort.TabStop = True
        Me.c_rbDefaultPort.Text = "Use the default port"
        Me.c_rbDefaultPort.UseVisualStyleBackColor = True
        '
        'c_tbPort
        '
        Me.c_tbPort.Enabled = False
        Me.c_tbPort.Location = New System.Drawing.Point(82, 38)
        Me.c_tbPort.Name = "c_tbPort"
        Me.c_tbPort.Size = New System.Drawing.Size(106, 20)
        Me.c_tbPort.TabIndex = 0
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.c_rbSpecifyPassword)
        Me.GroupBox2.Controls.Add(Me.c_rbNoPassword)
        Me.GroupBox2.Controls.Add(Me.c_tbPassword)
        Me.GroupBox2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GroupBox2.ForeColor = System.Drawing.Color.Black
        Me.GroupBox2.Location = New System.Drawing.Point(203, 98)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(194, 69)
        Me.GroupBox2.TabIndex = 5
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "BrabeVik Server Password"
        '
        'c_rbSpecifyPassword
        '
        Me.c_rbSpecifyPassword.AutoSize = True
        Me.c_rbSpecifyPassword.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.c_rbSpecifyPassword.Location = New System.Drawing.Point(6, 39)
        Me.c_rbSpecifyPassword.Name = "c_rbSpecifyPassword"
        Me.c_rbSpecifyPassword.Size = New System.Drawing.Size(60, 17)
        Me.c_rbSpecifyPassword.TabIndex = 1
        Me.c_rbSpecifyPassword.Text = "Specify"
        Me.c_rbSpecifyPassword.UseVisualStyleBackColor = True
        '
        'c_rbNoPassword
        '
        Me.c_rbNoPassword.AutoSize = True
        Me.c_rbNoPassword.Checked = True
        Me.c_rbNoPassword.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.c_rbNoPassword.Location = New System.Drawing.Point(6, 19)
        Me.c_rbNoPassword.Name = "c_rbNoPassword"
        Me.c_rbNoPassword.Size = New System.Drawing.Size(126, 17)
        Me.c_rbNoPassword.TabIndex = 1
        Me.c_rbNoPassword.TabStop = True
        Me.c_rbNoPassword.Text = "No password needed"
        Me.c_rbNoPassword.UseVisualStyleBackColor = True
        '
        'c_tbPassword
        '
        Me.c_tbPassword.Enabled = False
        Me.c_tbPassword.Location = New System.Drawing.Point(76, 38)
        Me.c_tbPassword.Name = "c_tbPassword"
        Me.c_tbPassword.Size = New System.Drawing.Size(112, 20)
        Me.c_tbPassword.TabIndex = 0
        '
        'c_cbDatabase
        '
        Me.c_cbDatabase.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.c_cbDatabase.Location = New System.Drawing.Point(74, 501)
        Me.c_cbDatabase.Name = "c_cbDatabase"
        Me.c_cbDatabase.Size = New System.Drawing.Size(317, 21)
        Me.c_cbDatabase.TabIndex = 6
        '
        'Label2
        '
        Me.Label2.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label2.Location = New System.Drawing.Point(5, 501)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(63, 19)
        Me.Label2.TabIndex = 7
        Me.Label2.Text = "Database"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'GroupBox3
        '
        Me.GroupBox3.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBox3.Controls.Add(Me.c_lbDatabases)
        Me.GroupBox3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GroupBox3.ForeColor = System.Drawing.Color.Black
        Me.GroupBox3.Location = New System.Drawing.Point(3, 219)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(393, 275)
        Me.GroupBox3.TabIndex = 8
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "Databases"
        '
        'WDatabaseBrowser
        '
        Me.Controls.Add(Me.GroupBox3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.c_cbDatabase)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.c_gbPort)
        Me.Controls.Add(Me.c_btnFetchDatabaseList)
        Me.Controls.Add(Me.GroupBox1)
        Me.Name = "WDatabaseBrowser"
        Me.Size = New System.Drawing.Size(401, 525)
        Me.GroupBox1.ResumeLayout(False)
        Me.c_gbPort.ResumeLayout(False)
        Me.c_gbPort.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.GroupBox3.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
End Class
