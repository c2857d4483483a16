Namespace UI_calc
Partial Friend Class CTermDisplay_WithInPlaceEdit
    Private m_term As IXTETO.calc.CTerm
    ''' <summary>
    ''' Typed to the concrete dialog class, whereas CTermEdit2 holds its editor as an ITermEdit.
    ''' </summary>
    Private m_EditExpression As WGenericDlg_EditExpression
End Class
End Namespace
