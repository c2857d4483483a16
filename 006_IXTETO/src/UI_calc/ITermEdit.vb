' Term editor contract: it is shown over an owner control, limited by a required return data type,
' and gives its outcome through p_Result, its term through GetTerm and its release through
' Dispose_.
Imports IXTETO.general
Namespace UI_calc
    Friend Interface ITermEdit
        ReadOnly Property p_Result() As IXTETO.UI_General.EGenericDlgResult
        Sub ShowDialog(ByVal owner As System.Windows.Forms.Control)
        Sub Dispose_()
        Sub SetRequiredReturnType(ByVal dt As IXTETO.calc.CDataType)
        ReadOnly Property GetTerm() As IXTETO.calc.CTerm
    End Interface
End Namespace
