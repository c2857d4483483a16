' Yes/No on an isolated expression; Yes is the zero default.
Namespace UI_calc
    Enum EIsolatedExp
        Yes
        No
    End Enum

End Namespace
