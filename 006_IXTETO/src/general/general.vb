' Shared declarations used across the program: enums for tutorial type, update phase, feedback,
' value validity, recalculation, feature flags and log level. It also holds event delegates that
' take a sender and a typed argument object, and small interfaces that each name one capability
' such as focus, rendering, logging or printing. Nothing here holds state or runs code; behaviour
' lives in the classes that implement these interfaces and raise these events.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports System.Drawing
Imports System
Imports System.Windows.Forms

Namespace general

    Friend Enum ETutorialType
        Regular = 0
        PopulatedExample = 1
    End Enum

    Friend Enum EUpdatePhase
        CopyValuesFromLocalDatabase = 0
        ResolveDependantTerms = 1
    End Enum

    Friend Enum EUserFeedBack
        Load = 0
        Quiet = 1
    End Enum

    Friend Enum EValidValueType
        IncludeDead = 0
        AliveOnly = 1
    End Enum

    ''' <summary>
    ''' Yes is 0, so an EWithRecalculation left unset reads as Yes, which matches the optional
    ''' default in GetUpdateCycleId.
    ''' </summary>
    Public Enum EWithRecalculation
        Yes = 0
        No = 1
    End Enum

    ''' <summary>
    ''' Each flag is a distinct power of two from 1 to 16777216, so features combine with Or and are
    ''' tested with And. Without the Flags attribute, ToString of a combination gives a number
    ''' rather than names.
    ''' </summary>
    Friend Enum FBrabeVikFeatureFlags
        Tutorials = 1
        MenuHelp = 2
        ManageUsers = 4
        Backup = 8
        ShortcutMenu = 16
        CommitRow = 32
        CopyRowToDisk = 64
        ShowShortcutsPanel = 128
        NewDatabase = 256
        Server = 512
        MakeTemplate = 1024
        Print = 2048
        AddSubTable = 4096
        AddSimpleCalculationCol = 8192
        CreateNewView = 16384
        QuickFilter = 32768
        SortGrid = 65536
        EnumerationCol = 131072
        EmbededFileCol = 262144
        RichTextCol = 524288
        IdCol = 1048576
        AddAnyCol = 2097152
        AddAnyParagraph = 4194304
        AddRow = 8388608
        AddAgrRefCol = 16777216
    End Enum

    ''' <summary>
    ''' Levels rise from Crit 0 to Debug 7 and compare as numbers. Medium and Log share 4 with Info,
    ''' and Preformance and Details share 5 with MoreInfo, so they equal those levels and cannot be
    ''' told apart at run time.
    ''' </summary>
    Public Enum ell
        Crit = 0
        Er = 1
        Warn = 2
        SparseInfo = 3
        Info = 4
        MoreInfo = 5
        Verbose = 6
        Medium = 4
        Log = 4
        Preformance = 5
        Details = 5
        Debug = 7
    End Enum

#Region "delegates"
    ''' <summary>
    ''' These delegates follow the sender-plus-arguments event shape; each argument class carries
    ''' its event's payload.
    ''' </summary>
    Friend Delegate Sub EventType_ItemClicked(ByVal sender As Object, ByVal e As CEventArgs_SelectedItem)
    Friend Delegate Sub EventType_Link(ByVal sender As Object, ByVal e As CEventArgs_Link)
    ''' <summary>
    ''' A second EventType_NoArgs is declared in IXTETO.modRtf. The two are distinct delegate
    ''' types.
    ''' </summary>
    Public Delegate Sub EventType_NoArgs(ByVal sender As Object, ByVal e As System.EventArgs)
    Public Delegate Sub EventType_ObjReturn(ByVal sender As Object, ByVal e As CEventArgs_ObjReturn)
#End Region

#Region "interface"
    Friend Interface IActionItem
        Sub Clicked()
    End Interface

    Friend Interface IColored
        ReadOnly Property p_color() As System.Drawing.Color
    End Interface

    Friend Interface IControl
        ReadOnly Property p_control() As System.Windows.Forms.Control
    End Interface

    Friend Interface IEnable
        Function IsEnabled() As Boolean
    End Interface

    Friend Interface IFocusable
        Function MyFocus() As Boolean
        ReadOnly Property p_Focused() As Boolean
    End Interface

    ''' <summary>
    ''' Suspend returns an Integer and Resume takes one, so the two calls are shaped to be paired by
    ''' that value.
    ''' </summary>
    Friend Interface IGarbageControl
        Function SuspendGarbageCollection() As Integer
        Sub ResumeGarbageCollection(ByVal isl As Integer)
    End Interface

    Friend Interface IItemIcon
        ReadOnly Property p_imgindIcon() As Integer
    End Interface

    Friend Interface IKeyboard
        Function DoKeyDown(ByVal key As System.Windows.Forms.Keys, ByVal modifiers As System.Windows.Forms.Keys) As Boolean
    End Interface

    ''' <summary>
    ''' StartLogging returns a Boolean and can pass error text back through sError. QualifyComemnt
    ''' takes its comment ByRef, so an implementer can rewrite it in place.
    ''' </summary>
    Public Interface ILogTarget
        Function IncIndent() As Integer
        Sub DecIndent()
        Sub SetIndent(ByVal iIndent As Integer)
        Sub Log(ByVal sComment As String)
        Function StartLogging(ByRef sError As String) As Boolean
        Sub StopLogging()
        Sub QualifyComemnt(ByRef sComment As String)
    End Interface

    ''' <summary>
    ''' Both merge interfaces dispatch on a selector enum with untyped Object arguments and result,
    ''' so the meaning of each call depends on f.
    ''' </summary>
    Friend Interface IMergableCompositeTarget
        Function DoWork_MergableCompositeTarget(ByVal f As EMergableCompositeTarget_f, ByVal arg1 As Object, ByVal arg2 As Object, ByVal arg3 As Object) As Object
    End Interface

    Friend Interface IMergableSub
        Function DoWork_MergableSub(ByVal f As EMergableSub_f, ByVal argt1 As Object, ByVal arg2 As Object) As Object
    End Interface

    Friend Interface INullable
        ReadOnly Property p_bNull() As Boolean
    End Interface

    Friend Interface IPopupItem
        ReadOnly Property p_zItems() As Collection
        ReadOnly Property p_PopupStyle() As EPopupStyle
        ReadOnly Property p_ExtenderToolTip() As CToolTipDesc
    End Interface

    ''' <summary>
    ''' Implementers write themselves out through the given BinaryWriter and expose a signature
    ''' string.
    ''' </summary>
    Friend Interface IPrevious
        ReadOnly Property p_sSigniature() As String
        Sub WriteToBw_io(ByVal bw As System.IO.BinaryWriter)
    End Interface

    Friend Interface IPrintable
        Function Print(ByVal PageContext As CPageContext, ByVal PrintPos As CPrintPos) As EPrintPrepState
    End Interface

    Friend Interface IRender
        Sub Rennder(ByVal g As System.Drawing.Graphics, ByVal offset As EOffset)
    End Interface

    ''' <summary>
    ''' Every paint, measure and mouse call is passed the Graphics, the location or width, and the
    ''' CRenderInfo to use. Mouse move and mouse up return the Cursor to show, while mouse down
    ''' returns a Boolean.
    ''' </summary>
    Friend Interface IRenderer
        Event Event_PreferredHeightChanged As EventType_NoArgs
        Function OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs, ByVal g As System.Drawing.Graphics, ByVal location As System.Drawing.Point, ByVal size As System.Drawing.Size, ByVal RenderInfo As CRenderInfo) As Boolean
        Function OnMouseMove(ByVal e As CMouseState, ByVal g As System.Drawing.Graphics, ByVal location As System.Drawing.Point, ByVal size As System.Drawing.Size, ByVal RenderInfo As CRenderInfo) As System.Windows.Forms.Cursor
        Function OnMouseUp(ByVal e As System.Windows.Forms.MouseEventArgs, ByVal g As System.Drawing.Graphics, ByVal location As System.Drawing.Point, ByVal size As System.Drawing.Size, ByVal RenderInfo As CRenderInfo) As System.Windows.Forms.Cursor
        Event Event_Link As EventType_Link
        Sub Rennder(ByVal g As System.Drawing.Graphics, ByVal location As System.Drawing.Point, ByVal size As System.Drawing.Size, ByVal RenderInfo As CRenderInfo)
        Sub SetData(ByVal value As Object, ByVal g As System.Drawing.Graphics, ByVal iWidth As Integer, ByVal RenderInfo As CRenderInfo)
        ReadOnly Property p_bIsEmpty() As Boolean
        ReadOnly Property p_iPreferredHeight() As Integer
        Sub CalculatePreferedHeight(ByVal g As System.Drawing.Graphics, ByVal w As Integer, ByVal RenderInfo As CRenderInfo)
        Function IsRenderableValueTheSame(ByVal value As Object) As Boolean
        Function GetSingleLineStraightTextVersion() As String
    End Interface

    Friend Interface IResizeRequestor
        Sub Event_ReiszeRequested(ByVal iHeight As Integer)
    End Interface

    ''' <summary>
    ''' StartReadSession_att returns an Integer id of the kind EndReadSession_att takes;
    ''' GetUpdateCycleId defaults to EWithRecalculation.Yes.
    ''' </summary>
    Friend Interface ISessionManager
        Function StartReadSession_att() As Integer
        Function EndReadSession_att(ByVal idSession As Integer) As Boolean
        Function GetUpdateCycleId(Optional ByVal WithRecalculation As EWithRecalculation = EWithRecalculation.Yes) As Integer
    End Interface

    Friend Interface ITearDown
        Sub DoTearDown()
    End Interface

    Friend Interface IText
        ReadOnly Property p_sText() As String
    End Interface

    Friend Interface IToolTipProvider
        ReadOnly Property p_ToolTop() As CToolTipDesc
    End Interface

    Friend Interface IUpdateBubbleConsumer
        ''' <summary>
        ''' Update_try reports its outcome as an ETryOpenResult; Test_Validate takes the same update
        ''' arguments.
        ''' </summary>
        Function Update_try(ByVal ua As IXTETO.calc.CUpdateArgs) As ETryOpenResult
        Sub Test_Validate(ByVal ua As IXTETO.calc.CUpdateArgs)
    End Interface
#End Region

End Namespace
