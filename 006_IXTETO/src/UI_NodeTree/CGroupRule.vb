' Structure pairing an ancestor level with a field id; copies are independent values.
Namespace UI_NodeTree
    Friend Structure CGroupRule
        Public m_iAncestorLevel As Int32
        Public m_fidField As Int32
    End Structure
End Namespace
