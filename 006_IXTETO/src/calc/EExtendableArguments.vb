' Yes/No on extendable arguments; Yes is zero.
Imports IXTETO.general
Namespace calc
    Friend Enum EExtendableArguments
        Yes
        No
    End Enum
End Namespace
