Namespace UI_NodeTree
  ''' <summary>A class to store nodes in local hash table.</summary>
  Friend Class CHashtable_Nodes
    Inherits general.CHashtable
    Public Sub Add(ByVal tn As CNode)
      ' Nodes are keyed by p_sKey, which must be set before adding.
      MyBase.Add(tn, tn.p_sKey)
    End Sub
    Public Overloads Function Item(ByVal sNodeId As String) As CNode
      ' DirectCast throws if the stored value is not a CNode.
      Return DirectCast(MyBase.Item(sNodeId), CNode)
    End Function
  End Class
End Namespace
