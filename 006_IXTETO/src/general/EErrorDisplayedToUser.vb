' Whether an error was shown; No is zero, the reverse of most Yes/No enums here.
Imports IXTETO.general
Namespace general
    Friend Enum EErrorDisplayedToUser
        No
        Yes
    End Enum
End Namespace
