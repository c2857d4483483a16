Namespace UI_Table
    ''' <summary>
    ''' Command ids of the "ElementManageemnt" command manager (Delete Row, Freeze Row(s),
    ''' Un-Freeze Row(s), Insert Blank Row).
    ''' </summary>
    Friend Class CCmdMgr_DeleteElement
        Friend Enum ECmd
            DeleteElementMenu
            SelectElementMenu
            CreateCopyOfElementMenu
            AddElementMenu
        End Enum
    End Class

    ''' <summary>
    ''' Command ids of the "Edit" command manager (Cut, Copy, Paste); Delete is the Cut command.
    ''' </summary>
    Friend Class CCmdMgr_Edit
        Friend Enum ECmd
            Delete
            Copy
            Paste
        End Enum
    End Class

    Friend Class CCmdMgr_Find
        Friend Enum ECmd
            Find
            FindNext
        End Enum
    End Class
End Namespace
