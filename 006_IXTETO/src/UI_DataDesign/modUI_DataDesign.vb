' Constants shared by data design code: relation type names, a maximum string data field length of
' 1000, and a check-state type name.
Namespace UI_DataDesign
    Module modUI_DataDesign
        Friend Const k_sRelType_ElementType As String = "ElementType"
        Friend Const k_sRelType_Enumeration As String = "Enuemeration"
        Friend Const k_sRelType_Property As String = "Property"
        Friend Const k_sRelType_CalcProp As String = "CalcProp"
        Friend Const k_iMaxStrDataFieldLen As Integer = 1000
        Friend Const k_sCheckStateType_StandardDataDesign As String = "StandardDataDesign"
    End Module
End Namespace
