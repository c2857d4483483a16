' Sets a deletable tree node's caption from the text passed to the constructor, beyond the base
' node id.
Namespace UI_NodeTree
Friend Class CTreeNode_Deletable
    Inherits CTreeNode

    Sub New(ByVal store As Store.CStore, ByVal tvParent As CTreeView, ByVal sNodeId As String, ByVal sText As String)
        MyBase.New(store, tvParent, sNodeId)
        Me.Text = sText

    End Sub


End Class
End Namespace
