' Refresh depth: LocalOnly (zero default) or AllTheWay.
Imports IXTETO.general
Namespace UI_calc
    Enum ERefreshDepth
        LocalOnly
        AllTheWay
    End Enum

End Namespace
