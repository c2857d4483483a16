' Provides a test window whose actions can be recorded and replayed by the TestScript macro
' system. Most button handlers first record an act through g_MacroManager.AddActorAct under
' m_sWinName and then do the same work locally. During playback, DoAct (the TestScript.IActor
' entry point) maps each act id back to the same Act_ or helper routine, which returns "" on
' success or an error message. The window creates or connects to a test database at
' m_GrandPath_Debug, fills it from one of several named data designs, opens and ends read and
' write sessions, primes IO errors and sets log levels stored with SaveSetting/GetSetting. It also
' turns the process into a numbered slave that records or plays back. Initialize must run before
' use: it registers the window with the macro manager and restores combo and checkbox state from
' settings. m_idSession is the one slot shared by the session start and end routines.
Imports IXTETO.general
Imports IXTETO.Macro
Imports IXTETO.calc
Imports IXTETO.GenericUI
Imports IXTETO.Element
Imports IXTETO.UI_NodeTree
Imports IXTETO.UI_Table
Imports IXTETO.UI_Clause
Imports IXTETO.UI_calc
Imports RegVerLib

Namespace test

''' <summary>
''' This window context provides all the functionality to the system to test its self
''' Debug logs can be set from here,
''' Disk and memory errors can be throw by using the fileIoError stream object.
''' Slaves can be initialized directly with the WinMain.SetLocalAddressAndStartReceving method
''' and also the local address thru registry
''' </summary>
''' <remarks></remarks>
Friend Class WTestIXTETO : Inherits System.Windows.Forms.Form : Implements TestScript.IActor
    ''' <summary>
    ''' Passed to Act_CreateDisplayTestDB and Act_ConnectToDatabse; Yes switches on
    ''' g_wMain.m_bAutoGargbageCycleEnabled once the database has been opened, No switches it off.
    ''' </summary>
    Friend Enum EAnableGarbageCollection
        Yes
        No
    End Enum

    ''' <summary>
    ''' Set only by the constructor that takes a WMain; the parameterless New leaves it Nothing.
    ''' Handlers that use m_main (record checks, slave setup, type descriptions, data writes)
    ''' therefore need the window built through New(main), while most other code uses the global
    ''' g_wMain instead.
    ''' </summary>
    Private m_main As IXTETO.GenericUI.WMain

    ''' <summary>
    ''' Chains to the parameterless constructor first, so the designer controls, m_sWinName and
    ''' m_idSession exist before main is stored.
    ''' </summary>
    Public Sub New(ByVal main As IXTETO.GenericUI.WMain)
        Me.New()
        m_main = main
    End Sub
    ''' <summary>
    ''' The base OnClosed runs first, then g_Log is stopped, so logging ends whenever this window
    ''' closes.
    ''' </summary>
    Protected Overrides Sub OnClosed(ByVal e As System.EventArgs)
        MyBase.OnClosed(e)
        g_Log.StopLogging()
    End Sub
#Region " Windows Form Designer generated code "

    Public Sub New()
        MyBase.New()
        ' The same name is passed to RegisterWindow in SetWinName and to every AddActorAct call of
        ' this window, so recorded acts and the registered actor share one key.
        m_sWinName = "WTestS2B"
        ' -1 marks that no test session has been started; the session checkbox handlers only end a
        ' session when m_idSession is above zero.
        m_idSession = -1

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
    End Sub

#End Region

#Region "Properties"
#End Region

#Region "General"
    ''' <summary>
    ''' Only the setter has an effect: it writes width and height into c_lblSize, so a size of 800
    ''' by 600 shows as "size = 800 , 600".
    ''' </summary>
    Public Property p_MainSize() As System.Drawing.Size
        Set(ByVal Value As System.Drawing.Size)
            c_lblSize.Text = "size = " & Value.Width.ToString & " , " & Value.Height.ToString
        End Set
        Get
        End Get
    End Property
#End Region 'General

#Region "Test database"
    ''' <summary>
    ''' Creates a new database named "test" at m_GrandPath_Debug and logs in sUser silently. It then
    ''' adds the four test users in one write session, ensures the user enums and builds the schema
    ''' named by sDataDesign. It returns "" on success. Failure to create returns "Unable to create
    ''' database"; an unknown design returns "Data design not found", by which point the database
    ''' and users already exist.
    ''' </summary>
    Private Function Act_CreateDisplayTestDB(ByVal sDataDesign As String, ByVal sUser As String, ByVal UserFeedback As EUserFeedBack, _
        ByVal AnableGarbageCollection As EAnableGarbageCollection) As String
        Dim sError As String = ""
        ' In Recording or Playback mode any open connection is first aborted quietly; with the
        ' mode at None this step is skipped.
        If g_MacroManager.p_mode <> CMacroManager.EMode.None Then
            g_wMain.AbortAnyCurrentConnectionQuietly_val()
        End If
        If g_wMain.g_store.CreateNewDatabase_Att(m_GrandPath_Debug, "test", Nothing, UserFeedback, sUser, IXTETO.Store.EAutoLogonType.Silent) Then
            ' The garbage flag is only changed once creation has succeeded; a failed create leaves
            ' it as it was.
            g_wMain.m_bAutoGargbageCycleEnabled = (AnableGarbageCollection = EAnableGarbageCollection.Yes)
            ' The four AddNewUser_AssWr calls must run inside the write session opened here and
            ' closed by EndWriteSession(-1) below.
            g_wMain.g_store.m_dbs.StartWriteSession(True)
            g_wMain.g_store.AddNewUser_AssWr(k_sTestUser1, "", "")
            g_wMain.g_store.AddNewUser_AssWr(k_sTestUser2, "", "")
            g_wMain.g_store.AddNewUser_AssWr(k_sTestUser3, "", "")
            g_wMain.g_store.AddNewUser_AssWr(k_sTestUser4, "", "")
            g_wMain.g_store.m_dbs.EndWriteSession(-1)
            ' Runs after the write session that added the users has ended, so it sees all four
            ' test users.
            g_wMain.g_store.EnsureUserEnums_val()
            ' The case texts must match the items added to c_cmbTypes in Initialize and the design
            ' text recorded with "CreateDb"; "DataDesing" is spelled the same way in both places
            ' and must stay that way.
            Select Case sDataDesign
                Case "General"
                    CreateTestDb_General(g_wMain.g_store)
                Case "Nodes_One"
                    modNodeTest.MakeTestTypes_1(g_wMain.g_store)
                Case "Page_One"
                    IXTETO.UI_Page.modPage.MakeTestTypes_Page(g_wMain.g_store)
                Case "Table_One"
                    modTableTest.MakeTestTypes_Table_one(g_wMain.g_store)
                Case "Table_Two"
                    modTableTest.MakeTestTypes_Table_two(g_wMain.g_store)
                Case "Table_Three"
                    modTableTest.MakeTestTypes_Table_three(g_wMain.g_store)
                Case "Clause"
                    modClauseTest.MakeTestTypes_Clause(g_wMain.g_store)
                Case "Calc"
                    modUiCalc_test.MakeTestInstnces_Calc_One(g_wMain.g_store)
                Case "DataDesing"
                    IXTETO.UI_DataDesign.mod_DataDesignTest.MakeDataDesignTestTypes(g_wMain.g_store)
                Case "File"
                    IXTETO.UI_File.modFileTest.MakeTestTypes_File(g_wMain.g_store)
                Case "DocText"
                    IXTETO.UI_DocText.modDocText_test.MakeTestTypes_DocText(g_wMain.g_store)
                Case "Syntax"
                    modCalcTest.MakeCalcTestDataBase(g_wMain.g_store)
                ' "Empty" matches with no action, so the database holds only the test users and no
                ' error is returned.
                Case "Empty"
                Case Else
                    sError = "Data design not found"
            End Select
        Else
            sError = "Unable to create database"
        End If
        Return sError
    End Function

    ''' <summary>
    ''' Playback entry point. Each case casts arg to the concrete CActArg type recorded for that act
    ''' id, so an argument of another type throws an InvalidCastException. The returned string is ""
    ''' on success or an error message. bufferAck is filled only by the "CheckState" acts.
    ''' </summary>
    Friend Function DoAct(ByVal idAct As String, ByVal arg As TestScript.CActArg, ByRef bufferAck() As Byte) As String Implements TestScript.IActor.DoAct
        Dim sError As String = ""
        Dim argInt As CActArg_Int
        Dim argKey As TestScript.CActArg_Text
        Dim argId As TestScript.CActArg_Text
        Dim argCreate As TestScript.CActArg_Text
        Dim eCreateGarbage As EAnableGarbageCollection
        Dim argConnect As TestScript.CActArg_Text
        Dim eConnectGarbage As EAnableGarbageCollection
        Dim argSession As TestScript.CActArg_Text
        Dim argNamed As TestScript.CActArg_Text
        Dim argCheck As TestScript.CActArg_Text

        Select Case idAct
            ' The day count recorded by the invalidate buttons (31 or 15) comes back here as
            ' CActArg_Int.m_i.
            Case k_sActId_InvalidateFixedLicence
                argInt = CType(arg, CActArg_Int)
                InvalidateFixedLengthLicence(argInt.m_i)
            Case "ClearRegistry"
                ClearRegistry()
            ' These licence and installation ids are matched here, so playing them back does not
            ' fall into the Else branch with its gStop and "Command not recognized".
            Case k_sActId_ClearLicenceKey
            Case k_sActId_SetLicenceKey
                argKey = CType(arg, TestScript.CActArg_Text)
            Case k_sActId_SetInstalationId
                argId = CType(arg, TestScript.CActArg_Text)
            Case "CloseLatestProccess"
                sError = Act_CloseLatestPorcess()
            Case "CreateDb"
                argCreate = CType(arg, TestScript.CActArg_Text)
                ' The recorder stores c_chbCreateWithGarbageCollect.Checked.ToString as the third
                ' text; only the exact text "False" selects No, and any other text, including an
                ' empty one, keeps Yes.
                eCreateGarbage = EAnableGarbageCollection.Yes
                If argCreate.p_sText2 = False.ToString Then
                    eCreateGarbage = EAnableGarbageCollection.No
                End If
                ' The design name is the first recorded text, but the user is taken from this
                ' process's slave address through GetSlaveUser, not from the user text that was
                ' recorded.
                sError = Act_CreateDisplayTestDB(argCreate.m_asText(0), GetSlaveUser(), EUserFeedBack.Quiet, eCreateGarbage)
            Case "ConnectToDb"
                argConnect = CType(arg, TestScript.CActArg_Text)
                eConnectGarbage = EAnableGarbageCollection.Yes
                ' The connect buttons record the user as the first text and either "" or "NoGb" as
                ' the second; only "NoGb" disables garbage collection.
                If argConnect.p_sText1 = "NoGb" Then
                    eConnectGarbage = EAnableGarbageCollection.No
                End If
                sError = Act_ConnectToDatabse(GetSlaveUser(), eConnectGarbage)
            Case k_sactid_TestSession
                argSession = CType(arg, TestScript.CActArg_Text)
                ' The checkbox is set first so the window mirrors the session state; the Checked
                ' assignment does not raise the Click handlers, so no new act is recorded during
                ' playback.
                Select Case argSession.p_sText0
                    Case k_sTestSession_StartWrite
                        c_chbWriteSession.Checked = True
                        StartTestWriteSession()
                    Case k_sTestSession_EndWrite
                        c_chbWriteSession.Checked = False
                        EndTestWriteSession()
                    Case k_sTestSession_StartRead
                        c_chbReadSession.Checked = True
                        StartTestReadSession()
                    Case k_sTestSession_EndRead
                        c_chbReadSession.Checked = False
                        EndTestReadSession()
                End Select
            Case k_sActid_NamedAction
                argNamed = CType(arg, TestScript.CActArg_Text)
                DoNamedAction(argNamed.p_sText0)
            Case "CheckState"
                argCheck = CType(arg, TestScript.CActArg_Text)
                ' The state names must match those recorded by DoNamedAction, including the
                ' "SyntacCheckState_" spelling; the state is rebuilt here from the current store
                ' and serialized into bufferAck with MakeBuffer.
                Select Case argCheck.p_sText0
                    Case "SyntaxCheckState"
                        bufferAck = modCalcTest.MakeSyntaxCheckState_general(g_wMain.g_store).MakeBuffer()
                    Case "SyntacCheckState_Operators"
                        bufferAck = modCalcTest.MakeSyntaxCheckState_operators(g_wMain.g_store).MakeBuffer()
                    Case "SyntacCheckState_functions"
                        bufferAck = modCalcTest.MakeSyntaxCheckState_functions(g_wMain.g_store).MakeBuffer()
                    Case Else
                        sError = "Check state type not recognized"
                End Select
            Case k_sActId_TestStrCompare
                TestStringCompare()
            Case "SetWaitFail"
                SetWaitFail()
            Case Else
                ' gStop is called before the error text is set, so an unknown act id is reported
                ' both ways.
                gStop()
                sError = "Command not recognized"
        End Select
        Return sError
    End Function

    ''' <summary>
    ''' The button turns red while working and white afterwards. The selected design is saved so
    ''' Initialize can reselect it. The "CreateDb" act is recorded with design, user and garbage
    ''' flag before the database is built locally; the error string returned by
    ''' Act_CreateDisplayTestDB is not shown here.
    ''' </summary>
    Private Sub c_btnCreateDisplayTestDB_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_btnCreateDisplayTestDB.Click
        c_btnCreateDisplayTestDB.BackColor = System.Drawing.Color.Red
        c_btnCreateDisplayTestDB.Refresh()
        Dim eGarbage As EAnableGarbageCollection
        ' Needs an item selected in c_cmbTypes; with no selection SelectedItem is Nothing and
        ' ToString throws.
        Dim sDataDesign As String = c_cmbTypes.SelectedItem.ToString
        SaveSetting(g_sAppName, "Test", "DataDictionary", sDataDesign)
        eGarbage = EAnableGarbageCollection.Yes
        If Not c_chbCreateWithGarbageCollect.Checked Then
            eGarbage = EAnableGarbageCollection.No
        End If
        g_MacroManager.AddActorAct(m_sWinName, "CreateDb", _
            New TestScript.CActArg_Text(sDataDesign, p_sSelectedUser, c_chbCreateWithGarbageCollect.Checked.ToString))
        Act_CreateDisplayTestDB(sDataDesign, p_sSelectedUser, EUserFeedBack.Quiet, eGarbage)
        c_btnCreateDisplayTestDB.BackColor = System.Drawing.Color.White
        c_btnCreateDisplayTestDB.Refresh()
    End Sub

    ''' <summary>
    ''' Builds the "General" design in one write session. It adds enum EDisplayTest with four values
    ''' and types DispA to DispD. DispA holds a collection of DispB; DispB has one field of each
    ''' scalar kind plus collections of DispC and DispD. DispC holds an aggregate reference back to
    ''' DispB and solo references to two existing types looked up by uid, and DispD has a number and
    ''' a group string. It then embeds the types, ends the session, runs garbage collection and
    ''' checks that a read session can still be opened.
    ''' </summary>
    Private Sub CreateTestDb_General(ByVal store As IXTETO.Store.CStore)
        store.m_dbs.StartWriteSession(True)
        Dim enumDisplay As CEnumType
        Dim etDispA, etDispB, etDispC, etDispD As CElementType
        ' These two element types are looked up by fixed uid and must already exist in the data
        ' dictionary before the new types refer to them.
        Dim etDocText As CElementType = store.p_dd.GetElementType(2200438839020)
        Dim etFile As CElementType = store.p_dd.GetElementType(11123563769849)

        enumDisplay = store.m_dbs.m_DataDictionary.AddEnumType("EDisplayTest", 0)
        enumDisplay.AddVal("EDisplayTest_1", "")
        enumDisplay.AddVal("EDisplayTest_2", "")
        enumDisplay.AddVal("EDisplayTest_3", "")
        enumDisplay.AddVal("EDisplayTest_4", "")

        etDispA = store.m_dbs.m_DataDictionary.AddNewElementType("DispA", 201)
        etDispB = store.m_dbs.m_DataDictionary.AddNewElementType("DispB", 202)
        etDispC = store.m_dbs.m_DataDictionary.AddNewElementType("DispC", 203)
        etDispD = store.m_dbs.m_DataDictionary.AddNewElementType("DispD", 204)

        etDispA.AddKeyProperty("")
        ' Field definitions are added only after all four types exist, because collection and
        ' reference fields need the target type's m_uid; DispA can point at DispB only once
        ' etDispB has been created.
        etDispA.AddProperty(New CFieldDesc("DispBList", EDataType.CompRefCol, etDispB.m_uid), 0)

        etDispB.AddKeyProperty("")
        etDispB.AddProperty(New CFieldDesc("STRING50", EDataType.Str, 50), 0)
        etDispB.AddProperty(New CFieldDesc("DATE", EDataType.D8), 0)
        etDispB.AddProperty(New CFieldDesc("ENUM", EDataType.Enumeration, enumDisplay.m_uid), 0)
        etDispB.AddProperty(New CFieldDesc("FLOAT", EDataType.Float), 0)
        etDispB.AddProperty(New CFieldDesc("BOOLEAN", EDataType.Bool), 0)
        etDispB.AddProperty(New CFieldDesc("DURATION", EDataType.Duration), 0)
        etDispB.AddProperty(New CFieldDesc("DispCList", EDataType.CompRefCol, etDispC.m_uid), 0)
        etDispB.AddProperty(New CFieldDesc("DispDList", EDataType.CompRefCol, etDispD.m_uid), 0)
        ' The tag is attached by looking the field up by name, so the name must match the
        ' "STRING50" field added above.
        etDispB.p_FieldDef("STRING50").AddTag(New IXTETO.tags.CTagString("Prop_Hint", "This is the hint for field data."))

        etDispC.AddKeyProperty("")
        etDispC.AddProperty(New CFieldDesc("AgRef", EDataType.AggReference, etDispB.m_uid), 0)
        Dim fdGroup As CFieldDef
        Dim fdDocText As CFieldDef = etDispC.AddProperty(New CFieldDesc("SoloRefDocText", EDataType.CompRefSolo, etDocText.m_uid), 0)
        Dim fdFile As CFieldDef = etDispC.AddProperty(New CFieldDesc("File_SoloRef", EDataType.CompRefSolo, etFile.m_uid), 0)

        etDispD.AddKeyProperty("")
        etDispD.AddProperty(New CFieldDesc("Number", EDataType.Float), 0)
        fdGroup = etDispD.AddProperty(New CFieldDesc("group", EDataType.Str, 32), 0)

        ' Called while the write session is still open, before EndWriteSession commits it.
        store.EnsureTypesAreBededIn_AW()
        store.m_dbs.EndWriteSession(-1)
        store.GarbageCollect()

        ' After garbage collection a read session must still be obtainable; gAssert requires a
        ' positive session id.
        Dim iSession As Integer = store.m_dbs.StartReadSession_att()
        gAssert(iSession > 0, "")
        store.m_dbs.EndReadSession_att(iSession)
    End Sub

    ''' <summary>
    ''' Looks up eight named elements under p_eSystem in one read session and asserts each was
    ''' found. In one write session it then changes D_2's scalar fields, deletes D_2_1, D_1, D_2_1d
    ''' and D_3, and moves D_2_9d and D_2_5d into groups "C" and "D". The field names match the
    ''' DispB and DispD fields defined by CreateTestDb_General.
    ''' </summary>
    Private Sub Changes_1()
        Dim eD, eD_1, eD_2, eD_2_1, eD_2_1d, eD_2_5d, eD_2_9d, eD_3 As CElement
        Dim iSession As Integer = g_wMain.g_store.m_dbs.StartReadSessionNow()
        eD = g_wMain.g_store.p_eSystem.TestOnly_FindElementInTree("D")
        gAssert(Not (eD Is Nothing), "")
        eD_1 = g_wMain.g_store.p_eSystem.TestOnly_FindElementInTree("D_1")
        gAssert(Not (eD_1 Is Nothing), "")
        eD_2 = g_wMain.g_store.p_eSystem.TestOnly_FindElementInTree("D_2")
        gAssert(Not (eD_2 Is Nothing), "")
        eD_2_1 = g_wMain.g_store.p_eSystem.TestOnly_FindElementInTree("D_2_1")
        gAssert(Not (eD_2_1 Is Nothing), "")
        eD_2_9d = g_wMain.g_store.p_eSystem.TestOnly_FindElementInTree("D_2_9d")
        gAssert(Not (eD_2_9d Is Nothing), "")
        eD_2_5d = g_wMain.g_store.p_eSystem.TestOnly_FindElementInTree("D_2_5d")
        gAssert(Not (eD_2_5d Is Nothing), "")
        eD_2_1d = g_wMain.g_store.p_eSystem.TestOnly_FindElementInTree("D_2_1d")
        gAssert(Not (eD_2_1d Is Nothing), "")
        eD_3 = g_wMain.g_store.p_eSystem.TestOnly_FindElementInTree("D_3")
        gAssert(Not (eD_3 Is Nothing), "")
        ' The element references found inside the read session are used after it ends, in the
        ' write session opened next.
        g_wMain.g_store.m_dbs.EndReadSession_att(iSession)

        ' All edits and deletions below happen in this single write session and are closed
        ' together by EndWriteSession(-1).
        g_wMain.g_store.m_dbs.StartWriteSession(True)
        eD_2.p_fval_str("STRING50") = "changed"
        eD_2.p_fval_date("DATE") = CDate("#19-June-69#")
        eD_2.p_fval_enum("ENUM") = "EDisplayTest_3"
        eD_2.p_fval_float("FLOAT") = 543.21
        eD_2.p_fval_bool("BOOLEAN") = True
        eD_2_1.Delete_AW()
        eD_1.Delete_AW()
        eD_2_1d.Delete_AW()
        eD_2_9d.p_fval_str("group") = "C"
        eD_2_5d.p_fval_str("group") = "D"
        eD_3.Delete_AW()
        g_wMain.g_store.m_dbs.EndWriteSession(-1)
    End Sub

    ''' <summary>
    ''' Only CheckState.Checked enables validation; an Indeterminate state counts as off.
    ''' </summary>
    Private Sub c_cbEnableTestVallidation_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_cbEnableTestVallidation.CheckedChanged
        g_wMain.m_bTestVallidationEnabled = (c_cbEnableTestVallidation.CheckState = System.Windows.Forms.CheckState.Checked)
    End Sub

    ''' <summary>
    ''' Maps this process's local address to a test user: SlaveOne to k_sTestUser1, SlaveTwo to
    ''' k_sTestUser2, and so on. Any other address calls gStop and returns "".
    ''' </summary>
    Private Function GetSlaveUser() As String
        Dim sUser As String = ""
        Select Case CmdMessaging.modReceiver.GetLocalAddress()
            Case "SlaveOne"
                sUser = k_sTestUser1
            Case "SlaveTwo"
                sUser = k_sTestUser2
            Case "SlaveThree"
                sUser = k_sTestUser3
            Case "SlaveFour"
                sUser = k_sTestUser4
            Case Else
                gStop()
        End Select
        Return sUser
    End Function

    ''' <summary>
    ''' While recording, the user comes from the slave address, so the recorded act and each slave's
    ''' playback resolve the same way. Otherwise it follows the radio buttons, with the first test
    ''' user as the default when none of the second to fourth is checked.
    ''' </summary>
    Private ReadOnly Property p_sSelectedUser() As String
        Get
            Dim sUser As String = ""
            If g_MacroManager.p_mode = CMacroManager.EMode.Recording Then
                sUser = GetSlaveUser()
            Else
                sUser = k_sTestUser1
                If c_rb2ndUser.Checked Then
                    sUser = k_sTestUser2
                ElseIf c_rb3rdUser.Checked Then
                    sUser = k_sTestUser3
                ElseIf c_rb4thUser.Checked Then
                    sUser = k_sTestUser4
                End If
            End If
            Return sUser
        End Get
    End Property

    ''' <summary>
    ''' When the "Intel_686" / "Debug" / "Server" setting is non-empty it returns server storage
    ''' with an empty path, otherwise the disk folder shown; a new CGrandPath is built on every
    ''' read.
    ''' </summary>
    Public ReadOnly Property m_GrandPath_Debug() As IXTETO.Storage.CGrandPath
        Get
            If GetSetting("Intel_686", "Debug", "Server", "") <> "" Then
                Return New IXTETO.Storage.CGrandPath("", IXTETO.Storage.EStorage.Server)
            End If
            Return New IXTETO.Storage.CGrandPath("c:\databasetest\", IXTETO.Storage.EStorage.Disk)
        End Get
    End Property

    ''' <summary>
    ''' Connects to database "test" at m_GrandPath_Debug as sUser with a silent logon, after quietly
    ''' aborting any current connection when a macro mode is active. On success it sets the garbage
    ''' flag and runs one read session; it returns "" or "Unable to connect to database".
    ''' </summary>
    Private Function Act_ConnectToDatabse(ByVal sUser As String, ByVal AnableGarbageCollection As EAnableGarbageCollection) As String
        Dim sError As String = ""
        If g_MacroManager.p_mode <> CMacroManager.EMode.None Then
            g_wMain.AbortAnyCurrentConnectionQuietly_val()
        End If
        If g_wMain.Att_ConnectToDataBase(m_GrandPath_Debug, "test", sUser, IXTETO.Store.EAutoLogonType.Silent) Then
            g_wMain.m_bAutoGargbageCycleEnabled = (AnableGarbageCollection = EAnableGarbageCollection.Yes)
            ' A read session is started at once and ended straight away, so every successful
            ' connect is followed by one complete read session.
            Dim iSession As Integer = g_wMain.g_store.m_dbs.StartReadSessionNow()
            g_wMain.g_store.EndReadSession_att(iSession)
        Else
            sError = "Unable to connect to database"
        End If
        Return sError
    End Function

    Private Sub c_btnAdHoDebug_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
    End Sub

    ''' <summary>
    ''' Edits an image of the current data dictionary and then applies it in one call. It adds
    ''' "NewType" with a key and a group field and gives DispC a collection of it. It drops DispD's
    ''' group field and renames the type, renames the marker of DispB's date field, removes three
    ''' DispB fields and adds New_Str. Nothing reaches the store until ApplyChanges_Att_Vali runs,
    ''' quietly and with no error shown to the user.
    ''' </summary>
    Private Sub Changes_2()
        Dim dd As CDataDictionary = g_wMain.g_store.m_dbs.m_DataDictionary
        Dim ddi As New UI_DataDesign.CDataDictionaryImg(dd, Nothing)
        Dim etiDispB, etiDispC, etiDispD As UI_DataDesign.CElementTypeImg
        Dim etiNew As New UI_DataDesign.CElementTypeImg("NewType", 0)

        etiNew.AddKeyFieldDefImg("")
        etiNew.AddFieldDefImg(New UI_DataDesign.CFieldDefImg(New CFieldDesc("group", EDataType.Str, 32), ddi, 0))
        ' NewType is added to the image before DispC's new collection field refers to etiNew.
        ddi.AddElementTypeDefImg(etiNew)

        etiDispC = ddi.p_ElementTypeDefImg("dispc")
        etiDispC.AddFieldDefImg(New UI_DataDesign.CFieldDefImg(New UI_DataDesign.CFieldDescImg("NewCompRef", EDataType.CompRefCol, etiNew), 0))

        etiDispD = ddi.p_ElementTypeDefImg("dispd")
        ' DispD must exist in the image, as created by CreateTestDb_General, before its field is
        ' removed and it is renamed.
        gAssert(Not (etiDispD Is Nothing), "")
        etiDispD.RemoveFieldDefImg("group")
        etiDispD.m_sName = "Disp_dee"

        etiDispB = ddi.p_ElementTypeDefImg("dispb")
        Dim fdiDate As UI_DataDesign.CFieldDefImg = CType(etiDispB.m_zFieldDefImgs("date"), UI_DataDesign.CFieldDefImg)
        fdiDate.m_FieldDesc.m_sMarker = "DATE_new"
        etiDispB.RemoveFieldDefImg("BOOLEAN")
        etiDispB.RemoveFieldDefImg("STRING50")
        etiDispB.RemoveFieldDefImg("PERCENT")
        etiDispB.AddFieldDefImg(New UI_DataDesign.CFieldDefImg(New CFieldDesc("New_Str", EDataType.Str, 48), ddi, 0))

        ' All the image edits above are validated and applied to g_wMain.g_store in this one call.
        ddi.ApplyChanges_Att_Vali(g_wMain.g_store, g_wMain.g_store.m_dbs.m_DataDictionary, Element.EVolume.Quiet, EErrorDisplayedToUser.No)
    End Sub

    ''' <summary>
    ''' Edits enums and DispB through a new data dictionary image. It renames EDisplayTest and adds
    ''' a value, then adds a new enum with three values and a DispB field of that enum type. It also
    ''' changes the marker of DispCList and removes DispDList and Title, applying everything at the
    ''' end in one call.
    ''' </summary>
    Private Sub Changes_3()
        Dim dd As CDataDictionary = g_wMain.g_store.m_dbs.m_DataDictionary
        Dim ddi As New UI_DataDesign.CDataDictionaryImg(dd, Nothing)
        ' The image's default indexer returns the enum image by name; the new value is added to
        ' that image, not to the live enum.
        Dim enumDisplay As UI_DataDesign.CEnumTypeId_Img = ddi("EDisplayTest")
        enumDisplay.m_sName = "EDisplayTest_Changed"
        enumDisplay.AddVal("new value", "")

        Dim enumNew As New UI_DataDesign.CEnumTypeId_Img("New Enumeration Type", 0)
        enumNew.AddVal("Val1", "")
        enumNew.AddVal("Val2", "")
        enumNew.AddVal("Val3", "")
        ' The new enum is added to the image before fdiEnum below refers to it.
        ddi.AddEnumTypeImg(enumNew)

        Dim etiDispB As UI_DataDesign.CElementTypeImg = ddi.p_ElementTypeDefImg("dispb")
        Dim etiDispB2 As UI_DataDesign.CElementTypeImg
        Dim fdiList As UI_DataDesign.CFieldDefImg
        Dim fdiEnum As New UI_DataDesign.CFieldDefImg(New UI_DataDesign.CFieldDescImg("EnumAdded", EDataType.Enumeration, enumNew), 0)
        etiDispB.AddFieldDefImg(fdiEnum)

        ' This second lookup uses "DispB" while the first used "dispb"; changes go to whichever
        ' image each lookup returns.
        etiDispB2 = ddi.p_ElementTypeDefImg("DispB")
        fdiList = etiDispB2("DispCList")
        fdiList.m_FieldDesc.m_sMarker = "DispCList_changed"
        etiDispB2.RemoveFieldDefImg("DispDList")
        etiDispB2.RemoveFieldDefImg("Title")

        ddi.ApplyChanges_Att_Vali(g_wMain.g_store, g_wMain.g_store.m_dbs.m_DataDictionary, Element.EVolume.Quiet, EErrorDisplayedToUser.No)
    End Sub
#End Region 'Test database

#Region "Logs"
    ''' <summary>
    ''' The combo's Tag text is the setting name; when nothing is stored "None" is selected.
    ''' </summary>
    Private Sub LoadLogCombo(ByVal cmbLog As System.Windows.Forms.ComboBox)
        cmbLog.SelectedItem = GetSetting(g_sAppName, "Test", CStr(cmbLog.Tag), "None")
    End Sub

    ''' <summary>
    ''' Turns combo text into a log level: "None" becomes ell.Crit and "Warn", "Info", "More" and
    ''' "Verb" become their named levels. Any other text calls gStop.
    ''' </summary>
    Private Function TextToLogLevel(ByVal sLogLevel As String) As ell
        Select Case sLogLevel
            Case "None"
                Return ell.Crit
            Case "Warn"
                Return ell.Warn
            Case "Info"
                Return ell.Info
            Case "More"
                Return ell.MoreInfo
            Case "Verb"
                Return ell.Verbose
            Case Else
                gStop()
        End Select
    End Function

    ''' <summary>
    ''' Saves the selection under the combo's Tag, then sets the level of the g_Log channel for that
    ''' Tag, e.g. Tag "LogLifeCycle" with "Verb" pushes ell.Verbose onto "ElLife". A Tag outside the
    ''' five handled calls gStop. SelectedItem must not be Nothing, and LoadLogCombo only selects an
    ''' item when the saved text is one of the combo's items.
    ''' </summary>
    Private Sub DoLogCombo(ByVal cmbLog As System.Windows.Forms.ComboBox)
        SaveSetting(g_sAppName, "Test", CStr(cmbLog.Tag), cmbLog.SelectedItem.ToString)
        Select Case CStr(cmbLog.Tag)
            Case "LogRead"
                g_Log.PushLevel("Read", TextToLogLevel(cmbLog.SelectedItem.ToString))
            Case "LogWrite"
                g_Log.PushLevel("Write", TextToLogLevel(cmbLog.SelectedItem.ToString))
            Case "LogGeneral"
                g_Log.PushLevel("General", TextToLogLevel(cmbLog.SelectedItem.ToString))
            Case "LogLifeCycle"
                g_Log.PushLevel("ElLife", TextToLogLevel(cmbLog.SelectedItem.ToString))
            Case "LogCreate"
                g_Log.PushLevel("Create", TextToLogLevel(cmbLog.SelectedItem.ToString))
            Case Else
                gStop()
        End Select
    End Sub

    ''' <summary>
    ''' Each log combo applies its level as soon as its drop-down closes.
    ''' </summary>
    Private Sub c_cmbLogRead_DropDownClosed(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_cmbLogRead.DropDownClosed
        DoLogCombo(c_cmbLogRead)
    End Sub
    Private Sub c_cmbLogCreate_DropDownClosed(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_cmbLogCreate.DropDownClosed
        DoLogCombo(c_cmbLogCreate)
    End Sub
    Private Sub c_cmbLogGeneral_DropDownClosed(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_cmbLogGeneral.DropDownClosed
        DoLogCombo(c_cmbLogGeneral)
    End Sub
    Private Sub c_cmbLogLifeCycle_DropDownClosed(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_cmbLogLifeCycle.DropDownClosed
        DoLogCombo(c_cmbLogLifeCycle)
    End Sub
    Private Sub c_cmbLogWrite_DropDownClosed(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_cmbLogWrite.DropDownClosed
        DoLogCombo(c_cmbLogWrite)
    End Sub
#End Region 'Logs

    ''' <summary>
    ''' Registers this form, which implements TestScript.IActor, with g_MacroManager under
    ''' m_sWinName.
    ''' </summary>
    Public Sub SetWinName()
        g_MacroManager.RegisterWindow(Me, m_sWinName)
    End Sub
    Private m_sWinName As String

    ''' <summary>
    ''' Order matters here. The window is registered, then the action and design combos are filled
    ''' and restored from settings, then the throw counts and garbage flag are restored. The log
    ''' combos are loaded last, and only then applied, because ApplyLogStates reads their
    ''' selections.
    ''' </summary>
    Public Sub Initialize()
        SetWinName()
        LoadTestCombo(c_cmbDo_1, 1)
        LoadTestCombo(c_cmbDo_2, 2)
        LoadTestCombo(c_cmbDo_3, 3)

        c_cmbTypes.Items.Add("General")
        c_cmbTypes.Items.Add("Nodes_One")
        c_cmbTypes.Items.Add("Page_One")
        c_cmbTypes.Items.Add("Table_One")
        c_cmbTypes.Items.Add("Table_Two")
        c_cmbTypes.Items.Add("Table_Three")
        c_cmbTypes.Items.Add("Clause")
        c_cmbTypes.Items.Add("Calc")
        c_cmbTypes.Items.Add("Empty")
        c_cmbTypes.Items.Add("DataDesing")
        c_cmbTypes.Items.Add("File")
        c_cmbTypes.Items.Add("DocText")
        c_cmbTypes.Items.Add("Syntax")

        ' Reselects the design last saved by the create button, defaulting to "General"; a saved
        ' text not among the items leaves no selection.
        c_cmbTypes.SelectedItem = GetSetting(g_sAppName, "Test", "DataDictionary", "General")

        c_txtThrowRead.Text = GetSetting(g_sAppName, "Test", "ThrowReadCount", "1")
        c_txtThrowWrite.Text = GetSetting(g_sAppName, "Test", "ThrowWriteCount", "1")
        c_txtThrowCreate.Text = GetSetting(g_sAppName, "Test", "ThrowCreateCount", "1")

        ' Stored as "T" or "F", with "T" when absent. The line after sets g_wMain's flag directly,
        ' so it is set even when Checked did not change and no CheckedChanged event ran.
        c_chbGarbageEnable.Checked = (GetSetting(g_sAppName, "Test", "GarbageEnable", "T") = "T")
        g_wMain.m_bAutoGargbageCycleEnabled = c_chbGarbageEnable.Checked

        LoadLogCombo(c_cmbLogRead)
        LoadLogCombo(c_cmbLogWrite)
        LoadLogCombo(c_cmbLogCreate)
        LoadLogCombo(c_cmbLogGeneral)
        LoadLogCombo(c_cmbLogLifeCycle)
        ApplyLogStates()

    End Sub
    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
    End Sub

    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
    End Sub

#Region "Test"
#Region "general"
    ''' <summary>
    ''' Every action combo gets the same list, and its text is restored from the setting "Action"
    ''' plus n, e.g. "Action2" for n = 2. The items must match the names handled in DoNamedAction.
    ''' </summary>
    Private Sub LoadTestCombo(ByVal cmb As System.Windows.Forms.ComboBox, ByVal n As Integer)
        cmb.Items.Add("NodeTest_DataDesign1")
        cmb.Items.Add("TableTest_Change_1")
        cmb.Items.Add("TableTest_Change_2")
        cmb.Items.Add("Change_Clause_DataDesign_one")
        cmb.Items.Add("Change_Calc_DataDesign_one")
        cmb.Items.Add("Syntax general")
        cmb.Items.Add("Syntax operators")
        cmb.Items.Add("Syntax functions")
        cmb.Items.Add("CheckStrCompare")
        cmb.Items.Add("SetRecReuseThresholdTo4")
        cmb.Text = GetSetting(g_sAppName, "Test", "Action" & n.ToString, "")
    End Sub

    ''' <summary>
    ''' Runs one named action; the names match the LoadTestCombo items and the text DoTest records.
    ''' The three syntax cases run no check locally; they record a CheckState act carrying the state
    ''' built now, and on playback DoAct rebuilds that kind of state and returns it in bufferAck. An
    ''' unknown name does nothing.
    ''' </summary>
    Private Sub DoNamedAction(ByVal sNamedAction As String)
        Select Case sNamedAction
            Case "NodeTest_DataDesign1"
                modNodeTest.Change_DataDesign1(g_wMain.g_store)

            Case "TableTest_Change_1"
                modTableTest.Change_Table_DataDesign_one(g_wMain.g_store)

            Case "TableTest_Change_2"
                modTableTest.Change_Table_DataDesign_two(g_wMain.g_store)

            Case "Change_Clause_DataDesign_one"
                modClauseTest.Change_Clause_DataDesign_one(g_wMain.g_store)

            Case "Change_Calc_DataDesign_one"
                modUiCalc_test.Change_Calc_DataDesign_one(g_wMain.g_store)

            Case "Syntax general"
                g_MacroManager.AddActorAct(m_sWinName, "CheckState", False, _
                    New TestScript.CActArg_CheckState("SyntaxCheckState", MakeSyntaxCheckState_general(g_wMain.g_store)))

            Case "Syntax operators"
                g_MacroManager.AddActorAct(m_sWinName, "CheckState", False, _
                    New TestScript.CActArg_CheckState("SyntacCheckState_Operators", MakeSyntaxCheckState_operators(g_wMain.g_store)))

            Case "Syntax functions"
                g_MacroManager.AddActorAct(m_sWinName, "CheckState", False, _
                    New TestScript.CActArg_CheckState("SyntacCheckState_functions", MakeSyntaxCheckState_functions(g_wMain.g_store)))

            ' The act is recorded with no argument and the comparison table then runs locally;
            ' DoAct runs the same table for k_sActId_TestStrCompare.
            Case "CheckStrCompare"
                g_MacroManager.AddActorAct(m_sWinName, k_sActId_TestStrCompare, Nothing)
                TestStringCompare()

            Case "SetRecReuseThresholdTo4"
                ' Changes a module-wide value in modElement that is not recorded as an act, and
                ' SlaveInit does not restore it.
                modElement.k_iMaxNumUnusedDeletedRecords = 4

        End Select
    End Sub

    ''' <summary>
    ''' Asserts that CompareText(sTarget, sText, rules) equals the expected result; a mismatch goes
    ''' through gAssert with an empty message.
    ''' </summary>
    Private Sub TestOneStrCompare(ByVal sTarget As String, ByVal sText As String, ByVal ComparisonRules As EComparisonRules, _
        ByVal bExpectedResult As Boolean)
        gAssert(bExpectedResult = CompareText(sTarget, sText, ComparisonRules), "")
    End Sub
    ''' <summary>
    ''' Table of expected CompareText results for each EComparisonRules setting; each line passes or
    ''' fails one gAssert.
    ''' </summary>
    Private Sub TestStringCompare()
        '   Default(none) compare
        TestOneStrCompare("ABC", "ABC", EComparisonRules.None, True)
        ' With no rules the target may be a prefix of the text: "AB" matches "ABC", but "ABC" does
        ' not match the shorter "AB".
        TestOneStrCompare("ABC", "AB", EComparisonRules.None, False)
        TestOneStrCompare("AB", "ABC", EComparisonRules.None, True)
        TestOneStrCompare("abc", "ABC", EComparisonRules.None, True)
        TestOneStrCompare(" ABC", " ABC", EComparisonRules.None, True)
        ' A leading space in the target is significant, while a trailing space in the text is not
        ' ("ABC" matches "ABC ").
        TestOneStrCompare(" ABC", "ABC", EComparisonRules.None, False)
        TestOneStrCompare("ABC", "ABC ", EComparisonRules.None, True)
        TestOneStrCompare("A BC", "ABC", EComparisonRules.None, False)

        '   Trim compare
        TestOneStrCompare("ABC", "ABC", EComparisonRules.Trim, True)
        ' Trim drops surrounding spaces on both sides, so " ABC" and "ABC " compare equal.
        TestOneStrCompare(" ABC", "ABC ", EComparisonRules.Trim, True)
        TestOneStrCompare("ABC ", " ABC ", EComparisonRules.Trim, True)

        '   WholeCell compare
        TestOneStrCompare("ABC", "ABC", EComparisonRules.WholeCell, True)
        ' WholeCell needs the whole text to match, so an extra "D" or a trailing space fails.
        TestOneStrCompare("ABC", "ABCD", EComparisonRules.WholeCell, False)
        TestOneStrCompare("ABC", "ABC ", EComparisonRules.WholeCell, False)
        TestOneStrCompare(" ABC", "ABC ", EComparisonRules.WholeCell, False)

        '   trim and wholeCell
        TestOneStrCompare(" ABC", "ABC ", EComparisonRules.Trim Or EComparisonRules.WholeCell, True)
        ' Adding Trim to WholeCell removes the spaces first, so space-padded values match as whole
        ' cells.
        TestOneStrCompare(" ABC ", " ABC ", EComparisonRules.Trim Or EComparisonRules.WholeCell, True)

        '   CaseSensitive
        TestOneStrCompare("aBC", "ABC", EComparisonRules.CaseSensitive, False)

        '   wild card
        TestOneStrCompare("ABC", "ABC", EComparisonRules.WildCard, True)
        ' Under WildCard, "*" matches any run of characters including none, so "*ABC*" still
        ' matches plain "ABC".
        TestOneStrCompare("*ABC", "ABC", EComparisonRules.WildCard, True)
        TestOneStrCompare("*ABC*", "ABC", EComparisonRules.WildCard, True)
        TestOneStrCompare("ABC", "ABC", EComparisonRules.WildCard, True)
        TestOneStrCompare("**ABC**", "ABC", EComparisonRules.WildCard, True)
        TestOneStrCompare("?BC", "ABC", EComparisonRules.WildCard, True)
        TestOneStrCompare("A?C", "ABC", EComparisonRules.WildCard, True)
        ' "?" needs exactly one character, so "ABC?" and "?ABC" fail against the three-letter
        ' "ABC".
        TestOneStrCompare("ABC?", "ABC", EComparisonRules.WildCard, False)
        TestOneStrCompare("?ABC", "ABC", EComparisonRules.WildCard, False)
        TestOneStrCompare("*ABC", "QQABC", EComparisonRules.WildCard, True)
        TestOneStrCompare("*ABC*", "QQABCQQ", EComparisonRules.WildCard, True)
        TestOneStrCompare("*ABC*A", "QQABCQQ", EComparisonRules.WildCard, False)
        TestOneStrCompare("*ABC*A", "QQABCQQA", EComparisonRules.WildCard, True)
        ' "*ABC*A?" needs one character after the last "A": "QQABCQQA" fails, but "QQABCQQAZ"
        ' passes with "?" taking "Z".
        TestOneStrCompare("*ABC*A?", "QQABCQQA", EComparisonRules.WildCard, False)
        TestOneStrCompare("*ABC*A?", "QQABCQQAZ", EComparisonRules.WildCard, True)

        '   regular expression
        TestOneStrCompare("ABC", "ABC", EComparisonRules.RegularExp, True)


    End Sub
    ''' <summary>
    ''' The button is red while the action runs and Wheat afterwards. It saves the chosen action
    ''' under "Action" plus n, records a NamedAction act with the action name, then runs it. Needs
    ''' an item selected in the combo.
    ''' </summary>
    Private Sub DoTest(ByVal btn As System.Windows.Forms.Button, ByVal cmb As System.Windows.Forms.ComboBox, ByVal n As Integer)
        btn.BackColor = System.Drawing.Color.Red
        btn.Refresh()
        SaveSetting(g_sAppName, "Test", "Action" & n.ToString, cmb.SelectedItem.ToString)
        g_MacroManager.AddActorAct(m_sWinName, _
            k_sActid_NamedAction, True, _
            New TestScript.CActArg_Text(cmb.SelectedItem.ToString))
        DoNamedAction(cmb.SelectedItem.ToString)
        btn.BackColor = System.Drawing.Color.Wheat
        btn.Refresh()
    End Sub
    Private Sub c_btnDo_1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_btnDo_1.Click
        DoTest(c_btnDo_1, c_cmbDo_1, 1)
    End Sub
    Private Sub c_btnDo_2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_btnDo_2.Click
        DoTest(c_btnDo_2, c_cmbDo_2, 2)
    End Sub
    Private Sub c_btnDo_3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_btnDo_3.Click
        DoTest(c_btnDo_3, c_cmbDo_3, 3)
    End Sub

#End Region 'general
#Region "Throw disk error"
    ''' <summary>
    ''' CInt on the text box throws for non-numeric text before the count is saved; the saved count
    ''' is restored by Initialize.
    ''' </summary>
    Private Sub c_btn_ThrowRead_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_btn_ThrowRead.Click
        PrimeReadIoThrow(CInt(c_txtThrowRead.Text))
        SaveSetting(g_sAppName, "Test", "ThrowReadCount", c_txtThrowRead.Text)
    End Sub
    Private Sub c_btn_ThrowWrite_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_btn_ThrowWrite.Click
        PrimeWriteIoThrow(CInt(c_txtThrowWrite.Text))
        SaveSetting(g_sAppName, "Test", "ThrowWriteCount", c_txtThrowWrite.Text)
    End Sub
    Private Sub c_btn_ThrowCreate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_btn_ThrowCreate.Click
        PrimeCreationIoThrow(CInt(c_txtThrowCreate.Text))
        SaveSetting(g_sAppName, "Test", "ThrowCreateCount", c_txtThrowCreate.Text)
    End Sub
#End Region '  Throw disk error
#Region "session"
    ''' <summary>
    ''' One slot shared by write and read sessions: starting either one overwrites the id kept for
    ''' the other.
    ''' </summary>
    Private m_idSession As Long
    ''' <summary>
    ''' Does nothing when the store has no m_dbs; g_wMain and g_store themselves must exist.
    ''' </summary>
    Private Sub StartTestWriteSession()
        If Not (g_wMain.g_store.m_dbs Is Nothing) Then
            m_idSession = g_wMain.g_store.m_dbs.StartWriteSession(True)
        End If
    End Sub
    ''' <summary>
    ''' Ends the session stored in m_idSession only when the whole chain down to a writeable session
    ''' exists, so it can be called with nothing open, as SlaveInit does. The checkbox is unticked
    ''' in every case.
    ''' </summary>
    Private Sub EndTestWriteSession()

        If (Not (g_wMain Is Nothing)) AndAlso _
            (Not (g_wMain.g_store Is Nothing)) AndAlso _
            (Not (g_wMain.g_store.m_dbs Is Nothing)) AndAlso _
            (Not (g_wMain.g_store.m_dbs.p_WriteableSession Is Nothing)) Then
            g_wMain.g_store.m_dbs.EndWriteSession(m_idSession)
        End If
        c_chbWriteSession.Checked = False
    End Sub

    Private Sub StartTestReadSession()
        If Not (g_wMain.g_store.m_dbs Is Nothing) Then
            m_idSession = g_wMain.g_store.m_dbs.StartReadSession_att()
        End If
    End Sub
    ''' <summary>
    ''' Ends the read session only when one exists and no writeable session is open; with a write
    ''' session still open the read session stays open although the checkbox is unticked.
    ''' </summary>
    Private Sub EndTestReadSession()
        If (Not (g_wMain.g_store.m_dbs Is Nothing)) AndAlso _
           ((Not (g_wMain.g_store.m_dbs.p_ReadbleSession Is Nothing)) And _
           (g_wMain.g_store.m_dbs.p_WriteableSession Is Nothing)) Then
            g_wMain.g_store.m_dbs.EndReadSession_att(m_idSession)
        End If
        c_chbReadSession.Checked = False
    End Sub
#End Region 'session
    ''' <summary>
    ''' Only g_wMain is tested for Nothing; g_store must exist when the box is toggled.
    ''' </summary>
    Private Sub c_chbGarbagePrint_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_chbGarbagePrint.CheckedChanged
        If Not (g_wMain Is Nothing) Then
            g_wMain.g_store.m_bPrintGarbageCycle = c_chbGarbagePrint.Checked
        End If
    End Sub

    ''' <summary>
    ''' Re-applies and re-saves all five log combos through DoLogCombo.
    ''' </summary>
    Private Sub ApplyLogStates()
        DoLogCombo(c_cmbLogCreate)
        DoLogCombo(c_cmbLogGeneral)
        DoLogCombo(c_cmbLogLifeCycle)
        DoLogCombo(c_cmbLogRead)
        DoLogCombo(c_cmbLogWrite)
    End Sub
    Private Sub c_btnAppllyLogs_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_btnAppllyLogs.Click
        ApplyLogStates()
    End Sub
    ''' <summary>
    ''' Logs each clipboard format name on its own indented line to the "General" channel at Verbose
    ''' level, followed by a blank line.
    ''' </summary>
    Private Sub c_btnClipBoardFormats_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_btnClipBoardFormats.Click
        Dim dataObj As System.Windows.Forms.DataObject = CType(System.Windows.Forms.Clipboard.GetDataObject, System.Windows.Forms.DataObject)
        Dim formats As String() = dataObj.GetFormats
        g_Log.Log("General", ell.Verbose, "Formats on the clipboard")
        For Each sFormat As String In formats
            g_Log.Log("General", ell.Verbose, "   - " & sFormat)
        Next
        g_Log.Log("General", ell.Verbose, " ")
    End Sub
#End Region 'Test
    Private Sub c_btnShowEiids_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_btnShowEiids.Click
        m_main.g_store.m_dbs.m_DataDictionary.AssertEachElementIsReferedToByOnlyOneEiid()
    End Sub
    ''' <summary>
    ''' Runs DebugCheckFreeRecordLinking on every element type of the data dictionary inside one
    ''' read session, which is ended afterwards.
    ''' </summary>
    Private Sub c_btnShowRecs_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_btnShowRecs.Click
        Dim et As CElementType
        Dim iSession As Integer

        iSession = m_main.g_store.m_dbs.StartReadSession_att
        For Each et In m_main.g_store.m_dbs.m_DataDictionary.m_zTypes
            m_main.g_store.m_dbs.p_ReadbleSession.DebugCheckFreeRecordLinking(et, True, Nothing)
        Next
        m_main.g_store.m_dbs.EndReadSession_att(iSession)

    End Sub
    ''' <summary>
    ''' Sets the local address and starts receiving with the given arrangement. It then switches to
    ''' Playback when c_rbPlaySlave is checked. Otherwise it installs a CRemoteRecorder before
    ''' switching to Recording, so the recorder is in place when recording begins.
    ''' </summary>
    Private Sub SetSlaveAsPerRadioButtons(ByVal sSlave As String, ByVal Arrangement As TestScript.EArrangement)
        m_main.SetLocalAddressAndStartReceving(sSlave, Arrangement)
        If c_rbPlaySlave.Checked Then
            m_main.SetMacroMode(CMacroManager.EMode.Playback)
        Else
            g_MacroManager.SetActRecorder(New CRemoteRecorder)
            m_main.SetMacroMode(CMacroManager.EMode.Recording)
        End If
    End Sub
    ''' <summary>
    ''' For slave one Wide wins over Tall; slave two honours only Tall, slave three only Wide, and
    ''' slave four is always TopLeft.
    ''' </summary>
    Private Sub c_btnAsSlave_One_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_btnAsSlave_One.Click
        If c_cbWide.Checked Then
            SetSlaveAsPerRadioButtons("SlaveOne", TestScript.EArrangement.Wide)
        ElseIf c_cbTall.Checked Then
            SetSlaveAsPerRadioButtons("SlaveOne", TestScript.EArrangement.Narrow)
        Else
            SetSlaveAsPerRadioButtons("SlaveOne", TestScript.EArrangement.TopLeft)
        End If
    End Sub
    Private Sub c_btnAsSlave_Two_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_btnAsSlave_Two.Click
        If c_cbTall.Checked Then
            SetSlaveAsPerRadioButtons("SlaveTwo", TestScript.EArrangement.Narrow)
        Else
            SetSlaveAsPerRadioButtons("SlaveTwo", TestScript.EArrangement.TopLeft)
        End If
    End Sub
    Private Sub c_btnAsSlave_Three_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_btnAsSlave_Three.Click
        If c_cbWide.Checked Then
            SetSlaveAsPerRadioButtons("SlaveThree", TestScript.EArrangement.Wide)
        Else
            SetSlaveAsPerRadioButtons("SlaveThree", TestScript.EArrangement.TopLeft)
        End If
    End Sub
    Private Sub c_btnAsSlave_Four_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_btnAsSlave_Four.Click
        SetSlaveAsPerRadioButtons("SlaveFour", TestScript.EArrangement.TopLeft)
    End Sub


#Region "Register"

    ''' <summary>
    ''' Records "ConnectToDb" with the user and an empty second text, which DoAct treats as garbage
    ''' collection on, then connects locally.
    ''' </summary>
    Private Sub c_btnConnectDisplayTestDB_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_btnConnectDisplayTestDB.Click
        c_btnConnectDisplayTestDB.BackColor = System.Drawing.Color.Red
        g_MacroManager.AddActorAct(m_sWinName, "ConnectToDb", New TestScript.CActArg_Text(p_sSelectedUser, ""))
        Act_ConnectToDatabse(p_sSelectedUser, EAnableGarbageCollection.Yes)
        c_btnConnectDisplayTestDB.BackColor = System.Drawing.Color.White
    End Sub
    ''' <summary>
    ''' "NoGb" as the second text makes DoAct connect with garbage collection off during playback as
    ''' well.
    ''' </summary>
    Private Sub c_btnConnectDisplayTestDB_NoGB_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_btnConnectDisplayTestDB_NoGB.Click
        g_MacroManager.AddActorAct(m_sWinName, "ConnectToDb", New TestScript.CActArg_Text(p_sSelectedUser, "NoGb"))
        Act_ConnectToDatabse(p_sSelectedUser, EAnableGarbageCollection.No)
    End Sub

#End Region 'Register
#Region "Process"
    Private Sub c_btnStopLatestProcess_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_btnStopLatestProcess.Click
        g_MacroManager.AddActorAct(m_sWinName, "CloseLatestProccess", Nothing)
        Act_CloseLatestPorcess()
    End Sub

    ''' <summary>
    ''' Kills the last process started and waits for it to exit, with macro playback suspended
    ''' during the kill and resumed in Finally even when the kill throws. It then tries to open the
    ''' last started file with read-write locks through gWaitOpen and closes it if that succeeds. It
    ''' returns "" on success, an error naming the window title when the kill fails, or "No process
    ''' to stop".
    ''' </summary>
    Private Function Act_CloseLatestPorcess() As String
        If Not (g_LastProcessStarted Is Nothing) Then
            Dim iFile As Integer
            ' The message is built before Kill because it reads MainWindowTitle from the live
            ' process.
            Dim sError As String = "Could not close process '" & g_LastProcessStarted.MainWindowTitle & "'"
            Dim iSuspend As Integer = g_MacroManager.SuspendPlayback()
            Try
                g_LastProcessStarted.Kill()
                g_LastProcessStarted.WaitForExit()
                ' Cleared only after a successful exit, so after a failure the same process is
                ' targeted again on the next call.
                g_LastProcessStarted = Nothing
            Catch ex As Exception
                Return sError
            Finally
                g_MacroManager.ResumePlayback(iSuspend)
            End Try
            iFile = -1
            If gWaitOpen(g_sLastFileStarted, OpenMode.Random, OpenAccess.Read, OpenShare.LockReadWrite, iFile) = EDoOpenResult.OK Then
                CloseFile_io(iFile)
            End If
        Else
            Return "No process to stop"
        End If
        Return ""
    End Function
#End Region

#Region "General"
    ''' <summary>
    ''' Deletes every setting under g_sAppName. Exceptions are swallowed, since DeleteSetting throws
    ''' when the application has no settings stored.
    ''' </summary>
    Private Sub ClearRegistry()
        Try
            DeleteSetting(g_sAppName)
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' The registry is cleared locally before the act is recorded, the reverse of the order used by
    ''' most other handlers.
    ''' </summary>
    Private Sub c_btnClearRegistry_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_btnClearRegistry.Click
        ClearRegistry()
        g_MacroManager.AddActorAct(m_sWinName, "ClearRegistry", Nothing)
    End Sub
#End Region

#Region "License Key"

#Region "Set installation Id"
    Private Sub c_btnInstKey_1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_btnInstKey_1.Click
        SetInstalationId(1001)
    End Sub
    Private Sub c_btnInstKey_2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_btnInstKey_2.Click
        SetInstalationId(1002)
    End Sub
    Private Sub c_btnInstKey_3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_btnInstKey_3.Click
        SetInstalationId(1003)
    End Sub
    ''' <summary>
    ''' Only records the act with the id as text; the matching DoAct case just casts the argument.
    ''' </summary>
    Private Sub SetInstalationId(ByVal id As Long)
        g_MacroManager.AddActorAct(m_sWinName, k_sActId_SetInstalationId, New TestScript.CActArg_Text(id.ToString))
    End Sub
#End Region

    ''' <summary>
    ''' Records a licence key act with the key as its text; DoAct's matching case only casts the
    ''' argument.
    ''' </summary>
    Private Sub SetLicenceKey(ByVal sKey As String)
        g_MacroManager.AddActorAct(m_sWinName, k_sActId_SetLicenceKey, New TestScript.CActArg_Text(sKey))
    End Sub
#Region "Locing Keys"
    Private Sub c_btnLicencKey_1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_btnLicencKey_1.Click
        SetLicenceKey("LICENCE-KEY-1-PLACEHOLDER")
    End Sub
    Private Sub c_btnLicencKey_2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_btnLicencKey_2.Click
        SetLicenceKey("LICENCE-KEY-2-PLACEHOLDER")
    End Sub
    Private Sub c_btnLicencKey_3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_btnLicencKey_3.Click
        SetLicenceKey("LICENCE-KEY-3-PLACEHOLDER")
    End Sub
    Private Sub c_btnClearLicenceKey_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_btnClearLicenceKey.Click
        g_MacroManager.AddActorAct(m_sWinName, k_sActId_ClearLicenceKey, Nothing)
    End Sub
#End Region

#Region "Invalidate fixed licence"
#Region "Implimentation"
    Private Sub InvalidateFixedLengthLicence(ByVal iDays As Integer)
    End Sub
#End Region

    ''' <summary>
    ''' The local call runs before the act is recorded; the day count, 31 here and 15 for the half
    ''' button, travels as CActArg_Int.
    ''' </summary>
    Private Sub c_btnInvalidateFixed_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_btnInvalidateFixed.Click
        InvalidateFixedLengthLicence(31)
        g_MacroManager.AddActorAct(m_sWinName, k_sActId_InvalidateFixedLicence, New CActArg_Int(31))
    End Sub
    Private Sub c_btnHalfInvalidateFixedPeriod_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_btnHalfInvalidateFixedPeriod.Click
        InvalidateFixedLengthLicence(15)
        g_MacroManager.AddActorAct(m_sWinName, k_sActId_InvalidateFixedLicence, New CActArg_Int(15))
    End Sub
#End Region


#End Region  'Lic

#Region "Playback"
    ''' <summary>
    ''' Runs after the click has toggled Checked. When checked it starts a write session and records
    ''' the start. When unchecked it ends the session and records the end, but only if a session id
    ''' above zero was stored, so nothing is recorded otherwise.
    ''' </summary>
    Private Sub c_chbWriteSession_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_chbWriteSession.Click
        If c_chbWriteSession.Checked Then
            StartTestWriteSession()
            g_MacroManager.AddActorAct(m_sWinName, k_sactid_TestSession, True, _
                New TestScript.CActArg_Text(k_sTestSession_StartWrite))
        ElseIf m_idSession > 0 Then
            EndTestWriteSession()
            g_MacroManager.AddActorAct(m_sWinName, k_sactid_TestSession, True, _
                New TestScript.CActArg_Text(k_sTestSession_EndWrite))
        End If
    End Sub


    ''' <summary>
    ''' Also wired to the Click of c_cbCorruptSide0 and c_cbCorruptSide1, so clicking those runs the
    ''' same branch, chosen by c_chbReadSession.Checked.
    ''' </summary>
    Private Sub c_chbReadSession_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_chbReadSession.Click, c_cbCorruptSide1.Click, c_cbCorruptSide0.Click
        If c_chbReadSession.Checked Then
            StartTestReadSession()
            g_MacroManager.AddActorAct(m_sWinName, k_sactid_TestSession, True, _
                New TestScript.CActArg_Text(k_sTestSession_StartRead))
        ElseIf m_idSession > 0 Then
            EndTestReadSession()
            g_MacroManager.AddActorAct(m_sWinName, k_sactid_TestSession, True, _
                New TestScript.CActArg_Text(k_sTestSession_EndRead))
        End If
    End Sub
    ''' <summary>
    ''' Resets slave state in order: close the latest process, end the read session, end the write
    ''' session, clear the wait-fail flag. The read session is ended first, but EndTestReadSession
    ''' skips while a write session is still open.
    ''' </summary>
    Public Sub SlaveInit()
        Act_CloseLatestPorcess()
        EndTestReadSession()
        EndTestWriteSession()
        ResetWaitFail()
    End Sub
#End Region

    ''' <summary>
    ''' g_wMain is only updated when it exists, but the choice is always saved as "T" or "F" for
    ''' Initialize to read back.
    ''' </summary>
    Private Sub c_chbGarbageEnable_CheckedChanged_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_chbGarbageEnable.CheckedChanged
        If Not (g_wMain Is Nothing) Then
            g_wMain.m_bAutoGargbageCycleEnabled = c_chbGarbageEnable.Checked
        End If
        Dim sGarbageEnable As String = "F"
        If c_chbGarbageEnable.Checked Then
            sGarbageEnable = "T"
        End If
        SaveSetting(g_sAppName, "Test", "GarbageEnable", sGarbageEnable)
    End Sub
    Private Sub c_btnClearBackupRecord_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_btnClearBackupRecord.Click
        g_wMain.m_BackUpManager.Debug_ClearBackupAcknowledgement()
    End Sub
    ''' <summary>
    ''' Clearing the flag is never recorded; during playback it is cleared by SlaveInit.
    ''' </summary>
    Friend Sub ResetWaitFail()
        c_chbWaitFail.Checked = False
        g_bWaitFail = False
    End Sub

    ''' <summary>
    ''' Reached both from the checkbox and from DoAct's "SetWaitFail" act; it keeps c_chbWaitFail
    ''' and the global g_bWaitFail in step.
    ''' </summary>
    Friend Sub SetWaitFail()
        c_chbWaitFail.Checked = True
        g_bWaitFail = True
    End Sub

    ''' <summary>
    ''' When checked, the act is recorded before the flag is set; unchecking only clears the flag
    ''' locally.
    ''' </summary>
    Private Sub c_chbWaitFail_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_chbWaitFail.Click
        If c_chbWaitFail.Checked Then
            g_MacroManager.AddActorAct(m_sWinName, "SetWaitFail", Nothing)
            SetWaitFail()
        Else
            ResetWaitFail()
        End If
    End Sub

    Private Sub c_cbCorruptSide0_click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_cbCorruptSide0.Click
    End Sub

    Private Sub c_cbCorruptSide1_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_cbCorruptSide1.Click
    End Sub
    ''' <summary>
    ''' Runs a full collection and waits for pending finalizers before reading the counters, so
    ''' objects already unreachable have been finalized when the counts are taken. It then lists
    ''' instance counters and context menu reference counts, one per line, in
    ''' c_lblNumEiidsInstancited.
    ''' </summary>
    Private Sub c_btnGetNumEiidsInstancited_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_btnGetNumEiidsInstancited.Click
        GC.Collect()
        GC.WaitForPendingFinalizers()
        Dim sText As String
        sText = ""
        sText &= "CEiids = " & m_iNumberOfEiidsInstanciated.ToString & vbCrLf
        sText &= "CDataGrids instanciated = " & CStr(m_iNumDataGridsInstanciated) & vbCrLf
        sText &= "Registered Windows = " & CStr(g_MacroManager.p_iNumberOfRegisteredWindows) & vbCrLf
        sText &= "Databases = " & CStr(m_iNumberOfDataBasesInstanciated) & vbCrLf
        sText &= "RenderInfos = " & CStr(m_iNumberOfRenderInfoInstanciated) & vbCrLf
        sText &= "Paras = " & CStr(m_iNumberOfParasInstanciated) & vbCrLf
        sText &= "Sheets = " & CStr(m_iNumberOfSheetsInstancitated) & vbCrLf
        sText &= "ToolTip Refs = " & CStr(m_iNumberOfToolTipsInstanciated) & vbCrLf
        sText &= "Rows built = " & CStr(IXTETO.Datagrid.modDataGrid.g_iNumberOfRowsBuilt) & vbCrLf
        sText &= "Margined Inst = " & CStr(IXTETO.Element.m_iNumberMarginedInstanciated) & vbCrLf
        sText &= "Num Floatin inst = " & CStr(m_iNumberOfFloatingInstancitated) & vbCrLf
        sText &= "Num GenDlgs = " & CStr(m_iNumberOfGenDlgs) & vbCrLf
        sText &= " " & vbCrLf
        sText &= "cmsBoundRef_EditControl Ref = " & CStr(UI_General.modContextMenus.g_contextmenustripEditControl_BoundRef_File.m_iRefs) & vbCrLf
        sText &= "cmsBoundRef_ElementGrid Ref = " & CStr(UI_General.modContextMenus.g_contextmenustripElementGrid.m_iRefs) & vbCrLf
        sText &= "cmsBoundRef_SparseEdot = " & CStr(UI_General.modContextMenus.g_contextmenustripSparseEdit.m_iRefs) & vbCrLf
        sText &= "cmsBoundRef_RichText Ref = " & CStr(UI_General.modContextMenus.g_contextmenustripRichText.m_iRefs) & vbCrLf
        sText &= "cmsBoundRef_ScratchLocations Ref = " & CStr(UI_General.modContextMenus.g_contextmenustripScratchLocations.m_iRefs) & vbCrLf
        sText &= "cmsBoundRef_Sheet Ref = " & CStr(UI_General.modContextMenus.g_contextmenustripSheet.m_iRefs) & vbCrLf
        sText &= "cmsBoundRef_SpinTable Ref = " & CStr(UI_General.modContextMenus.g_contextmenustripSpinTable.m_iRefs) & vbCrLf
        sText &= "cmsBoundRef_TreeView Ref = " & CStr(UI_General.modContextMenus.g_contextmenustripTreeView.m_iRefs) & vbCrLf
        c_lblNumEiidsInstancited.Text = sText
    End Sub
    Private Sub Button7_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button7.Click
        g_MacroManager.ClearRegisteredWindows()
    End Sub
    ''' <summary>
    ''' Shows the macro manager's list of registered windows in a modal WDebugDisplayPage owned by
    ''' this form.
    ''' </summary>
    Private Sub c_btnMemGarb_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_btnMemGarb.Click
        Dim dlg As New WDebugDisplayPage
        Dim sText As String
        sText = g_MacroManager.MakeStringOfRegisteredWindows
        dlg.p_PageText = sText
        dlg.ShowDialog(Me.FindForm)
    End Sub

    Private Sub Button2_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
    End Sub

    ''' <summary>
    ''' Starts an external program; any exception from Process.Start is ignored.
    ''' </summary>
    Private Sub Button3_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click

        Try
            Process.Start("C:\Documents and Settings\DevUser\My Documents\Visual Studio 2005\Projects\ManualActivationGenerators\bin\Debug\ManualActivationGenerators.exe")
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Deletes every setting under "Intel_686", including the "Debug" / "Server" value read by
    ''' m_GrandPath_Debug, so afterwards the debug path uses disk storage; the paid flag is also
    ''' cleared.
    ''' </summary>
    Private Sub c_btnClearActivationReg_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_btnClearActivationReg.Click
        DeleteSetting("Intel_686")
        RegVerLib.modRegistry.p_bIsPaidfor = False
    End Sub

    ''' <summary>
    ''' Marks the product unregistered and zeroes its event flags through g_RegVerLibReg.
    ''' </summary>
    Sub Cmd_Debug_ResetResistration()
        g_RegVerLibReg.WriteSetting(RegVerLib.ERegVerLib.bIsRegistered, False)
        g_RegVerLibReg.WriteSetting(RegVerLib.ERegVerLib.iEventFlags, 0)
    End Sub

    ''' <summary>
    ''' Clears the new-check settings, the click-wrap id and the macro key, then calls
    ''' Cmd_Debug_ResetResistration, so resetting the new check also resets registration.
    ''' </summary>
    Sub Cmd_Debug_ResetNewCheck()
        g_RegVerLibReg.WriteSetting(RegVerLib.ERegVerLib.bIsNtoUsed, False)

        '   initialize the last event check time so that it will never be used
        g_RegVerLibReg.WriteSetting(RegVerLib.ERegVerLib.dtNextCheck, #1/1/1900#)
        g_RegVerLibReg.WriteSetting(RegVerLib.ERegVerLib.iNumDaysBeforeNextCheck, 0)
        g_RegVerLibReg.WriteSetting(RegVerLib.ERegVerLib.sClickWrapId, "")
        g_RegVerLibReg.WriteSetting(RegVerLib.ERegVerLib.sMacroKey, "")
        Cmd_Debug_ResetResistration()
    End Sub
    ''' <summary>
    ''' Execute Feedback instrumentation
    ''' </summary>
    ''' <remarks></remarks>
    Sub Cmd_ExecuteFeedbackInstrumentation()
        ' Starts the feedback instrumentation for m_main with a new WDoYouWantToRegister window.
        m_main.m_FeedbackInstrumentation.StartupInstrumentaion(m_main, New IXTETO.Registration.WDoYouWantToRegister)
    End Sub

    Private Sub c_btnClearFeedbackReg_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_btnClearFeedbackReg.Click
        Cmd_Debug_ResetNewCheck()
    End Sub

    Private Sub Button4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button4.Click
        Cmd_ExecuteFeedbackInstrumentation()
    End Sub

    Private Sub Button5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button5.Click
        ' Runs the terminal questionnaire test for m_main with a new rejection-reason set, a count
        ' of 1, and fixed name and version texts.
        RegVerLib.Questionaire.modQuestionaire.TestTerminalQuestionaireOportunity(m_main, New RegVerLib.Questionaire.CRejectionReasons_BrabeVik, 1, "BrabeVik", "2.0.1")
    End Sub

    Private Sub Button6_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button6.Click
        ' Creates the installer's custom action class and asks it to ensure deactivation.
        Dim inst As New CustomActions.Installer1
        inst.EnsureDeactivation()
    End Sub

#Region "type description cut and past"
    ''' <summary>
    ''' Returns one line per element type whose "Tag_System" test equals bSystem: the type name
    ''' followed by each tag key, separated by spaces. For example, a type "DispA" with tags K1 and
    ''' K2 gives "DispA K1 K2".
    ''' </summary>
    Public Function DescribeTypes(ByVal bSystem As Boolean) As String
        Dim sText As String
        Dim e As Element.CElementType
        Dim tag As IXTETO.tags.CTag

        sText = ""
        For Each e In m_main.p_db.m_DataDictionary.m_zTypes
            If e.IsTag("Tag_System") = bSystem Then
                sText &= e.p_sName
                For Each tag In e.m_zTags
                    sText &= " " & tag.m_sKey
                Next
                sText &= vbNewLine
            End If
        Next
        Return sText
    End Function
    Private Sub c_btnCutAndPastTypeDescriptions_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_btnCutAndPastTypeDescriptions.Click
        ' Non-system types come first, then system types, and the combined text replaces the
        ' clipboard contents.
        Clipboard.SetText(DescribeTypes(False) & DescribeTypes(True))
    End Sub

#End Region

    Private Sub c_cmbDo_1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_cmbDo_1.SelectedIndexChanged

    End Sub

    Private Sub c_btnAction_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_btnAction.Click
        ' Unlike Changes_2 and Changes_3, this image is built with the store's m_dbs as its second
        ' argument.
        Dim ddi As New UI_DataDesign.CDataDictionaryImg(m_main.p_db.m_DataDictionary, m_main.g_store.m_dbs)
        Dim edi As UI_DataDesign.CElementTypeImg

        ' The type is found by uid; when it is not found nothing is changed and no apply is run.
        edi = ddi.p_ElementTypeDefImg(2200438839020)
        If Not (edi Is Nothing) Then
            edi.RemoveTag("tag_NotInColumn")
            ddi.ApplyChanges_Att_Vali(m_main.g_store, m_main.p_db.m_DataDictionary, Element.EVolume.Quiet, EErrorDisplayedToUser.No)
        End If

    End Sub


    Private Sub Button8_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button8.Click
        ' Writes all of the store's user data to disk at once.
        m_main.g_store.WriteWholeUserDataToDisk()
    End Sub

    Private Sub Button9_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button9.Click
        Dim sFilename As String

        ' An empty file name means the user chose no file, and nothing is applied.
        sFilename = IXTETO.GenericUI.modGenericUI.GetStandardFileNameFromUser("", "", EFileStreamType.Read, Me, "Root element file")
        If sFilename <> "" Then
            ' The root element file is applied to the store together with a new, empty collection
            ' of CCreatedImg.
            m_main.g_store.ApplyHomeChildren(sFilename, New Collections.ObjectModel.Collection(Of Element.CCreatedImg))
        End If
    End Sub
End Class
End Namespace
