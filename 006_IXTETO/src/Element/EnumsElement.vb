' Defines the element layer's enumerations and event delegates. These cover return codes, storage
' kinds, flag sets for field definitions, sublists and record parts, load and image options, side
' selectors, and dirty or occupancy states. Several enums are bit flags combined with Or, while
' the rest are plain choices whose values follow declaration order from 0. ESide supplies the
' numbers reused by EDataBaseSide here and by the grid's EEditOptions. Each delegate gives
' handlers a sender plus a typed event-args object.
Namespace Element

    Public Enum EPS
        None
        CheckOutLine
        CheckOutZoneOfOtherUser
        UnderProtection
    End Enum


#Region "Delete"
    Friend Enum EUnloadDepth
        InstanceOnly
        AllDescendants
    End Enum
    Public Enum EAllDescendants
        Yes
        No

    End Enum
    Friend Enum EVerify
        Yes
        No
    End Enum
#End Region
    Public Enum eChildPos
        Child1st
        ''' <summary>
        ''' Child1st takes the default 0 while ChildLast is fixed at -999 instead of following on as
        ''' 1, so code must compare against the names and not assume consecutive values.
        ''' </summary>
        ChildLast = -999
    End Enum
    Public Enum eListPos
        First
        Last
    End Enum

#Region "FieldDef Primitive Flags"
    ''' <summary>
    ''' Bit flags: HiddenInCalcs is 1 and HiddenInViews is 2, so HiddenAtAll is 3. Values 128 and
    ''' 256 are skipped, which puts ManagedAxialRef at 512 and RestrictedEdit at 1024. To require
    ''' both hidden bits, test (flags And HiddenAtAll) = HiddenAtAll, because a test against
    ''' &lt;&gt; 0 is already true when only one of them is set.
    ''' </summary>
    Public Enum FFieldDefFlags
        None = 0
        HiddenInCalcs = 2 ^ 0
        HiddenInViews = 2 ^ 1
        HiddenAtAll = HiddenInCalcs Or HiddenInViews
        Freezable = 2 ^ 2
        Cache = 2 ^ 3
        LockedDesign = 2 ^ 4
        StopUserSettingToEmpty = 2 ^ 5
        InitToDefaultValue = 2 ^ 6
        ManagedAxialRef = 2 ^ 9
        RestrictedEdit = 2 ^ 10

    End Enum
#End Region

    Friend Enum FSubListTypes
        None = 0
        Real = 1
        Compound = 2
        Recursive = 4
        NonTyped = 8
    End Enum

    Friend Enum EElementFlags
        None = 0
        FieldsCommitted = 1
        CalcsCommitted = 2
        ''' <summary>
        ''' AnyCommitted equals FieldsCommitted Or CalcsCommitted. For example, flags 2 gives 2 And
        ''' 3 = 2, which is non-zero, so a mask with AnyCommitted detects either kind of commit.
        ''' </summary>
        AnyCommitted = 3
    End Enum

    Friend Enum EElementTypeFlags
        None = 0
        Commitable = 1
    End Enum

    Friend Enum ERecBits
        none = 0
        Header = 4
        Body = 8
        ''' <summary>
        ''' Header is 4 and Body is 8, so HeaderAndBody is their Or, 12; bits 1 and 2 are unused.
        ''' </summary>
        HeaderAndBody = 12
    End Enum

    ''' <summary>
    ''' Header and Body keep the same numbers as in ERecBits, so a cast between the two enums
    ''' preserves their meaning.
    ''' </summary>
    Friend Enum ERecBitsCumlative
        Header = 4
        Body = 8
    End Enum

    ''' <summary>
    ''' One borrows ESide.Left (1) and Two borrows ESide.None (0), so a default-initialised
    ''' EDataBaseSide is Two, not One.
    ''' </summary>
    Public Enum EDataBaseSide
        One = ESide.Left
        Two = ESide.None
    End Enum

#Region "Sprect specific"
    Friend Enum EKindOfTable
        None
        Normal
        Enumeration
        RefList
        Managed
    End Enum

#End Region

    Friend Enum ERecType
        Loaded
        Empty
    End Enum

    ''' <summary>
    ''' OK is 0 and every failure code is negative (-1 to -9), so a result below 0 signals any
    ''' failure.
    ''' </summary>
    Public Enum eRC
        OK
        GeneralError = -1
        Cancel = -2
        ElementCheckedOutToSomeoneElse = -3
        ElementImageIsOutOfDateForThisSession = -4
        ElementIsNotInAChangeableState = -5
        NoSessionInProgress = -6
        CanNotDeleteElementOnACheckOutLine = -7
        CanNotDeleteCheckOutRoot = -8
        CanNot2PhaseAPointCheckedOutToSomeOneElse = -9

    End Enum
    Friend Enum EStorageType
        Int
        Float
        FixedLengthString
        EiidCompRef
        EiidAgrRef
        Blob
        D8
    End Enum

    Friend Enum EForce
        None
        ToWeek
        ToRemote
    End Enum

    Friend Enum EVolume
        Load
        Quiet
    End Enum
    Friend Enum EOpenSpeed
        Quick
        Slow_Cancelable
        Slow_NonCancelable
    End Enum

    Friend Enum EImgDepth
        None
        Shallow
        Deep
    End Enum

    Friend Enum EImgStength
        Week
        Stronge
        Remote
    End Enum
    Friend Enum EDisconnectOnFail
        Yes
        No
    End Enum

    Friend Enum EDiskLoadResult
        OK
        RecordIsDeleted
        RecordOutOfDate
    End Enum

    ''' <summary>
    ''' Left and Right are 1 and 2, and Both is 3, the same number as Left Or Right. Other enums
    ''' copy these values, so renumbering ESide changes them too.
    ''' </summary>
    Friend Enum ESide
        None
        Left
        Right
        Both
    End Enum

#Region "LogicalKeys"
    Friend Enum ESidePhase
        PhaseSideA
        PhaseSideB
    End Enum
#End Region

    Friend Enum EViewUpdateSupensionAction
        DoSuspend
        DoResume
    End Enum

    Friend Enum ERaiseDisconnectedEvent
        Yes
        No
    End Enum
    Friend Enum EPlacementMode
        TryToRecover
        AllwaysCopy
    End Enum
    Friend Enum EDirtyState
        Clean
        Dirty
    End Enum
    Friend Enum EEiidState
        Occupied
        LoadedDeleted
        PreDeleted
        PreRecovered
        Unloaded
    End Enum
    Friend Enum EViewability
        All
        HiddenInViews
        HiddenInViewsAndCalcs
    End Enum

    Friend Delegate Sub EventType_Change(ByVal sender As Object, ByVal e As CEventArgs_Change)
    Friend Delegate Sub EventType_EndOfSynchronization(ByVal sender As Object, ByVal e As IXTETO.general.CEventArgs_EndOfSynchronization)
    Friend Delegate Sub EventType_QueryUserForObjectRefAddress(ByVal sender As Object, ByVal e As CEventArgs_QueryUserForObjectRefAddress)
    Friend Delegate Sub EventType_SessionAction(ByVal sender As Object, ByVal e As CEventArgs_SessionAction)
    Friend Delegate Sub EventType_UnloadingDeleted(ByVal sender As Object, ByVal e As CEventArgs_UnloadingDeleted)
    Friend Delegate Sub EventType_UpdateAssr(ByVal sender As Object, ByVal e As IXTETO.general.CEventArgs_Update)
    Friend Delegate Sub EventType_ViewUpdateSupensionManagement(ByVal sender As Object, ByVal e As CEventArgs_ViewUpdateSupensionManagement)

End Namespace
