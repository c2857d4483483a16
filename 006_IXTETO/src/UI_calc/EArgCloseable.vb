' Yes/No on an argument being closeable; Yes is zero.
Imports IXTETO.general

Namespace UI_calc
    Friend Enum EArgCloseable
        Yes
        No
    End Enum
End Namespace
