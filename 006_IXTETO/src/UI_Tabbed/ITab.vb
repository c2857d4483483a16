' Contract for a tab. It is told when it is revealed, hidden or removed, and it receives its
' command-manager repository through SetCmdManamgerReposotory. AboutToChange_val answers a pending
' change with an EOpenResult. SetEditMode takes a reformat choice, and the tab also supplies a
' printable document, a name and an image.
Imports IXTETO.general
Namespace UI_Tabbed
    Friend Interface ITab
        Sub Event_Revealed()
        Sub Event_Hidden()
        Sub Event_Removed()
        Sub SetCmdManamgerReposotory(ByVal cmr As IXTETO.UI_Commands.CCmdManager_Repository)
        ReadOnly Property p_bShowBeforeRevealedEvent() As Boolean
        Sub Depopulate()
        Function AboutToChange_val(ByVal ca As CChangeArgs) As EOpenResult
        Sub SetEditMode(ByVal EditMode As IXTETO.UI_General.EEditMode, ByVal ReformatNow As IXTETO.UI_General.EReformatNow)
        ReadOnly Property p_sName() As String
        Function MakeDocumentForPrinting(ByVal pd As System.Drawing.Printing.PrintDocument, ByVal iWidth As Int32) As Object
        Sub Event_TabDoubleClicked()
        ReadOnly Property p_Image() As System.Drawing.Image
    End Interface
End Namespace
