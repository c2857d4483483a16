Namespace MyRtf_NodeView

Partial Friend Class CRecord_Complex
    Friend m_treeEdit As CTree
End Class

Partial Friend Class CRecord_InsertChar
    Friend m_treeEdit As CTree
End Class

Partial Friend Class CRecord_Focus
    Friend m_tree As CTree
End Class

End Namespace
