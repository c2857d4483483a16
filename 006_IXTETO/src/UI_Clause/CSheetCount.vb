' Counts sheet instantiations: each construction increments a shared counter in the element
' module.
Namespace UI_Clause
Friend Class CSheetCount
    Private m_bFinalized As Boolean = True
    Public Sub New(ByVal i As Int32)
        IXTETO.Element.modElement.m_iNumberOfSheetsInstancitated += 1
        Me.m_bFinalized = False
    End Sub
End Class
End Namespace
