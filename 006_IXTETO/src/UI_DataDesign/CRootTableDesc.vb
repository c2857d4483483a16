' Wraps a CFieldDef so that ToString returns the field's m_sName for display.
Namespace UI_DataDesign

Class CRootTableDesc

    Friend m_field As IXTETO.Element.CFieldDef

    Public Overrides Function ToString() As String
        Return m_field.m_sName
    End Function

    Public Sub New(ByVal fd As IXTETO.Element.CFieldDef)
        Me.m_field = fd
    End Sub

End Class

End Namespace
