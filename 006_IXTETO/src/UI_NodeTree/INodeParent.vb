' Exposes a CNode through a single read-only property, p_Node.
Imports IXTETO.general
Namespace UI_NodeTree
    Friend Interface INodeParent : ReadOnly Property p_Node() As CNode
    End Interface
End Namespace
