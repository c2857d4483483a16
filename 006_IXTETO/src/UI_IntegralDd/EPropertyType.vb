' Property categories: None (0), then FieldDef and six view-related kinds.
Imports IXTETO.general
Namespace UI_IntegralDd
    Friend Enum EPropertyType
        None
        FieldDef
        view_Calc_value
        view_Calc_table
        SpinTable_View
        Input
        SparseEdit
        CalcGrid
    End Enum
End Namespace
