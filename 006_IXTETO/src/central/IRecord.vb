' Undo and redo contract; ERecActions numbers UpdateAndSelect as 3, equal to Update (1) Or Select
' (2), with None at zero.
Namespace central
    Enum ERecActions
        None
        Update
        [Select]
        UpdateAndSelect
    End Enum
    Interface IRecord
        Sub Undo(ByVal UpdateAndSel As ERecActions)
        Sub Redo(ByVal UpdateAndSel As ERecActions)
        Sub ApplySelRecAfter()
    End Interface
End Namespace
