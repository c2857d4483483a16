''' <summary>
''' Shows a CCheckState hierarchy as a fully expanded tree and highlights one node chosen by its
''' depth-first position.
''' </summary>
Public Class WCheckState
    Public Sub New()
        InitializeComponent()
        ' Keeps the highlighted node visible when the tree loses focus.
        c_tree.HideSelection = False
    End Sub

    Private Sub AddCheckState(ByVal tnc As TreeNodeCollection, ByVal cs As CCheckState)
        Dim tn As New TreeNode(cs.p_sDescription)
        tnc.Add(tn)
        For Each csSub As CCheckState In cs.p_zSubStates
            AddCheckState(tn.Nodes, csSub)
        Next csSub
    End Sub

    Public Sub SetCheckState(ByVal cs As CCheckState, ByVal iError As Integer)
        AddCheckState(c_tree.Nodes, cs)
        OpenAll()
        ' An index past the last node selects nothing.
        If iError >= 0 Then SelectAbsTreeNode(c_tree.Nodes, iError)
    End Sub

    ''' <summary>
    ''' iError is ByRef so the countdown carries across recursion. For a root A with children B and
    ''' C, 0 selects A, 1 selects B and 2 selects C.
    ''' </summary>
    Private Function SelectAbsTreeNode(ByVal tnc As TreeNodeCollection, ByRef iError As Integer) As Boolean
        For Each tn As TreeNode In tnc
            If iError = 0 Then
                c_tree.SelectedNode = tn
                Return True
            Else
                iError -= 1
            End If
            If SelectAbsTreeNode(tn.Nodes, iError) Then Return True
        Next tn
        Return False
    End Function


    Public Sub OpenAll()
        c_tree.ExpandAll()

    End Sub

End Class
