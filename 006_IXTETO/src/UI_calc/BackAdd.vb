' Two plain data holders with no behaviour of their own: CBackAddField pairs a target integer and
' a source CTerm with a parental flag, and CBackAddBase pairs a list CTerm with a parent
' CBackAddField reference.
Imports IXTETO.calc
Imports IXTETO.general
Imports IXTETO.UI_calc

Namespace UI_calc
Friend Class CBackAddField
    Friend m_fidTarget As Integer = 0
    Friend m_tSource As calc.CTerm = Nothing
    Friend m_bParental As Boolean = False
    Public Sub New(ByVal fidTarget As Integer, ByVal tSource As CTerm, ByVal bParental As Boolean)
        m_fidTarget = fidTarget
        m_tSource = tSource
        m_bParental = bParental
    End Sub
End Class

Friend Class CBackAddBase
    Friend m_tList As CTerm
    Friend m_bafParent As CBackAddField
    Public Sub New(ByVal tList As CTerm, ByVal bafParent As CBackAddField)
        m_tList = tList
        m_bafParent = bafParent
    End Sub
End Class
End Namespace
