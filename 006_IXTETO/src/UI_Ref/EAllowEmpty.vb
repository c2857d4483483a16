' Yes/No on allowing empty; Yes is 0, the unset default.
Imports IXTETO.general
Namespace UI_Ref
    Enum EAllowEmpty
        Yes
        No
    End Enum
End Namespace
