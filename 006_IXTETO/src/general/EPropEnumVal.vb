' Values start at 1, so zero matches neither Name nor Hint.
Imports IXTETO.general
Namespace general
    Friend Enum EPropEnumVal
        Name = 1
        Hint = 2
    End Enum
End Namespace
