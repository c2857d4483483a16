' Property editing modes: four field-definition variants and six view variants, with None as the
' zero default.
Imports IXTETO.general
Namespace UI_IntegralDd
    Friend Enum EPropertyEditType
        None
        FieldDef_standard
        FieldDef_title
        FieldDef_ID
        FieldDef_Calc
        View_Calc
        View_VirtualTable
        View_SpinTable
        View_Input
        View_SparseEdit
        View_CalcGrid
    End Enum
End Namespace
