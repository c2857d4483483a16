' Declares the clause and page enums, the child-menu event delegate, and the IPage interface
' through which a sheet page is rooted, viewed, printed and rendered. IPage extends ISheetControl
' and raises furniture-selection and link events. It receives the matching notifications from its
' parent through Event_ParentAnyFurniatureSelected and Event_ParentAnyFurniatureDeSelected.
' Printing is split in two: PrePrint takes a command and its detail, and PrintPage returns a
' Boolean for a given page context and print position.
Imports IXTETO.class_Dates

#Region "General Enums"

Namespace UI_Clause
    ''' <summary>
    ''' Ids of the "PageParasElement" command manager; the same numbers as EInstanceCommands.
    ''' </summary>
    Friend Enum EPageParasElementCmds
        ''' <summary>
        ''' The values run without gaps from 113 to 121, so there are 9 commands and NewField + 4 is
        ''' MoveParaDown.
        ''' </summary>
        NewField = 113
        AddField = 114
        DeleteCurrentPara = 115
        MoveParaUp = 116
        MoveParaDown = 117
        EditCurrentPara = 118
        MinimizeCurrentView = 119
        MaximizeAllViewItems = 120
        AutoSizePara = 121
    End Enum
    ''' <summary>
    ''' Ids of the "ElementManageemnt" command manager that a page acts on.
    ''' </summary>
    Friend Enum EElementManagement
        ''' <summary>
        ''' The explicit values leave a gap: DeleteElement is 0 and BrowseTo is 4, and no member is
        ''' named for the ids in between.
        ''' </summary>
        DeleteElement = 0
        BrowseTo = 4
    End Enum
    Friend Enum EExpectaionType
        Bound
        View
    End Enum
    Friend Enum EClauseType
        SubField
        List
        Table
        Graph
    End Enum
    ''' <summary>
    ''' There are twelve implicit members, numbered 0 to 11 in the listed order, from SelfBound 0 to
    ''' Sparse_Edit 11.
    ''' </summary>
    Friend Enum EParaClause_Type
        SelfBound
        Bound
        HardList
        ToughList
        SoftList
        Calc
        Table
        ReadonlyProp
        DerivedValue
        Input
        Sparse_Calc
        Sparse_Edit
    End Enum
    Friend Enum ELockState
        None
        Half
        Full
    End Enum
    Friend Enum EAllowedAction
        None
        Commit
        Uncommit
    End Enum
    Friend Enum EDispose
        Yes
        No
    End Enum
    Friend Enum ERequireParent
        Yes
        No
    End Enum
    Friend Enum EParaLayout
        SideBySide
        TopDown
    End Enum
    Friend Enum ETearDown
        Yes
        No
    End Enum
    Friend Enum EInputControlType
        None
        Text
        Int
        Float
        [Date]
        Duration
        [Boolean]
        [Enum]
        Ref
    End Enum
#End Region

#Region "Event defintions"

    Friend Delegate Sub EventType_ChildMenuBeingCreated(ByVal sender As Object, ByVal e As CEventArgs_ChildMenuBeingCreated)

#End Region

#Region "Interfaces"

    ''' <summary>
    ''' Classes implementing %ip_interface handle the incoming events from their puppeted tab/column controls.
    ''' </summary>
    ''' <remarks></remarks>
    Friend Interface IPage
        Inherits IXTETO.UI_General.ISheetControl 'Cat's-paw for %ip_interface.
        Event Event_AnyFurniatureSelected As IXTETO.general.EventType_NoArgs
        Event Event_AnyFurniatureDeSelected As IXTETO.general.EventType_NoArgs
        Event Event_Link As IXTETO.general.EventType_Link
        Sub Event_ParentAnyFurniatureSelected()
        Sub Event_ParentAnyFurniatureDeSelected()
        ''' <summary>
        ''' SetRoot_try and SetView_try both take CUpdateArgs and report their outcome as an
        ''' ETryOpenResult.
        ''' </summary>
        Function SetRoot_try(ByVal eiidRoot As IXTETO.Element.CEIID, ByVal ua As IXTETO.calc.CUpdateArgs) As IXTETO.general.ETryOpenResult
        Sub PrePrint(ByVal PrePrintCmd As IXTETO.general.EPrePrintCmd, ByVal PrePrintDetail As IXTETO.general.CPrePrintDetail)
        Function PrintPage(ByVal PageContext As IXTETO.general.CPageContext, ByVal PrintPos As IXTETO.general.CPrintPos) As Boolean
        Sub ReviewAndAddCmdsToContextMenu()
        Function p_bIsVallid() As Boolean 'The sheet was capable of successfully being loaded.
        ReadOnly Property p_eiidHost() As IXTETO.Element.CEIID
        ReadOnly Property p_iPrefferedHeight() As Integer
        Function MakeInstanceView() As CView_Instance
        Sub Rennder(ByVal g As System.Drawing.Graphics, ByVal offset As IXTETO.general.EOffset)
        Function SetView_try(ByVal vi As CView_Instance, ByVal ua As IXTETO.calc.CUpdateArgs) As IXTETO.general.ETryOpenResult
        ''' <summary>
        ''' GetObjDef is overloaded by parameter type: a Long argument picks the id lookup and a
        ''' String picks the name lookup. An Integer widens to Long, so it reaches the id overload.
        ''' </summary>
        Function GetObjDef(ByVal idObjDef As Long) As IXTETO.calc.IObjDef
        Function GetObjDef(ByVal sObjDef As String) As IXTETO.calc.IObjDef
    End Interface

#End Region

End Namespace
