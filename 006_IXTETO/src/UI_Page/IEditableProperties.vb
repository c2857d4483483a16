' IEditableProperties works against a WGenericDlg_EPContainer: it answers string requests through
' the ByRef sRet and applies properties under an update-args object, and both calls return
' ETryOpenResult. INamed exposes a read-only label.
Imports IXTETO.general
Namespace UI_Page
    Friend Interface IEditableProperties
        Function DoPropertyPageWork(ByVal container As WGenericDlg_EPContainer, ByVal request As EEPStringRequests, ByRef sRet As String) As ETryOpenResult
        Function ImplimmentProperties_try(ByVal container As WGenericDlg_EPContainer, ByVal ua As IXTETO.calc.CUpdateArgs) As ETryOpenResult
    End Interface

    Friend Interface INamed
        ReadOnly Property p_sLabel() As String
    End Interface
End Namespace
