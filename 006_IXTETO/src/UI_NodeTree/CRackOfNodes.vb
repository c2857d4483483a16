' Keeps a parent's child nodes in two collections: a list gives their order and index access, and
' a hash table keyed by each node's p_sKey gives lookup by id. Add, Insert and both remove paths
' change the two collections together and then notify the owning IRNParent through its Event_
' callbacks. Event_SubNodesCleared is raised when Remove takes out the last node or when Clear
' empties a non-empty rack. Enumeration walks the list, so it follows the list order.
Imports System.Collections.Generic

Namespace UI_NodeTree
  ''' <summary>A class to store arrays.</summary>
  Friend Class CRackOfNodes
    Implements IEnumerable

    'Variables
#Region "local variables"
    Private m_Hashtable As New CHashtable_Nodes
    Private m_ArrayList As New List(Of CNode)
    Private m_Parent As IRNParent
#End Region

#Region "public functions"

    Public Function IndexOf(ByVal node As CNode) As Integer
      Return m_ArrayList.IndexOf(node)
    End Function


    Public Sub Remove(ByVal node As CNode)
      If m_Hashtable.ContainsKey(node.p_sKey) Then
        node.TearDown() 'Kill it and all of its children.
        m_Hashtable.Remove(node.p_sKey)
        m_ArrayList.Remove(node)
        m_Parent.Event_NodeRemoved(node)
        ' This fires when this removal has emptied the rack, because the hash table and the list
        ' hold the same nodes.
        If m_Hashtable.Count = 0 Then m_Parent.Event_SubNodesCleared()
      End If
    End Sub


    Public Function ContainsKey(ByVal sKey As String) As Boolean
      Return m_Hashtable.ContainsKey(sKey)
    End Function


    ''' <summary>
    ''' Unlike Remove, this path does not tear the node down, and it does not raise
    ''' Event_SubNodesCleared even when the rack becomes empty.
    ''' </summary>
    Public Sub RemoveByKey(ByVal sKey As String)
      If m_Hashtable.ContainsKey(sKey) Then
        Dim node As CNode = m_Hashtable.Item(sKey)
        m_Hashtable.Remove(sKey)
        m_ArrayList.Remove(node)
        m_Parent.Event_NodeRemoved(node)
      End If
    End Sub


    Public Sub New(ByVal Parent As IRNParent)
      m_Parent = Parent
    End Sub


    Default Public ReadOnly Property item(ByVal index As Integer) As CNode
      Get
        item = CType(m_ArrayList.Item(index), CNode)
      End Get
    End Property


    Default Public ReadOnly Property item(ByVal sNodeId As String) As CNode
      Get
        item = m_Hashtable.Item(sNodeId)
      End Get
    End Property


    ''' <summary>
    ''' An index equal to Count appends, and an index greater than Count returns False and changes
    ''' nothing. A negative index reaches List.Insert, which throws. For example, with 3 nodes,
    ''' index 3 appends and index 4 fails.
    ''' </summary>
    Public Function Insert(ByVal tn As CNode, ByVal index As Integer) As Boolean
      If index > m_ArrayList.Count Then Return False
      If m_ArrayList.Count = index Then
        m_ArrayList.Add(tn)
      Else
        m_ArrayList.Insert(index, tn)
      End If
      m_Hashtable.Add(tn)
      m_Parent.Event_NodeAdded(tn)
      Return True
    End Function


    Public Function Add(ByVal tn As CNode) As Integer
      m_ArrayList.Add(tn)
      m_Hashtable.Add(tn)
      m_Parent.Event_NodeAdded(tn)
    End Function


    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
      Return m_ArrayList.GetEnumerator
    End Function


    Public ReadOnly Property Count() As Integer
      Get
        Return m_ArrayList.Count
      End Get
    End Property

    ''' <summary>
    ''' Nodes are not torn down and no per-node Event_NodeRemoved is raised, but each is taken out
    ''' of the tree with its subtree. The cleared event fires only if something was held.
    ''' </summary>
    Friend Sub Clear()
      If Count() > 0 Then
        For Each node As CNode In m_ArrayList
          node.p_treeParent = Nothing
        Next
        m_Hashtable.Clear()
        m_ArrayList.Clear()
        m_Parent.Event_SubNodesCleared()
      End If
    End Sub
#End Region

  End Class
End Namespace
