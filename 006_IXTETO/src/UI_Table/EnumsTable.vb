Namespace UI_Table
    ''' <summary>
    ''' Ids of the "ElementGrid" command manager, so each matches the EFlatListToolBarindex value of
    ''' the same command.
    ''' </summary>
    Friend Enum EFlatListMenuItemIndex
        DeleteColumn = EFlatListToolBarindex.HideColumn
        MoveColumnLeft = EFlatListToolBarindex.MoveColumnUp
        MoveColumnRight = EFlatListToolBarindex.MoveColumnDown
        SelectAll = EFlatListToolBarindex.SelectAllRows
        ColumnProperties = EFlatListToolBarindex.ColumnProperties
        SortClearAll = EFlatListToolBarindex.ClearSorts
        FileSaveAsCsv = EFlatListToolBarindex.SaveAsCSV
        FileSaveAsTxt = EFlatListToolBarindex.SaveAsTSV
    End Enum

    ''' <summary>
    ''' Passed where a property's icon index goes; ListProps is negative, so such properties show
    ''' the default object-reference icon.
    ''' </summary>
    Friend Enum EColumnGroup
        ListProps = -1
    End Enum
End Namespace
