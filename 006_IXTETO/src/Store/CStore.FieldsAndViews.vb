' Adds locations, views, elements and field changes to the open store, persists "previous" lists
' and per-type views as registry values, checks licence and write permissions, and drives backup,
' restore and detaching. Most database work follows one pattern: StartWriteSession, convert the
' session id with idSessionToEor, do the work only if that gives OK, then EndWriteSession. A
' failed EndWriteSession turns whatever result was reached into Disconnected. Helpers ending in
' _AW expect that session to be open already, and each has a wrapper here that opens it. Element
' creation and field changes go through transactions; image merging runs in a session first, then
' recalculates outside it.
Option Strict Off
Option Explicit On

Namespace Store
Partial Friend Class CStore
    Implements UI_Commands.ICmdHandler
    Implements general.IGarbageControl
    Implements UI_General.IWinName
    Implements Element.IPermissions
    Implements Storage.IMsgQueRentryManagement
    Implements Element.IDbCustomer
    Implements calc.IEnv

    'Bespoke type managers
    Friend m_zBespokeTypeManagers As New Microsoft.VisualBasic.Collection

    'Licence activation info

    'The storage channel the store is using
    '(we keep it incase we need methods unrelated to store

    'AttachToShell and Detatch
    Friend m_AttatchResult_proponly As Storage.EAttachState = Storage.EAttachState.NotAttached

    Private m_iCurrentActionID As Integer = -1
    Private m_iNextActionID As Integer = 1

    'Help ( not stored in DB)
    Friend m_sHelpRootTreeAddress As String = ""

    'Possbile semaphore for adding to files
    Private m_ifilesDataDictionaryemaphore As Integer = -1

    Private m_zEnvPropDefs As New Microsoft.VisualBasic.Collection

    Friend m_bPrintGarbageCycle As Boolean = True
    Private m_iDataBaseSessionId As Integer = -1

    Private m_iDataDictionaryVersionAtLastUpdate As Integer = -1

    Private m_sWinName As String = ""

    'Prevent multiple alerts regarding the same system recalculation
    'and the frequency of recalculation
    '(In the store since data base instances are not closed practically on windws opening
    Private m_GlobalRecalculateionSuspensionCounter As Integer = 0

    'Dictates user involvement in global recalculation policies
    Private m_GlobalRecalculationUserPolicy As EGlobalRecalculationUserPolicy = EGlobalRecalculationUserPolicy.Automatic

    Private m_bGlobalRecalculationMissed As Boolean = False

    Private m_bHiddenFieldsVisible As Boolean = False

    'Supress the store from collecting garbage
    Private m_iGarbageCollecitonSuspensionLevel As Integer = 0

    'Logged on times??
    Friend m_datetimeLoggedOnNow As Date = Now

    'Undo list
    Private m_ztUndoRedoList As New Microsoft.VisualBasic.Collection
    ''' <summary>
    ''' Starts at 1, the first index of a Microsoft.VisualBasic.Collection such as the undo list
    ''' above.
    ''' </summary>
    Private m_indexUndo As Integer = 1
    Private m_bCollectingGarbage As Boolean = False

    ''' <summary>
    ''' Shows the location-setup dialog modally, seeded with the target's reference and the caller's
    ''' globality. Only an OK result overwrites the ByRef name and globality, so after Cancel or a
    ''' disk error the caller's values stay as they were. The dialog's result is returned in every
    ''' case.
    ''' </summary>
    Friend Function GetLocationDetailsFromUser(ByVal eiidTarget As Element.CEIID, ByVal formParent As System.Windows.Forms.Form, ByRef sLocationName As String, ByRef LocationGlobality As Reports.EGlobality) As UI_General.EGenericDlgResult
        Dim DlgLocationSetup As UI_Shortcuts.WGenericDlg_LoactionSetup
        Dim sTreePath As String = modLink.EiidTargetAndSubFieldDefAndEiidRootToTreeAddress(eiidTarget, Nothing, Nothing)
        DlgLocationSetup = New UI_Shortcuts.WGenericDlg_LoactionSetup(Me, eiidTarget.p_sReference, LocationGlobality)

        DlgLocationSetup.ShowDialog(formParent)
        If DlgLocationSetup.p_Result = UI_General.EGenericDlgResult.OK Then
            sLocationName = DlgLocationSetup.p_sName
            LocationGlobality = DlgLocationSetup.p_Globality
        End If
        GetLocationDetailsFromUser = DlgLocationSetup.p_Result
    End Function

    ''' <summary>
    ''' Maps the dialog outcome to an open result. OK adds the element to the locations list of the
    ''' display-manager folder for the chosen globality. Cancel gives GeneralFailure and
    ''' DiskAccessError gives Disconnected. Any other dialog result leaves the result OK with
    ''' nothing added.
    ''' </summary>
    Friend Function AddLocationToLocationsMenu_Att_Val(ByVal eiid As Element.CEIID, ByVal formParent As System.Windows.Forms.Form) As general.EOpenResult
        Dim Result As general.EOpenResult = general.EOpenResult.OK
        Dim dr As UI_General.EGenericDlgResult
        Dim sLocationName As String = ""
        ' Ambiguous is only the seed shown in the dialog; on OK the user's choice replaces it
        ' before the folder lookup.
        Dim LocationGlobality As Reports.EGlobality = Reports.EGlobality.Ambiguous
        dr = GetLocationDetailsFromUser(eiid, formParent, sLocationName, LocationGlobality)
        If dr = UI_General.EGenericDlgResult.OK Then
            Dim dmfLocation As Reports.CDisplayManagerFolder = GetDisplayManagerFolder(LocationGlobality)
            Result = dmfLocation.Att_EnsureEiidIsInLocationsList_Val(eiid, sLocationName)
            If Result = general.EOpenResult.OK Then
                ' Listeners are told only when the list update succeeded, with an id made from the
                ' name and the short form of the globality.
                OnLocationsChanged(New UI_Shortcuts.CLocID(sLocationName, UI_Shortcuts.CLocID.GlobalityToShortLoc(LocationGlobality)))
            End If
        ElseIf dr = UI_General.EGenericDlgResult.Cancel Then
            Result = general.EOpenResult.GeneralFailure
        ElseIf dr = UI_General.EGenericDlgResult.DiskAccessError Then
            Result = general.EOpenResult.Disconnected
        End If
        AddLocationToLocationsMenu_Att_Val = Result
    End Function

    ''' <summary>
    ''' Needs the write session that AddNewViewToDisplayManagement_Val_Att opens around it. An
    ''' invalid carrier gives GeneralFailure. A view whose name is already known to the manager is
    ''' not added again, and the result stays OK. A manager that cannot be obtained is treated as a
    ''' lost disk connection.
    ''' </summary>
    Friend Function AddNewViewToDisplayManagement_AW(ByVal vc As Reports.CViewCarrier, ByVal etContext As Element.CElementType, ByVal Globality As Reports.EGlobality, ByVal sError As String) As general.EOpenResult
        Dim Result As general.EOpenResult = general.EOpenResult.OK

        'UPGRADE_NOTE: Object dm may not be destroyed until it is garbage collected. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6E35BFF6-CD74-4B09-9689-3E1A43DF8969"'
        Dim dm As Reports.CDisplayManager = Nothing
        If vc.p_bIsVallid Then
            ' dm is read right after this call, so it is expected to be filled here; if it is
            ' still Nothing the store disconnects below.
            EnsureDisplayManager_AW(etContext, Globality, dm)
            general.gAssert((Not dm Is Nothing), "")
            If Not dm Is Nothing Then
                If Not dm.IsView(vc.m_sName) Then
                    Result = dm.AddView_AW(vc)
                End If
            Else
                ' Reports the disk error to the storage channel before returning Disconnected, so
                ' the failure is not only local to this call.
                m_dbs.DisconnectFromDiskError()
                Result = general.EOpenResult.Disconnected
            End If
        Else
            Result = general.EOpenResult.GeneralFailure
        End If
        AddNewViewToDisplayManagement_AW = Result
    End Function

    ''' <summary>
    ''' Session wrapper for AddNewViewToDisplayManagement_AW. If the session cannot start, the
    ''' converted session id is returned and no view work is attempted.
    ''' </summary>
    Friend Function AddNewViewToDisplayManagement_Val_Att(ByVal vc As Reports.CViewCarrier, ByVal etContext As Element.CElementType, ByVal Globality As Reports.EGlobality, ByRef sError As String) As general.EOpenResult
        Dim idSession As Integer
        Dim Result As general.EOpenResult = general.EOpenResult.OK
        idSession = m_dbs.StartWriteSession(True)
        Result = general.modSession.idSessionToEor(idSession)
        If Result = general.EOpenResult.OK Then
            Result = AddNewViewToDisplayManagement_AW(vc, etContext, Globality, sError)
            ' Ending the session runs even when the inner call failed. A failed end replaces that
            ' earlier result with Disconnected.
            If Not m_dbs.EndWriteSession(idSession) Then
                Result = general.EOpenResult.Disconnected
            End If
        End If
        AddNewViewToDisplayManagement_Val_Att = Result
    End Function

    Friend Sub DisposeOfGarbage(ByVal idMark As Integer, ByVal iChangeId As Integer)
        m_dbs.DisposeOfGarbage(idMark, iChangeId)
    End Sub

    ''' <summary>
    ''' When the licence is not ReadWrite and review is allowed, the user first goes through the
    ''' running-rights dialog. The licence state is then read again, together with the local user
    ''' permission check. VB's And does not short-circuit, so CheckLocalUserPermission runs even
    ''' when the licence already fails. Volume is Load when reviewing with the user and Quiet
    ''' otherwise.
    ''' </summary>
    Friend Function AffirmWritePermissions(ByVal UserPermissions As UI_User.EUserPermissions, Optional ByVal ReviewWithUser As EReviewWithUser = EReviewWithUser.Yes) As Boolean
        Dim bAllow As Boolean
        If (m_LicenceState <> ELicenceState.ReadWrite) And (ReviewWithUser = EReviewWithUser.Yes) Then
            Call ProccessLicenceAndInstallationInformation(m_main, modClient_public_2.EAllowQuit_Act.No)
        End If
        Dim Volume As Element.EVolume = Element.EVolume.Quiet
        If ReviewWithUser = EReviewWithUser.Yes Then
            Volume = Element.EVolume.Load
        End If
        bAllow = m_LicenceState = ELicenceState.ReadWrite And CheckLocalUserPermission(UserPermissions, Volume)
        AffirmWritePermissions = bAllow
    End Function

    ''' <summary>
    ''' Deactivates this client, then recomputes running rights using the logon time, not the
    ''' current time.
    ''' </summary>
    Friend Sub Deactivate()
        modClient_public.DeactivateThisClient(m_main)
        Call ReviewRunningRights(m_datetimeLoggedOnNow)
    End Sub

    ''' <summary>
    ''' Replaces m_ActivationInfo with the running rights evaluated at the given time.
    ''' </summary>
    Public Sub ReviewRunningRights(ByVal datetimeNow As Date)
        m_ActivationInfo = modClient_public.GetRunningRights(0, datetimeNow)
    End Sub

    ''' <summary>
    ''' Replaces m_ActivationInfo with the outcome of the interactive evaluation. It returns the
    ''' dialog-related flag that the evaluation fills in.
    ''' </summary>
    Friend Function ProccessLicenceAndInstallationInformation(ByVal formParent As System.Windows.Forms.Form, ByVal AllowQuit As modClient_public_2.EAllowQuit_Act) As Boolean
        Dim bDialogRelated As Boolean

        m_ActivationInfo = modClient_public_2.EvaluateRunningRightsWithUser(formParent, AllowQuit, bDialogRelated, m_datetimeLoggedOnNow)
        ProccessLicenceAndInstallationInformation = bDialogRelated
    End Function

    ''' <summary>
    ''' Reads a binary registry value made of records, each preceded by a Boolean True, with a False
    ''' terminating the list; UpdatePreviouss writes this format. Records fill aPrevious from index
    ''' 1, and iNum gets their count. For example, True,rec,True,rec,False fills slots 1 and 2 and
    ''' sets iNum to 2. The caller must size the array for every stored record. If the key or value
    ''' is missing, iNum and the array are left untouched.
    ''' </summary>
    Public Sub GetPreviuos(ByVal sRegKeyPrevious As String, ByVal aPrevious() As general.IPrevious, ByRef iNum As Integer, ByVal PreviousFactory As general.modGeneral.BrFactory)
        'UPGRADE_NOTE: Object keySettings may not be destroyed until it is garbage collected. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6E35BFF6-CD74-4B09-9689-3E1A43DF8969"'
        Dim keySettings As Microsoft.Win32.RegistryKey
        keySettings = Me.GetGenericSettingRegistryKey

        If Not (keySettings Is Nothing) Then
            Dim aPreviousBuf() As Byte
            aPreviousBuf = keySettings.GetValue(sRegKeyPrevious)
            If Not (aPreviousBuf Is Nothing) Then
                Dim iPos As Integer = 0
                Dim span As IO.MemoryStream
                Dim br As IO.BinaryReader
                span = New IO.MemoryStream(aPreviousBuf)
                br = New IO.BinaryReader(span)
                ' The loop depends on the False terminator to stop; the factory reads each
                ' record's body from the same reader.
                While (br.ReadBoolean = True)
                    aPrevious(iPos + 1) = PreviousFactory(br)
                    iPos = iPos + 1
                End While
                iNum = iPos
            End If
            keySettings.Close()
        End If
    End Sub

    ''' <summary>
    ''' Reloads the stored list into an array with usable slots 1 to 10 and lets
    ''' ReviewListOfPrevious merge the new entry and adjust the count. It then writes every entry
    ''' back in the True-prefixed, False-terminated format that GetPreviuos reads. If the settings
    ''' key cannot be opened, nothing is saved.
    ''' </summary>
    Public Sub UpdatePreviouss(ByVal sRegkey As String, ByVal Previuos As general.IPrevious, ByVal brFactory As general.modGeneral.BrFactory)
        Dim zPreviouss(10) As general.IPrevious
        Dim aBuffer() As Byte
        Dim bw As IO.BinaryWriter
        Dim i As Integer
        Dim iNumPreviouss As Integer = 0
        Me.GetPreviuos(sRegkey, zPreviouss, iNumPreviouss, brFactory)
        general.modGeneral.ReviewListOfPrevious(Previuos, zPreviouss, iNumPreviouss)
        Dim span As New IO.MemoryStream
        bw = New IO.BinaryWriter(span)
        For i = 1 To iNumPreviouss
            bw.Write(True)
            zPreviouss(i).WriteToBw_io(bw)
        Next i
        bw.Write(False)
        ' Rewinds the stream so the read below copies the whole serialized list from the start.
        span.Position = 0
        ' VB ReDim takes an upper bound, so the array is one byte longer than the stream. For an
        ' empty list the stream holds the single False byte and the buffer holds two bytes. The
        ' reader stops at that False, so the extra byte is never read.
        ReDim aBuffer(span.Length) ' enough
        span.Read(aBuffer, 0, span.Length)
        Dim key As Microsoft.Win32.RegistryKey
        key = Me.GetGenericSettingRegistryKey
        If Not key Is Nothing Then
            key.SetValue(sRegkey, aBuffer, Microsoft.Win32.RegistryValueKind.Binary)
            key.Close()
        End If
    End Sub

    ''' <summary>
    ''' Runs only when the store is fully attached; in any other state it returns OK without making
    ''' a backup. The backup record is incremented only after a successful backup, inside the same
    ''' write session.
    ''' </summary>
    Public Function Bakcup_val() As general.EOpenResult
        Dim res As general.EOpenResult = general.EOpenResult.OK
        Dim idSession As Integer
        If p_AttachState = storage.EAttachState.Attatched_Full Then
            idSession = p_db.StartWriteSession(True)
            res = general.modSession.idSessionToEor(idSession)
            If res = general.EOpenResult.OK Then
                res = p_db.p_WriteableSessionIterface.Backup_val()
                If res = general.EOpenResult.OK Then
                    p_DbInfo.IncBackupRecord_AW()
                End If
                If Not p_db.EndWriteSession(idSession) Then
                    res = general.EOpenResult.Disconnected
                End If
            End If
        End If
        Bakcup_val = res
    End Function

    Public Sub EnsureWithdrawnFromStorage()
        If Not m_dbs Is Nothing Then
            m_dbs.WidthdrawFromStorage()
        End If
    End Sub
    ''' <summary>
    ''' Restore flow: list the available backups, let the user pick one, confirm twice, withdraw
    ''' from storage, restore from the chosen folder, then disconnect. Any refusal along the way
    ''' gives CancelledByUser. An empty list (Nothing) gives GeneralFailure with a message. Success
    ''' and GeneralFailure-with-text are reported to the user at the end.
    ''' </summary>
    Public Function Restore_val(ByVal formParent As System.Windows.Forms.Form) As general.EOpenResult
        'UPGRADE_NOTE: Object dlgboxAccess may not be destroyed until it is garbage collected. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6E35BFF6-CD74-4B09-9689-3E1A43DF8969"'
        Dim dlgboxAccess As backup.WGenericDlg_Restore
        Dim res As general.EOpenResult = general.EOpenResult.OK
        Dim sErr As String = ""
        Dim sFileNameFolder As String = ""
        Dim zBackups() As backup.CBackup = Nothing
        ' Listing backups needs some attachment, even without infrastructure; a detached store
        ' fails here without a message, because sErr is still empty.
        If (p_AttachState <> storage.EAttachState.NotAttached) Then
            res = m_storageAttached.GetListOfAvailableBackups(zBackups, sErr)
        Else
            res = general.EOpenResult.GeneralFailure
        End If
        If res = general.EOpenResult.OK Then
            If Not (zBackups Is Nothing) Then
                dlgboxAccess = New backup.WGenericDlg_Restore(Me, zBackups)
                If dlgboxAccess.GetResult(formParent) = UI_General.EGenericDlgResult.OK Then
                    If UI_General.modUI_General.MyMsgBox("No one else must be connected to this database during restore or corruption may occur.", MsgBoxStyle.OkCancel, "Important!", Nothing) = MsgBoxResult.Ok Then
                        If UI_General.modUI_General.MyMsgBox("The current data set will be overwritten in this process. Do you wish to continue?", MsgBoxStyle.YesNo, "Warning!", Nothing) = MsgBoxResult.Yes Then
                            sFileNameFolder = dlgboxAccess.p_bkSelected.m_sFolder
                            ' The store is withdrawn from storage before the restore overwrites
                            ' the data set. It is disconnected afterwards whatever the restore
                            ' returned, and the result of that disconnect is not kept.
                            EnsureWithdrawnFromStorage()

                            If (m_AttatchResult <> storage.EAttachState.NotAttached) Then
                                res = m_storageAttached.RestoreFrom_val(sFileNameFolder, sErr)
                            End If
                            Call DisconnectFromDb_Val(element.EVolume.Load, "")
                        Else
                            res = general.EOpenResult.CancelledByUser
                        End If
                    Else
                        res = general.EOpenResult.CancelledByUser
                    End If
                Else
                    res = general.EOpenResult.CancelledByUser
                End If
            Else
                res = general.EOpenResult.GeneralFailure
                sErr = "No backups are available."
            End If
        End If
        If res = general.EOpenResult.OK Then
            UI_General.modUI_General.MyMsgBox("Database restored from '" & sFileNameFolder & "'", MsgBoxStyle.OkOnly, "", Nothing)
        ElseIf (res = general.EOpenResult.GeneralFailure And sErr <> "") Then
            UI_General.modUI_General.MyMsgBox(sErr, MsgBoxStyle.OkOnly, "", Nothing)
        End If
        Restore_val = res
    End Function

    ''' <summary>
    ''' Brings the store down to at most a shell attachment. NotAttached reports Disconnected, and a
    ''' shell-only attachment stays as it is with OK. A full attachment is detached, and Detatch's
    ''' result is returned.
    ''' </summary>
    Public Function EnsureAttatchedToNoMoreThanToShell() As general.EOpenResult
        EnsureAttatchedToNoMoreThanToShell = general.EOpenResult.OK
        Select Case m_AttatchResult
            Case storage.EAttachState.NotAttached
                EnsureAttatchedToNoMoreThanToShell = general.EOpenResult.Disconnected
            Case storage.EAttachState.Attatched_NoInfrastructure
            Case storage.EAttachState.Attatched_Full
                EnsureAttatchedToNoMoreThanToShell = Detatch()
        End Select
    End Function

    ''' <summary>
    ''' Builds a new collection of the user root's CompRefCol fields whose referenced element type
    ''' exists in the data dictionary and is tagged "Enumeration". Fields whose referenced type
    ''' cannot be found are skipped. The result is empty, not Nothing, when no field matches.
    ''' </summary>
    Public Function GetEnumFields() As Microsoft.VisualBasic.Collection
        Dim zFieldEnum As Microsoft.VisualBasic.Collection
        zFieldEnum = New Microsoft.VisualBasic.Collection
        Dim kvp As KeyValuePair(Of Integer, element.CField)
        For Each kvp In p_eUserObjectRoot.m_zFields
            If kvp.Value.p_dt = calc.EDataType.CompRefCol Then
                Dim etRef As element.CElementType
                etRef = p_dd.GetElementType(kvp.Value.m_pd.m_uidRefElementType)
                If Not etRef Is Nothing Then
                    If etRef.IsTag("Enumeration") Then
                        zFieldEnum.Add(kvp.Value)
                    End If
                End If
            End If
        Next kvp
        GetEnumFields = zFieldEnum
    End Function

    Public Function GetEnumField(ByVal uidEt As Long) As Element.CField
        GetEnumField = m_dbs.GetEnumField(uidEt)
    End Function

    ''' <summary>
    ''' Returns Nothing when no display manager exists for the type and globality. Otherwise the
    ''' manager resolves the name and source.
    ''' </summary>
    Public Function GetView(ByVal etContext As Element.CElementType, ByVal sView As String, ByVal ViewSource As Reports.EViewSource, ByVal Globality As Reports.EGlobality) As Reports.CViewCarrier
        Dim dm As Reports.CDisplayManager
        GetView = Nothing
        dm = GetDisplayManager(etContext, Globality)
        If Not dm Is Nothing Then
            GetView = dm.GetView(sView, ViewSource)
        End If
    End Function

    ''' <summary>
    ''' Deletes a named view inside a write session. An invalid element type gives GeneralFailure. A
    ''' missing display manager leaves the result OK with nothing deleted. A failed session end
    ''' overrides the result with Disconnected.
    ''' </summary>
    Public Function DeleteView_val(ByVal etContext As Element.CElementType, ByVal sView As String, ByVal ViewSource As Reports.EViewSource, ByVal Globality As Reports.EGlobality) As general.EOpenResult
        Dim idSession As Integer
        Dim Result As general.EOpenResult = general.EOpenResult.OK
        Dim bDisplayManagerUpdated As Boolean = False
        idSession = m_dbs.StartWriteSession(True)
        Result = general.modSession.idSessionToEor(idSession)
        If Result = general.EOpenResult.OK Then
            If etContext.p_bIsVallid Then
                'UPGRADE_NOTE: Object dm may not be destroyed until it is garbage collected. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6E35BFF6-CD74-4B09-9689-3E1A43DF8969"'
                Dim dm As Reports.CDisplayManager = GetDisplayManager(etContext, Globality)
                If Not dm Is Nothing Then
                    Result = dm.DeleteView_AW(sView, ViewSource)
                    bDisplayManagerUpdated = (Result = general.EOpenResult.OK)
                End If
            Else
                Result = general.EOpenResult.GeneralFailure
            End If
            If Not m_dbs.EndWriteSession(idSession) Then
                Result = general.EOpenResult.Disconnected
            End If
        End If
        DeleteView_val = Result
    End Function


    ''' <summary>
    ''' Only a full attachment is closed, quietly and without raising the disconnected event; the
    ''' result is OK in every case.
    ''' </summary>
    Public Function Detatch() As general.EOpenResult
        Dim Result As general.EOpenResult
        Result = general.EOpenResult.OK
        If m_AttatchResult = storage.EAttachState.Attatched_Full Then
            Call EnsureDbClosed(element.EVolume.Quiet, "", Element.ERaiseDisconnectedEvent.No)
        End If
        Detatch = Result
    End Function

    ''' <summary>
    ''' VB runs the field initializers right after MyBase.New, so the bespoke-manager collection
    ''' already exists when these two registrations run.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Call RegisterABespokeTypeManager(New UI_File.CBespokeTypeManager_File)
        Call RegisterABespokeTypeManager(New UI_DocText.CBespokeTypeManager_DocText)
    End Sub

    Friend Sub SetRootHelpAddress(ByVal sHelpRootTreeAddress As String)
        m_sHelpRootTreeAddress = sHelpRootTreeAddress
    End Sub

    ''' <summary>
    ''' Unlike p_sLocalUser below, this has no Nothing guard, so m_LocalUser must be set before it
    ''' is read.
    ''' </summary>
    Friend ReadOnly Property p_idLocalUser() As Integer
        Get
            p_idLocalUser = m_LocalUser.p_id
        End Get
    End Property


    ''' <summary>
    ''' The result is OK in every case, so callers can tell whether the "Roots" field was found only
    ''' by checking fUserRoots.
    ''' </summary>
    Friend Function Try_GetUserRootsField(ByRef fUserRoots As Element.CField) As general.ETryOpenResult
        fUserRoots = p_eSystem.p_field("Roots")
        Try_GetUserRootsField = general.ETryOpenResult.OK
    End Function

    Friend ReadOnly Property p_sLocalUser() As String
        Get
            If Not (m_LocalUser Is Nothing) Then
                p_sLocalUser = m_LocalUser.p_sName
            Else
                p_sLocalUser = ""
            End If
        End Get
    End Property

    ''' <summary>
    ''' Turns a sibling and a relative position into a sibling position for the overload that takes
    ''' an integer. A sibling that is not a child of eParent is dropped, and then -999 is passed
    ''' through. Above uses the sibling's position clamped to at least 1, Below uses it unchanged,
    ''' and any other value gives -1. Example: a sibling at position 0 gives 1 for Above and 0 for
    ''' Below. If the parent has no field with that id, nothing is added and the result stays OK.
    ''' </summary>
    Friend Function AddNewElementViaTransaction_Val(ByVal eParent As Element.CElement, ByVal fidParent As Integer, ByVal etNew As Element.CElementType, ByVal BackFields As CBackFields, ByVal eSibling As Element.CElement, ByVal srp As ESiblingRelativePosition, ByVal cm As GenericUI.ECreationMode, ByVal eiidRef As Element.CEIID, ByVal formParent As System.Windows.Forms.Form, ByVal PostCreationHandler As Action_PostInitialElementCreation_PreSessionClosureHandler) As general.EOpenResult
        Dim field As Element.CField
        Dim iPos As Integer
        Dim res As general.EOpenResult = general.EOpenResult.OK

        If Not eSibling Is Nothing Then
            If eSibling.p_eParent IsNot eParent Then
                eSibling = Nothing
            End If
        End If
        If eSibling Is Nothing Then
            res = AddNewElementViaTransaction_Val(eParent, fidParent, etNew, BackFields, -999, cm, eiidRef, formParent, PostCreationHandler)
        Else
            If (eSibling.p_eParent Is eParent) Then
                field = eParent.p_field(fidParent)
                If Not (field Is Nothing) Then
                    Dim iSibling As Integer = eSibling.p_iSiblingPos
                    iPos = -1
                    If (srp = ESiblingRelativePosition.Above) Then
                        iPos = iSibling
                        If (iPos < 1) Then
                            iPos = 1
                        End If
                    ElseIf (srp = ESiblingRelativePosition.Below) Then
                        iPos = iSibling
                    End If
                    res = AddNewElementViaTransaction_Val(eParent, fidParent, etNew, BackFields, iPos, cm, eiidRef, formParent, PostCreationHandler)
                End If
            End If
        End If
        AddNewElementViaTransaction_Val = res
    End Function

    ''' <summary>
    ''' Needs an occupied host id, otherwise GeneralFailure. The value goes into a field image with
    ''' low strictness, is queued as a single ChangeFields action in a new transaction, and is
    ''' committed at Load volume. The commit's code is mapped so that OK, DataBaseDisconnected and
    ''' CancelledByUser keep their meaning; any other code becomes GeneralFailure.
    ''' </summary>
    Friend Function ChangeFieldViaTransaction_val(ByVal eiidHost As Element.CEIID, ByVal fdTarget As Element.CFieldDef, ByVal value As Object) As general.EOpenResult
        Dim res As general.EOpenResult
        If eiidHost.p_bIsOccupied() Then
            Dim fimg As Element.CFieldImg
            fimg = New Element.CFieldImg(fdTarget)
            fimg.SetWithObject(value, Element.CFieldImg.EStrictness.Low)
            Dim t As CTransaction
            t = Transaction_Open()
            t.AddAction_ChangeFields(eiidHost, fimg)
            Select Case Transaction_Commit_Att_Vali(t, Element.EVolume.Load, "").p_NRC
                Case eNRC.OK
                    res = general.EOpenResult.OK
                Case eNRC.DataBaseDisconnected
                    res = general.EOpenResult.Disconnected
                Case eNRC.CancelledByUser
                    res = general.EOpenResult.CancelledByUser
                Case Else
                    res = general.EOpenResult.GeneralFailure
            End Select
        Else
            res = general.EOpenResult.GeneralFailure
        End If
        ChangeFieldViaTransaction_val = res
    End Function

    ''' <summary>
    ''' Three phases. First the image's children go onto the user root inside a write session; with
    ''' no user root this is skipped and the result stays OK. Then, after the session has closed, a
    ''' data-dictionary image ensures calculations for the created elements and applies its changes.
    ''' A non-empty error string from that step gives GeneralFailure. Finally, only on success, each
    ''' type's Sheet_Instance view is read from the registry and written back.
    ''' </summary>
    Public Function ApplyImageChilrenToRootAndEnsureCalcs(ByVal eimgRoot As Element.CElementImg, ByVal zCreatedImgs As System.Collections.ObjectModel.Collection(Of Element.CCreatedImg)) As general.EOpenResult
        Dim idSession As Integer
        Dim res As general.EOpenResult = general.EOpenResult.OK
        idSession = p_db.StartWriteSession(True)
        res = general.modSession.idSessionToEor(idSession)
        If res = general.EOpenResult.OK Then
            If Not (p_eUserObjectRoot Is Nothing) Then
                res = ApplyImageChildrenToRoot_AW(eimgRoot, zCreatedImgs)
            End If
            If Not p_db.EndWriteSession(idSession) Then
                res = general.EOpenResult.Disconnected
            End If
        End If
        If res = general.EOpenResult.OK Then
            Dim mi As New UI_DataDesign.CDataDictionaryImg(p_dd, m_dbs)
            Dim errSink As String = ""
            errSink = mi.EnusureCalculationsRelatingToCreatedElements(zCreatedImgs)
            Dim bShowErr As general.EErrorDisplayedToUser
            ' An empty string from the calculation step means no error; only then are the
            ' dictionary changes applied.
            If errSink = "" Then
                bShowErr = general.EErrorDisplayedToUser.No
                res = mi.ApplyChanges_Att_Vali(Me, p_dd, element.EVolume.Load, bShowErr)
                If Not (res = general.EOpenResult.OK) Then
                    errSink = "Error During Merge"
                End If
            Else
                res = general.EOpenResult.GeneralFailure
            End If

            If (res = general.EOpenResult.OK) Then
                Dim vc As Reports.CViewCarrier
                Dim et As element.CElementType
                ' Walks every element type in the dictionary. Types with no stored Sheet_Instance
                ' view are skipped, because GetViewFromRegistry returns Nothing for them.
                Dim tr As System.Collections.IDictionaryEnumerator = p_dd.m_zTypes.GetEnumerator
                While tr.MoveNext
                    et = tr.Current
                    vc = GetViewFromRegistry(Me, et, CStore.EViewRegistryType.Sheet_Instance, "")
                    If Not vc Is Nothing Then
                        If Not vc Is Nothing Then
                            ' The carrier was built with this same type as its context, so the
                            ' view is written back under the key it was read from.
                            PutViewToRegistry(Me, vc, vc.m_etContext, CStore.EViewRegistryType.Sheet_Instance, "")
                        End If
                    End If
                End While
            End If
        End If

        ApplyImageChilrenToRootAndEnsureCalcs = res
    End Function

    ''' <summary>
    ''' Stores three values under the ElementTypeViews_Instance subkey of the current database's
    ''' settings key, creating the subkey if needed. Value names are "&lt;type
    ''' uid&gt;.&lt;Buffer|Name|ViewType&gt;.&lt;registry type name&gt;&lt;suffix&gt;". For uid 42,
    ''' Sheet_Instance and no suffix, this gives "42.Buffer.Sheet_Instance". The view type is saved
    ''' as its integer value in text. A Nothing carrier or a missing settings key writes nothing.
    ''' </summary>
    Friend Shared Sub PutViewToRegistry(ByVal store As CStore, ByVal vc As Reports.CViewCarrier, ByVal etContext As Element.CElementType, ByVal ViewRegistryType As EViewRegistryType, Optional ByVal sSuffix As String = "")
        Dim key As Microsoft.Win32.RegistryKey
        Dim keyuid As Microsoft.Win32.RegistryKey
        If Not vc Is Nothing Then
            ' The name "***@@@***" is only expected on Tablet views, and the assert checks that
            ' before saving.
            If vc.m_sName = "***@@@***" Then
                general.gAssert(vc.m_ViewType = Reports.EViewType.Tablet, "")
            End If
            key = store.GetCurrentDbSettingRegistryKey
            If Not key Is Nothing Then
                keyuid = key.CreateSubKey("ElementTypeViews_Instance")
                If Not keyuid Is Nothing Then
                    keyuid.SetValue(etContext.m_uid.ToString & ".Buffer." & ViewRegistryType.ToString & sSuffix, vc.m_buffer, Microsoft.Win32.RegistryValueKind.Binary)
                    keyuid.SetValue(etContext.m_uid.ToString & ".Name." & ViewRegistryType.ToString & sSuffix, vc.m_sName, Microsoft.Win32.RegistryValueKind.String)
                    keyuid.SetValue(etContext.m_uid.ToString & ".ViewType." & ViewRegistryType.ToString & sSuffix, CInt(vc.m_ViewType).ToString, Microsoft.Win32.RegistryValueKind.String)
                    keyuid.Close()
                End If
                key.Close()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reverse of PutViewToRegistry, using the same value names. It returns Nothing when the
    ''' settings key, the subkey or the buffer value is missing. An empty view-type text gives None.
    ''' The carrier is built over a memory stream of the buffer with an empty name, and the stored
    ''' name is set afterwards. A missing name value becomes "" through CStr.
    ''' </summary>
    Friend Shared Function GetViewFromRegistry(ByVal store As CStore, ByVal etContext As Element.CElementType, ByVal ViewRegistryType As EViewRegistryType, Optional ByVal sSuffix As String = "") As Reports.CViewCarrier
        Dim key As Microsoft.Win32.RegistryKey
        Dim keyuid As Microsoft.Win32.RegistryKey
        Dim buffer() As Byte
        Dim sName As String
        Dim sViewType As String
        Dim rtypeView As Reports.EViewType
        GetViewFromRegistry = Nothing
        key = store.GetCurrentDbSettingRegistryKey
        If Not key Is Nothing Then
            keyuid = key.OpenSubKey("ElementTypeViews_Instance")
            If Not keyuid Is Nothing Then
                buffer = keyuid.GetValue(etContext.m_uid.ToString & ".Buffer." & ViewRegistryType.ToString & sSuffix)
                sName = CStr(keyuid.GetValue(etContext.m_uid.ToString & ".Name." & ViewRegistryType.ToString & sSuffix))
                sViewType = CStr(keyuid.GetValue(etContext.m_uid.ToString & ".ViewType." & ViewRegistryType.ToString & sSuffix))
                If Not (buffer Is Nothing) Then
                    Dim span As System.IO.Stream
                    rtypeView = Reports.EViewType.None
                    If sViewType <> "" Then rtypeView = CType(CInt(sViewType), Reports.EViewType)
                    span = New System.IO.MemoryStream(buffer)
                    GetViewFromRegistry = New Reports.CViewCarrier(store, "", etContext, rtypeView, span)
                    GetViewFromRegistry.m_sName = sName
                    If GetViewFromRegistry.m_sName = "***@@@***" Then
                        general.gAssert(GetViewFromRegistry.m_ViewType = Reports.EViewType.Tablet, "")
                    End If
                End If
                keyuid.Close()
            End If
            key.Close()
        End If
    End Function
    ''' <summary>
    ''' Does nothing and returns OK unless both the user root and the image exist. Children are
    ''' always placed as copies. Newly created images are collected in zCreatedImgs, and references
    ''' in a local list. Those references are post-processed against the created images only when
    ''' placement succeeded. Because the parameter is ByRef, a collection created here replaces the
    ''' caller's Nothing.
    ''' </summary>
    Public Function ApplyImageChildrenToRoot_AW(ByVal eimgRoot As Element.CElementImg, ByRef zCreatedImgs As System.Collections.ObjectModel.Collection(Of Element.CCreatedImg)) As general.EOpenResult
        Dim result As general.EOpenResult
        Dim zRefImgs As System.Collections.ObjectModel.Collection(Of Element.CRefImg)

        result = general.EOpenResult.OK
        If Not p_eUserObjectRoot Is Nothing And Not eimgRoot Is Nothing Then

            zRefImgs = New System.Collections.ObjectModel.Collection(Of Element.CRefImg)
            If zCreatedImgs Is Nothing Then
                zCreatedImgs = New System.Collections.ObjectModel.Collection(Of Element.CCreatedImg)
            End If
            result = p_eUserObjectRoot.ApplyImageChildren_AW(eimgRoot, Element.EPlacementMode.AllwaysCopy, zCreatedImgs, zRefImgs)
            If result = general.EOpenResult.OK Then
                Call Element.CElement.PostProcessImgRefs(zCreatedImgs, zRefImgs)
            End If
        End If

        ApplyImageChildrenToRoot_AW = result
    End Function

    ''' <summary>
    ''' Opens the file with no sharing, reads the root image leaving its locality as it is, and
    ''' closes the file before merging. If the file cannot be opened or holds no image, nothing is
    ''' applied and the result stays OK.
    ''' </summary>
    Public Function ApplyHomeChildren(ByVal sElementFile As String, ByVal zCreatedImgs As System.Collections.ObjectModel.Collection(Of Element.CCreatedImg)) As general.EOpenResult
        Dim result As general.EOpenResult
        Dim br As IO.BinaryReader
        Dim fs As IO.FileStream
        Dim eimgRoot As Element.CElementImg
        Dim sErr As String = ""

        result = general.EOpenResult.OK
        fs = general.modGeneral.SafeOpenFileStream(sElementFile, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.None, sErr)
        If Not fs Is Nothing Then
            br = New IO.BinaryReader(fs)
            eimgRoot = ReadElementImgFromBrFile(br, ELocalityPolicy.LeaveAsItIs)
            fs.Close()
            If Not eimgRoot Is Nothing Then
                result = ApplyImageChilrenToRootAndEnsureCalcs(eimgRoot, zCreatedImgs)
            End If
        End If

        ApplyHomeChildren = result
    End Function
    ''' <summary>
    ''' Builds the new content according to the creation mode, then always hands it, with the
    ''' current result, to ConcludeNewElementAddtionViaTransaction_val. This happens even when the
    ''' parent has no field with the given id; in that case the content is still Nothing.
    ''' </summary>
    Friend Function AddNewElementViaTransaction_Val(ByVal eParent As Element.CElement, ByVal fidParent As Integer, ByVal etQuick As Element.CElementType, ByVal BackFields As CBackFields, ByVal iSiblingPos As Integer, ByVal cm As GenericUI.ECreationMode, ByVal eiidSuppliedRef As Element.CEIID, ByVal formParent As System.Windows.Forms.Form, ByVal PostCreationHandler As Action_PostInitialElementCreation_PreSessionClosureHandler) As general.EOpenResult
        Dim AddedTo As Element.CField
        Dim res As general.EOpenResult = general.EOpenResult.OK
        Dim sErr As String = ""
        AddedTo = eParent.p_field(fidParent)
        Dim NewContent As CNewContent = Nothing
        Dim eimg As Element.CElementImg = Nothing
        If Not AddedTo Is Nothing Then
            If res = general.EOpenResult.OK Then
                'UPGRADE_NOTE: Object NewContent may not be destroyed until it is garbage collected. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6E35BFF6-CD74-4B09-9689-3E1A43DF8969"'
                Dim Agrtarget As Element.CElementType
                Agrtarget = AddedTo.m_pd.p_etRefType
                Select Case cm
                    ' Field-terms mode builds content from the back fields; without them the
                    ' content stays Nothing.
                    Case GenericUI.ECreationMode.FieldTerms
                        If Not BackFields Is Nothing Then
                            NewContent = New CNewContent(BackFields)
                        End If
                    Case GenericUI.ECreationMode.Load
                        Dim zLoaded As Microsoft.VisualBasic.Collection = New Microsoft.VisualBasic.Collection
                        If res = general.EOpenResult.OK Then
                            ' Load mode reads one image from disk, forcing its locality to
                            ' ForceToWeek. A failed load turns the list into Nothing and sets res,
                            ' which discards the content further down.
                            res = Att_LoadElementImgFromDisk(ELocalityPolicy.ForceToWeek, formParent, eimg)
                            If res = general.EOpenResult.OK Then
                                zLoaded.Add(eimg)
                            Else
                                zLoaded = Nothing
                            End If
                        End If
                        NewContent = New CNewContent(zLoaded)
                    Case GenericUI.ECreationMode.Quick
                        'UPGRADE_NOTE: Object zImgsOfatgtChm may not be destroyed until it is garbage collected. Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6E35BFF6-CD74-4B09-9689-3E1A43DF8969"'
                        Dim zImgsOfatgtChm As New Microsoft.VisualBasic.Collection
                        ' Quick mode makes one new image of the given type; without a type an
                        ' empty collection is passed on.
                        If Not etQuick Is Nothing Then
                            zImgsOfatgtChm = New Microsoft.VisualBasic.Collection
                            eimg = New Element.CElementImg(etQuick)
                            zImgsOfatgtChm.Add(eimg)
                        End If
                        NewContent = New CNewContent(zImgsOfatgtChm)
                    Case GenericUI.ECreationMode.ClipBoard
                        Dim zImgs As New Microsoft.VisualBasic.Collection
                        zImgs = ReadElementImgListFromClipboard(m_dbs)
                        If Not zImgs Is Nothing Then
                            ' Each clipboard image re-asserts the strength it already carries
                            ' before being used as content.
                            For Each eimgClip As Element.CElementImg In zImgs
                                eimgClip.AssertImageStrength(eimgClip.m_ImgStength)
                            Next eimgClip
                        End If
                        NewContent = New CNewContent(zImgs)
                    Case GenericUI.ECreationMode.Ref
                        Dim eiidAgrTarget As Element.CEIID
                        eiidAgrTarget = eiidSuppliedRef
                        ' Without a supplied reference the user browses for one. A selection
                        ' already in the field's reference list is ignored, which leaves no
                        ' target.
                        If eiidAgrTarget Is Nothing Then
                            Dim DlgRefBrowse As WGenericDlg_Browse
                            DlgRefBrowse = New WGenericDlg_Browse(Me, etQuick, "RowBrowse", Nothing)
                            If DlgRefBrowse.GetResult(formParent) = UI_General.EGenericDlgResult.OK Then
                                If Not AddedTo.IsEiidInRefList(DlgRefBrowse.p_eiidSelected) Then
                                    eiidAgrTarget = DlgRefBrowse.p_eiidSelected
                                End If
                            End If
                        End If
                        If Not eiidAgrTarget Is Nothing Then
                            Dim zImgsOfatgtChm As New Microsoft.VisualBasic.Collection
                            Dim etRef As Element.CElementType
                            Dim fimgRef As Element.CFieldImg
                            ' The new element is of the database's reference type, with its
                            ' reference field pointing at the target. Both the image and that
                            ' field are marked Stronge. Without a reference type the content is an
                            ' empty collection; without a target it stays Nothing.
                            etRef = p_db.p_etMetRef
                            If Not etRef Is Nothing Then
                                eimg = New Element.CElementImg(etRef)
                                fimgRef = eimg(Element.modElement.k_fidRef_Ref)
                                fimgRef.SetAgrRef(eiidAgrTarget)
                                eimg.m_ImgStength = element.EImgStength.Stronge
                                fimgRef.m_ImgStength = Element.EImgStength.Stronge
                                zImgsOfatgtChm.Add(eimg)
                            End If
                            NewContent = New CNewContent(zImgsOfatgtChm)
                        End If
                    Case Else
                        general.gStop()
                End Select
            End If

            ' Any failure while building content discards it, so the concluding step receives
            ' Nothing along with the failing result.
            If res <> general.EOpenResult.OK Then
                NewContent = Nothing
            End If

        End If

        res = ConcludeNewElementAddtionViaTransaction_val(NewContent, AddedTo, iSiblingPos, sErr, PostCreationHandler, res)

        AddNewElementViaTransaction_Val = res
    End Function

End Class
End Namespace
