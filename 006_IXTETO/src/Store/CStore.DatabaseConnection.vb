' Connects the store to a database and creates new databases. InitStorageSystem picks a disk or
' server storage system; attaching then fills m_dbs and m_AttatchResult. Inside a read session,
' ConnectToDatabase_att wires the database info, the user object root with its enumerations, the
' user manager and the global display manager, in that order, and then logs a user on.
' CreateNewDatabase_Att defines the system element types, applies them, creates their instances in
' a write session, disconnects and reconnects. The file also checks evaluation machine
' fingerprints and loads element images from a file.
Option Explicit On 

Imports System.IO
Imports IXTETO.Element
Imports IXTETO.general
Imports IXTETO.calc
Imports IXTETO.Act_Shared
Imports IXTETO.UI_General
Imports IXTETO.GenericUI.modGenericUI


Namespace Store


    Partial Friend Class CStore
        Implements UI_Commands.ICmdHandler
        Implements IGarbageControl
        Implements UI_General.IWinName
        Implements Element.IPermissions
        Implements Storage.IMsgQueRentryManagement
        Implements Element.IDbCustomer
        Implements calc.IEnv





        ''' <summary>
        ''' Builds the user manager under the system element in two levels: a folder in the "Roots"
        ''' field, then the user manager in that folder's "contents" field. Both keys must match the
        ''' ones ConnectUserManager_AssumeRead searches for. CreateNewDatabase_Att calls this inside
        ''' its write session, after the store types have been applied.
        ''' </summary>
        Friend Sub CreateUserAndPermissionsInstances_AW(store As CStore)

            Dim eUserManagerFolder As CElement = m_dbs.m_eSystem.CreateNewChildElement_AW(m_dbs.p_etFolder, "k_sKey_UserManagerFolder", "Roots", -999)
            Dim etUserManager As CElementType = p_dd.GetElementType(293222629965L)
            Dim eUserManager As CElement = eUserManagerFolder.CreateNewChildElement_AW(etUserManager, "k_sKey_UserManager", "contents", -999)
            eUserManager.p_fval_int32("NextUserId") = 1 'this is ok. it remains unique in all the universe 
            eUserManager.p_fval_int32("uwpDefault") = 31 + 0 'Permissions


        End Sub


        ''' <summary>
        ''' Looked up by name in the data dictionary on every access; nothing is cached here.
        ''' </summary>
        Friend ReadOnly Property p_etFolder As CElementType
            Get
                Return p_dd.GetElementType("Folder")
            End Get
        End Property
        Friend ReadOnly Property p_etFile As CElementType
            Get
                Return p_dd.GetElementType(11123563769849L)
            End Get
        End Property

        ''' <summary>
        ''' Falls back to None until activation info has been loaded, so every rights check made
        ''' before that sees no rights.
        ''' </summary>
        Public ReadOnly Property p_RunninRights As ERunningRights
            Get

                If m_ActivationInfo IsNot Nothing Then
                    Return m_ActivationInfo.m_RunningRights
                Else
                    Return ERunningRights.None
                End If

            End Get
        End Property

        ''' <summary>
        ''' Acts only when running in evaluation, the machine-fingerprint element type exists and
        ''' activation info is present. It matches this machine's fingerprint against the entries in
        ''' the user manager's "EvalMachines" field. On a match it records that entry's installation
        ''' date and recomputes m_ActivationInfo. Without a match it appends a new entry for this
        ''' machine.
        ''' </summary>
        Private Sub ReviewRunningRights_AW()
            If p_RunninRights = ERunningRights.Evaluation And p_etMac IsNot Nothing And m_ActivationInfo IsNot Nothing Then
                ' If the user manager is not loaded or the field cannot be opened, the method does
                ' nothing and the running rights keep their current value.
                If p_eiidUserManager.p_bIsLoaded Then
                    Dim fldMacs As CField = p_eiidUserManager.p_e.p_field("EvalMachines")
                    If fldMacs IsNot Nothing Then
                        If fldMacs.EnsureOpen_try(False) = ETryOpenResult.OK Then
                            Dim MacDesc As CMacDesc
                            Dim MacPacMachinePac As CMacPac
                            Dim MacPacClipPac As CMacPac
                            Dim eiid As CEIID

                            ' The fingerprint may come from a cache. The machine pack's
                            ' installation id is zeroed before any comparison.
                            MacDesc = MakeMacDescFromMachine(EFingerprintCaching.AllowCache)
                            MacPacMachinePac = MacDesc.MakeMacPac()
                            MacPacMachinePac.m_idInstallation = 0
                            ' One pack is reused for every stored entry. All four slots and the
                            ' installation id are overwritten from the entry before each Matches
                            ' call, so no values carry over from the previous entry.
                            MacPacClipPac = New CMacPac

                            Dim bMacFound As Boolean = False
                            For Each eiid In fldMacs.m_zeiidList
                                ' Entries that are not loaded are skipped and are never treated as
                                ' a match.
                                If eiid.p_bIsLoaded Then
                                    MacPacClipPac.m_idInstallation = 0
                                    MacPacClipPac.m_slots(0) = eiid.p_e.p_fval_str("Slot0")
                                    MacPacClipPac.m_slots(1) = eiid.p_e.p_fval_str("Slot1")
                                    MacPacClipPac.m_slots(2) = eiid.p_e.p_fval_str("Slot2")
                                    MacPacClipPac.m_slots(3) = eiid.p_e.p_fval_str("Slot3")
                                    MacPacClipPac.m_idInstallation = eiid.p_e.p_fval_int32("InstallationId")
                                    If MacPacMachinePac.Matches(MacPacClipPac, 0) Then

                                        Dim dateStart As Date = eiid.p_e.p_fval_date("InstalationDate")
                                        ' A stored start date later than now is pulled back to
                                        ' now, both in the element and locally. For example, a
                                        ' stored date of tomorrow becomes today, so the evaluation
                                        ' period never starts in the future.
                                        If Now < dateStart Then
                                            eiid.p_e.p_fval_date("InstalationDate") = Now
                                            dateStart = Now
                                        End If
                                        SetInstallatinDate(dateStart)
                                        ' The rights are recomputed only after SetInstallatinDate
                                        ' has recorded the start date, so the new m_ActivationInfo
                                        ' reflects that date.
                                        m_ActivationInfo = GetRunningRights(0, m_datetimeLoggedOnNow)
                                        bMacFound = True
                                        ' The first matching entry wins; any later entries that
                                        ' would also match are never examined.
                                        Exit For

                                    End If
                                End If
                            Next

                            ' The new entry stores the machine pack's installation id, which was
                            ' zeroed above, so it is saved as 0. Its date comes from the current
                            ' m_ActivationInfo, which was not recomputed on this path.
                            If Not bMacFound Then
                                'add Machine fingerprint
                                'this machine is not on the list yet 
                                Dim eFP As CElement = p_eiidUserManager.p_e.CreateNewChildElement_AW(p_etMac, fldMacs.p_fid, -999)

                                If eFP IsNot Nothing Then
                                    eFP.p_fval_str("Slot0") = MacPacMachinePac.m_slots(0)
                                    eFP.p_fval_str("Slot1") = MacPacMachinePac.m_slots(1)
                                    eFP.p_fval_str("Slot2") = MacPacMachinePac.m_slots(2)
                                    eFP.p_fval_str("Slot3") = MacPacMachinePac.m_slots(3)
                                    eFP.p_fval_int32("InstallationId") = MacPacMachinePac.m_idInstallation
                                    eFP.p_fval_date("InstalationDate") = m_ActivationInfo.m_dateInstalation
                                End If


                            End If
                        End If
                    End If
                End If

            End If

        End Sub


        ''' <summary>
        ''' Returns Nothing when there is no data dictionary, which makes ReviewRunningRights_AW
        ''' skip all of its work.
        ''' </summary>
        Public ReadOnly Property p_etMac As CElementType
            Get
                If p_dd IsNot Nothing Then
                    Return p_dd.GetElementType(211181881L)
                Else
                    Return Nothing
                End If
            End Get
        End Property

        ''' <summary>
        ''' Finds the "DisplayManagerFolder" child in the system element's "Roots" field and wraps
        ''' it as the global display manager folder. On failure it returns False and leaves
        ''' m_DisplayManagerFolder_Global unchanged. It needs an open session: a read session when
        ''' connecting, or the write session during creation.
        ''' </summary>
        Private Function ConnectGlobalDisplayManager_AssumeRead() As Boolean
            Dim bOk As Boolean = True
            Dim eDisp As Element.CElement = Nothing

            Dim eResult As ETryOpenResult = ETryOpenResult.OK

            eResult = m_dbs.m_eSystem.TryGetChildElement("Roots", "DisplayManagerFolder", eDisp)
            If eResult = ETryOpenResult.OK And eDisp IsNot Nothing Then
                m_DisplayManagerFolder_Global = New Reports.CDisplayManagerFolder(Me, eDisp.p_Eiid, Reports.EGlobality.Global)
            Else
                bOk = False
            End If


            Return bOk

        End Function


        ''' <summary>
        ''' checks completeness, loads required Enumerations.
        ''' </summary>
        ''' <returns></returns>
        Private Function ConnectToUserObjectRoot_AR() As Boolean
            ' Opens the user object root first. Then, for each composite reference collection
            ' whose referenced element type is tagged "Enumeration", it opens that collection too.
            ' Other collections, and fields with no referenced type (uid 0), are left closed. The
            ' first enumeration that fails to open stops the loop, and its result becomes the
            ' return value.
            Dim result As ETryOpenResult = p_eSystem.p_field(modNodes.k_sField_System_UserObjectRoot).EnsureOpen_try(False)
            If result = ETryOpenResult.OK Then
                For Each KeyValuePair As KeyValuePair(Of Integer, Element.CField) In Me.p_eUserObjectRoot.m_zFields
                    If KeyValuePair.Value.p_dt = calc.EDataType.CompRefCol Then
                        If KeyValuePair.Value.m_pd.m_uidRefElementType <> 0 Then

                            Dim etRef As Element.CElementType = p_dd.GetElementType(KeyValuePair.Value.m_pd.m_uidRefElementType)

                            If etRef IsNot Nothing Then
                                If etRef.IsTag("Enumeration") Then
                                    result = KeyValuePair.Value.EnsureOpen_try(False)
                                    If result <> ETryOpenResult.OK Then Exit For
                                End If
                            End If


                        End If
                    End If
                Next
            End If

            Return (result = ETryOpenResult.OK)

        End Function
        ''' <summary>
        ''' Every missing step returns False: no system element, no "DataBaseInfo" field, the field
        ''' failing to open, or an empty reference. On success it caches the DataBaseInfo element,
        ''' copies its "PseudoGid" into m_sDataBaseID and builds m_DbInfo from the store.
        ''' </summary>
        Private Function ConnectDataBaseInfo_AssumeRead() As Boolean

            Dim bOk As Boolean = True

            If p_eSystem IsNot Nothing Then
                If p_eSystem.p_field("DataBaseInfo") IsNot Nothing Then
                    Dim eResult As ETryOpenResult = p_eSystem.p_field("DataBaseInfo").EnsureOpen_try(True)
                    If eResult = ETryOpenResult.OK Then

                        ' An unoccupied reference means the field opened but holds no DataBaseInfo
                        ' element, which counts as a failed connection.
                        If p_eSystem.p_field("DataBaseInfo").p_eiidRef.p_bIsOccupied Then

                            m_eDbInfo = p_eSystem.p_field("DataBaseInfo").p_eiidRef.p_e
                            m_sDataBaseID = m_eDbInfo.p_fval_str("PseudoGid")
                            m_DbInfo = New CStore.CDbInfo(Me)
                        Else
                            bOk = False
                        End If
                    Else
                        bOk = False

                    End If
                Else
                    bOk = False
                End If
            Else
                bOk = False
            End If

            Return bOk
        End Function
        ''' <summary>
        ''' Stays False until ConnectDataBaseInfo_AssumeRead has built m_DbInfo.
        ''' </summary>
        Public ReadOnly Property p_bIsBackupEnabled As Boolean
            Get
                Return m_DbInfo IsNot Nothing AndAlso m_DbInfo.p_bIsBackup_Enabled
            End Get
        End Property




        ''' <summary>
        ''' Resolves the user manager with the same two keys that
        ''' CreateUserAndPermissionsInstances_AW used. The "Users" field is opened before the
        ''' CUserManager is built. The new manager is then brought up to date straight away.
        ''' </summary>
        Private Function ConnectUserManager_AssumeRead() As Boolean

            Dim eUserManagerFolder As CElement = Nothing
            Dim eResult As ETryOpenResult = ETryOpenResult.OK
            eResult = m_dbs.m_eSystem.TryGetChildElement("Roots", "k_sKey_UserManagerFolder", eUserManagerFolder)

            If eResult = ETryOpenResult.OK And eUserManagerFolder IsNot Nothing Then

                eResult = eUserManagerFolder.TryGetChildElement("contents", "k_sKey_UserManager", m_eUserManager)


            End If

            If eResult = ETryOpenResult.OK Then
                m_eUserManager.p_field("Users").EnsureOpen_try(True)
                m_UserManager = New UI_User.CUserManager(m_eUserManager, Me)
                m_UserManager.EnsureUptoDate_AR()
            End If

            Return (eResult = ETryOpenResult.OK)

        End Function


        ''' <summary>
        ''' Delegates to the current storage system and records its outcome in m_AttatchResult,
        ''' which every caller reads afterwards. A full attach runs OnDbConnected and a partial
        ''' attach runs OnDbPartiallyConnected. NotAttached runs neither.
        ''' </summary>
        Public Function AttachToDatabaseShellAndInfrastructure(ByVal GrandPath As Storage.CGrandPath, sName As String, sError As String) As Storage.EAttachState
            m_AttatchResult = m_system.AttachToDatabaseShellAndInfrastructure(Me, GrandPath, sName, sError, m_storageAttached, m_dbs)

            Select Case m_AttatchResult
                Case Storage.EAttachState.Attatched_Full
                    OnDbConnected()
                Case Storage.EAttachState.Attatched_NoInfrastructure
                    OnDbPartiallyConnected()
            End Select
        End Function


        ''' <summary>
        ''' Opens an existing database in four stages: tear down any old connection, attach,
        ''' sub-connect inside a read session, then log on. Any result other than OK ends in a full
        ''' disconnect and clears m_dbs. Only GeneralFailure shows a message box. Disconnected and
        ''' cancelled results return quietly.
        ''' </summary>
        Public Function ConnectToDatabase_att(ByVal GrandPath As Storage.CGrandPath,
                                          sName As String, Optional sUserQuickLogOn As String = "",
                                          Optional AutoLogonType As EAutoLogonType = EAutoLogonType.Load) _
                                              As EOpenResult

            g_Log.Log("Coms", ell.SparseInfo, "C O N N E C T ")


            Dim bOk As Boolean = True
            Dim result As EOpenResult = EOpenResult.OK

            ' An attached store is logged off and disconnected first. An unattached one only has
            ' its connection members cleared.
            If p_AttachState <> IXTETO.Storage.EAttachState.NotAttached Then
                LogOffAndDisconect_val(EVolume.Load)
            Else
                ClearConnectionMembers()
            End If

            ' Replaces m_system to match the path type. The assert below expects this teardown to
            ' have left m_dbs cleared.
            InitStorageSystem(GrandPath.m_GrandPathType)


            gAssert(m_dbs Is Nothing, "")
            Dim sErrorMessage As String = ""

            g_Log.Log("Coms", ell.SparseInfo, "C O N N E C T  . attach")


            AttachToDatabaseShellAndInfrastructure(GrandPath, sName, sErrorMessage)

            If m_AttatchResult = IXTETO.Storage.EAttachState.NotAttached Then
                result = EOpenResult.Disconnected
            End If


            ' A partial attach warns the user only for Load logons; Silent connections fail
            ' without this message.
            If m_AttatchResult = Storage.EAttachState.Attatched_NoInfrastructure And AutoLogonType = EAutoLogonType.Load Then
                MyMsgBox(Me, UI_Help.modHelp.k_linkdescHelpLink_Backup_Intro, "There is a problem with the database files." & vbCrLf _
                & "You can not fully connect to the database but 'Restore' may be available.", MsgBoxStyle.OkOnly, "Partial connection.", Nothing)
            End If


            ' The four connectors run in order, and each one runs only if the previous one
            ' succeeded. The user manager is opened after the user object root and before the
            ' display manager. The read session is ended whether or not they succeeded.
            If result = EOpenResult.OK And m_AttatchResult = Storage.EAttachState.Attatched_Full Then
                Dim idSesson As Integer

                g_Log.Log("Coms", ell.SparseInfo, "C O N N E C T  . sub connect")

                idSesson = m_dbs.StartReadSession_att
                ' A session id that failed to start is turned into an EOpenResult here; only OK
                ' goes on to the connectors.
                result = idSessionToEor(idSesson)
                If result = EOpenResult.OK Then
                    bOk = True

                    'read map

                    bOk = ConnectDataBaseInfo_AssumeRead()

                    If bOk Then bOk = ConnectToUserObjectRoot_AR()


                    If bOk Then
                        bOk = ConnectUserManager_AssumeRead()
                    End If

                    If bOk Then
                        bOk = ConnectGlobalDisplayManager_AssumeRead()
                    End If



                    If Not bOk Then
                        sErrorMessage = "Unable to connect to database."
                    End If

                    If m_dbs IsNot Nothing Then
                        If Not m_dbs.EndReadSession_att(idSesson) Then
                            sErrorMessage = "Unable to close read session"
                        End If
                    End If

                    ' A connector failure or a failure to close the read session both set a
                    ' message. Either one disconnects and reports Disconnected, so no message box
                    ' is shown for them later.
                    If sErrorMessage <> "" Then
                        DisconnectFromDb_Val(EVolume.Load, sErrorMessage)
                        result = EOpenResult.Disconnected
                    End If
                ElseIf result = EOpenResult.GeneralFailure Then
                    sErrorMessage = "Unable to open one or more  data base files"
                End If


                If result = EOpenResult.OK Then
                    If m_dbs IsNot Nothing Then
                        ' The hint tag is set only on a connection that is still OK; a store that
                        ' lost m_dbs is reported as Disconnected.
                        m_dbs.p_sTag_Hint = "Prop_Hint"
                    Else
                        result = EOpenResult.Disconnected
                    End If
                End If

            ElseIf result = EOpenResult.GeneralFailure AndAlso sErrorMessage = "" Then
                sErrorMessage = "Reason unknown"

            End If

            ' Logon happens only after a full attach with an OK result.
            If result = EOpenResult.OK And m_AttatchResult = Storage.EAttachState.Attatched_Full Then

                g_Log.Log("Coms", ell.SparseInfo, "C O N N E C T  . logon")

                ' A Silent logon with a user name logs on directly and fails with GeneralFailure
                ' and a named message. Every other case shows the modal logon dialog, pre-filled
                ' with sUserQuickLogOn.
                If sUserQuickLogOn <> "" And AutoLogonType = EAutoLogonType.Silent Then
                    If LogOnUser_Val(sUserQuickLogOn) <> EDiskAccessResult.OK Then
                        result = EOpenResult.GeneralFailure
                        sErrorMessage = "'" & sUserQuickLogOn & "' could not be logged on"
                    End If
                Else
                    Dim w As New UI_User.WGenericDlg_LogOn(Me, sUserQuickLogOn)
                    w.Icon = modClient_public.GetWaspIcon()
                    w.ShowIcon = True
                    w.ShowInTaskbar = True
                    w.SetWinName("Logon")
                    w.ShowDialog(UI_General.GetMsgBoxParentForm)
                    w.ClearWinName()

                End If

                ' Checking p_bIsLoggedOn covers both paths. For example, a dialog closed without
                ' logging on changes OK into Disconnected with "Logon cancelled.". A failed silent
                ' logon keeps GeneralFailure and its own message.
                If Not Me.p_bIsLoggedOn Then
                    If result = EOpenResult.OK Then sErrorMessage = "Logon cancelled."
                    If m_dbs IsNot Nothing Then m_dbs.Disconnect_WithoutStop("", EVolume.Load, ERaiseDisconnectedEvent.Yes)
                    If result = EOpenResult.OK Then result = EOpenResult.Disconnected
                End If


            End If

            ' Success hands over to OnLoggedOn_val, whose result becomes this function's result.
            If result = EOpenResult.OK Then
                m_iDataDictionaryVersionAtLastUpdate = -1
                result = OnLoggedOn_val()
            Else
                ' On failure the store is disconnected and m_dbs is dropped. Only GeneralFailure
                ' reaches the message box, with "Reason unknown" when no message was set.
                DisconnectFromDb_Val(EVolume.Load, "")
                If result = EOpenResult.GeneralFailure Then
                    If sErrorMessage = "" Then sErrorMessage = "Reason unknown"
                    MyMsgBox(sErrorMessage, MsgBoxStyle.Exclamation, "Unable to connect to data base '" & GrandPath.p_sFull & sName & "'", Nothing)
                End If
                m_dbs = Nothing

            End If


            Return result

        End Function


        ''' <summary>
        ''' Each Init method replaces m_system without quitting the previous system;
        ''' InitStorageSystem does that quitting before it calls them.
        ''' </summary>
        Public Sub InitAsMockNetClient()

            m_system = New Storage.CSystem_Client_mock(Me)

        End Sub
        Public Sub InitAsNetClient()

            m_system = New Storage.CSystem_Client(Me)

        End Sub

        Public Sub InitAsDiskClient()

            m_system = New Storage.CSystem_Disk(Me)


        End Sub

        ''' <summary>
        ''' Disconnects and quits any existing system first. Disk and Server are the only values
        ''' handled; any other value leaves m_system as Nothing.
        ''' </summary>
        Private Sub InitStorageSystem(ByVal Storage As Storage.EStorage)

            DisconnectFromDb_Val(EVolume.Load, "")

            If m_system IsNot Nothing Then
                m_system.Quit()
                m_system = Nothing
            End If


            Select Case Storage

                Case IXTETO.Storage.EStorage.Disk
                    InitAsDiskClient()

                Case IXTETO.Storage.EStorage.Server
                    InitAsNetClient()

            End Select


        End Sub


        ''' <summary>
        ''' Creates a database and then reopens it. The steps are: create the shell, attach, apply
        ''' the system element types, create their instances in a write session and update user
        ''' enums. It then disconnects, reconnects as sUser and optionally applies BluePrint. It
        ''' returns True only when the result is OK.
        ''' </summary>
        Friend Function CreateNewDatabase_Att(ByVal GrandPath As Storage.CGrandPath, ByVal sName As String, ByVal BluePrint As UI_DataDesign.CBluePrint, ByVal UserFeedBack As EUserFeedBack, Optional sUser As String = Nothing, Optional AutoLogonType As EAutoLogonType = EAutoLogonType.Load) As Boolean
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor

            Dim re As Storage.ECreationResult
            Dim result As EOpenResult
            Dim UnableToUpdateMenuReason As EErrorDisplayedToUser = EErrorDisplayedToUser.No 'used by LockAndApply_val


            InitStorageSystem(GrandPath.m_GrandPathType)
            ' The path is qualified by the newly chosen storage system, and this qualified path is
            ' used for both creation and the later reconnect.
            GrandPath = Me.m_system.QuallifyGrandPath(GrandPath, sName)

            Dim sErrorMessage As String = ""


            g_Log.Log("Coms", ell.SparseInfo, "C R E A T E")


            re = Storage.ECreationResult.OK

            g_Log.Log("Coms", ell.SparseInfo, "C R E A T E  . shell and infrastructure.")

            ' With Load feedback, an existing database prompts the user, except in tutorial mode,
            ' where it is overwritten. Any other feedback value always overwrites.
            If UserFeedBack = EUserFeedBack.Load Then

                Dim overrideExisting As IXTETO.Storage.EOverridePreExistance = Storage.EOverridePreExistance.Ask
                If Me.p_bTutorialMode Then
                    overrideExisting = IXTETO.Storage.EOverridePreExistance.Yes
                ElseIf UserFeedBack = EUserFeedBack.Quiet Then
                    overrideExisting = IXTETO.Storage.EOverridePreExistance.No
                End If


                re = m_system.CreateDataBaseShellAndInfrastructure(Me, GrandPath, sName, overrideExisting)
            Else
                re = m_system.CreateDataBaseShellAndInfrastructure(Me, GrandPath, sName, Storage.EOverWriteDb.Yes, sErrorMessage)
            End If


            result = EOpenResult.OK

            ' A user cancel maps to CancelledByUser, which shows no message box. Any other
            ' creation failure maps to GeneralFailure, with a default message.
            If re = Storage.ECreationResult.OK Then
                g_Log.Log("Coms", ell.SparseInfo, "C R E A T E  . attach to infrastructure.")
                AttachToDatabaseShellAndInfrastructure(GrandPath, sName, sErrorMessage)
                If m_AttatchResult <> Storage.EAttachState.Attatched_Full Then
                    result = EOpenResult.Disconnected
                End If
            ElseIf re = Storage.ECreationResult.CancelledByUser Then
                result = EOpenResult.CancelledByUser
            Else
                result = EOpenResult.GeneralFailure
                If sErrorMessage = "" Then sErrorMessage = "There was a problem creating the data base"
            End If

            ' The system types are staged in a data dictionary image built from the current
            ' dictionary. They only take effect through ChangeDataDesign_val, which validates
            ' them.
            If result = EOpenResult.OK And m_AttatchResult = Storage.EAttachState.Attatched_Full Then


                g_Log.Log("Coms", ell.SparseInfo, "C R E A T E  . create store types.")

                Dim ddi As UI_DataDesign.CDataDictionaryImg = New UI_DataDesign.CDataDictionaryImg(p_dd, m_dbs)

                CreateBlobSreamSystemTypes(ddi)
                CreateUserAndPermissionsTypes(ddi)

                Reports.[Global].CreateDisplayManagerElementTypes(Me, ddi)
                CreateDBInfoAndUserObjectRootTypes(ddi, sErrorMessage)

                UI_File.MakeFileTypess(Me, ddi)
                UI_DocText.MakeDocTextTypes(Me, ddi)

                result = m_dbs.ChangeDataDesign_val(ddi, CDataBase.EWithValidation.Yes, sErrorMessage)

                If result = EOpenResult.OK Then
                    g_Log.Log("Coms", ell.SparseInfo, "C R E A T E  . create store instances.")


                    Dim idWSession As Integer
                    ' A negative session id means the write session could not be started, and the
                    ' creation fails.
                    idWSession = m_dbs.StartWriteSession(True)
                    If idWSession >= 0 Then

                        ' The instances must exist before the connectors run. Those connectors run
                        ' inside this write session, so they find the new elements. The first user
                        ' is added only after the user manager has been connected.
                        CreateDBInfoAndUserObjectRootInstances_AW()
                        CreateUserAndPermissionsInstances_AW(Me)

                        Reports.[Global].CreateDisplayManagerElementInstances_AW(Me)

                        ConnectGlobalDisplayManager_AssumeRead()
                        EnsureTypesAreBededIn_AW()

                        ConnectUserManager_AssumeRead()

                        ' In VB a Nothing string compares equal to "", so both Nothing and an
                        ' empty name skip adding a user.
                        If sUser <> "" Then
                            AddNewUser_AssWr(sUser, "", sErrorMessage)
                        End If


                        If Not m_dbs.EndWriteSession(-1) Then
                            sErrorMessage = "Error accessing new database"
                            result = EOpenResult.GeneralFailure
                        End If

                        ' The user enums are updated only when nothing in the write session
                        ' produced a message, and the update goes through the global main window's
                        ' store.
                        If sErrorMessage = "" Then

                            g_Log.Log("Coms", ell.SparseInfo, "C R E A T E  . Ensure User Enums.")

                            result = GenericUI.[Global].g_wMain.g_store.EnsureUserEnums_val

                            If result <> EOpenResult.OK Then sErrorMessage = "Could not update the User enumeration."
                        End If


                    Else

                        sErrorMessage = "Error accessing new database"
                        result = EOpenResult.GeneralFailure

                    End If


                End If

            End If

            ' The store is always disconnected quietly here, so the new database is reopened
            ' through the normal connect path.
            DisconnectFromDb_Val(EVolume.Quiet, "")

            If result = EOpenResult.OK Then
                ' Only a Nothing user skips reconnecting. An empty name still reconnects, and
                ' because no name is given the logon dialog is shown.
                If sErrorMessage = "" And sUser IsNot Nothing Then
                    If ConnectToDatabase_att(GrandPath, sName, sUser, AutoLogonType) <> EOpenResult.OK Then
                        sErrorMessage = "unable to connect to the new data base ' sDBName+"
                    End If
                End If


                ' The blueprint is applied only after a full reconnect with no message pending.
                If sErrorMessage = "" And BluePrint IsNot Nothing And p_bFullyConnected Then
                    BluePrint.EnsurePopulated(Me)
                    BluePrint.LockAndApply_val(Me, sErrorMessage, UI_DataDesign.ELockDuringChange.No, UnableToUpdateMenuReason, New Collections.ObjectModel.Collection(Of CCreatedImg))
                End If
            End If


            ' A message box appears only for Load feedback on a GeneralFailure, and only when
            ' LockAndApply_val has not already shown an error.
            If sErrorMessage <> "" And UserFeedBack = EUserFeedBack.Load And result = EOpenResult.GeneralFailure And
            UnableToUpdateMenuReason = EErrorDisplayedToUser.No Then
                MyMsgBox(sErrorMessage, MsgBoxStyle.OkOnly, "Unable to create database", Nothing)
            End If


            ' Only result decides the return value. A message left in sErrorMessage by the enum
            ' update, the reconnect or the blueprint does not make this False.
            Return result = EOpenResult.OK

        End Function


        ''' <summary>
        ''' Stages two element types: DataBaseInfo, with six numbered fields, and the user object
        ''' root, whose title and caption fields are hidden system fields. It also adds two fields
        ''' to the existing System type. Nothing here writes to sError.
        ''' </summary>
        Friend Sub CreateDBInfoAndUserObjectRootTypes(ByVal ddi As UI_DataDesign.CDataDictionaryImg, ByRef sError As String)

            Dim etDbInfo As UI_DataDesign.CElementTypeImg = New UI_DataDesign.CElementTypeImg("DataBaseInfo", 190800706950005674L)
            etDbInfo.AddNullTag("Tag_System")

            etDbInfo.AddFieldDefImg(New UI_DataDesign.CFieldDefImg(New UI_DataDesign.CFieldDescImg("PseudoGid", EDataType.Str, 128), 1))
            etDbInfo.AddFieldDefImg(New UI_DataDesign.CFieldDefImg(New UI_DataDesign.CFieldDescImg("NextSessionId", EDataType.Int), 2))
            etDbInfo.AddFieldDefImg(New UI_DataDesign.CFieldDefImg(New UI_DataDesign.CFieldDescImg("Backup_Enabled", EDataType.Bool), 3))
            etDbInfo.AddFieldDefImg(New UI_DataDesign.CFieldDefImg(New UI_DataDesign.CFieldDescImg("Backup_Latest_DateTime", EDataType.D8), 4))
            etDbInfo.AddFieldDefImg(New UI_DataDesign.CFieldDefImg(New UI_DataDesign.CFieldDescImg("Backup_Latest_Id", EDataType.Int), 5))
            etDbInfo.AddFieldDefImg(New UI_DataDesign.CFieldDefImg(New UI_DataDesign.CFieldDescImg("LatestSessionDate", EDataType.D8), 6))

            ddi.AddElementTypeDefImg(etDbInfo)


            Dim etUserObjectRoot As UI_DataDesign.CElementTypeImg = New UI_DataDesign.CElementTypeImg(modNodes.k_sEtUserObjectRoot, modNodes.k_uidEt_UserObjectRoot)
            etUserObjectRoot.AddNullTag("NotDeletable")
            etUserObjectRoot.AddNullTag("Tag_NonListable")
            etUserObjectRoot.AddNullTag("Tag_NonAgrRef")
            etUserObjectRoot.AddNullTag("Tag_System")
            etUserObjectRoot.AddNullTag("ParentOverrideHidden")

            Dim ff As UI_DataDesign.CFieldDefImg

            ff = etUserObjectRoot.AddFieldDefImg(New UI_DataDesign.CFieldDefImg(New UI_DataDesign.CFieldDescImg("Title", EDataType.Str, 32), k_fidKey))
            ff.AddNullTag("NotDeletable")
            ff.AddNullTag("Tag_System")
            ff.AddNullTag("HiddenField")

            ff = etUserObjectRoot.AddFieldDefImg(New UI_DataDesign.CFieldDefImg(New UI_DataDesign.CFieldDescImg("Caption", EDataType.Str, 32), k_fidCaption))
            ff.AddNullTag("NotDeletable")
            ff.AddNullTag("Tag_System")
            ff.AddNullTag("HiddenField")

            ddi.AddElementTypeDefImg(etUserObjectRoot)

            ' The System type image is fetched by id 1. The field added next holds the single user
            ' object root, and the one after holds the DataBaseInfo collection.
            ' ConnectToUserObjectRoot_AR and ConnectDataBaseInfo_AssumeRead open these two fields.
            Dim etSystemImg As UI_DataDesign.CElementTypeImg = ddi.p_ElementTypeDefImg(1L)

            Dim fIdUserObjectRoot As UI_DataDesign.CFieldDefImg = etSystemImg.AddFieldDefImg(New UI_DataDesign.CFieldDefImg(New UI_DataDesign.CFieldDescImg(modNodes.k_sField_System_UserObjectRoot, EDataType.CompRefSolo, etUserObjectRoot), 101))
            fIdUserObjectRoot.AddNullTag("Tag_NonUserEditable")
            etSystemImg.AddFieldDefImg(New UI_DataDesign.CFieldDefImg(New UI_DataDesign.CFieldDescImg("DataBaseInfo", EDataType.CompRefCol, etDbInfo), 100))

        End Sub

        ''' <summary>
        ''' The asserts require that CreateDBInfoAndUserObjectRootTypes has already been applied, so
        ''' both types can be found by name.
        ''' </summary>
        Friend Sub CreateDBInfoAndUserObjectRootInstances_AW()

            Dim etDbInfo As CElementType = Me.m_dbs.GetElememtType("DataBaseInfo")
            gAssert(etDbInfo IsNot Nothing, "")

            Dim etUserObjectRoot As CElementType = Me.m_dbs.GetElememtType(modNodes.k_sEtUserObjectRoot)
            gAssert(etUserObjectRoot IsNot Nothing, "")


            Dim etSystem As CElementType = Me.m_dbs.GetElememtType("System")

            Dim eUserObjectRoot As CElement = m_dbs.m_eSystem.CreateNewChildElement_AW(etUserObjectRoot, modNodes.k_sField_System_UserObjectRoot, -999)

            ' The root's title is written through its caption field, and only if that field
            ' exists.
            Dim fUserObjectRootTitle As CField = eUserObjectRoot.p_field(k_fidCaption)
            If fUserObjectRootTitle IsNot Nothing Then
                fUserObjectRootTitle.SetValue(modNodes.k_sUserObjectRoot_Title)
            End If


            Dim edbi As CElement = m_dbs.m_eSystem.CreateNewChildElement_AW(etDbInfo, "DataBaseInfo", -999)


            ' ToFileTime counts 100-nanosecond intervals, so dividing by 1000^2 gives tenths of a
            ' second. For example, 133,000,000,000,000,000 becomes "133000000000". CLng rounds the
            ' Double quotient to a whole number.
            m_sDataBaseID = CLng(Now.ToFileTime / 1000 ^ 2).ToString
            edbi.p_fval_str("PseudoGid") = m_sDataBaseID

            ' New databases start with backups enabled.
            edbi.p_fval_bool("Backup_Enabled") = True


        End Sub


        ''' <summary>
        ''' Lets the user pick an .ele file and reads one element image from it with a BinaryReader.
        ''' A null image, a failed close or an IOException each give GeneralFailure. The Finally
        ''' block disposes the stream in every case. eiRet is assigned only on OK; on failure it
        ''' keeps the caller's value.
        ''' </summary>
        Friend Function Att_LoadElementImgFromDisk(ByVal LocalityPolicy As CStore.ELocalityPolicy, ByVal formParent As Form, ByRef eiRet As Element.CElementImg) As EOpenResult

            Dim eiImg As Element.CElementImg = Nothing
            Dim result As EOpenResult = EOpenResult.OK

            Dim file As FileStream = Nothing


            result = Att_GetFileStreamFromUser("Row(*.ele)|*.ele", EFileStreamType.Read, formParent, file, "")

            If result = EOpenResult.OK Then
                Try
                    Dim br As BinaryReader = New BinaryReader(file)

                    eiImg = ReadElementImgFromBrFile(br, LocalityPolicy)

                    If eiImg Is Nothing Then
                        result = EOpenResult.GeneralFailure
                    End If

                    If Not SafeCloseFileStream(file) Then
                        result = EOpenResult.GeneralFailure
                    End If


                Catch ex As IO.IOException
                    result = EOpenResult.GeneralFailure
                Finally
                    If file IsNot Nothing Then file.Dispose()
                End Try

            End If

            If result = EOpenResult.OK Then
                eiRet = eiImg
            End If

            Return result

        End Function

        ''' <summary>
        ''' Dumps the whole user object root to a file chosen through the validator, leaving
        ''' locality as it is and using the main window as parent.
        ''' </summary>
        Friend Sub WriteWholeUserDataToDisk()
            Me.Att_DumpElementToFile_Validator(p_eiidUserObjectRoot, ELocalityPolicy.LeaveAsItIs, Me.m_main, EVolume.Load)
        End Sub

    End Class

End Namespace
