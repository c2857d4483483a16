' Offset choice: Location (the zero default) or None.
Imports IXTETO.general
Namespace general
    Friend Enum EOffset
        Location
        None
    End Enum
End Namespace
