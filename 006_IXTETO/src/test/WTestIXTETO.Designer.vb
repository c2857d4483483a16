Namespace test
Partial Class WTestIXTETO
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.Button1 = New System.Windows.Forms.Button
        Me.c_btnCheckTree = New System.Windows.Forms.Button
        Me.c_btnCreateDisplayTestDB = New System.Windows.Forms.Button
        Me.c_btnConnectDisplayTestDB = New System.Windows.Forms.Button
        Me.c_cbEnableTestVallidation = New System.Windows.Forms.CheckBox
        Me.c_btnShowRecs = New System.Windows.Forms.Button
        Me.c_cmbTypes = New System.Windows.Forms.ComboBox
        Me.c_cmbDo_1 = New System.Windows.Forms.ComboBox
        Me.c_btnDo_1 = New System.Windows.Forms.Button
        Me.c_cmbDo_2 = New System.Windows.Forms.ComboBox
        Me.c_btnDo_2 = New System.Windows.Forms.Button
        Me.c_btnDo_3 = New System.Windows.Forms.Button
        Me.c_cmbDo_3 = New System.Windows.Forms.ComboBox
        Me.TabControl1 = New System.Windows.Forms.TabControl
        Me.TabPage1 = New System.Windows.Forms.TabPage
        Me.c_btnAction = New System.Windows.Forms.Button
        Me.Button3 = New System.Windows.Forms.Button
        Me.Button2 = New System.Windows.Forms.Button
        Me.c_btnClearBackupRecord = New System.Windows.Forms.Button
        Me.c_chbWaitFail = New System.Windows.Forms.CheckBox
        Me.c_chbWriteSession = New System.Windows.Forms.CheckBox
        Me.c_cbCorruptSide1 = New System.Windows.Forms.CheckBox
        Me.c_cbCorruptSide0 = New System.Windows.Forms.CheckBox
        Me.c_chbReadSession = New System.Windows.Forms.CheckBox
        Me.c_chbGarbageEnable = New System.Windows.Forms.CheckBox
        Me.c_btnStopLatestProcess = New System.Windows.Forms.Button
        Me.c_chbCreateWithGarbageCollect = New System.Windows.Forms.CheckBox
        Me.c_rb4thUser = New System.Windows.Forms.RadioButton
        Me.c_rb3rdUser = New System.Windows.Forms.RadioButton
        Me.c_rb2ndUser = New System.Windows.Forms.RadioButton
        Me.c_btnConnectDisplayTestDB_NoGB = New System.Windows.Forms.Button
        Me.TabPage2 = New System.Windows.Forms.TabPage
        Me.c_btnClipBoardFormats = New System.Windows.Forms.Button
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.c_btnAppllyLogs = New System.Windows.Forms.Button
        Me.Label1 = New System.Windows.Forms.Label
        Me.c_cmbLogRead = New System.Windows.Forms.ComboBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.c_cmbLogWrite = New System.Windows.Forms.ComboBox
        Me.Label3 = New System.Windows.Forms.Label
        Me.c_cmbLogLifeCycle = New System.Windows.Forms.ComboBox
        Me.Label4 = New System.Windows.Forms.Label
        Me.c_cmbLogGeneral = New System.Windows.Forms.ComboBox
        Me.Label5 = New System.Windows.Forms.Label
        Me.c_cmbLogCreate = New System.Windows.Forms.ComboBox
        Me.c_btnShowEiids = New System.Windows.Forms.Button
        Me.c_chbGarbagePrint = New System.Windows.Forms.CheckBox
        Me.TabPage3 = New System.Windows.Forms.TabPage
        Me.c_txtThrowRead = New System.Windows.Forms.TextBox
        Me.c_btn_ThrowRead = New System.Windows.Forms.Button
        Me.c_btn_ThrowWrite = New System.Windows.Forms.Button
        Me.c_btn_ThrowCreate = New System.Windows.Forms.Button
        Me.c_txtThrowWrite = New System.Windows.Forms.TextBox
        Me.c_txtThrowCreate = New System.Windows.Forms.TextBox
        Me.c_ = New System.Windows.Forms.TabPage
        Me.c_btnCutAndPastTypeDescriptions = New System.Windows.Forms.Button
        Me.c_btnClearActivationReg = New System.Windows.Forms.Button
        Me.c_lblNumEiidsInstancited = New System.Windows.Forms.TextBox
        Me.Button7 = New System.Windows.Forms.Button
        Me.c_btnMemGarb = New System.Windows.Forms.Button
        Me.c_btnGetNumEiidsInstancited = New System.Windows.Forms.Button
        Me.c_btnHalfInvalidateFixedPeriod = New System.Windows.Forms.Button
        Me.c_btnInvalidateFixed = New System.Windows.Forms.Button
        Me.Button6 = New System.Windows.Forms.Button
        Me.Button5 = New System.Windows.Forms.Button
        Me.Button4 = New System.Windows.Forms.Button
        Me.c_btnClearFeedbackReg = New System.Windows.Forms.Button
        Me.Button9 = New System.Windows.Forms.Button
        Me.Button8 = New System.Windows.Forms.Button
        Me.c_btnClearRegistry = New System.Windows.Forms.Button
        Me.TabPage5 = New System.Windows.Forms.TabPage
        Me.c_cbTall = New System.Windows.Forms.CheckBox
        Me.c_cbWide = New System.Windows.Forms.CheckBox
        Me.c_btnClearLicenceKey = New System.Windows.Forms.Button
        Me.c_btnLicencKey_3 = New System.Windows.Forms.Button
        Me.c_btnInstKey_3 = New System.Windows.Forms.Button
        Me.c_btnLicencKey_2 = New System.Windows.Forms.Button
        Me.c_btnInstKey_2 = New System.Windows.Forms.Button
        Me.c_btnLicencKey_1 = New System.Windows.Forms.Button
        Me.c_btnInstKey_1 = New System.Windows.Forms.Button
        Me.c_gbSlavery = New System.Windows.Forms.GroupBox
        Me.c_btnAsSlave_One = New System.Windows.Forms.Button
        Me.c_rbPlaySlave = New System.Windows.Forms.RadioButton
        Me.c_btnAsSlave_Two = New System.Windows.Forms.Button
        Me.c_rbRecSlave = New System.Windows.Forms.RadioButton
        Me.c_btnAsSlave_Three = New System.Windows.Forms.Button
        Me.c_btnAsSlave_Four = New System.Windows.Forms.Button
        Me.c_lblSize = New System.Windows.Forms.Label
        Me.TabControl1.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.TabPage2.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.TabPage3.SuspendLayout()
        Me.c_.SuspendLayout()
        Me.TabPage5.SuspendLayout()
        Me.c_gbSlavery.SuspendLayout()
        Me.SuspendLayout()
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(16, 40)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(192, 24)
        Me.Button1.TabIndex = 2
        Me.Button1.Text = "log current project structure"
        '
        'c_btnCheckTree
        '
        Me.c_btnCheckTree.Location = New System.Drawing.Point(16, 72)
        Me.c_btnCheckTree.Name = "c_btnCheckTree"
        Me.c_btnCheckTree.Size = New System.Drawing.Size(192, 24)
        Me.c_btnCheckTree.TabIndex = 1
        Me.c_btnCheckTree.Text = "Check the integrity of the node tree"
        '
        'c_btnCreateDisplayTestDB
        '
        Me.c_btnCreateDisplayTestDB.Location = New System.Drawing.Point(160, 8)
        Me.c_btnCreateDisplayTestDB.Name = "c_btnCreateDisplayTestDB"
        Me.c_btnCreateDisplayTestDB.Size = New System.Drawing.Size(56, 32)
        Me.c_btnCreateDisplayTestDB.TabIndex = 4
        Me.c_btnCreateDisplayTestDB.Text = "Create DB"
        '
        'c_btnConnectDisplayTestDB
        '
        Me.c_btnConnectDisplayTestDB.Location = New System.Drawing.Point(96, 95)
        Me.c_btnConnectDisplayTestDB.Name = "c_btnConnectDisplayTestDB"
        Me.c_btnConnectDisplayTestDB.Size = New System.Drawing.Size(136, 24)
        Me.c_btnConnectDisplayTestDB.TabIndex = 4
        Me.c_btnConnectDisplayTestDB.Text = "Connect to DB"
        '
        'c_cbEnableTestVallidation
        '
        Me.c_cbEnableTestVallidation.Location = New System.Drawing.Point(16, 16)
        Me.c_cbEnableTestVallidation.Name = "c_cbEnableTestVallidation"
        Me.c_cbEnableTestVallidation.Size = New System.Drawing.Size(176, 16)
        Me.c_cbEnableTestVallidation.TabIndex = 6
        Me.c_cbEnableTestVallidation.Text = "Enable Test Vallidation"
        '
        'c_btnShowRecs
        '
        Me.c_btnShowRecs.Location = New System.Drawing.Point(16, 104)
        Me.c_btnShowRecs.Name = "c_btnShowRecs"
        Me.c_btnShowRecs.Size = New System.Drawing.Size(192, 24)
        Me.c_btnShowRecs.TabIndex = 4
        Me.c_btnShowRecs.Text = "Show  Recs"
        '
        'c_cmbTypes
        '
        Me.c_cmbTypes.Location = New System.Drawing.Point(8, 8)
        Me.c_cmbTypes.Name = "c_cmbTypes"
        Me.c_cmbTypes.Size = New System.Drawing.Size(144, 21)
        Me.c_cmbTypes.TabIndex = 7
        Me.c_cmbTypes.Text = "ComboBox1"
        '
        'c_cmbDo_1
        '
        Me.c_cmbDo_1.Location = New System.Drawing.Point(24, 165)
        Me.c_cmbDo_1.Name = "c_cmbDo_1"
        Me.c_cmbDo_1.Size = New System.Drawing.Size(128, 21)
        Me.c_cmbDo_1.TabIndex = 7
        Me.c_cmbDo_1.Text = "ComboBox1"
        '
        'c_btnDo_1
        '
        Me.c_btnDo_1.Location = New System.Drawing.Point(160, 165)
        Me.c_btnDo_1.Name = "c_btnDo_1"
        Me.c_btnDo_1.Size = New System.Drawing.Size(64, 24)
        Me.c_btnDo_1.TabIndex = 4
        Me.c_btnDo_1.Text = "Do"
        '
        'c_cmbDo_2
        '
        Me.c_cmbDo_2.Location = New System.Drawing.Point(24, 197)
        Me.c_cmbDo_2.Name = "c_cmbDo_2"
        Me.c_cmbDo_2.Size = New System.Drawing.Size(128, 21)
        Me.c_cmbDo_2.TabIndex = 7
        Me.c_cmbDo_2.Text = "ComboBox1"
        '
        'c_btnDo_2
        '
        Me.c_btnDo_2.Location = New System.Drawing.Point(160, 197)
        Me.c_btnDo_2.Name = "c_btnDo_2"
        Me.c_btnDo_2.Size = New System.Drawing.Size(64, 24)
        Me.c_btnDo_2.TabIndex = 4
        Me.c_btnDo_2.Text = "Do"
        '
        'c_btnDo_3
        '
        Me.c_btnDo_3.Location = New System.Drawing.Point(160, 229)
        Me.c_btnDo_3.Name = "c_btnDo_3"
        Me.c_btnDo_3.Size = New System.Drawing.Size(64, 24)
        Me.c_btnDo_3.TabIndex = 4
        Me.c_btnDo_3.Text = "Do"
        '
        'c_cmbDo_3
        '
        Me.c_cmbDo_3.Location = New System.Drawing.Point(24, 229)
        Me.c_cmbDo_3.Name = "c_cmbDo_3"
        Me.c_cmbDo_3.Size = New System.Drawing.Size(128, 21)
        Me.c_cmbDo_3.TabIndex = 7
        Me.c_cmbDo_3.Text = "ComboBox1"
        '
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.TabPage1)
        Me.TabControl1.Controls.Add(Me.TabPage2)
        Me.TabControl1.Controls.Add(Me.TabPage3)
        Me.TabControl1.Controls.Add(Me.c_)
        Me.TabControl1.Controls.Add(Me.TabPage5)
        Me.TabControl1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TabControl1.Location = New System.Drawing.Point(0, 0)
        Me.TabControl1.Multiline = True
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(245, 494)
        Me.TabControl1.TabIndex = 8
        '
        'TabPage1
        '
        Me.TabPage1.Controls.Add(Me.c_btnAction)
        Me.TabPage1.Controls.Add(Me.Button3)
        Me.TabPage1.Controls.Add(Me.Button2)
        Me.TabPage1.Controls.Add(Me.c_btnClearBackupRecord)
        Me.TabPage1.Controls.Add(Me.c_chbWaitFail)
        Me.TabPage1.Controls.Add(Me.c_chbWriteSession)
        Me.TabPage1.Controls.Add(Me.c_cbCorruptSide1)
        Me.TabPage1.Controls.Add(Me.c_cbCorruptSide0)
        Me.TabPage1.Controls.Add(Me.c_chbReadSession)
        Me.TabPage1.Controls.Add(Me.c_chbGarbageEnable)
        Me.TabPage1.Controls.Add(Me.c_btnStopLatestProcess)
        Me.TabPage1.Controls.Add(Me.c_chbCreateWithGarbageCollect)
        Me.TabPage1.Controls.Add(Me.c_rb4thUser)
        Me.TabPage1.Controls.Add(Me.c_rb3rdUser)
        Me.TabPage1.Controls.Add(Me.c_rb2ndUser)
        Me.TabPage1.Controls.Add(Me.c_cmbDo_3)
        Me.TabPage1.Controls.Add(Me.c_btnDo_3)
        Me.TabPage1.Controls.Add(Me.c_btnDo_2)
        Me.TabPage1.Controls.Add(Me.c_cmbDo_2)
        Me.TabPage1.Controls.Add(Me.c_btnDo_1)
        Me.TabPage1.Controls.Add(Me.c_cmbDo_1)
        Me.TabPage1.Controls.Add(Me.c_cmbTypes)
        Me.TabPage1.Controls.Add(Me.c_btnConnectDisplayTestDB_NoGB)
        Me.TabPage1.Controls.Add(Me.c_btnConnectDisplayTestDB)
        Me.TabPage1.Controls.Add(Me.c_btnCreateDisplayTestDB)
        Me.TabPage1.Location = New System.Drawing.Point(4, 40)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Size = New System.Drawing.Size(237, 450)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "Generic Test"
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        'c_btnAction
        '
        Me.c_btnAction.Location = New System.Drawing.Point(167, 259)
        Me.c_btnAction.Name = "c_btnAction"
        Me.c_btnAction.Size = New System.Drawing.Size(56, 22)
        Me.c_btnAction.TabIndex = 17
        Me.c_btnAction.Text = "Action"
        Me.c_btnAction.UseVisualStyleBackColor = True
        '
        'Button3
        '
        Me.Button3.Location = New System.Drawing.Point(148, 429)
        Me.Button3.Name = "Button3"
        Me.Button3.Size = New System.Drawing.Size(83, 19)
        Me.Button3.TabIndex = 16
        Me.Button3.Text = "MakeActCode"
        Me.Button3.UseVisualStyleBackColor = True
        '
        'Button2
        '
        Me.Button2.Location = New System.Drawing.Point(12, 428)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(130, 21)
        Me.Button2.TabIndex = 15
        Me.Button2.Text = "Launch Activation Dlg"
        Me.Button2.UseVisualStyleBackColor = True
        '
        'c_btnClearBackupRecord
        '
        Me.c_btnClearBackupRecord.Location = New System.Drawing.Point(10, 259)
        Me.c_btnClearBackupRecord.Name = "c_btnClearBackupRecord"
        Me.c_btnClearBackupRecord.Size = New System.Drawing.Size(148, 23)
        Me.c_btnClearBackupRecord.TabIndex = 14
        Me.c_btnClearBackupRecord.Text = "Clear Backup Record"
        Me.c_btnClearBackupRecord.UseVisualStyleBackColor = True
        '
        'c_chbWaitFail
        '
        Me.c_chbWaitFail.Location = New System.Drawing.Point(24, 288)
        Me.c_chbWaitFail.Name = "c_chbWaitFail"
        Me.c_chbWaitFail.Size = New System.Drawing.Size(184, 24)
        Me.c_chbWaitFail.TabIndex = 13
        Me.c_chbWaitFail.Text = "Wait fail"
        '
        'c_chbWriteSession
        '
        Me.c_chbWriteSession.Location = New System.Drawing.Point(24, 309)
        Me.c_chbWriteSession.Name = "c_chbWriteSession"
        Me.c_chbWriteSession.Size = New System.Drawing.Size(184, 24)
        Me.c_chbWriteSession.TabIndex = 13
        Me.c_chbWriteSession.Text = "Open a Write Session"
        '
        'c_cbCorruptSide1
        '
        Me.c_cbCorruptSide1.Location = New System.Drawing.Point(24, 369)
        Me.c_cbCorruptSide1.Name = "c_cbCorruptSide1"
        Me.c_cbCorruptSide1.Size = New System.Drawing.Size(184, 24)
        Me.c_cbCorruptSide1.TabIndex = 12
        Me.c_cbCorruptSide1.Text = "CorruptSide 1"
        '
        'c_cbCorruptSide0
        '
        Me.c_cbCorruptSide0.Location = New System.Drawing.Point(24, 350)
        Me.c_cbCorruptSide0.Name = "c_cbCorruptSide0"
        Me.c_cbCorruptSide0.Size = New System.Drawing.Size(184, 24)
        Me.c_cbCorruptSide0.TabIndex = 12
        Me.c_cbCorruptSide0.Text = "CorruptSide 0"
        '
        'c_chbReadSession
        '
        Me.c_chbReadSession.Location = New System.Drawing.Point(24, 330)
        Me.c_chbReadSession.Name = "c_chbReadSession"
        Me.c_chbReadSession.Size = New System.Drawing.Size(184, 24)
        Me.c_chbReadSession.TabIndex = 12
        Me.c_chbReadSession.Text = "Open a Read Session"
        '
        'c_chbGarbageEnable
        '
        Me.c_chbGarbageEnable.Location = New System.Drawing.Point(10, 64)
        Me.c_chbGarbageEnable.Name = "c_chbGarbageEnable"
        Me.c_chbGarbageEnable.Size = New System.Drawing.Size(176, 16)
        Me.c_chbGarbageEnable.TabIndex = 11
        Me.c_chbGarbageEnable.Text = "Enable Garbage Cycle"
        '
        'c_btnStopLatestProcess
        '
        Me.c_btnStopLatestProcess.Location = New System.Drawing.Point(10, 399)
        Me.c_btnStopLatestProcess.Name = "c_btnStopLatestProcess"
        Me.c_btnStopLatestProcess.Size = New System.Drawing.Size(173, 23)
        Me.c_btnStopLatestProcess.TabIndex = 10
        Me.c_btnStopLatestProcess.Text = "Stop Latest Proccess"
        Me.c_btnStopLatestProcess.UseVisualStyleBackColor = True
        '
        'c_chbCreateWithGarbageCollect
        '
        Me.c_chbCreateWithGarbageCollect.AutoSize = True
        Me.c_chbCreateWithGarbageCollect.Location = New System.Drawing.Point(10, 41)
        Me.c_chbCreateWithGarbageCollect.Name = "c_chbCreateWithGarbageCollect"
        Me.c_chbCreateWithGarbageCollect.Size = New System.Drawing.Size(146, 17)
        Me.c_chbCreateWithGarbageCollect.TabIndex = 9
        Me.c_chbCreateWithGarbageCollect.Text = "CrateWithGarbageCollect"
        Me.c_chbCreateWithGarbageCollect.UseVisualStyleBackColor = True
        '
        'c_rb4thUser
        '
        Me.c_rb4thUser.AutoSize = True
        Me.c_rb4thUser.Location = New System.Drawing.Point(8, 132)
        Me.c_rb4thUser.Name = "c_rb4thUser"
        Me.c_rb4thUser.Size = New System.Drawing.Size(65, 17)
        Me.c_rb4thUser.TabIndex = 8
        Me.c_rb4thUser.TabStop = True
        Me.c_rb4thUser.Text = "4th User"
        Me.c_rb4thUser.UseVisualStyleBackColor = True
        '
        'c_rb3rdUser
        '
        Me.c_rb3rdUser.AutoSize = True
        Me.c_rb3rdUser.Location = New System.Drawing.Point(8, 109)
        Me.c_rb3rdUser.Name = "c_rb3rdUser"
        Me.c_rb3rdUser.Size = New System.Drawing.Size(65, 17)
        Me.c_rb3rdUser.TabIndex = 8
        Me.c_rb3rdUser.TabStop = True
        Me.c_rb3rdUser.Text = "3rd User"
        Me.c_rb3rdUser.UseVisualStyleBackColor = True
        '
        'c_rb2ndUser
        '
        Me.c_rb2ndUser.AutoSize = True
        Me.c_rb2ndUser.Location = New System.Drawing.Point(10, 86)
        Me.c_rb2ndUser.Name = "c_rb2ndUser"
        Me.c_rb2ndUser.Size = New System.Drawing.Size(65, 17)
        Me.c_rb2ndUser.TabIndex = 8
        Me.c_rb2ndUser.TabStop = True
        Me.c_rb2ndUser.Text = "2nd Use"
        Me.c_rb2ndUser.UseVisualStyleBackColor = True
        '
        'c_btnConnectDisplayTestDB_NoGB
        '
        Me.c_btnConnectDisplayTestDB_NoGB.Location = New System.Drawing.Point(96, 125)
        Me.c_btnConnectDisplayTestDB_NoGB.Name = "c_btnConnectDisplayTestDB_NoGB"
        Me.c_btnConnectDisplayTestDB_NoGB.Size = New System.Drawing.Size(136, 24)
        Me.c_btnConnectDisplayTestDB_NoGB.TabIndex = 4
        Me.c_btnConnectDisplayTestDB_NoGB.Text = "Connect to DB (no GC)"
        '
        'TabPage2
        '
        Me.TabPage2.Controls.Add(Me.c_btnClipBoardFormats)
        Me.TabPage2.Controls.Add(Me.GroupBox1)
        Me.TabPage2.Controls.Add(Me.c_btnCheckTree)
        Me.TabPage2.Controls.Add(Me.Button1)
        Me.TabPage2.Controls.Add(Me.c_btnShowEiids)
        Me.TabPage2.Controls.Add(Me.c_btnShowRecs)
        Me.TabPage2.Controls.Add(Me.c_cbEnableTestVallidation)
        Me.TabPage2.Controls.Add(Me.c_chbGarbagePrint)
        Me.TabPage2.Location = New System.Drawing.Point(4, 40)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Size = New System.Drawing.Size(237, 450)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Text = "Checks and Logs"
        Me.TabPage2.UseVisualStyleBackColor = True
        '
        'c_btnClipBoardFormats
        '
        Me.c_btnClipBoardFormats.Location = New System.Drawing.Point(16, 416)
        Me.c_btnClipBoardFormats.Name = "c_btnClipBoardFormats"
        Me.c_btnClipBoardFormats.Size = New System.Drawing.Size(160, 24)
        Me.c_btnClipBoardFormats.TabIndex = 10
        Me.c_btnClipBoardFormats.Text = "Print Clip Board Formats"
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.c_btnAppllyLogs)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Controls.Add(Me.c_cmbLogRead)
        Me.GroupBox1.Controls.Add(Me.Label2)
        Me.GroupBox1.Controls.Add(Me.c_cmbLogWrite)
        Me.GroupBox1.Controls.Add(Me.Label3)
        Me.GroupBox1.Controls.Add(Me.c_cmbLogLifeCycle)
        Me.GroupBox1.Controls.Add(Me.Label4)
        Me.GroupBox1.Controls.Add(Me.c_cmbLogGeneral)
        Me.GroupBox1.Controls.Add(Me.Label5)
        Me.GroupBox1.Controls.Add(Me.c_cmbLogCreate)
        Me.GroupBox1.Location = New System.Drawing.Point(16, 220)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(192, 188)
        Me.GroupBox1.TabIndex = 9
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Debug Logs"
        '
        'c_btnAppllyLogs
        '
        Me.c_btnAppllyLogs.Location = New System.Drawing.Point(72, 154)
        Me.c_btnAppllyLogs.Name = "c_btnAppllyLogs"
        Me.c_btnAppllyLogs.Size = New System.Drawing.Size(96, 24)
        Me.c_btnAppllyLogs.TabIndex = 9
        Me.c_btnAppllyLogs.Text = "Apply"
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(10, 16)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(72, 24)
        Me.Label1.TabIndex = 8
        Me.Label1.Text = "Read"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'c_cmbLogRead
        '
        Me.c_cmbLogRead.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.c_cmbLogRead.Items.AddRange(New Object() {"None", "Warn", "Info", "More", "Verb"})
        Me.c_cmbLogRead.Location = New System.Drawing.Point(88, 19)
        Me.c_cmbLogRead.Name = "c_cmbLogRead"
        Me.c_cmbLogRead.Size = New System.Drawing.Size(88, 21)
        Me.c_cmbLogRead.TabIndex = 7
        Me.c_cmbLogRead.Tag = "LogRead"
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(8, 97)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(72, 24)
        Me.Label2.TabIndex = 8
        Me.Label2.Text = "Write"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'c_cmbLogWrite
        '
        Me.c_cmbLogWrite.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.c_cmbLogWrite.Items.AddRange(New Object() {"None", "Warn", "Info", "More", "Verb"})
        Me.c_cmbLogWrite.Location = New System.Drawing.Point(88, 100)
        Me.c_cmbLogWrite.Name = "c_cmbLogWrite"
        Me.c_cmbLogWrite.Size = New System.Drawing.Size(88, 21)
        Me.c_cmbLogWrite.TabIndex = 7
        Me.c_cmbLogWrite.Tag = "LogWrite"
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(18, 43)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(64, 24)
        Me.Label3.TabIndex = 8
        Me.Label3.Text = "General"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'c_cmbLogLifeCycle
        '
        Me.c_cmbLogLifeCycle.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.c_cmbLogLifeCycle.Items.AddRange(New Object() {"None", "Warn", "Info", "More", "Verb"})
        Me.c_cmbLogLifeCycle.Location = New System.Drawing.Point(88, 127)
        Me.c_cmbLogLifeCycle.Name = "c_cmbLogLifeCycle"
        Me.c_cmbLogLifeCycle.Size = New System.Drawing.Size(88, 21)
        Me.c_cmbLogLifeCycle.TabIndex = 7
        Me.c_cmbLogLifeCycle.Tag = "LogLifeCycle"
        '
        'Label4
        '
        Me.Label4.Location = New System.Drawing.Point(10, 124)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(72, 24)
        Me.Label4.TabIndex = 8
        Me.Label4.Text = "Life cycle"
        Me.Label4.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'c_cmbLogGeneral
        '
        Me.c_cmbLogGeneral.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.c_cmbLogGeneral.Items.AddRange(New Object() {"None", "Warn", "Info", "More", "Verb"})
        Me.c_cmbLogGeneral.Location = New System.Drawing.Point(88, 46)
        Me.c_cmbLogGeneral.Name = "c_cmbLogGeneral"
        Me.c_cmbLogGeneral.Size = New System.Drawing.Size(88, 21)
        Me.c_cmbLogGeneral.TabIndex = 7
        Me.c_cmbLogGeneral.Tag = "LogGeneral"
        '
        'Label5
        '
        Me.Label5.Location = New System.Drawing.Point(8, 70)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(72, 24)
        Me.Label5.TabIndex = 8
        Me.Label5.Text = "Create"
        Me.Label5.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'c_cmbLogCreate
        '
        Me.c_cmbLogCreate.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.c_cmbLogCreate.Items.AddRange(New Object() {"None", "Warn", "Info", "More", "Verb"})
        Me.c_cmbLogCreate.Location = New System.Drawing.Point(88, 73)
        Me.c_cmbLogCreate.Name = "c_cmbLogCreate"
        Me.c_cmbLogCreate.Size = New System.Drawing.Size(88, 21)
        Me.c_cmbLogCreate.TabIndex = 7
        Me.c_cmbLogCreate.Tag = "LogCreate"
        '
        'c_btnShowEiids
        '
        Me.c_btnShowEiids.Location = New System.Drawing.Point(16, 134)
        Me.c_btnShowEiids.Name = "c_btnShowEiids"
        Me.c_btnShowEiids.Size = New System.Drawing.Size(192, 24)
        Me.c_btnShowEiids.TabIndex = 4
        Me.c_btnShowEiids.Text = "Show Eiids"
        '
        'c_chbGarbagePrint
        '
        Me.c_chbGarbagePrint.Checked = True
        Me.c_chbGarbagePrint.CheckState = System.Windows.Forms.CheckState.Checked
        Me.c_chbGarbagePrint.Location = New System.Drawing.Point(16, 175)
        Me.c_chbGarbagePrint.Name = "c_chbGarbagePrint"
        Me.c_chbGarbagePrint.Size = New System.Drawing.Size(176, 16)
        Me.c_chbGarbagePrint.TabIndex = 6
        Me.c_chbGarbagePrint.Text = "Print Garbage Cycle"
        '
        'TabPage3
        '
        Me.TabPage3.Controls.Add(Me.c_txtThrowRead)
        Me.TabPage3.Controls.Add(Me.c_btn_ThrowRead)
        Me.TabPage3.Controls.Add(Me.c_btn_ThrowWrite)
        Me.TabPage3.Controls.Add(Me.c_btn_ThrowCreate)
        Me.TabPage3.Controls.Add(Me.c_txtThrowWrite)
        Me.TabPage3.Controls.Add(Me.c_txtThrowCreate)
        Me.TabPage3.Location = New System.Drawing.Point(4, 40)
        Me.TabPage3.Name = "TabPage3"
        Me.TabPage3.Size = New System.Drawing.Size(237, 450)
        Me.TabPage3.TabIndex = 2
        Me.TabPage3.Text = "Disk Errors"
        Me.TabPage3.UseVisualStyleBackColor = True
        '
        'c_txtThrowRead
        '
        Me.c_txtThrowRead.Location = New System.Drawing.Point(120, 16)
        Me.c_txtThrowRead.Name = "c_txtThrowRead"
        Me.c_txtThrowRead.Size = New System.Drawing.Size(80, 20)
        Me.c_txtThrowRead.TabIndex = 1
        Me.c_txtThrowRead.Text = "1"
        '
        'c_btn_ThrowRead
        '
        Me.c_btn_ThrowRead.Location = New System.Drawing.Point(16, 16)
        Me.c_btn_ThrowRead.Name = "c_btn_ThrowRead"
        Me.c_btn_ThrowRead.Size = New System.Drawing.Size(88, 24)
        Me.c_btn_ThrowRead.TabIndex = 0
        Me.c_btn_ThrowRead.Text = "Throw Read"
        '
        'c_btn_ThrowWrite
        '
        Me.c_btn_ThrowWrite.Location = New System.Drawing.Point(16, 56)
        Me.c_btn_ThrowWrite.Name = "c_btn_ThrowWrite"
        Me.c_btn_ThrowWrite.Size = New System.Drawing.Size(88, 24)
        Me.c_btn_ThrowWrite.TabIndex = 0
        Me.c_btn_ThrowWrite.Text = "Throw Write"
        '
        'c_btn_ThrowCreate
        '
        Me.c_btn_ThrowCreate.Location = New System.Drawing.Point(16, 104)
        Me.c_btn_ThrowCreate.Name = "c_btn_ThrowCreate"
        Me.c_btn_ThrowCreate.Size = New System.Drawing.Size(88, 24)
        Me.c_btn_ThrowCreate.TabIndex = 0
        Me.c_btn_ThrowCreate.Text = "Throw Create"
        '
        'c_txtThrowWrite
        '
        Me.c_txtThrowWrite.Location = New System.Drawing.Point(120, 56)
        Me.c_txtThrowWrite.Name = "c_txtThrowWrite"
        Me.c_txtThrowWrite.Size = New System.Drawing.Size(80, 20)
        Me.c_txtThrowWrite.TabIndex = 1
        Me.c_txtThrowWrite.Text = "1"
        '
        'c_txtThrowCreate
        '
        Me.c_txtThrowCreate.Location = New System.Drawing.Point(120, 104)
        Me.c_txtThrowCreate.Name = "c_txtThrowCreate"
        Me.c_txtThrowCreate.Size = New System.Drawing.Size(80, 20)
        Me.c_txtThrowCreate.TabIndex = 1
        Me.c_txtThrowCreate.Text = "1"
        '
        'c_
        '
        Me.c_.Controls.Add(Me.c_lblSize)
        Me.c_.Controls.Add(Me.c_btnCutAndPastTypeDescriptions)
        Me.c_.Controls.Add(Me.c_btnClearActivationReg)
        Me.c_.Controls.Add(Me.c_lblNumEiidsInstancited)
        Me.c_.Controls.Add(Me.Button7)
        Me.c_.Controls.Add(Me.c_btnMemGarb)
        Me.c_.Controls.Add(Me.c_btnGetNumEiidsInstancited)
        Me.c_.Controls.Add(Me.c_btnHalfInvalidateFixedPeriod)
        Me.c_.Controls.Add(Me.c_btnInvalidateFixed)
        Me.c_.Controls.Add(Me.Button6)
        Me.c_.Controls.Add(Me.Button5)
        Me.c_.Controls.Add(Me.Button4)
        Me.c_.Controls.Add(Me.c_btnClearFeedbackReg)
        Me.c_.Controls.Add(Me.Button9)
        Me.c_.Controls.Add(Me.Button8)
        Me.c_.Controls.Add(Me.c_btnClearRegistry)
        Me.c_.Location = New System.Drawing.Point(4, 40)
        Me.c_.Name = "c_"
        Me.c_.Size = New System.Drawing.Size(237, 450)
        Me.c_.TabIndex = 3
        Me.c_.Text = "Misc"
        Me.c_.UseVisualStyleBackColor = True
        '
        'c_btnCutAndPastTypeDescriptions
        '
        Me.c_btnCutAndPastTypeDescriptions.Location = New System.Drawing.Point(10, 138)
        Me.c_btnCutAndPastTypeDescriptions.Name = "c_btnCutAndPastTypeDescriptions"
        Me.c_btnCutAndPastTypeDescriptions.Size = New System.Drawing.Size(215, 24)
        Me.c_btnCutAndPastTypeDescriptions.TabIndex = 19
        Me.c_btnCutAndPastTypeDescriptions.Text = "copy type descriptions to clipboard"
        Me.c_btnCutAndPastTypeDescriptions.UseVisualStyleBackColor = True
        '
        'c_btnClearActivationReg
        '
        Me.c_btnClearActivationReg.Location = New System.Drawing.Point(98, 3)
        Me.c_btnClearActivationReg.Name = "c_btnClearActivationReg"
        Me.c_btnClearActivationReg.Size = New System.Drawing.Size(136, 22)
        Me.c_btnClearActivationReg.TabIndex = 18
        Me.c_btnClearActivationReg.Text = "Clear Activation Registry"
        Me.c_btnClearActivationReg.UseVisualStyleBackColor = True
        '
        'c_lblNumEiidsInstancited
        '
        Me.c_lblNumEiidsInstancited.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.c_lblNumEiidsInstancited.Location = New System.Drawing.Point(9, 273)
        Me.c_lblNumEiidsInstancited.Multiline = True
        Me.c_lblNumEiidsInstancited.Name = "c_lblNumEiidsInstancited"
        Me.c_lblNumEiidsInstancited.Size = New System.Drawing.Size(219, 176)
        Me.c_lblNumEiidsInstancited.TabIndex = 17
        '
        'Button7
        '
        Me.Button7.Location = New System.Drawing.Point(5, 242)
        Me.Button7.Name = "Button7"
        Me.Button7.Size = New System.Drawing.Size(73, 25)
        Me.Button7.TabIndex = 16
        Me.Button7.Text = "Clear Wins"
        Me.Button7.UseVisualStyleBackColor = True
        '
        'c_btnMemGarb
        '
        Me.c_btnMemGarb.Location = New System.Drawing.Point(152, 217)
        Me.c_btnMemGarb.Name = "c_btnMemGarb"
        Me.c_btnMemGarb.Size = New System.Drawing.Size(73, 25)
        Me.c_btnMemGarb.TabIndex = 16
        Me.c_btnMemGarb.Text = "Show Wins"
        Me.c_btnMemGarb.UseVisualStyleBackColor = True
        '
        'c_btnGetNumEiidsInstancited
        '
        Me.c_btnGetNumEiidsInstancited.Location = New System.Drawing.Point(5, 217)
        Me.c_btnGetNumEiidsInstancited.Name = "c_btnGetNumEiidsInstancited"
        Me.c_btnGetNumEiidsInstancited.Size = New System.Drawing.Size(131, 25)
        Me.c_btnGetNumEiidsInstancited.TabIndex = 11
        Me.c_btnGetNumEiidsInstancited.Text = "Get Instanciation Report"
        Me.c_btnGetNumEiidsInstancited.UseVisualStyleBackColor = True
        '
        'c_btnHalfInvalidateFixedPeriod
        '
        Me.c_btnHalfInvalidateFixedPeriod.Location = New System.Drawing.Point(132, 171)
        Me.c_btnHalfInvalidateFixedPeriod.Name = "c_btnHalfInvalidateFixedPeriod"
        Me.c_btnHalfInvalidateFixedPeriod.Size = New System.Drawing.Size(102, 40)
        Me.c_btnHalfInvalidateFixedPeriod.TabIndex = 10
        Me.c_btnHalfInvalidateFixedPeriod.Text = "Half Invalidate Fixed Perios"
        Me.c_btnHalfInvalidateFixedPeriod.UseVisualStyleBackColor = True
        '
        'c_btnInvalidateFixed
        '
        Me.c_btnInvalidateFixed.Location = New System.Drawing.Point(13, 171)
        Me.c_btnInvalidateFixed.Name = "c_btnInvalidateFixed"
        Me.c_btnInvalidateFixed.Size = New System.Drawing.Size(113, 40)
        Me.c_btnInvalidateFixed.TabIndex = 9
        Me.c_btnInvalidateFixed.Text = "Invalidate Fixed Period Licence Key"
        Me.c_btnInvalidateFixed.UseVisualStyleBackColor = True
        '
        'Button6
        '
        Me.Button6.Location = New System.Drawing.Point(7, 112)
        Me.Button6.Name = "Button6"
        Me.Button6.Size = New System.Drawing.Size(219, 22)
        Me.Button6.TabIndex = 5
        Me.Button6.Text = "Custom Uninstall Action"
        '
        'Button5
        '
        Me.Button5.Location = New System.Drawing.Point(129, 28)
        Me.Button5.Name = "Button5"
        Me.Button5.Size = New System.Drawing.Size(112, 22)
        Me.Button5.TabIndex = 5
        Me.Button5.Text = "Uninst Questionaire"
        '
        'Button4
        '
        Me.Button4.Location = New System.Drawing.Point(6, 56)
        Me.Button4.Name = "Button4"
        Me.Button4.Size = New System.Drawing.Size(219, 22)
        Me.Button4.TabIndex = 5
        Me.Button4.Text = "Exec Feedback instrumentation"
        '
        'c_btnClearFeedbackReg
        '
        Me.c_btnClearFeedbackReg.Location = New System.Drawing.Point(6, 28)
        Me.c_btnClearFeedbackReg.Name = "c_btnClearFeedbackReg"
        Me.c_btnClearFeedbackReg.Size = New System.Drawing.Size(120, 22)
        Me.c_btnClearFeedbackReg.TabIndex = 5
        Me.c_btnClearFeedbackReg.Text = "Clear Feedback Reg"
        '
        'Button9
        '
        Me.Button9.Location = New System.Drawing.Point(99, 84)
        Me.Button9.Name = "Button9"
        Me.Button9.Size = New System.Drawing.Size(83, 22)
        Me.Button9.TabIndex = 5
        Me.Button9.Text = "Load root"
        '
        'Button8
        '
        Me.Button8.Location = New System.Drawing.Point(10, 84)
        Me.Button8.Name = "Button8"
        Me.Button8.Size = New System.Drawing.Size(83, 22)
        Me.Button8.TabIndex = 5
        Me.Button8.Text = "Save root"
        '
        'c_btnClearRegistry
        '
        Me.c_btnClearRegistry.Location = New System.Drawing.Point(9, 3)
        Me.c_btnClearRegistry.Name = "c_btnClearRegistry"
        Me.c_btnClearRegistry.Size = New System.Drawing.Size(83, 22)
        Me.c_btnClearRegistry.TabIndex = 5
        Me.c_btnClearRegistry.Text = "ClearRegistry"
        '
        'TabPage5
        '
        Me.TabPage5.Controls.Add(Me.c_cbTall)
        Me.TabPage5.Controls.Add(Me.c_cbWide)
        Me.TabPage5.Controls.Add(Me.c_btnClearLicenceKey)
        Me.TabPage5.Controls.Add(Me.c_btnLicencKey_3)
        Me.TabPage5.Controls.Add(Me.c_btnInstKey_3)
        Me.TabPage5.Controls.Add(Me.c_btnLicencKey_2)
        Me.TabPage5.Controls.Add(Me.c_btnInstKey_2)
        Me.TabPage5.Controls.Add(Me.c_btnLicencKey_1)
        Me.TabPage5.Controls.Add(Me.c_btnInstKey_1)
        Me.TabPage5.Controls.Add(Me.c_gbSlavery)
        Me.TabPage5.Location = New System.Drawing.Point(4, 40)
        Me.TabPage5.Name = "TabPage5"
        Me.TabPage5.Size = New System.Drawing.Size(237, 450)
        Me.TabPage5.TabIndex = 4
        Me.TabPage5.Text = "Macro"
        Me.TabPage5.UseVisualStyleBackColor = True
        '
        'c_cbTall
        '
        Me.c_cbTall.AutoSize = True
        Me.c_cbTall.Location = New System.Drawing.Point(108, 150)
        Me.c_cbTall.Name = "c_cbTall"
        Me.c_cbTall.Size = New System.Drawing.Size(43, 17)
        Me.c_cbTall.TabIndex = 7
        Me.c_cbTall.Text = "Tall"
        Me.c_cbTall.UseVisualStyleBackColor = True
        '
        'c_cbWide
        '
        Me.c_cbWide.AutoSize = True
        Me.c_cbWide.Location = New System.Drawing.Point(14, 150)
        Me.c_cbWide.Name = "c_cbWide"
        Me.c_cbWide.Size = New System.Drawing.Size(51, 17)
        Me.c_cbWide.TabIndex = 7
        Me.c_cbWide.Text = "Wide"
        Me.c_cbWide.UseVisualStyleBackColor = True
        '
        'c_btnClearLicenceKey
        '
        Me.c_btnClearLicenceKey.Location = New System.Drawing.Point(8, 275)
        Me.c_btnClearLicenceKey.Name = "c_btnClearLicenceKey"
        Me.c_btnClearLicenceKey.Size = New System.Drawing.Size(89, 38)
        Me.c_btnClearLicenceKey.TabIndex = 6
        Me.c_btnClearLicenceKey.Text = "Clear Licence Key"
        Me.c_btnClearLicenceKey.UseVisualStyleBackColor = True
        '
        'c_btnLicencKey_3
        '
        Me.c_btnLicencKey_3.Location = New System.Drawing.Point(108, 241)
        Me.c_btnLicencKey_3.Name = "c_btnLicencKey_3"
        Me.c_btnLicencKey_3.Size = New System.Drawing.Size(94, 28)
        Me.c_btnLicencKey_3.TabIndex = 5
        Me.c_btnLicencKey_3.Text = "Licence Key 3"
        Me.c_btnLicencKey_3.UseVisualStyleBackColor = True
        '
        'c_btnInstKey_3
        '
        Me.c_btnInstKey_3.Location = New System.Drawing.Point(8, 241)
        Me.c_btnInstKey_3.Name = "c_btnInstKey_3"
        Me.c_btnInstKey_3.Size = New System.Drawing.Size(94, 28)
        Me.c_btnInstKey_3.TabIndex = 5
        Me.c_btnInstKey_3.Text = "InsalationKey 3"
        Me.c_btnInstKey_3.UseVisualStyleBackColor = True
        '
        'c_btnLicencKey_2
        '
        Me.c_btnLicencKey_2.Location = New System.Drawing.Point(108, 207)
        Me.c_btnLicencKey_2.Name = "c_btnLicencKey_2"
        Me.c_btnLicencKey_2.Size = New System.Drawing.Size(94, 28)
        Me.c_btnLicencKey_2.TabIndex = 5
        Me.c_btnLicencKey_2.Text = "Licence Key 2 "
        Me.c_btnLicencKey_2.UseVisualStyleBackColor = True
        '
        'c_btnInstKey_2
        '
        Me.c_btnInstKey_2.Location = New System.Drawing.Point(8, 207)
        Me.c_btnInstKey_2.Name = "c_btnInstKey_2"
        Me.c_btnInstKey_2.Size = New System.Drawing.Size(94, 28)
        Me.c_btnInstKey_2.TabIndex = 5
        Me.c_btnInstKey_2.Text = "InsalationKey 2"
        Me.c_btnInstKey_2.UseVisualStyleBackColor = True
        '
        'c_btnLicencKey_1
        '
        Me.c_btnLicencKey_1.Location = New System.Drawing.Point(108, 173)
        Me.c_btnLicencKey_1.Name = "c_btnLicencKey_1"
        Me.c_btnLicencKey_1.Size = New System.Drawing.Size(94, 28)
        Me.c_btnLicencKey_1.TabIndex = 5
        Me.c_btnLicencKey_1.Text = "Licence Key 1"
        Me.c_btnLicencKey_1.UseVisualStyleBackColor = True
        '
        'c_btnInstKey_1
        '
        Me.c_btnInstKey_1.Location = New System.Drawing.Point(8, 173)
        Me.c_btnInstKey_1.Name = "c_btnInstKey_1"
        Me.c_btnInstKey_1.Size = New System.Drawing.Size(94, 28)
        Me.c_btnInstKey_1.TabIndex = 5
        Me.c_btnInstKey_1.Text = "InsalationKey 1"
        Me.c_btnInstKey_1.UseVisualStyleBackColor = True
        '
        'c_gbSlavery
        '
        Me.c_gbSlavery.Controls.Add(Me.c_btnAsSlave_One)
        Me.c_gbSlavery.Controls.Add(Me.c_rbPlaySlave)
        Me.c_gbSlavery.Controls.Add(Me.c_btnAsSlave_Two)
        Me.c_gbSlavery.Controls.Add(Me.c_rbRecSlave)
        Me.c_gbSlavery.Controls.Add(Me.c_btnAsSlave_Three)
        Me.c_gbSlavery.Controls.Add(Me.c_btnAsSlave_Four)
        Me.c_gbSlavery.Location = New System.Drawing.Point(8, 12)
        Me.c_gbSlavery.Name = "c_gbSlavery"
        Me.c_gbSlavery.Size = New System.Drawing.Size(224, 130)
        Me.c_gbSlavery.TabIndex = 4
        Me.c_gbSlavery.TabStop = False
        Me.c_gbSlavery.Text = "Slavery"
        '
        'c_btnAsSlave_One
        '
        Me.c_btnAsSlave_One.Location = New System.Drawing.Point(10, 65)
        Me.c_btnAsSlave_One.Name = "c_btnAsSlave_One"
        Me.c_btnAsSlave_One.Size = New System.Drawing.Size(84, 25)
        Me.c_btnAsSlave_One.TabIndex = 2
        Me.c_btnAsSlave_One.Text = "As One"
        Me.c_btnAsSlave_One.UseVisualStyleBackColor = True
        '
        'c_rbPlaySlave
        '
        Me.c_rbPlaySlave.AutoSize = True
        Me.c_rbPlaySlave.Checked = True
        Me.c_rbPlaySlave.Location = New System.Drawing.Point(12, 42)
        Me.c_rbPlaySlave.Name = "c_rbPlaySlave"
        Me.c_rbPlaySlave.Size = New System.Drawing.Size(99, 17)
        Me.c_rbPlaySlave.TabIndex = 3
        Me.c_rbPlaySlave.TabStop = True
        Me.c_rbPlaySlave.Text = "Playback Slave"
        Me.c_rbPlaySlave.UseVisualStyleBackColor = True
        '
        'c_btnAsSlave_Two
        '
        Me.c_btnAsSlave_Two.Location = New System.Drawing.Point(100, 65)
        Me.c_btnAsSlave_Two.Name = "c_btnAsSlave_Two"
        Me.c_btnAsSlave_Two.Size = New System.Drawing.Size(84, 25)
        Me.c_btnAsSlave_Two.TabIndex = 2
        Me.c_btnAsSlave_Two.Text = "As Two"
        Me.c_btnAsSlave_Two.UseVisualStyleBackColor = True
        '
        'c_rbRecSlave
        '
        Me.c_rbRecSlave.AutoSize = True
        Me.c_rbRecSlave.Location = New System.Drawing.Point(12, 19)
        Me.c_rbRecSlave.Name = "c_rbRecSlave"
        Me.c_rbRecSlave.Size = New System.Drawing.Size(104, 17)
        Me.c_rbRecSlave.TabIndex = 3
        Me.c_rbRecSlave.Text = "Recording Slave"
        Me.c_rbRecSlave.UseVisualStyleBackColor = True
        '
        'c_btnAsSlave_Three
        '
        Me.c_btnAsSlave_Three.Location = New System.Drawing.Point(10, 96)
        Me.c_btnAsSlave_Three.Name = "c_btnAsSlave_Three"
        Me.c_btnAsSlave_Three.Size = New System.Drawing.Size(84, 25)
        Me.c_btnAsSlave_Three.TabIndex = 2
        Me.c_btnAsSlave_Three.Text = "As Three"
        Me.c_btnAsSlave_Three.UseVisualStyleBackColor = True
        '
        'c_btnAsSlave_Four
        '
        Me.c_btnAsSlave_Four.Location = New System.Drawing.Point(100, 96)
        Me.c_btnAsSlave_Four.Name = "c_btnAsSlave_Four"
        Me.c_btnAsSlave_Four.Size = New System.Drawing.Size(84, 25)
        Me.c_btnAsSlave_Four.TabIndex = 2
        Me.c_btnAsSlave_Four.Text = "As Four"
        Me.c_btnAsSlave_Four.UseVisualStyleBackColor = True
        '
        'c_lblSize
        '
        Me.c_lblSize.Location = New System.Drawing.Point(88, 248)
        Me.c_lblSize.Name = "c_lblSize"
        Me.c_lblSize.Size = New System.Drawing.Size(139, 18)
        Me.c_lblSize.TabIndex = 20
        Me.c_lblSize.Text = "Label6"
        '
        'WTestIXTETO
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(245, 494)
        Me.Controls.Add(Me.TabControl1)
        Me.Name = "WTestIXTETO"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "IXTETOTest"
        Me.TabControl1.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.TabPage1.PerformLayout()
        Me.TabPage2.ResumeLayout(False)
        Me.GroupBox1.ResumeLayout(False)
        Me.TabPage3.ResumeLayout(False)
        Me.TabPage3.PerformLayout()
        Me.c_.ResumeLayout(False)
        Me.c_.PerformLayout()
        Me.TabPage5.ResumeLayout(False)
        Me.TabPage5.PerformLayout()
        Me.c_gbSlavery.ResumeLayout(False)
        Me.c_gbSlavery.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents c_btnCheckTree As System.Windows.Forms.Button
    Friend WithEvents c_btnConnectDisplayTestDB As System.Windows.Forms.Button
    Friend WithEvents c_btnCreateDisplayTestDB As System.Windows.Forms.Button
    Friend WithEvents c_cbEnableTestVallidation As System.Windows.Forms.CheckBox
    Friend WithEvents c_btnShowRecs As System.Windows.Forms.Button
    Friend WithEvents c_cmbTypes As System.Windows.Forms.ComboBox
    Friend WithEvents c_cmbDo_1 As System.Windows.Forms.ComboBox
    Friend WithEvents c_btnDo_1 As System.Windows.Forms.Button
    Friend WithEvents c_btnDo_2 As System.Windows.Forms.Button
    Friend WithEvents c_btnDo_3 As System.Windows.Forms.Button
    Friend WithEvents c_cmbDo_2 As System.Windows.Forms.ComboBox
    Friend WithEvents c_cmbDo_3 As System.Windows.Forms.ComboBox
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents TabPage2 As System.Windows.Forms.TabPage
    Friend WithEvents TabPage3 As System.Windows.Forms.TabPage
    Friend WithEvents c_btn_ThrowRead As System.Windows.Forms.Button
    Friend WithEvents c_txtThrowRead As System.Windows.Forms.TextBox
    Friend WithEvents c_btn_ThrowWrite As System.Windows.Forms.Button
    Friend WithEvents c_btn_ThrowCreate As System.Windows.Forms.Button
    Friend WithEvents c_txtThrowWrite As System.Windows.Forms.TextBox
    Friend WithEvents c_txtThrowCreate As System.Windows.Forms.TextBox
    Friend WithEvents c_chbGarbagePrint As System.Windows.Forms.CheckBox
    Friend WithEvents c_ As System.Windows.Forms.TabPage
    Friend WithEvents c_btnClearRegistry As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents c_cmbLogRead As System.Windows.Forms.ComboBox
    Friend WithEvents c_cmbLogWrite As System.Windows.Forms.ComboBox
    Friend WithEvents c_cmbLogLifeCycle As System.Windows.Forms.ComboBox
    Friend WithEvents c_cmbLogGeneral As System.Windows.Forms.ComboBox
    Friend WithEvents c_cmbLogCreate As System.Windows.Forms.ComboBox
    Friend WithEvents c_btnAppllyLogs As System.Windows.Forms.Button
    Friend WithEvents c_btnShowEiids As System.Windows.Forms.Button
    Friend WithEvents TabPage5 As System.Windows.Forms.TabPage
    Friend WithEvents c_gbSlavery As System.Windows.Forms.GroupBox
    Friend WithEvents c_btnAsSlave_One As System.Windows.Forms.Button
    Friend WithEvents c_rbPlaySlave As System.Windows.Forms.RadioButton
    Friend WithEvents c_btnAsSlave_Two As System.Windows.Forms.Button
    Friend WithEvents c_rbRecSlave As System.Windows.Forms.RadioButton
    Friend WithEvents c_btnAsSlave_Three As System.Windows.Forms.Button
    Friend WithEvents c_btnAsSlave_Four As System.Windows.Forms.Button
    Friend WithEvents c_btnConnectDisplayTestDB_NoGB As System.Windows.Forms.Button
    Friend WithEvents c_rb4thUser As System.Windows.Forms.RadioButton
    Friend WithEvents c_rb3rdUser As System.Windows.Forms.RadioButton
    Friend WithEvents c_rb2ndUser As System.Windows.Forms.RadioButton
    Friend WithEvents c_chbCreateWithGarbageCollect As System.Windows.Forms.CheckBox
    Friend WithEvents c_btnStopLatestProcess As System.Windows.Forms.Button
    Friend WithEvents c_btnInvalidateFixed As System.Windows.Forms.Button
    Friend WithEvents c_btnHalfInvalidateFixedPeriod As System.Windows.Forms.Button
    Friend WithEvents c_chbWriteSession As System.Windows.Forms.CheckBox
    Friend WithEvents c_chbReadSession As System.Windows.Forms.CheckBox
    Friend WithEvents c_chbGarbageEnable As System.Windows.Forms.CheckBox
    Friend WithEvents c_cbTall As System.Windows.Forms.CheckBox
    Friend WithEvents c_cbWide As System.Windows.Forms.CheckBox
    Friend WithEvents c_btnClearLicenceKey As System.Windows.Forms.Button
    Friend WithEvents c_btnLicencKey_3 As System.Windows.Forms.Button
    Friend WithEvents c_btnInstKey_3 As System.Windows.Forms.Button
    Friend WithEvents c_btnLicencKey_2 As System.Windows.Forms.Button
    Friend WithEvents c_btnInstKey_2 As System.Windows.Forms.Button
    Friend WithEvents c_btnLicencKey_1 As System.Windows.Forms.Button
    Friend WithEvents c_btnInstKey_1 As System.Windows.Forms.Button
    Friend WithEvents c_btnClearBackupRecord As System.Windows.Forms.Button
    Friend WithEvents c_chbWaitFail As System.Windows.Forms.CheckBox
    Friend WithEvents c_cbCorruptSide1 As System.Windows.Forms.CheckBox
    Friend WithEvents c_cbCorruptSide0 As System.Windows.Forms.CheckBox
    Friend WithEvents c_btnGetNumEiidsInstancited As System.Windows.Forms.Button
    Friend WithEvents c_btnMemGarb As System.Windows.Forms.Button
    Friend WithEvents c_lblNumEiidsInstancited As System.Windows.Forms.TextBox
    Friend WithEvents Button2 As System.Windows.Forms.Button
    Friend WithEvents Button3 As System.Windows.Forms.Button
    Friend WithEvents c_btnClearActivationReg As System.Windows.Forms.Button
    Friend WithEvents c_btnClearFeedbackReg As System.Windows.Forms.Button
    Friend WithEvents Button4 As System.Windows.Forms.Button
    Friend WithEvents Button5 As System.Windows.Forms.Button
    Friend WithEvents Button6 As System.Windows.Forms.Button
    Friend WithEvents c_btnCutAndPastTypeDescriptions As System.Windows.Forms.Button
    Friend WithEvents c_btnAction As System.Windows.Forms.Button
    Friend WithEvents Button7 As System.Windows.Forms.Button
    Friend WithEvents Button8 As System.Windows.Forms.Button
    Friend WithEvents Button9 As System.Windows.Forms.Button
    Friend WithEvents c_lblSize As System.Windows.Forms.Label
    Friend WithEvents c_btnClipBoardFormats As System.Windows.Forms.Button
End Class
End Namespace
