' Declares the store's shared contracts: the IAction interface, enums for command queues,
' permissions, connection state and numeric result codes, and the delegates for store events.
' IAction has do, redo and undo steps, each taking a CManagementReview. Its Validate_AR step is
' given one of the three transaction kinds and a CStore, and it returns a CResult.
Option Explicit On 
Imports IXTETO.Reports
Imports IXTETO.Element


#Region "General Enums/ Interfaces/ Delegates"
Namespace Store
    ''' <summary>
    ''' The ETransactionActionType passed to Validate_AR has the members AcitonDo, ActionUndo and
    ''' ActionRedo, which line up by name with DoAction_AW_ex, UndoAction_AW_ex and
    ''' ReDoAction_AW_ex.
    ''' </summary>
    Friend Interface IAction
        Sub DoAction_AW_ex(ByVal ManagementReview As CManagementReview)
        Sub ReDoAction_AW_ex(ByVal ManagementReview As CManagementReview)
        Sub UndoAction_AW_ex(ByVal ManagementReview As CManagementReview)
        Function Validate_AR(ByVal tat As ETransactionActionType, ByVal store As CStore) As CResult
        Sub ClearHandlersToAvoidLeakage()
        Function ResolveToAction_AR() As Collection
    End Interface
    Friend Enum ECmdsActionQue
        Undo
        Redo
    End Enum
    Friend Enum ETransactionActionType
        AcitonDo
        ActionUndo
        ActionRedo
    End Enum
    Friend Enum EUserPolicyTreatment
        InLineWith
        Override
    End Enum
    ''' <summary>
    ''' It is Public, unlike most enums here, so it may appear in the signatures of public members.
    ''' </summary>
    Public Enum EActivationRequirements
        Active
        Inactive
        Either
    End Enum
    Friend Enum ECmdsSearch
        Search
    End Enum
    Friend Enum ESubListInclusion
        Hidden
        AsSubList
        DefaultSetting
    End Enum
    Friend Enum ENewContentType
        None
        Images
        FieldTerms
        SparseChange
    End Enum
    Friend Enum EDlgShown
        Yes
        No
    End Enum
    ''' <summary>
    ''' The members run None 0, Storage 1, DataBase 2 and LoggedOn 3, so a numeric comparison such
    ''' as state &gt;= DataBase picks out the last two.
    ''' </summary>
    Friend Enum EStoreConnectionState
        None
        Storage
        DataBase
        LoggedOn
    End Enum
    Public Enum EAutoLogonType
        Silent
        Load
    End Enum
    Friend Enum EConntectionInstructions
        Connect
        DoNotConnect
    End Enum
    Friend Enum ESiblingRelativePosition
        Above
        Below
    End Enum
    ''' <summary>
    ''' The values are implicit, 0 to 5 from Read to PermissionManagement; adding a member in the
    ''' middle renumbers every member after it.
    ''' </summary>
    Friend Enum EPermActType
        Read
        NormalChange
        SecureEStateChange
        ElementTypeEdit
        ForeignCheckoutUndo
        PermissionManagement
    End Enum
    Friend Enum ECmdsSubTable
        Properties
        AddNew
        Delete
    End Enum
    ''' <summary>
    ''' OK takes the implicit value 0 and every other member is negative, from -1 down to Err at
    ''' -24, so 0 means success and any value below zero is an info or error code.
    ''' </summary>
    Friend Enum eNRC
        OK
        '==================================
        'Info / Errors
        '==================================
        RightsGroupAlreadyExists = -1       'Finalisation-Error
        UserAlreadyExists = -2              'Finalisation-Error
        CanNotOpenAChangeOnAnUnloadedElement = -3
        CanNotOpenAChangeOnAnUnlockedDocuemetnElementType = -4
        CanNotChangeElementBecuaseItDoesNotExist = -5
        UserDoesNotHavePermissionToChangeThisElement = -6       'Finalisation-Error
        UserDoesNotHavePermissionToSetThisState = -7            'Finalisation-Error
        CanNotChangeThisElement = -8
        CanNotUndoCreationBecauaseCreatedElementDoesNotExist = -9
        CanNotTakeElementOutBecauseItDoesNotExist = -10
        CanNotTakeElementOutBecuaseItHasBeenMoved = -11
        CanNotChangeElementBecuaseDataIsIncompatibleWithIntendedField = -12
        CanNotChangeTheKeyFieldToThisValueBecauseItIsAlreadyUsedInThisList = -13
        DiskAccessError = -14
        DataBaseDisconnected = -15
        ioFail = -16
        CanNotTakeElementOutBecuaseItIsProtected = -17
        CanNotAddElementBecauseFieldDoesNotExist = -18
        CanNotRecoverElementsBecuaseTheirRecordsHaveBeenReused = -19
        CanNotInsertElementBecauseTargetParentDoesNottExist = -20
        DataDesignHasChanged = -21
        CanNotChangeTheKeyFieldToThisValueBecauseItIsIncorrectlyFormatted = -22
        CancelledByUser = -23
        '==================================
        'End-Info / Errors
        '==================================
        Err = -24

    End Enum
    Friend Enum EGlobalRecalculationUserPolicy
        Automatic
        Manual
    End Enum

#End Region

#Region "Event Subscription"
    Friend Delegate Sub EventType_LoggingOff_val(ByVal sender As Object, ByVal e As general.CEventArgs_val) 'When a road connection through which a store is being managed self-destructs 
    'or when a command to close all stores is executed each store is invalidated how this affects the references 
    'to the vallid store currently being managed depends upon what mode(s) the read-assessor and write-assessor are in...


    Friend Delegate Sub Action_PostInitialElementCreation_PreSessionClosureHandler(ByVal eiidNew As IXTETO.Element.CEIID)

    Friend Delegate Sub EventType_Update_Val(ByVal sender As Object, ByVal e As CEventArgs_Update_Val)
    Friend Delegate Sub EventType_Try(ByVal sender As Object, ByVal e As CEventArgs_RecalculateTry)

    Friend Delegate Sub EventType_CollectingGarbage(ByVal sender As Object, ByVal e As CEventArgs_GarbageCollecton)

    Friend Delegate Sub EventType_EOpenResult(ByVal sender As Object, ByVal e As CEventArgs_OpenResult)

    Friend Delegate Sub EventType_RequestLocationAdded(ByVal sender As Object, ByVal e As CEventArgs_RequestLocationAdded)

    Friend Delegate Sub EventType_AddSearchResults(ByVal sender As Object, ByVal e As CEventArgs_AddSearchResults)
    Friend Delegate Sub EventType_Search_Val(ByVal sender As Object, ByVal e As CEventArgs_Search_Val)
    Friend Delegate Sub EventType_RequestDelayedUpdate(ByVal sender As Object, ByVal e As CEventArgs_RequestUpdate)
    Friend Delegate Sub EventType_LocationsChanged(ByVal sender As Object, ByVal e As CEVentArgs_LocationsChanged)
#End Region

End Namespace
