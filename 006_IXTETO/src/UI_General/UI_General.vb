' Declares the general UI contracts: event delegates for selection, navigation, button results and
' editing; enums for search, positioning, navigation keys, display, summaries, commands and view
' items; and the interfaces that editable and bindable controls implement. The interfaces build on
' each other. IHeightControled extends IControl. IEditable gathers IControl, update-bubble
' consumption, height control, window naming and a command-manager repository.
' IBindableEditControl joins IEditable with IBindable. IMyControl adds a value, rendering and a
' design update, so implementing IMyControl means satisfying every member along that chain.
Option Explicit On

Imports System
Imports System.Drawing

Imports IXTETO.Store
Imports IXTETO.class_Dates
Imports IXTETO.general
Imports IXTETO.Element
Imports IXTETO.UI_File
Imports IXTETO.Reports
Imports IXTETO.UI_Commands
Imports IXTETO.calc
Imports IXTETO.UI_DataDesign
Imports IXTETO.UI_Format
Imports IXTETO.UI_Clause
Imports IXTETO.UI_Page

Namespace UI_General

#Region "Delegates"


    Friend Delegate Sub EventType_ElementSelected(ByVal sender As Object, ByVal e As general.CEventArgs_SelectedItem)
    Friend Delegate Sub EventType_ListManager(ByVal sender As Object, ByVal e As CEventArgs_ListManager)
    Public Delegate Sub EventType_RequestCmdReview(ByVal sender As Object, ByVal e As System.EventArgs)
    ''' <summary>
    ''' EventType_OK, EventType_Cancel, EventType_Other and EventType_Other2 share one signature
    ''' with CEventArgs_BtnResult but remain four distinct delegate types; EGenericBtn names a
    ''' member for each of them besides None.
    ''' </summary>
    Friend Delegate Sub EventType_OK(ByVal sender As Object, ByVal e As CEventArgs_BtnResult)
    Friend Delegate Sub EventType_Cancel(ByVal sender As Object, ByVal e As CEventArgs_BtnResult)
    Friend Delegate Sub EventType_Other(ByVal sender As Object, ByVal e As CEventArgs_BtnResult)
    Friend Delegate Sub EventType_Other2(ByVal sender As Object, ByVal e As CEventArgs_BtnResult)
    Friend Delegate Sub EventType_Navigate(ByVal sender As Object, ByVal e As CEventArgs_Navigate)
    Friend Delegate Sub EventType_EditFinished(ByVal sender As Object, ByVal e As CEventArgs_EditFinished)
    Friend Delegate Sub EventType_CalculationInvalidated(ByVal sender As Object, ByVal ev As IXTETO.general.CEventArgs_val)
    Public Delegate Sub Event_UserControlRequest(ByVal sender As Object, ByVal e As CEventArgs_UserControlRequest)
    ''' <summary>
    ''' Unlike the event delegates around it, ActionHandler takes only a context object and no
    ''' sender.
    ''' </summary>
    Friend Delegate Sub ActionHandler(ByVal context As Object)
    ''' <summary>
    ''' This is distinct from the same-named delegate in MyRtf_NodeView; IEditable.Event_QueryText
    ''' resolves to this one because both are in UI_General.
    ''' </summary>
    Friend Delegate Sub EventType_QueryText(ByVal sender As Object, ByVal e As CEventArgs_QueryText)
    Friend Delegate Sub EventType_ItemClicked(ByVal sender As Object, ByVal e As CEventArgs_VerifyItemClicked)

#End Region

#Region "Enums"

    Friend Enum ESearchTtpe
        Text
        Expression
    End Enum
    Friend Enum ESearchPattern
        TopToIndex
        IndexToBottom
        All
    End Enum
    Friend Enum EResultsType
        Find
        SelectResults
        ListResults
    End Enum

    Public Enum EAutoPosition
        None
        TopLeft
        Fill
        Centre
        VCenter
        VTwoThirds
        HCenter
    End Enum

    Friend Enum ENavSource
        NonSpecific
        EditControl
    End Enum

    Friend Enum EQualified
        Yes
        No
    End Enum
    Friend Enum EFinality
        None
        Validating
        Interimn
        Final
        Abort
        NoTargetCommit
    End Enum

    ''' <summary>
    ''' The values are implicit, and None sits in the middle at 9, after PgDown at 8, so Home is 10,
    ''' Nd 11 and MouseWheel 12; None is not 0 here.
    ''' </summary>
    Friend Enum ENavType
        Tab
        Ret
        Esc
        Up
        Down
        Left
        Right
        PgUp
        PgDown
        None
        Home
        Nd
        MouseWheel
    End Enum

    Friend Enum EEventBtnResult
        OK
        Cancel
        Retry
        DiskAccessError
        DbDisconnected
    End Enum
    Friend Enum EButtonAllign
        Left
        Right
    End Enum
    Friend Enum ETextBoxMode
        Float
        Int
        Text
    End Enum
    Friend Enum EReformatNow
        Yes
        No
    End Enum

    ''' <summary>
    ''' Screen is 0 and Print is 1; IBlock's GetBeFromScOffset and GetScOffsetFromBe take this type
    ''' as RenderDest.
    ''' </summary>
    Friend Enum EDisplayStyle
        Screen
        Print
    End Enum

    Friend Enum EControlDisplayMode
        Sheet
        Window
    End Enum

    Friend Enum EFormatAsLink
        Yes
        No
    End Enum

    Friend Enum EEditMode
        Normal
        View
        Storage
        StorageAndView
    End Enum
    Friend Enum ESummary
        None
        Total
        Mean 'Average
        Highest
        Lowest
        Median
        Variance
        StdDev
    End Enum
    Friend Enum EAddHelpWith
        Yes
        No
    End Enum
    Friend Enum EStandardCmdManagerDisplayPolicy
        Allways
        WhenActive
    End Enum
    Friend Enum EBmiDataDesign
        DataField
        Sublist
        Calc
        CompoundField
        DataField_Ref
        Calc_Ref
        Calc_NumberList
    End Enum

    ''' <summary>
    ''' ECmdsRTF1, ECmdsRTF2 and ECmdsRTF3 each restart at 0, so PARA_CENTER, EMBED_PICT and
    ''' HelpWithDocText all have the value 0; a raw id alone does not say which enum it came from.
    ''' </summary>
    Friend Enum ECmdsRTF1
        PARA_CENTER
        PARA_LEFT_JUSTIFY
        PARA_LEFT_INDENT
        PARA_LEFT_INDENT_DEC
        PARA_RIGHT_JUSTIFY
        ID_HANGING_INDENT
        ID_HANGING_INDENT_DEC
        CHAR_FONTS
        CHAR_BOLD_ON
        CHAR_ITALIC_ON
        CHAR_ULINE_ON
        ContentPropertiesDlg
    End Enum

    Friend Enum ECmdsRTF2
        'Paragraphs
        EMBED_PICT
        INSERT_HLINK
    End Enum
    Friend Enum ECmdsRTF3
        'Important
        HelpWithDocText
        Clear
    End Enum

    Friend Enum EItemTypes
        Sublist
        Datafield
        Calculation
        CompoundListTable
        RecordId
        SpinTable
    End Enum

    Friend Enum EViewEditMode
        Yes
        No
    End Enum

    ''' <summary>
    ''' There are eighteen implicit members, numbered 0 to 17. ev_bound_child_term is 12 because it
    ''' follows Table_Row at 11, so adding a member before the end renumbers every member after it.
    ''' </summary>
    Friend Enum EViewItemType
        ev_bound_self
        ev_bound_child
        ev_bound_child_sublist
        ev_bound_child_calclist
        ev_calc
        clause_List_Hard
        clause_simple_bound
        clause_simple_SelfBound
        clause_simple_term
        clause_table
        Table_Column
        Table_Row
        ev_bound_child_term
        BoundTab
        clause_simple_Input
        clause_sparse_Calc
        clause_sparse_Edit
        Table_SimpleCol
    End Enum

    Friend Enum EElementNodeType
        Unknown
        Folder
        Document
        Paragrpaph
    End Enum

    Friend Enum EGenericBtn
        None
        OK
        Cancel
        Other
        Other2
    End Enum

    Friend Enum EGenericDlgResult
        Cancel
        OK
        DiskAccessError
    End Enum
    Friend Enum ESizingPolicy
        FixedSize
        Resisable
    End Enum

    Friend Enum EWeight
        Storage
        View
    End Enum

    ''' <summary>
    ''' These are bit flags: each member is a distinct power of two, so several combine with Or; for
    ''' example, DoNotCommit Or Silent is 12. SetFlags takes such a value with a Boolean state. None
    ''' is 0, so it cannot be tested with And.
    ''' </summary>
    Friend Enum EMyControlFlags
        None = 0 'Just to remind me that None applies to a One-Enum flag parameter.
        AllwaysValidate = 1
        AcceptAllErrors = 2 'Just passes back the database value and so does not "error".
        DoNotCommit = 4 'Performs normal validation, but stops short of committing.
        Silent = 8
        AbortMode = 16
        Flags_DoNotQuery = 32
        Flags_LeaveOnError = 64
        Programatic = 128
    End Enum

    ''' <summary>
    ''' The keyboard qualifiers use the same bit scheme: Shift Or Cntrl is 3, and all three together
    ''' make 7.
    ''' </summary>
    Friend Enum EQualifiers
        None = 0
        Shift = 1
        Cntrl = 2
        Alt = 4
    End Enum

    Friend Enum EListManager_Event
        Edit
        Create
    End Enum

    Friend Enum EReasonForClosure
        Instruction
        SheetInvallid
    End Enum

#End Region

#Region "Interfaces"
    Friend Interface INamable
        Property p_sName() As String
    End Interface

    Friend Interface ICmdRepositor
        Sub SetCmdManamgerReposotory(ByVal cmr As CCmdManager_Repository)
    End Interface

    Friend Interface IBindable
        ''' <summary>
        ''' eiidTarget is Optional with a default of Nothing, so a caller may bind with just the
        ''' field host and the update arguments.
        ''' </summary>
        Function SetHost_try(ByVal fieldHost As IField, ByVal ua As CUpdateArgs, Optional ByVal eiidTarget As CEIID = Nothing) As ETryOpenResult
        Sub MarkNonGarbage(ByVal idGarbageCollectionCycle As calc.CUpdateArgs)
    End Interface

    Friend Interface IBindableContext
        Sub SetContext_Ready(ByVal eiid As CEIID)
    End Interface

    Friend Interface IComboItemClickEvent
        Function Event_clicked() As Object
    End Interface

    Friend Interface IBrowsable
        ReadOnly Property p_sDisplayAddress() As String
    End Interface

    ''' <summary>
    ''' IEditable inherits five interfaces. Since IHeightControled itself inherits IControl,
    ''' IControl reaches IEditable twice, and one implementation of its members covers both paths.
    ''' </summary>
    Friend Interface IEditable
        Inherits IXTETO.general.IControl, IXTETO.general.IUpdateBubbleConsumer, IHeightControled, IWinName, ICmdRepositor
        Sub ClearHost()
        Sub ProtectCurrentValue()
        Sub ReinstateProtectedValue()
        Sub SetFlags(ByVal MyControlFlags As EMyControlFlags, ByVal bState As Boolean)
        Event EditFinsihed As EventType_EditFinished
        Event EditStarted As IXTETO.general.EventType_NoArgs
        Event Event_CalculationInvalidated As EventType_CalculationInvalidated
        Event Event_EditValueChanged As IXTETO.general.EventType_NoArgs
        Event Event_Navigate As EventType_Navigate
        Event Event_QueryText As EventType_QueryText
        Property p_EditContext() As Object
        Property p_sTypedFormat() As String
        ReadOnly Property p_FieldSize() As IXTETO.general.EFormatterSize
        ReadOnly Property p_bIsOkToUpdate() As Boolean
        ReadOnly Property p_controlFocusTarget() As System.Windows.Forms.Control
        ReadOnly Property p_sCheckStateText() As String
        Property p_font() As System.Drawing.Font
        Property p_BorderStyle() As System.Windows.Forms.BorderStyle
    End Interface

    Friend Interface IBrowsableSheetControl
        Inherits ISheetControl, IBrowsable
        Event Event_SelectionChanged As IXTETO.general.EventType_NoArgs
        Event Event_SavableViewChange As IXTETO.general.EventType_NoArgs
        ReadOnly Property p_sWinName() As String
        Function p_bIsVallid() As Boolean
    End Interface

    Friend Interface IInSituEditCreator
        Event Event_PageInSituEditStarted As IXTETO.UI_Page.EventType_InSituEditEvent
    End Interface

    ''' <summary>
    ''' It has no members of its own; it only joins IEditable and IBindable so that one reference
    ''' can reach both.
    ''' </summary>
    Friend Interface IBindableEditControl
        Inherits IEditable, IBindable
    End Interface

    Friend Interface IHeightControled
        Inherits IXTETO.general.IControl
        ReadOnly Property p_bIsResizeAvailable() As Boolean
        ReadOnly Property p_iPreferredHeight() As Integer
        Event Event_PreferredHeightChanged As IXTETO.general.EventType_NoArgs
    End Interface

    ''' <summary>
    ''' IMyControl inherits IEditable, so all of IEditable's ancestors apply too. UpdateDesign_try
    ''' reports whether anything changed through the ByRef Changed and returns its outcome as an
    ''' ETryOpenResult.
    ''' </summary>
    Friend Interface IMyControl
        Inherits IEditable, IValued, IXTETO.general.IRender
        Function UpdateDesign_try(ByVal ua As CUpdateArgs, ByRef Changed As EChanged) As ETryOpenResult
        ReadOnly Property p_Value() As Object
    End Interface

#End Region

End Namespace
