' Callbacks a parent gets when one child node is added or removed, or when all are cleared.
Namespace UI_NodeTree
    Friend Interface IRNParent
        Sub Event_NodeAdded(ByVal Node As CNode)
        Sub Event_NodeRemoved(ByVal Node As CNode)
        Sub Event_SubNodesCleared()
    End Interface
End Namespace
