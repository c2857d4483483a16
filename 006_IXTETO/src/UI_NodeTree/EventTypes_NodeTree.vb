' Delegate signatures for node-tree events, for in-situ edit page creation and for tree-view
' notices, each taking the raiser and a typed argument.
Namespace UI_NodeTree
    Friend Delegate Sub EventType_InsituEditPageCreated(ByVal raiser As Object, ByVal e As CEvantArgs_InsituEditPageCreated)
    Friend Delegate Sub EventType_TreeView(ByVal raiser As Object, ByVal e As CEvantArgs_TreeView)
End Namespace
