' Rollover strength: None (the zero default), Soft or Hard.
Imports IXTETO.general
Namespace general
    Friend Enum ERollOver
        None
        Soft
        Hard
    End Enum
End Namespace
