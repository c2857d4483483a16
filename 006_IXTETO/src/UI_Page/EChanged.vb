' Yes/No change marker; Yes is 0, the value of an unset variable.
Imports IXTETO.general
Namespace UI_Page
    Enum EChanged
        Yes
        No
    End Enum
End Namespace
