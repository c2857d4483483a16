' How many menu-list entries apply: None (zero default), OneOnly or Multiple.
Imports IXTETO.general
Namespace UI_Ref
    Friend Enum EMenuListSpecType
        None
        OneOnly
        Multiple
    End Enum
End Namespace
