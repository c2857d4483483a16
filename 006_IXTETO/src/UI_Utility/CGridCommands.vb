Namespace UI_Utility
    ''' <summary>
    ''' Command ids the grids use with the "Edit" and "ElementGrid" command managers. Ids those
    ''' managers register match them; the rest (from 100 on) are registered by no manager, so the
    ''' managers ignore them.
    ''' </summary>
    Friend Class CGridCommands
        Friend Enum EditCmds
            Cut
            Copy
            Paste
        End Enum

        Friend Enum ElementGridCmds
            MoveCol2Left = UI_Table.EFlatListToolBarindex.MoveColumnUp
            MoveCol2Right = UI_Table.EFlatListToolBarindex.MoveColumnDown
            DeleteCols = UI_Table.EFlatListToolBarindex.HideColumn
            FreezeCols = UI_Table.EFlatListToolBarindex.FreezeCol
            RefreshCurView = 100
            FreezeRows
            Insert
            InsertRow2Above
            InsertRow2Below
            AddRow
            DeleteRows
            Delete
            AddCol
            GetSelection
            RestoreSelection
            FilterSelectedRows
            Remove
        End Enum

        Friend Enum RowHeaderCmds
            ShowSparse = 200
        End Enum
    End Class
End Namespace
