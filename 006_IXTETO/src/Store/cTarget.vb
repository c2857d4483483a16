' Bundles a target element, its optional root and an optional sub-field definition.
Imports IXTETO.Element
Imports IXTETO.calc

Namespace Store
Friend Class CTarget
    Friend m_eiidRoot As CEIID
    Friend m_eiidTarget As CEIID
    Friend m_fdSubTarget As IPropDef
    Public Sub New()
        'move along.
    End Sub


End Class
End Namespace
