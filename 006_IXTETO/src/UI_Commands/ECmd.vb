Namespace UI_Commands
    ''' <summary>
    ''' Table command ids. Those the "ElementGrid" command manager registers take its ids; the rest
    ''' (from 100 on) are registered by no manager, so the managers ignore them.
    ''' </summary>
    Friend Enum ECmd
        ColumnFilters = UI_Table.EFlatListToolBarindex.ColumnFilters
        ColumnSorter = UI_Table.EFlatListToolBarindex.EditSortOrder
        ColumnMoveLeft = UI_Table.EFlatListToolBarindex.MoveColumnUp
        ColumnRemove = UI_Table.EFlatListToolBarindex.HideColumn
        PropertySheet = UI_Table.EFlatListToolBarindex.ColumnProperties
        ColumShowMinimizedColumns = UI_Table.EFlatListToolBarindex.MaximizeAll
        Find = 100
        ColumnFiltersEnabled
        ColumnFilterForceFalse
        RemoveSubTable
        GridHeightResize
        ColumnMoveToPosition
        FormatWizard
        FormatPainter
        ColumnAddMenu
        ShowFormulaMenu
        EditFormulaMenu
        CopyMode
        PasteMode
        PasteSpecial
        SortAndFilterWindowViewMenu
        FilterOnOff
        ValidateTable
        RebuildTable
        Compress
    End Enum
End Namespace
