Namespace Myrtf_NoteTree

    Partial Friend Class CMouseArgs
        ''' <summary>
        ''' Friend field, so code in this assembly reads and writes it directly.
        ''' </summary>
        Friend m_treeEdit As IXTETO.MyRtf_NodeView.CTree
    End Class

End Namespace
