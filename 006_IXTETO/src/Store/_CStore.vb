' Ties a data store object to the lifetime of a database session. It routes undo and redo
' commands, resets all per-connection state when the database disconnects, and runs a
' mark-and-sweep garbage collection over the element tree that is paused while the message queue
' is re-entered. The action classes capture a row's location and a deep image before deleting it,
' so undo can rebuild the row in place. Each do, redo or undo is checked first by a validation
' pass that returns the first failure as a CResult. A CManagementReview gathers the storage fields
' that were altered and the managed fields that were added during an action, so that managed
' tables can be reviewed afterwards.
Option Strict Off
Option Explicit On

Imports System.Collections.ObjectModel
Imports IXTETO.general
Imports IXTETO.general.modGeneral
Imports IXTETO.Store.modStore
Imports IXTETO.Element.modElement
Imports IXTETO.General.modGenerlPublic
Imports IXTETO.UI_General.modUI_General


Namespace Store
Partial Friend Class CStore
    Implements IXTETO.UI_Commands.ICmdHandler
    Implements IXTETO.general.IGarbageControl
    Implements IXTETO.UI_General.IWinName
    Implements IXTETO.Element.IPermissions
    Implements IXTETO.Storage.IMsgQueRentryManagement
    Implements IXTETO.Element.IDbCustomer
    Implements IXTETO.calc.IEnv


    ''' <summary>
    ''' Acts only when a focus target exists and FocusOn accepts it. For "ActionQue", command 1
    ''' redoes through the validator, 0 undoes, and any other id stops through gStop. Every other
    ''' sID is ignored.
    ''' </summary>
    Public Sub DoCommand_Val(ByVal sID As String, ByVal CmdId As Integer, ByVal context As Object) Implements IXTETO.UI_Commands.ICmdHandler.DoCommand_Val
        If m_focusTarget IsNot Nothing AndAlso FocusOn(m_focusTarget) Then
            Select Case sID
                Case "ActionQue"
                    Select Case CmdId
                        Case 1
                            Cmd_Redo_Validator()
                        Case 0
                            Cmd_Undo()
                        Case Else
                            gStop()
                    End Select
            End Select
        End If
    End Sub


    ''' <summary>
    ''' Returns every per-connection field to its unconnected value: objects become Nothing, strings
    ''' become "", and session ids become -1. The undo/redo list is cleared as well, so no action
    ''' recorded against the dropped session can be replayed later.
    ''' </summary>
    Private Sub ClearConnectionMembers()
        'AW(save information)
        m_transcationOpen = Nothing
        ' With no current action, the next action id starts at 1, as it does in a fresh session.
        m_iCurrentActionID = -1
        m_iNextActionID = 1
        m_zLocalUserPermissionsSummary = Nothing
        m_LocalUser = Nothing
        m_sDataBaseID = ""
        m_DisplayManagerFolder_Global = Nothing
        m_DisplayManagerFolder_LocalUser = Nothing
        m_sHelpRootTreeAddress = ""
        m_eUserManager = Nothing
        m_UserManager = Nothing
        m_eDbInfo = Nothing
        m_dbs = Nothing
        m_iDataBaseSessionId = -1
        m_iDataDictionaryVersionAtLastUpdate = -1
        m_DbInfo = Nothing
        m_storageAttached = Nothing
        Transaction_ClearUndoRedoList()
        m_focusTarget = Nothing
    End Sub


    ''' <summary>
    ''' The order matters here. The undo/redo list is dropped first, then storage is detached using
    ''' the reason carried in the event, then the members are cleared. A message box appears only
    ''' for a non-empty reason, and listeners are told last, when the store is already in its
    ''' unconnected state.
    ''' </summary>
    Private Sub m_db_Event_Disconnected(ByVal sender As Object, ByVal e As IXTETO.general.CEventArgs_ObjReturn) Handles m_dbs.Event_Disconnected
        'these control could leak memory if the window is shut. 

        Transaction_ClearUndoRedoList()
        EnsureStorageDisconnected(CStr(e.m_objReturn))

        ClearConnectionMembers()

        If e.m_objReturn IsNot Nothing Then
            Select Case CStr(e.m_objReturn)
                ' An empty reason string is a quiet disconnect and shows no box.
                Case ""
                Case Else
                    MyMsgBox("Disconnecting from data base.", MsgBoxStyle.OkOnly, CStr(e.m_objReturn), Nothing)
            End Select
        End If
        OnDbDisconnected()
    End Sub


    ''' <summary>
    ''' Mark-and-sweep pass. Each reachable root is marked with a fresh cycle id, then
    ''' DisposeOfGarbage removes what this pass did not mark. The pass does nothing when there is no
    ''' database or no system element, while collection is suspended, or while a pass is already
    ''' running, which guards against re-entry.
    ''' </summary>
    Friend Sub GarbageCollect()
        Dim NextCid As Integer
        Dim iNextChangeId As Integer

        If m_dbs Is Nothing Then
            Exit Sub
        End If
        If p_bIsGarbageCollectionSuspended = False And m_bCollectingGarbage = False Then


            If m_dbs.m_eSystem Is Nothing Then
                Exit Sub
            End If

            NextCid = m_dbs.GetNextChangeId() 'if the action function is to change a garbage collection single the confirm will increase nextcid so the garbage collection can be removed with an undo

            ' Set before any listener or marking code runs, so a nested call to GarbageCollect
            ' during the pass returns at once.
            m_bCollectingGarbage = True
            Dim ev As New CEventArgs_GarbageCollecton
            ' Advancing the cycle first gives this pass its own mark id. The same id is later
            ' handed to DisposeOfGarbage to tell live elements from the rest.
            p_db.AdvanceIdCycle()
            ev.m_idMark = p_db.GetUpdateCycleId(EWithRecalculation.Yes)
            If m_bPrintGarbageCycle Then
                LogLine(ell.Verbose, "Garbage Collection Started - " & ev.m_idMark.ToString)
            End If

            ' Listeners receive the mark id before the built-in roots are marked.
            OnCollectingGarbage(ev)

            Dim uae As New calc.CUpdateArgs(ev.m_idMark, calc.EUpdateFlags.Calculate)

            ' Everything under the system "Roots" field, at every depth, counts as live.
            m_dbs.m_eSystem.p_field("Roots").MarkChildrenAsNonGarbage(uae, Element.EAllDescendants.Yes)

            If m_eDbInfo IsNot Nothing Then
                m_eDbInfo.MarkAsNonGarbage(uae, Element.EAllDescendants.Yes)
            End If

            ' The user root itself is marked without its descendants. Only its composite
            ' collections whose referenced element type is tagged "Enumeration" get their direct
            ' children marked here.
            If p_eUserObjectRoot IsNot Nothing Then
                p_eUserObjectRoot.MarkAsNonGarbage(uae, Element.EAllDescendants.No)

                For Each kvp As KeyValuePair(Of Integer, Element.CField) In p_eUserObjectRoot.m_zFields
                    If kvp.Value.p_dt = calc.EDataType.CompRefCol AndAlso kvp.Value.m_pd.m_uidRefElementType <> 0 Then
                        Dim et As Element.CElementType = p_dd.GetElementType(kvp.Value.m_pd.m_uidRefElementType)
                        If et IsNot Nothing Then
                            If et.IsTag("Enumeration") Then
                                kvp.Value.MarkChildrenAsNonGarbage(uae, Element.EAllDescendants.No)
                            End If
                        End If

                    End If
                Next kvp
            End If

            If m_eUserManager IsNot Nothing Then
                m_eUserManager.MarkAsNonGarbage(uae, Element.EAllDescendants.Yes)
            End If


            ' The sweep takes both the mark and the change id captured before marking began.
            DisposeOfGarbage(ev.m_idMark, NextCid)

            GC.Collect() 'This will currently make the elements with no reference count go away now. We should never call GC.collect normally.

            If m_bPrintGarbageCycle Then
                LogLine(ell.Verbose, "Garbage Collection Ended - " & ev.m_idMark.ToString)
            End If

            m_bCollectingGarbage = False

        End If
    End Sub


    ''' <summary>
    ''' Unregisters whatever name SetWinName last stored.
    ''' </summary>
    Public Sub ClearWinName() Implements IXTETO.UI_General.IWinName.ClearWinName
        IXTETO.Macro.Macro.g_MacroManager.UnRegisterWindow(m_sWinName)
    End Sub


    ''' <summary>
    ''' Stores the name before registering, so that ClearWinName later unregisters under the same
    ''' name.
    ''' </summary>
    Sub SetWinName(ByVal sWinName As String) Implements IXTETO.UI_General.IWinName.SetWinName
        m_sWinName = sWinName
        IXTETO.Macro.Macro.g_MacroManager.RegisterWindow(Me, m_sWinName)
    End Sub


    ''' <summary>
    ''' After forwarding the event, a write session also checks, through IsEiidOccupied, the element
    ''' referenced by the user root's "AAAs" field. The check runs only when that field exists and
    ''' is open, and it is called for its effect alone, since no result is kept.
    ''' </summary>
    Private Sub m_dbs_Event_SessionAction(ByVal sender As Object, ByVal e As IXTETO.Element.CEventArgs_SessionAction) Handles m_dbs.Event_SessionAction
        OnSessionAction(e)

        If e.m_SessionEventDesc.m_SessionType = ESessionType.Write Then
            If p_eUserObjectRoot IsNot Nothing Then
                Dim AAA As Element.CField = p_eUserObjectRoot.p_field("AAAs")
                If AAA IsNot Nothing Then
                    If AAA.p_bIsOpen Then
                        Element.IsEiidOccupied(AAA.p_eiidRef)
                    End If
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Pairs with ReenteringMsgQue. The value it returned must be passed back here so that garbage
    ''' collection resumes.
    ''' </summary>
    Public Sub LeftMsqQue(ByVal isl As Integer) Implements IXTETO.Storage.IMsgQueRentryManagement.LeftMsqQue
        ResumeGarbageCollection(isl)
    End Sub

    ''' <summary>
    ''' Suspends garbage collection while the message queue is re-entered and hands back the value
    ''' that LeftMsqQue needs to resume it.
    ''' </summary>
    Public Function ReenteringMsgQue() As Integer Implements IXTETO.Storage.IMsgQueRentryManagement.ReenteringMsgQue
        Dim cs As Integer
        cs = SuspendGarbageCollection()
        Return cs
    End Function

#Region "Storage"
    ''' <summary>
    ''' Relays the storage-withdrawal event from m_dbs to this store's own subscribers.
    ''' </summary>
    Friend Event Event_WithdrawFromStorage As Event_WithdrawFromStorageEventHandler

    Sub OnWithdrawnFromStorage()
        RaiseEvent Event_WithdrawFromStorage()
    End Sub

    Private Sub m_dbs_Event_WithdrawnFromStorage(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_dbs.Event_WithdrawnFromStorage
        OnWithdrawnFromStorage()
    End Sub
#End Region




    Public Enum ECommitFailureResponse
        AbandonTransaction
        None
    End Enum


    Public Enum EAllwaysShow
        Yes
        No
        Never
    End Enum



    Friend Enum EViewRegistryType
        None
        Sheet_Instance
        Sheet_Table
    End Enum

    Public Enum ETryFindResults
        Failed
        OK
        NoReadableSession
        HasNotBeenCreatedYet
    End Enum


    Public Enum ELocalityPolicy
        ForceToRemote
        LeaveAsItIs
        ForceToWeek
    End Enum

    Public Enum EActionType
        Wet
        Dry
    End Enum

    Public Enum EReviewWithUser
        Yes
        No
    End Enum

    Public Enum EValidateTypes
        Yes
        No
    End Enum

    Public Enum EDiskAccessResult
        OK
        RecoverableError
        DisconnectableError
    End Enum

    ''' <summary>
    ''' Read and write view of the store's database-info element, limited to its backup fields. Its
    ''' validity depends on a live, connected p_db.
    ''' </summary>
    Class CDbInfo
        Private m_store As CStore
        Public Sub New(ByVal store As CStore)
            m_store = store
        End Sub

        Friend ReadOnly Property p_eDbInfo As Element.CElement
            Get
                Return m_store.m_eDbInfo
            End Get
        End Property

        ''' <summary>
        ''' True only when the store, its database and that database's connection all exist.
        ''' </summary>
        Friend ReadOnly Property p_bIsVallid As Boolean
            Get
                Return m_store IsNot Nothing AndAlso m_store.p_db IsNot Nothing AndAlso m_store.p_db.p_bIsConnected
            End Get
        End Property

        ''' <summary>
        ''' When the view is not valid, the write is skipped without any error.
        ''' </summary>
        Friend Sub SetBackupProperties_AW(ByVal bEnabled As Boolean)
            If p_bIsVallid Then
                p_eDbInfo.p_fval_bool("Backup_Enabled") = bEnabled
            End If
        End Sub

        ''' <summary>
        ''' Has no validity check. It stamps the current UTC time and raises the backup id by one,
        ''' so an id of 4 becomes 5.
        ''' </summary>
        Friend Sub IncBackupRecord_AW()
            p_eDbInfo.p_fval_date("Backup_Latest_DateTime") = Now.ToUniversalTime
            p_eDbInfo.p_fval_int32("Backup_Latest_Id") = p_eDbInfo.p_fval_int32("Backup_Latest_Id") + 1
        End Sub

        Public ReadOnly Property p_bIsBackup_Enabled As Boolean
            Get
                If p_bIsVallid Then
                    Return p_eDbInfo.p_fval_bool("Backup_Enabled")
                Else
                    ' Returning Nothing from a Boolean property yields False.
                    Return Nothing
                End If
            End Get
        End Property

        Public ReadOnly Property p_Backup_Latest_utc As Date
            Get
                If p_bIsVallid Then
                    Return p_eDbInfo.p_fval_date("Backup_Latest_DateTime")
                Else
                    ' Returning Nothing here yields the default Date value, Date.MinValue, not a
                    ' null.
                    Return Nothing
                End If
            End Get
        End Property

        Public ReadOnly Property p_Backup_Latest_id As Integer
            Get
                If p_bIsVallid Then
                    Return p_eDbInfo.p_fval_int32("Backup_Latest_Id")
                Else
                    ' Returning Nothing here yields 0, which a caller cannot tell apart from a
                    ' stored id of 0.
                    Return Nothing
                End If
            End Get
        End Property

    End Class

    Friend Delegate Sub Event_WithdrawFromStorageEventHandler()

End Class


''' <summary>
''' Deletion action. Do and redo both take the row out, while undo rebuilds it from the image saved
''' at deletion.
''' </summary>
Class CActionElement_Delete
    Inherits CActionElement
    Implements IAction

    ''' <summary>
    ''' A delete resolves to a single action, itself, returned in a one-item Collection.
    ''' </summary>
    Public Function ResolveToAction_AR() As Collection Implements IAction.ResolveToAction_AR
        'this is just because I have this method a few places

        Dim finalActionList As New Collection
        finalActionList.Add(Me)
        Return finalActionList

    End Function

    ''' <summary>
    ''' Records the subject's parent, container field id and sibling position while the element
    ''' still exists. Undo and validation rely on these values after the row has gone.
    ''' </summary>
    Public Sub New(ByVal tParent As CTransaction, ByVal eTarget As IXTETO.Element.CElement)
        m_tParent = tParent
        m_eiidSubject = eTarget.p_Eiid
        m_eiidParent = eTarget.m_eiidContainer
        m_fidParentField = eTarget.m_fidContainerProp
        m_iSiblingPosition = eTarget.p_iSiblingPos
    End Sub

    Public Sub DoAction_AW_ex(ByVal ManagementReview As CManagementReview) Implements IAction.DoAction_AW_ex
        'AW(m_iSiblingPosition and images)
        TakeElementOut_AW_ex(ManagementReview)
    End Sub

    Public Sub ReDoAction_AW_ex(ByVal ManagementReview As CManagementReview) Implements IAction.ReDoAction_AW_ex
        'AW(m_iSiblingPosition and images)
        TakeElementOut_AW_ex(ManagementReview)
    End Sub
    Public Sub UndoAction_AW_ex(ByVal ManagementReview As CManagementReview) Implements IAction.UndoAction_AW_ex
        PutElementBack_AW_ex(ManagementReview)
    End Sub

    ''' <summary>
    ''' The parent check applies to every action type. Do and redo then need the take-out checks,
    ''' while undo needs the put-back checks with recovery insisted on. Any other action type passes
    ''' after the parent check alone.
    ''' </summary>
    Public Function Validate_AR(ByVal tat As ETransactionActionType, ByVal store As CStore) As CResult Implements IAction.Validate_AR
        Dim result As CResult

        result = ParentValidation_AR()
        If result.p_NRC <> eNRC.OK Then
            Return result
        End If

        Select Case tat
            Case ETransactionActionType.AcitonDo, ETransactionActionType.ActionRedo
                result = PreTakeOutValidation_AR(store)
                If result.p_NRC <> eNRC.OK Then
                    Return result
                End If
            Case ETransactionActionType.ActionUndo
                result = PrePutBackValidation_AR(EInsistOnRecovery.Yes)
                If result.p_NRC <> eNRC.OK Then
                    Return result
                End If
        End Select

        Return New CResult
    End Function

    Public Sub ClearHandlersToAvoidLeakage() Implements IAction.ClearHandlersToAvoidLeakage
        MyBase.ClearHandlersToAvoidLeakage()
    End Sub
End Class

''' <summary>
''' Two Collections keyed by MakeKey, so each field is recorded at most once per review.
''' </summary>
Class CManagementReview
    Friend m_zAlteredStorageFields As Collection
    Friend m_zNewManagedFields As Collection

    ''' <summary>
    ''' Starts a CManageAction review for each collected field that is still managed, then reports
    ''' True whatever the reviews do.
    ''' </summary>
    Public Function MangageNewFields_Aw(ByVal store As CStore) As Boolean
        Dim manageF As Element.CField
        For Each manageF In m_zNewManagedFields
            If manageF.p_bIsMnaged Then
                Dim ma As New CManageAction(store, manageF)
                ma.Review_AW()
            End If
        Next manageF
        Return True
    End Function

    Public Sub New()
        m_zAlteredStorageFields = New Collection
        m_zNewManagedFields = New Collection
    End Sub

    ''' <summary>
    ''' Joins the parent element's unique id, the field definition's owning type uid and the field
    ''' definition id with dots. For example, element 42, type 7 and field 3 give "42.7.3". A
    ''' Nothing field gives "".
    ''' </summary>
    Public Function MakeKey(ByVal f As Element.CField) As String
        If f IsNot Nothing Then
            Return f.p_eiidParent.p_iUniqueID.ToString & "." & f.p_FieldDef.p_etParent.m_uid.ToString & "." & f.p_FieldDef.p_id.ToString
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' The first field added under a key is kept, and later adds with the same key are ignored.
    ''' </summary>
    Public Sub AddAlteredStorageField(ByVal f As Element.CField)
        Dim k As String = MakeKey(f)
        If Not m_zAlteredStorageFields.Contains(k) Then
            m_zAlteredStorageFields.Add(f, k)
        End If
    End Sub

    Public Sub AddManagedField(ByVal f As Element.CField)
        Dim k As String = MakeKey(f)
        If Not m_zNewManagedFields.Contains(k) Then
            m_zNewManagedFields.Add(f, k)
        End If
    End Sub

    ''' <summary>
    ''' Walks a newly created element recursively. Fields defined as managed are recorded. Open
    ''' composite collections that are not reference lists are descended into child by child, so a
    ''' shortcut list never causes the rows it points at to be scanned.
    ''' </summary>
    Public Sub ScanNewElementForManagedFields(ByVal eNew As IXTETO.Element.CElement)
        If eNew IsNot Nothing Then
            For Each kvp As KeyValuePair(Of Integer, Element.CField) In eNew.m_zFields
                Dim f As Element.CField = kvp.Value
                If f IsNot Nothing Then
                    If f.p_FieldDef.p_bIsManaged Then
                        AddManagedField(f)
                    ElseIf (f.p_dt = calc.EDataType.CompRefCol And Not f.p_FieldDef.p_bIsRefList) AndAlso f.p_bIsOpen Then
                        For Each eiid As Element.CEIID In f.m_zeiidList
                            ScanNewElementForManagedFields(eiid.p_e)
                        Next eiid
                    End If
                End If
            Next kvp
        End If
    End Sub
End Class

''' <summary>
''' Base for row actions. It holds where the subject lives (parent, field id, sibling position) and
''' the deep image taken when the subject was deleted.
''' </summary>
Class CActionElement
    Protected m_tParent As CTransaction
    Private m_eiDeletedSubject As Element.CElementImg
    Protected m_eiidSubject As Element.CEIID
    Protected m_eiidParent As Element.CEIID
    Protected m_fidParentField As Integer
    Protected m_iSiblingPosition As Integer
    ''' <summary>
    ''' When True, put-back validation lets a row be added to a managed table.
    ''' </summary>
    Private m_bManagedAddition As Boolean = False
    Friend Property p_bManagedAction As Boolean
        Get
            Return m_bManagedAddition
        End Get
        Set(ByVal value As Boolean)
            m_bManagedAddition = value
        End Set
    End Property

    ''' <summary>
    ''' Taken from the owning transaction. It is Nothing when the action has no parent transaction.
    ''' </summary>
    Public ReadOnly Property m_dbs As Element.CDataBase
        Get
            If m_tParent IsNot Nothing Then
                Return m_tParent.m_dbs
            Else
                Return Nothing
            End If
        End Get
    End Property

    Public Overridable Sub ClearHandlersToAvoidLeakage()
    End Sub

    ''' <summary>
    ''' A disconnected result is turned into a CException_DbDisconnected, and any other result goes
    ''' back to the caller.
    ''' </summary>
    Friend Function TakeElementOut_AW_ex(ByVal ManagementReview As CManagementReview) As IXTETO.general.EOpenResult
        Dim result As IXTETO.general.EOpenResult
        result = TakeElementOut_AssumeWrite(ManagementReview)

        If result = EOpenResult.Disconnected Then
            Throw (New general.CException_DbDisconnected)
        End If

        Return result
    End Function

    ''' <summary>
    ''' A subject already marked pre-deleted is left alone and reported as OK. Otherwise the element
    ''' and its whole subtree are loaded first. The ByRef sibling position and image are written
    ''' only when that load succeeds, and a failed load is returned as it is.
    ''' </summary>
    Public Shared Function DeleteEiidWithImage_val(ByVal eiidSubject As Element.CEIID, ByRef iSiblingPosition As Integer, ByRef eiDeletedSubject As Element.CElementImg, ByVal ManagementReview As CManagementReview) As General.EOpenResult
        Dim result As IXTETO.general.EOpenResult = IXTETO.general.EOpenResult.OK

        If eiidSubject.p_bIsPreDeleted Then
            'the stack ensures you can only delete a row once.

        Else
            result = eiidSubject.EnsureLoadedAndAllChildren_Val()
            If result = EOpenResult.OK Then
                With eiidSubject.p_e
                    iSiblingPosition = .p_iSiblingPos

                    ' Taken before Delete_AW runs, so the image holds the full subtree that undo
                    ' later recreates.
                    eiDeletedSubject = New Element.CElementImg(eiidSubject.p_e, Element.EImgDepth.Deep, Element.EImgStength.Stronge, Nothing)
                    Dim parentField As Element.CField = .p_fContainer
                    gAssert(parentField IsNot Nothing, "")
                    If parentField IsNot Nothing Then
                        If ManagementReview IsNot Nothing Then
                            ' The parent field is recorded as altered storage before the delete
                            ' changes it.
                            ManagementReview.AddAlteredStorageField(parentField)

                        End If

                        result = .Delete_AW()
                    End If
                End With
            End If
        End If
        Return result
    End Function

    Friend Function TakeElementOut_AssumeWrite(ByVal ManagementReview As CManagementReview) As IXTETO.general.EOpenResult
        Dim result As IXTETO.general.EOpenResult = IXTETO.general.EOpenResult.OK
        result = DeleteEiidWithImage_val(m_eiidSubject, m_iSiblingPosition, m_eiDeletedSubject, ManagementReview)
        Return result
    End Function

    Public Enum EInsistOnRecovery
        Yes
        No
    End Enum

    Public Overridable ReadOnly Property p_eiPutBack As Element.CElementImg
        Get
            Return m_eiDeletedSubject
        End Get
    End Property

    ''' <summary>
    ''' Recreates the row under its recorded parent, field and sibling position from the saved
    ''' image, using the recover placement mode. The new element is then scanned so any managed
    ''' fields inside it get reviewed.
    ''' </summary>
    Friend Sub PutElementBack_AW_ex(ByVal ManagementReview As CManagementReview)


        Dim eNew As Element.CElement

        eNew = m_eiidParent.p_e.CreateNewChildElement_AW_ex(Element.EPlacementMode.TryToRecover, m_eiDeletedSubject, m_fidParentField, m_iSiblingPosition, Nothing, Nothing)
        If eNew IsNot Nothing Then
            ManagementReview.ScanNewElementForManagedFields(eNew)
        End If

    End Sub

    ''' <summary>
    ''' The parent must be loadable and must pass gIsOKtoOpenChangeOn. The first failure is
    ''' returned.
    ''' </summary>
    Friend Function ParentValidation_AR() As CResult
        Dim eParent As Element.CElement
        Dim result As CResult = New CResult

        If m_eiidParent.EnsureOccupied_try(Nothing, Nothing) <> IXTETO.general.ETryOpenResult.OK Then
            Return New CResult("Can not change row because it does not exist.")
        End If

        eParent = m_eiidParent.p_e
        result = gIsOKtoOpenChangeOn(m_eiidParent)
        If result.p_NRC <> eNRC.OK Then
            Return result
        End If

        Return result
    End Function

    Friend Function GetTargetField() As Element.CField
        Dim TargetField As Element.CField = Nothing
        If m_eiidParent IsNot Nothing Then
            TargetField = m_eiidParent.p_e.p_field(m_fidParentField)
        End If
        Return TargetField
    End Function

    ''' <summary>
    ''' The checks run in a fixed order and the first failure wins: the subject exists; the parent
    ''' field is not frozen, not managed, and not restricted outside storage design mode; the
    ''' subject is not committed; it has not moved; it is not the user root; and it contains no
    ''' committed row.
    ''' </summary>
    Friend Function PreTakeOutValidation_AR(ByVal store As CStore) As CResult
        Dim eParent As Element.CElement = m_eiidParent.p_e

        If m_eiidSubject.EnsureOccupied_try(Nothing, Nothing) <> IXTETO.general.ETryOpenResult.OK Then
            Return New CResult("Can not take row out because it does not exist.")
        End If

        Dim eSubject As Element.CElement = m_eiidSubject.p_e

        If eParent IsNot Nothing Then
            Dim TargetField As Element.CField = GetTargetField()
            If TargetField IsNot Nothing Then
                If TargetField.p_bIsFrozen Then
                    Return New CResult("Can not take row out because its parent is frozen.")
                End If

                If TargetField.p_FieldDef.p_bIsManaged Then
                    Return New CResult("Can not manually delete a row from a managed table.")
                End If

                ' A restricted table can be edited only when the store's edit mode is
                ' StorageAndView.
                If (TargetField.p_FieldDef.p_bRestrictedEdit) And (Not (m_tParent.m_store.p_EditMode = UI_General.EEditMode.StorageAndView)) Then
                    Return New CResult("Can only delete a row from a restricted table in storage design mode.")
                End If
            End If
        End If

        If eSubject.IsDirectlyOrIndirectlyCommitted_AR() Then
            Return New CResult("Can not take row out because it has been frozen or is the child of an element that has been frozen.")
        End If

        ' The parent is compared by reference with the eiid recorded at construction, and the
        ' field id is compared too. Either differing means the row has moved since the action was
        ' recorded.
        If Not (eSubject.p_eParent.p_Eiid Is m_eiidParent) Or Not (eSubject.m_fidContainerProp = m_fidParentField) Then
            Return New CResult("Can not take row out because it has been moved.")
        End If

        If eSubject Is m_tParent.m_store.p_eUserObjectRoot Then
            Return New CResult("Can not take row out because it is protected.")
        End If

        If eSubject.IsOrContainsCommittedRow_AR() Then
            Return New CResult("This action would delete one or more frozen rows.")
        End If

        Return New CResult
    End Function

    ''' <summary>
    ''' Checks that the recorded parent and field can take the row back. The first failure is
    ''' returned as a CResult with a message, and a default CResult means the row may be inserted.
    ''' </summary>
    Friend Function PrePutBackValidation_AR(ByVal InsistOnRecovery As EInsistOnRecovery) As CResult

        If m_eiidParent.EnsureOccupied_try(Nothing, Nothing) <> IXTETO.general.ETryOpenResult.OK Then
            Return New CResult("Can not insert row because target parent does not exist.")
        End If

        With m_eiidParent.p_e
            Dim TargetField As Element.CField
            TargetField = .p_field(m_fidParentField)
            If TargetField Is Nothing Then
                Return New CResult("Can not add row because field does not exist.")
            End If

            If TargetField IsNot Nothing Then

                If TargetField.p_bIsFrozen Then
                    Return New CResult("Can not add row because the parent is frozen.")
                End If
            End If


            ' Managed additions bypass the managed-table rule, while manual ones are refused.
            If Not m_bManagedAddition Then
                If TargetField.p_FieldDef.p_bIsManaged Then
                    Return New CResult("Can not manually add a row to a managed table.")
                End If
            End If

            If (TargetField.p_FieldDef.p_bRestrictedEdit) And (Not (m_tParent.m_store.p_EditMode = UI_General.EEditMode.StorageAndView)) Then
                Return New CResult("Can only add a row to a restricted table in storage design mode.")
            End If


            ' A freezable field cannot gain rows once its parent element's fields are committed.
            If TargetField.p_FieldDef.IsFieldDefFlagsSet(Element.FFieldDefFlags.Freezable) And .IsElementFlagValuesSet(Element.EElementFlags.FieldsCommitted) Then
                Return New CResult("Can not add row because parent element has been frozen.")
            End If

            If TargetField.EnsureOpen_try(False) <> general.ETryOpenResult.OK Then
                Return New CResult("Can not add row because field does not exist.")
            End If


            ' A solo container holds at most one child, so a field that already has one refuses
            ' another.
            If TargetField.p_dt = calc.EDataType.CompRefSolo Then
                If TargetField.p_iNumChildren <> 0 Then
                    Return New CResult("Can not add row because single instance container already contains an element.")
                End If
            End If


            'PreInsertValidationChecks

            If TargetField.p_FieldDef.p_bIsRefList Then
                ' For shortcut tables, the saved image must carry a reference of the table's row
                ' type and must not point at a row that is already listed. For example, putting
                ' back a shortcut to row 17 fails when the table already has an entry for 17.
                Dim eip As Element.CElementImg = p_eiPutBack

                If eip IsNot Nothing Then
                    Dim ip As Element.CFieldImg = eip(k_fidRef_Ref)
                    If ip IsNot Nothing Then
                        If TargetField.p_FieldDef.p_uidMetaRef <> ip.m_Agr_uidType Then
                            Return New CResult("Can not add shortcut because it refers a different row type to that of the table in which it is being placed.")
                        End If

                        For Each eiid As Element.CEIID In TargetField.m_zeiidAparantList
                            If eiid.p_iUniqueID = ip.m_Agr_iUniqueID Then
                                Return New CResult("Can not add shortcut because it refers to a row which already has a shortcut in this table.")
                            End If
                        Next eiid


                    Else
                        gStop()
                        Return New CResult("Can not add row to table of shortcuts because it is not a shortcut.")
                    End If
                Else
                    gStop()
                    Return New CResult("Can not add row to table of shortcuts because it does not exist.")
                End If

            End If

            ' Only three recovery outcomes block the undo. Any other result falls through as
            ' success.
            If InsistOnRecovery = EInsistOnRecovery.Yes Then
                Select Case m_eiDeletedSubject.CanAllElementsBeRecovered_AR_Att(m_tParent.m_dbs)
                    Case IXTETO.general.EOpenResult.Disconnected
                        Return New CResult(eNRC.DataBaseDisconnected)
                    Case IXTETO.general.EOpenResult.CancelledByUser
                        Return New CResult(eNRC.CancelledByUser)
                    Case IXTETO.general.EOpenResult.GeneralFailure
                        Return New CResult("Can not recover rows because their records have been reused.")
                End Select
            End If
        End With
        Return New CResult
    End Function

End Class

''' <summary>
''' Pairs the calc object used for resolving values with the list of fields to fill on a new row.
''' </summary>
Class CBackFields
    Friend m_objCalcThis As IXTETO.calc.IObj
    Friend m_zBackAddFields As System.Collections.ObjectModel.Collection(Of IXTETO.UI_calc.CBackAddField)

    Public Sub New(ByVal objCalcThis As IXTETO.calc.IObj, ByVal zBackAddFields As System.Collections.ObjectModel.Collection(Of IXTETO.UI_calc.CBackAddField))
        m_objCalcThis = objCalcThis
        m_zBackAddFields = zBackAddFields
    End Sub
End Class

''' <summary>
''' A new-row action that starts from no image. After creating the row, it fills target fields from
''' resolved source expressions.
''' </summary>
Class CACtionElement_New_BackAdder
    Inherits CActionElement_New

    Private m_objCalcThis As IXTETO.calc.IObj = Nothing
    Private m_zBackAddFields As System.Collections.ObjectModel.Collection(Of IXTETO.UI_calc.CBackAddField)
    Friend Sub New(ByVal tParent As CTransaction, ByVal BackFields As CBackFields, ByVal eiidParent As Element.CEIID, ByVal sParentField As String, ByVal iChildPos As Integer, Optional ByVal PostCreationHandler As Action_PostInitialElementCreation_PreSessionClosureHandler = Nothing)

        MyBase.New(tParent, Nothing, eiidParent, sParentField, iChildPos, PostCreationHandler)
        m_zBackAddFields = BackFields.m_zBackAddFields
        m_objCalcThis = BackFields.m_objCalcThis
    End Sub

    ''' <summary>
    ''' Builds a fresh image from the creation type and creates the element. It then resolves each
    ''' back-add source against the new row, using a calc context built from m_objCalcThis. A target
    ''' is set only when resolution returns OK, so failures leave the field as created and the error
    ''' text is dropped.
    ''' </summary>
    Friend Overrides Sub DoAction_AW_ex(ByVal ManagementReview As CManagementReview)
        'AW(images updated)

        Dim sourceTypeOfNewElement As Element.CElementType
        ' If no creation type is found, nothing is created, but the post-creation handler still
        ' runs.
        sourceTypeOfNewElement = GetCreationType()
        If sourceTypeOfNewElement IsNot Nothing Then
            SetWithImage(New Element.CElementImg(sourceTypeOfNewElement))
            Dim eNew As Element.CElement = Me.CreateNewElement_AW_ex(ManagementReview)
            If eNew IsNot Nothing Then

                Dim tf As Element.CField
                Dim oVal As Object = Nothing
                Dim ErrMsg As String = ""
                For Each ba As UI_calc.CBackAddField In m_zBackAddFields
                    tf = eNew.p_field(ba.m_fidTarget)
                    If tf IsNot Nothing Then
                        oVal = Nothing
                        ErrMsg = ""
                        ' Fresh update arguments are built for each field from the database's
                        ' current update cycle, with recalculation.
                        Dim ua As New IXTETO.calc.CUpdateArgs(m_dbs.GetUpdateCycleId(EWithRecalculation.Yes), IXTETO.calc.EUpdateFlags.Calculate)

                        If ba.m_tSource.Resolve_try(eNew.m_eiid, New calc.CResAssist(m_objCalcThis), ua, ErrMsg, oVal) = ETryOpenResult.OK Then
                            tf.SetValue(oVal)
                        End If
                    End If

                Next ba

            End If
        End If
        CallPostCreationHandler()
    End Sub
End Class

End Namespace
