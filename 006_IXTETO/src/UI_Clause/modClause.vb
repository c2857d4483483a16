' Module-wide Integer fields, named as image indices for clause commands, that any code in the
' assembly can read or assign; each is 0 until set.
Imports IXTETO.Element
Imports IXTETO.General
Imports IXTETO.UI_General
Imports IXTETO.calc
Imports IXTETO.UI_Page

Namespace UI_Clause
    Friend Module modClause
        Friend g_iImgIndex_ClauseNew_FieldDef As Integer
        Friend g_iImgIndex_ClauseNew_SubList As Integer
        Friend g_iImgIndex_ClauseNew_V_Calc As Integer
        Friend g_iImgIndex_ClauseNew_V_List As Integer
        Friend g_iImgIndex_ClauseDelete As Integer
        Friend g_iImgIndex_ClauseUp As Integer
        Friend g_iImgIndex_ClauseDown As Integer
        Friend g_iImgIndex_ClauseProperties As Integer
    End Module
End Namespace
