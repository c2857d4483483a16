' Shortcut location scopes, with [Global] as zero, and a separate Yes/No EDeletable.
Imports IXTETO.general
Namespace UI_Shortcuts
    Friend Enum EShorlOC
        [Global]
        Local
        Scratch
        Temproary
    End Enum
    Friend Enum EDeletable
        Yes
        No
    End Enum
End Namespace
