' Whether a view item shows a List (zero default) or a single Instance.
Imports IXTETO.general
Namespace UI_IntegralDd
    Friend Enum EViewItemStyle
        List
        Instance
    End Enum

End Namespace
