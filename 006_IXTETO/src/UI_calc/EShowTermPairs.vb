' Yes/No on showing term pairs; Yes is the zero default.
Namespace UI_calc
    Enum EShowTermPairs
        Yes
        No
    End Enum
End Namespace
