' Indexes of flat-list toolbar buttons, numbered in sequence from ColumnFilters (0) in the grouped
' order shown; inserting or moving a member shifts every later index.
Namespace UI_Table
    Friend Enum EFlatListToolBarindex
        'items that activate list
        ColumnFilters
        ColumnNew_V_Calc
        ReapplyFilters
        ReapplySortOrder
        EditSortOrder
        'column function
        MoveColumnUp
        MoveColumnDown
        HideColumn
        'view
        SelectAllRows
        ColumnProperties
        ColumnMinimized
        MaximizeAll
        'document (sheet)
        InsertBlankElement_Above
        NewElementLoad_Above
        ClearSorts
        HelpWithColumns
        HelpWithFilters
        HelpWithSorts
        SaveAsCSV
        SaveAsTSV
        ''' <summary>
        ''' FreezeCol is 20 and UnfreezeCol 21, the highest index.
        ''' </summary>
        FreezeCol
        UnfreezeCol
    End Enum
End Namespace
