' List source kind: None (the zero default), Field or Term.
Namespace UI_Table
    Friend Enum EListType
        None
        Field
        Term
    End Enum
End Namespace
