' Typed helpers: a hashtable storing nodes under each node's p_sKey, and event arguments carrying
' the key of a node to focus.
Imports IXTETO.Myrtf_NoteTree
Imports IXTETO.MyRtf_NodeView


Namespace MyRtf_NodeView
Friend Class CHashtable_Nodes
    Inherits IXTETO.modRtf.CHashtable

    Public Sub New()
        MyBase.New()
    End Sub
    Public Overloads Sub Add(ByVal tn As CNode)
        MyBase.Add(tn.p_sKey, tn)
    End Sub

    ''' <summary>
    ''' DirectCast means a stored value that is not a CNode throws rather than returning Nothing.
    ''' </summary>
    Public Shadows Function Item(ByVal sNodeId As String) As CNode
        Return DirectCast(MyBase.Item(sNodeId), CNode)
    End Function

End Class

Friend Class CEventArgs_RequestFocus
    Inherits System.EventArgs

    Friend m_skeyFocus As String
    Public Sub New(ByVal skeyFocus As String)
        Me.m_skeyFocus = skeyFocus
    End Sub
End Class
End Namespace
