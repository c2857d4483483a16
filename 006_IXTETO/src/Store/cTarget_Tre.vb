' Extends a target with the tree expansion path built for it.
Imports IXTETO.UI_NodeTree

Namespace Store
Friend Class CTarget_Tre
    Inherits CTarget
    Friend m_treTarget As CTreeExpansionRec
    Public Sub New()
        'move along.
    End Sub

End Class
End Namespace
