' Phases of an in-situ edit: Started (0) and Finsihed (1).
Imports IXTETO.general
Namespace UI_Page
    Friend Enum EInSituEditEventType
        Started
        Finsihed
    End Enum
End Namespace
