Imports IXTETO
Imports IXTETO.general
Imports IXTETO.Element
Imports IXTETO.Store
Imports IXTETO.UI_DataDesign
Imports Xunit

''' <summary>
''' The database jobs the store offers on a local disk: create, design, add rows, close, reopen,
''' back up and restore.
''' </summary>
Public Class CStoreDiskTests
    ''' <summary>
    ''' Fixed uid of the test's Row element type. It is used both to design the type and to look it
    ''' up when rows are added.
    ''' </summary>
    Private Const k_uidRow As Long = 7730001
    Private m_wMain As GenericUI.WMain
    ''' <summary>
    ''' Texts noted by the dialog answerer. Each test has its own instance, so each starts with an
    ''' empty list.
    ''' </summary>
    Private m_zShown As New List(Of String)

    ''' <summary>
    ''' Starts the store as the main window does (running rights read, views not updated) and
    ''' creates database sName, logged on as "User1".
    ''' </summary>
    Private Function CreateStore(ByVal sName As String) As CStore
        ' Each call gets a new temporary user folder and creates the database in it, so tests
        ' never share database files.
        Dim sFolder As String = InitAppData()
        m_wMain = New GenericUI.WMain
        ' Set before the store is used, so code that reads GenericUI.Global.g_wMain gets this
        ' window.
        GenericUI.[Global].g_wMain = m_wMain
        m_wMain.SuspendViewUpdate()
        Dim store As CStore = m_wMain.g_store
        ' Running rights are reviewed as of now before the database is created, as the main
        ' window's start does.
        store.ReviewRunningRights(Now)
        Assert.True(store.CreateNewDatabase_Att(New Storage.CGrandPath(sFolder, Storage.EStorage.Disk), sName, Nothing, EUserFeedBack.Quiet, "User1", EAutoLogonType.Silent))
        Return store
    End Function

    ''' <summary>
    ''' Adds a "Row" type (Name with a hint, Amount) listed under the user object root as "Rows".
    ''' </summary>
    Private Sub AddRowType(ByVal store As CStore)
        Dim sError As String = ""
        Dim ddi As New CDataDictionaryImg(store.p_dd, store.m_dbs)
        ' New types and fields are made on an image of the data dictionary. They take effect only
        ' when ChangeDataDesign_val applies that image.
        Dim etiRow As CElementTypeImg = ddi.AddElementTypeDefImg(New CElementTypeImg("Row", k_uidRow))
        ' The hint is stored on the field as a Prop_Hint string tag; the reopen test reads it
        ' back.
        etiRow.AddFieldDefImg(New CFieldDefImg(New CFieldDescImg("Name", calc.EDataType.Str, 32), 1)).AddTag(New tags.CTagString("Prop_Hint", "The row's name"))
        etiRow.AddFieldDefImg(New CFieldDefImg(New CFieldDescImg("Amount", calc.EDataType.Int), 2))
        ' The user object root gets "Rows", a collection field of Row elements; AddRows and
        ' ReadRows reach the rows by this name.
        ddi.p_ElementTypeDefImg(modNodes.k_uidEt_UserObjectRoot).AddFieldDefImg(New CFieldDefImg(New CFieldDescImg("Rows", calc.EDataType.CompRefCol, etiRow), 98001))
        Assert.Equal(EOpenResult.OK, store.m_dbs.ChangeDataDesign_val(ddi, CDataBase.EWithValidation.Yes, sError))
    End Sub

    Private Sub AddRows(ByVal store As CStore, ByVal iFrom As Integer, ByVal iTo As Integer)
        ' All rows go in one write session, and the assertion requires EndWriteSession to report
        ' success.
        Dim idSession As Integer = store.m_dbs.StartWriteSession(True)
        Dim etRow As CElementType = store.p_dd.GetElementType(k_uidRow)
        For i As Integer = iFrom To iTo
            Dim eRow As CElement = store.p_eUserObjectRoot.CreateNewChildElement_AW(etRow, "Rows", -999)
            ' Row i gets the name "row i" and the amount i*100; for example, row 2 holds 200,
            ' which ReadRows shows as "row 2=200;".
            eRow.p_fval_str("Name") = "row " & i.ToString
            eRow.p_fval_int64("Amount") = i * 100
        Next
        Assert.True(store.m_dbs.EndWriteSession(idSession))
    End Sub

    Private Function ReadRows(ByVal store As CStore) As String
        Dim sRows As String = ""
        Dim eRow As CElement = Nothing
        ' Reading needs a read session, which is ended after the loop.
        Dim idSession As Integer = store.m_dbs.StartReadSession_att()
        Dim i As Integer = 0
        ' Indexes count up from 0 until TryGetChildElement stops returning OK, so the rows are
        ' read in index order and no count is needed.
        Do While store.p_eUserObjectRoot.TryGetChildElement("Rows", i, eRow) = ETryOpenResult.OK
            sRows &= eRow.p_fval_str("Name") & "=" & eRow.p_fval_int64("Amount").ToString & ";"
            i += 1
        Loop
        store.m_dbs.EndReadSession_att(idSession)
        Return sRows
    End Function

    ''' <summary>
    ''' Answers the restore dialogs as a user would: picks the first backup listed, then confirms
    ''' each message box. Notes the number of backups listed and every message shown. In Auto
    ''' Backup Options it notes the database's box, text and tick, and switches the tick.
    ''' </summary>
    Private Function AnswerDialogs() As Timer
        ' The timer's ticks run on the UI thread, and a modal dialog runs its own message loop, so
        ' the ticks keep firing while the store call under test waits in that dialog. The caller's
        ' Using disposes the timer, and the answering stops.
        Dim t As New Timer With {.Interval = 100}
        AddHandler t.Tick, Sub()
                               ' At most one form is answered per tick (Exit For), so a dialog
                               ' that follows is handled on a later tick.
                               For Each f As Form In Application.OpenForms
                                   If TypeOf f Is UI_General.WGenericDlg AndAlso f.Visible Then
                                       For Each c As Control In FindDescendants(f).ToList()
                                           If TypeOf c Is CListBox Then
                                               ' The list box's item count is noted as "backups n",
                                               ' then its first item is selected.
                                               m_zShown.Add("backups " & CType(c, CListBox).items.Count.ToString)
                                               CType(c, CListBox).SelectedIndex = 0
                                           ElseIf TypeOf c Is Label AndAlso TypeOf f Is UI_General.WGenericDlg_MsgBox AndAlso c.Text <> "" Then
                                               m_zShown.Add(c.Text)
                                           ElseIf c.Name = "c_cbNotParticipating" Then
                                               ' The note joins the check box's text and its state
                                               ' before the flip, e.g. "... 'TestDb' True".
                                               m_zShown.Add(c.Text & " " & CType(c, UI_General.CCheckBox).Checked.ToString)
                                               CType(c, UI_General.CCheckBox).Checked = Not CType(c, UI_General.CCheckBox).Checked
                                           End If
                                       Next
                                       ' A generic dialog is closed with OK once its controls have
                                       ' been set.
                                       CType(f, UI_General.WGenericDlg).DoOkClicked()
                                       Exit For
                                   ElseIf f.Modal Then
                                       ' Any other modal form is noted by its title and closed
                                       ' without an answer.
                                       m_zShown.Add(f.Text)
                                       f.Close()
                                       Exit For
                                   End If
                               Next
                           End Sub
        t.Start()
        Return t
    End Function

    <Fact>
    Public Sub CreateDesignAddRowsCloseAndReopen()
        Dim store As CStore = CreateStore("TestDb")
        Assert.True(store.p_bIsLoggedOn)
        ' The locator is kept now because reconnecting after the disconnect needs its path and
        ' name.
        Dim DbLocator As CDbLocator = store.p_DbLocator
        AddRowType(store)
        AddRows(store, 1, 3)
        store.LogOffAndDisconect_val(EVolume.Quiet)
        Assert.False(store.p_bFullyConnected)

        Assert.Equal(EOpenResult.OK, store.ConnectToDatabase_att(DbLocator.m_GrandPath, DbLocator.m_sName, "User1", EAutoLogonType.Silent))
        ' The rows and their values survive the close, in the order they were added.
        Assert.Equal("row 1=100;row 2=200;row 3=300;", ReadRows(store))
        ' The field's hint tag survives the reopen too.
        Assert.Equal("The row's name", store.p_dd.GetElementType(k_uidRow).p_FieldDef("Name").GetStringFromTagString("Prop_Hint", tags.CTagContainer.EIfNotag.ReturnEmpty))
        store.LogOffAndDisconect_val(EVolume.Quiet)
    End Sub

    <Fact>
    Public Sub ApplyingImageChildrenWithoutAUserObjectRootEndsItsWriteSession()
        Dim store As CStore = CreateStore("TestDb")
        ' The system element is read through a field name that it lacks, so no root is found.
        modNodes.k_sField_System_UserObjectRoot = "NoSuchField"
        Dim eor As EOpenResult = store.ApplyImageChilrenToRootAndEnsureCalcs(Nothing, New ObjectModel.Collection(Of CCreatedImg))
        ' The global field name is put back straight after the call, before any assertion can
        ' fail, so later tests see "Tables" again.
        modNodes.k_sField_System_UserObjectRoot = "Tables"
        ' The write session must have been ended, and the call must still return OK with no root
        ' found.
        Assert.Null(store.m_dbs.m_writesession)
        Assert.Equal(EOpenResult.OK, eor)
        store.LogOffAndDisconect_val(EVolume.Quiet)
    End Sub

    <Fact>
    Public Sub BackupThenRestoreBringsBackTheBackedUpRows()
        Dim store As CStore = CreateStore("TestDb")
        Dim DbLocator As CDbLocator = store.p_DbLocator
        AddRowType(store)
        AddRows(store, 1, 1)
        ' Trace: the first backup holds row 1 and the second holds rows 1 and 2. Row 3 is added
        ' after both, so it is in neither.
        Assert.Equal(EOpenResult.OK, store.Bakcup_val())
        AddRows(store, 2, 2)
        Assert.Equal(EOpenResult.OK, store.Bakcup_val())
        AddRows(store, 3, 3)

        ' The newest backup is listed first, so restoring the first one brings back rows 1 and 2.
        Using AnswerDialogs()
            Assert.Equal(EOpenResult.OK, store.Restore_val(m_wMain))
        End Using
        ' The first note is the list box's count: two backups.
        Assert.Equal("backups 2", m_zShown(0))
        ' A restore leaves the store disconnected, so it has to be reopened before the rows can be
        ' read.
        Assert.False(store.p_bFullyConnected)
        Assert.Equal(EOpenResult.OK, store.ConnectToDatabase_att(DbLocator.m_GrandPath, DbLocator.m_sName, "User1", EAutoLogonType.Silent))
        Assert.Equal("row 1=100;row 2=200;", ReadRows(store))
        store.LogOffAndDisconect_val(EVolume.Quiet)
    End Sub

    <Fact>
    Public Sub RestoreWithoutBackupsSaysSoAndKeepsTheData()
        Dim store As CStore = CreateStore("TestDb")
        AddRowType(store)
        AddRows(store, 1, 1)
        Using AnswerDialogs()
            ' With no backups, the restore fails with GeneralFailure and shows a message, and the
            ' rows stay as they were.
            Assert.Equal(EOpenResult.GeneralFailure, store.Restore_val(m_wMain))
        End Using
        Assert.Contains("No backups are available.", m_zShown)
        Assert.Equal("row 1=100;", ReadRows(store))
        store.LogOffAndDisconect_val(EVolume.Quiet)
    End Sub

    ''' <summary>
    ''' A backup whose folder cannot be written (a file stands in its place) is reported and not
    ''' counted as made.
    ''' </summary>
    <Fact>
    Public Sub BackupThatCannotBeCopiedIsReported()
        Dim store As CStore = CreateStore("TestDb")
        AddRowType(store)
        AddRows(store, 1, 1)
        ' The path is built from the backup folder that CDBNames gives for TestDb under the
        ' store's path.
        IO.File.WriteAllText(New Storage.CDBNames(store.p_DbLocator.m_GrandPath.m_sPath, "TestDb").m_sFolderBackup & "\BkUp_1", "")
        Using AnswerDialogs()
            Assert.NotEqual(EOpenResult.OK, store.Bakcup_val())
            Assert.NotEmpty(m_zShown)
            ' A failed backup leaves the latest backup id at 0.
            Assert.Equal(0, store.p_DbInfo.p_Backup_Latest_id)
            ' Logging off inside the Using means any dialog shown at log off is answered too.
            store.LogOffAndDisconect_val(EVolume.Quiet)
        End Using
    End Sub

    <Fact>
    Public Sub AutoBackupOptionsTickShowsAndSetsThisMachinesParticipation()
        Dim store As CStore = CreateStore("TestDb")
        m_wMain.m_BackUpManager.p_bIsLocalMachineParticipatingInAuotBackup = True
        Using AnswerDialogs()
            ' Trace: the first call notes the tick as True and switches it off, so participation
            ' becomes False. The second call notes False and switches it back, ending True.
            m_wMain.Cmd_BackupOptions()
            Assert.False(m_wMain.m_BackUpManager.p_bIsLocalMachineParticipatingInAuotBackup)
            m_wMain.Cmd_BackupOptions()
        End Using
        Assert.Equal({"Automatic backup enabled for database - 'TestDb' True", "Automatic backup enabled for database - 'TestDb' False"}, m_zShown)
        Assert.True(m_wMain.m_BackUpManager.p_bIsLocalMachineParticipatingInAuotBackup)
        store.LogOffAndDisconect_val(EVolume.Quiet)
    End Sub

    <Fact>
    Public Sub ADatabaseMadeAfterABackedUpOneGetsItsAutomaticBackupAtLogOff()
        Dim store As CStore = CreateStore("P1")
        m_wMain.m_BackUpManager.p_bIsLocalMachineParticipatingInAuotBackup = True
        Using AnswerDialogs()
            ' The P1 backup runs while the dialog timer answers; the log off below runs without
            ' it.
            m_wMain.Cmd_BackupNow()
        End Using
        ' P2 is created in the same folder as P1. Its automatic backup at log off is the one that
        ' gives backup id 1.
        Assert.True(store.CreateNewDatabase_Att(store.p_DbLocator.m_GrandPath, "P2", Nothing, EUserFeedBack.Quiet, "User1", EAutoLogonType.Silent))
        Assert.Equal(EOpenResult.OK, store.LogOff_val())
        Assert.Equal(1, store.p_DbInfo.p_Backup_Latest_id)
        store.DisconnectFromDb_Val(EVolume.Quiet)
    End Sub

    <Fact>
    Public Sub OpeningAMissingDatabaseFailsWithoutWaiting()
        Dim store As CStore = CreateStore("TestDb")
        Dim DbLocator As CDbLocator = store.p_DbLocator
        store.LogOffAndDisconect_val(EVolume.Quiet)
        ' Missing files give a partial attach (for a restore), not the wait-for-file dialog.
        Using AnswerDialogs()
            ' The result is not checked; the note list and the attach state are.
            store.ConnectToDatabase_att(DbLocator.m_GrandPath, "NoSuchDb", "User1", EAutoLogonType.Silent)
        End Using
        Assert.Empty(m_zShown)
        ' Missing files leave the store attached without infrastructure and not logged on.
        Assert.Equal(Storage.EAttachState.Attatched_NoInfrastructure, store.p_AttachState)
        Assert.False(store.p_bIsLoggedOn)
    End Sub

    <Fact>
    Public Sub OpeningSilentlyAsAnUnknownUserSaysSo()
        Dim store As CStore = CreateStore("TestDb")
        Dim DbLocator As CDbLocator = store.p_DbLocator
        store.LogOffAndDisconect_val(EVolume.Quiet)
        Using AnswerDialogs()
            ' A silent logon under a name the database does not know fails with GeneralFailure and
            ' shows a message saying so.
            Assert.Equal(EOpenResult.GeneralFailure, store.ConnectToDatabase_att(DbLocator.m_GrandPath, DbLocator.m_sName, "Nobody", EAutoLogonType.Silent))
        End Using
        Assert.Contains("'Nobody' could not be logged on", m_zShown)
        Assert.False(store.p_bIsLoggedOn)
    End Sub

    <Fact>
    Public Sub ABlobCutShortOnDiskIsReportedAsCorruption()
        ' A 10-byte blob field of which the file holds only 4 bytes.
        Dim ab(9) As Byte
        ' The accessor reads from a memory stream that holds 4 bytes.
        Dim file As New CAccessor(New IO.MemoryStream(New Byte() {1, 2, 3, 4}))
        ' Asking for 10 bytes when only 4 are there throws an IOException rather than returning a
        ' short count.
        Dim ex As IO.IOException = Assert.Throws(Of IO.IOException)(Sub() file.Read_io(ab, 0, 10))
        Assert.StartsWith("Corruption.", ex.Message)
    End Sub
End Class
