' Collects the small enumerations and event delegate signatures used by the data grid, covering
' drag-resize phases, sort state, print inclusion, column movement, height updates, edit options
' and row selection actions. Most of these enums are Friend and visible only inside the assembly,
' while EEditOptions, ERowSelectionAction and EDragPart are Public. The Element import is needed
' because EEditOptions takes its numeric values from Element.ESide. Every delegate follows the
' sender-plus-event-args shape, so grid events can be declared with them and handled by ordinary
' methods.
Imports IXTETO.Element

Namespace Datagrid
    Friend Enum EDragResizePhase
        Start
        Move
        finish
    End Enum
    Friend Enum ERecalcNow
        Yes
        No
    End Enum
    Friend Enum ENumberSelected
        None
        One
        MoreThanOne
    End Enum

    Friend Enum EPrintComponentInclusion
        No
        YesFull
        yesCutoff
    End Enum

    Friend Enum ERowButtonPosition
        CentreBottom
        RightBottom
        LeftBottom
    End Enum
    Friend Enum EMoveColumnDirection
        Right
        Left
        ToEnd
        ToStart
    End Enum

    Friend Enum ERowPrintRes
        NoneTogo
        NeverFoundStart
        MoreTogo
    End Enum


    Friend Enum ESetHeight
        never
        ifchanged
        allways
        IfBigger
    End Enum
    ''' <summary>
    ''' ESortState and ESortDirection list Up and Down in different orders: Down is 1 in both, but
    ''' Up is 2 here and 0 in ESortDirection. Converting between them must therefore go by name, not
    ''' by a numeric cast.
    ''' </summary>
    Friend Enum ESortState
        Blank 'no sort
        Down
        Up
    End Enum
    Friend Enum ESortDirection
        Up
        Down
        None
    End Enum
    Friend Enum EForceHeightRedo
        Yes
        No
    End Enum
    Friend Enum EColDescFlags
        None = 0
        ''' <summary>
        ''' SortButton is the flag value 2 (bit 1) and no member uses 1, so test it with (flags And
        ''' SortButton) &lt;&gt; 0 rather than by equality.
        ''' </summary>
        SortButton = 2 ^ 1
    End Enum
    Friend Enum EButtonSide
        Left
        Right
        Top
    End Enum

    ''' <summary>
    ''' Values are copied from Element.ESide, so OnlyRead is 0 and ReadWrite is 1, and a
    ''' default-initialised EEditOptions is OnlyRead.
    ''' </summary>
    Public Enum EEditOptions
        OnlyRead = ESide.None
        ReadWrite = ESide.Left
    End Enum
    Friend Enum ERenderDataUpdatePolicy
        Allways
        Never
        IfValueDifferent
    End Enum
    Public Enum ERowSelectionAction
        DoSelect
        DoUnselect
        DoInvert
    End Enum

#Region "drag"
    Public Enum EDragPart
        Down
        Move
        up
    End Enum

#End Region

    ''' <summary>
    ''' CellValueChangedHandler, SelectionChangedHandler and VallidatingCellEditHandler all take
    ''' CEventArgs_GridSelectionDrag, so one method with that signature can handle any of the three.
    ''' </summary>
    Friend Delegate Sub CellValueChangedHandler(ByVal sender As Object, ByVal e As CEventArgs_GridSelectionDrag)
    Friend Delegate Sub ColumnResizedHandler(ByVal sender As Object, ByVal e As CEventArgs_ColumnResized)
    Friend Delegate Sub EventType_ColEvents(ByVal sender As Object, ByVal e As CEventArgs_ColEvents)
    Friend Delegate Sub EventType_ColFilter(ByVal sender As Object, ByVal e As CEventArgs_ColFilter)
    Friend Delegate Sub EventType_ColumnWidthResize(ByVal sender As Object, ByVal e As CEventArgs_ColumnWidthResize)
    Friend Delegate Sub EventType_EditRequested(ByVal sender As Object, ByVal e As CEventArgs_EditRequested)
    Friend Delegate Sub EventType_ExternalScrollTick(ByVal sender As Object, ByVal e As CEventArgs_ExternalScrollTick)
    Friend Delegate Sub EventType_Item(ByVal sender As Object, ByVal e As CEventArgs_Item)
    Friend Delegate Sub EventType_LinkRequested(ByVal sender As Object, ByVal e As CEventArgs_LinkRequested)
    Friend Delegate Sub EventType_RowContentsHeightChanged(ByVal sender As Object, ByVal e As CEventArgs_RowContentsHeightChanged)
    Friend Delegate Sub EventType_RowHeightResize(ByVal sender As Object, ByVal e As CEventArgs_RowHeightResize)
    Friend Delegate Sub EventType_ToolTipRequest(ByVal sender As Object, ByVal e As CEventArgs_ToolTipRequest)
    Friend Delegate Sub Event_SelectionChanged(ByVal sender As Object, ByVal e As CEventArgs_Selectable)
    Friend Delegate Sub SelectionChangedHandler(ByVal sender As Object, ByVal e As CEventArgs_GridSelectionDrag)
    Friend Delegate Sub VallidatingCellEditHandler(ByVal sender As Object, ByVal e As CEventArgs_GridSelectionDrag)
End Namespace
