' Declares the parser's enums, the property and relational contracts, and the storage layer's
' enums, delegates and connection interfaces. The property side has two layers. IPropTarget lists,
' checks and sets properties by integer id within an IEnv. IRelational extends it with sub-lists,
' references, colours, and the adding and deleting of subs. The storage side holds enums for
' caching, attach state, locks and thread commands, the delegates for connection results and
' received sequences, and the sequence, connection and message-queue interfaces.
Option Explicit On 


Namespace Parser
#Region "General Enums"
    Friend Enum ESyntaxType
        Mathematical
        FieldRef
        FlatListPath
    End Enum
    Public Enum ENumberPart
        digit
        point
        none
    End Enum
    Friend Enum ESubExpression
        yes
        no
    End Enum
    Friend Enum ERefPartLocation
        First
        Subsequent
    End Enum
    Friend Enum EReferenceSubPart
        ArgList
        Symbol
    End Enum
    Friend Enum EOperatorSubState
        AlphaBody
        OpCharBody
    End Enum
#End Region
End Namespace

Namespace Properties
    ''' <summary>
    ''' The members are powers of two, so they combine with Or: SingleInstanceOnly Or
    ''' HiddenAtCreation is 5, and And with a member tests for it. None is 0, so And with None is
    ''' always 0 and cannot detect it.
    ''' </summary>
    Friend Enum EPropertyFlags
        None = 0
        SingleInstanceOnly = 1
        OnlyRead = 2
        HiddenAtCreation = 4
    End Enum
    ''' <summary>
    ''' These follow the same bit scheme: NonDeletable Or ChildrenNonAddable is 5.
    ''' </summary>
    Friend Enum ERelationalFlags
        None = 0
        NonDeletable = 1
        ChildrenNonDeletable = 2
        ChildrenNonAddable = 4
    End Enum
    Friend Enum ERefType
        Agrigate
        Composite
        Primitive
        None
    End Enum
    Friend Enum ERelationalState
        Open
        Closed
    End Enum
    Friend Enum ENameSize
        LastOnly
        Full
    End Enum
    Friend Enum EColorType
        BackGround
        Text
    End Enum

    Friend Interface IPropTarget
        Function GetName(Optional ByVal NameSize As ENameSize = ENameSize.LastOnly) As String
        Function GetPropertyList(ByVal env As IXTETO.calc.IEnv) As Collection
        ''' <summary>
        ''' Both checks receive the IEnv and return a String. IsPropertyValueOk also gets the whole
        ''' property Collection, so a single value can be judged against the other properties.
        ''' </summary>
        Function IsPropertyValueOk(ByVal env As IXTETO.calc.IEnv, ByVal idProperty As Integer, ByVal value As Object, ByVal zProps As Collection) As String
        Sub SetPropertyValue(ByVal idProperty As Integer, ByVal value As Object)
        Function IsPropertyListOk(ByVal env As IXTETO.calc.IEnv, ByVal zProperties As Collection) As String
        ReadOnly Property p_zGeneralHelps() As Collection
    End Interface

    ''' <summary>
    ''' Because IRelational inherits IPropTarget, an implementer must provide every IPropTarget
    ''' member as well as the members below.
    ''' </summary>
    Friend Interface IRelational
        Inherits IPropTarget
        Function GetSubList() As Collection
        Function GetRef() As IRelational
        Function GetRefType() As ERefType
        ReadOnly Property p_Color(ByVal ColorType As EColorType) As Color
        Function AddNewSub(ByVal sAddPropmpt As String, ByVal formParent As Form) As String
        Sub DeleteSub(ByVal sName As String, ByVal formParent As Form)
        Function RelationalFlags() As ERelationalFlags
        ''' <summary>
        ''' It returns the add prompts as a Collection and also writes the delete prompt back
        ''' through the ByRef sDeletePrompt.
        ''' </summary>
        Function GetListOfAddPropmpts(ByRef sDeletePrompt As String) As Collection
        ReadOnly Property p_sType() As String
    End Interface

End Namespace

Namespace Storage
#Region "General Enums"
    Friend Enum ECause
        Elective
        Involuntary
    End Enum

    Friend Enum EPartsCached
        None
        HeaderOnly
        HeaderAndBody
    End Enum

    Friend Enum EAttachState
        Attatched_Full
        Attatched_NoInfrastructure
        NotAttached
    End Enum

    Friend Enum ECacheOlderSiblngs
        No
        Yes
    End Enum

    Friend Enum ECreationResult
        OK
        AlreadyExists
        CancelledByUser
        GeneralFailure
    End Enum

    Friend Enum EStorage
        None
        Disk
        Server
    End Enum
    Friend Enum EDatabaseCmd
        None
    End Enum
    ''' <summary>
    ''' Unlike the like-named enum in MyRtf_Picture, these values are powers of two, so commands
    ''' combine: QueueClosing Or ConnectionClosing is 5.
    ''' </summary>
    Friend Enum EThreadCmd
        None = 0
        QueueClosing = 1
        Sequence = 2
        ConnectionClosing = 4
        CommentLogged = 8
    End Enum
    Friend Enum EOverWriteDb
        Yes
        No
    End Enum
    Friend Enum EOverridePreExistance
        Yes
        No
        Ask
    End Enum
    Friend Enum EIncludeRestore
        Yes
        No
    End Enum
    Friend Enum EReply
        Yes
        No
    End Enum
    Friend Enum EEnableState
        Enable
        Dissable
    End Enum
    Friend Enum ELockType
        Write
        Read
    End Enum

    ''' <summary>
    ''' These are bit values too: Body Or Header is 3.
    ''' </summary>
    Friend Enum ERecBitsReq
        None = 0
        Body = 1
        Header = 2
        RequestHeader = 4
    End Enum

    Friend Enum EItemRequest
        Header
        Rec
    End Enum
    Friend Enum EChangedBit
        Header
        Rec
    End Enum
    Friend Enum ESemaphore
        SignPost
        Write
        Backup
    End Enum
    Friend Enum EValidationStatus
        None
        Failed
        Validated
    End Enum
#End Region


#Region "Connection/ ThreadCmdProcessing"

    Friend Delegate Sub EventType_AsyncConnectionCompleted(ByVal sender As Object, ByVal e As CEventArgs_ConnectionResult)
    Friend Delegate Sub EventType_SequenceRecieved(ByVal sender As Object, ByVal e As CEventArgs_SequenceReceived)

#End Region

    Friend Interface ISequenceHandler
        Sub HandleSequence(ByVal sequence As CSequence)
    End Interface
    Friend Interface IConnection
        ReadOnly Property p_bIsConnected() As Boolean
    End Interface

    Friend Interface IConnectionContainer
        Sub Event_ConnectionHandlerClosing(ByVal pchCaller As CSequenceConnection)
    End Interface
    Friend Interface IMsgQueRentryManagement
        Function ReenteringMsgQue() As Integer
        Sub LeftMsqQue(ByVal isl As Integer)
    End Interface
End Namespace
