' Marks a scratch location that is deleted by taking its node straight out of the parent folder
' rather than by name.
Namespace UI_Shortcuts

Friend Class CTreeNode_L_Location_Scratch
    Inherits CTreeNode_L_Location
    Sub New(ByVal store As Store.CStore, ByVal locationtreeParent As CTreeView_LocationTree, ByVal location As Reports.CTreeLink)
        MyBase.new(store, locationtreeParent, location)
    End Sub

    Friend Overrides Sub DeleteLocation()
        p_TreeNode_Parent.Nodes.Remove(Me)
    End Sub

End Class


End Namespace
