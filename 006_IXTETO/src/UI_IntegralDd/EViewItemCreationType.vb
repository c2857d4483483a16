' How a view item is created: BoundField (zero), Calc, Table or List.
Imports IXTETO.general
Namespace UI_IntegralDd
    Friend Enum EViewItemCreationType
        BoundField
        Calc
        Table
        List
    End Enum
End Namespace
