Imports IXTETO.UI_NodeTree
Imports Xunit

''' <summary>
''' The node tree of the element browser and the locations pane (UI_NodeTree), with plain nodes.
''' </summary>
Public Class NodeTreeTests

    ''' <summary>
    ''' Clearing a node's children, as a collapsed element node does when it drops its sub nodes,
    ''' leaves no removed grandchild selected and no removed child in the tree.
    ''' </summary>
    <Fact>
    Public Sub ClearedChildrenTakeASelectedGrandchildOutOfTheTree()
        Using tree As New CTree(Nothing, Nothing)
            Dim zNodes As CNode() = {New CTreeNode_Dummy(Nothing, Nothing, "A", "a"), New CTreeNode_Dummy(Nothing, Nothing, "B", "b"), New CTreeNode_Dummy(Nothing, Nothing, "C", "c")}
            tree.Nodes.Add(zNodes(0))
            zNodes(0).Nodes.Add(zNodes(1))
            zNodes(1).Nodes.Add(zNodes(2))
            tree.SelectedNode = zNodes(2)
            zNodes(0).Nodes.Clear()
            Assert.Null(tree.SelectedNode)
            Assert.Null(zNodes(1).p_treeParent)
        End Using
    End Sub
End Class
