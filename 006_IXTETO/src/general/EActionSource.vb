' Origin of an action: User (the zero default) or Application.
Imports IXTETO.general
Namespace general
    Friend Enum EActionSource
        User
        Application
    End Enum
End Namespace
