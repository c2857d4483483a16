' Serializable node-tree command codes: hide a sublist, show all sublists, enable the sheet.
Namespace UI_NodeTree
    <Serializable()> Friend Enum ENodeTree_Cmds
        HideSubList
        ShowAllSublists
        EnableSheet
    End Enum
End Namespace
