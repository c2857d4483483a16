Imports System.Drawing

Namespace MyRtf_NodeView

    Friend Module modNodeView
        ''' <summary>
        ''' Returned for a point above the first node of a rack, and below its last node.
        ''' </summary>
        Friend Const NINDEX_ABOVETOP As Integer = -1
        Friend Const NINDEX_BELOWBOTTOM As Integer = -2
    End Module

    ''' <summary>
    ''' Bounds for selection offsets relative to a block: Negative lies before any block, Positive
    ''' after any block.
    ''' </summary>
    Friend Enum EOrthoCoords
        Negative = -100000000
        Null = 0
        Positive = 100000000
    End Enum

    ''' <summary>
    ''' Measures of one laid out line, shared by its first and last blocks.
    ''' </summary>
    Friend Class CLineInfo
        Friend m_scHeight As Integer = 0
        Friend m_scWidth As Integer = 0
        Friend m_scDrop As Integer = 0
        Friend m_scBottom As Integer = 0
        Friend m_sczLeft As Integer = 0

        Public Function Clone() As CLineInfo
            Return CType(Me.MemberwiseClone, CLineInfo)
        End Function
    End Class

    ''' <summary>
    ''' What a block needs to draw itself inside a node's face. The selection offsets are relative
    ''' to the block being drawn.
    ''' </summary>
    Friend Class CFaceRenderInfo
        Friend m_graphics As Graphics
        Friend m_iNetScale As Integer
        Friend m_BackgroundStatus As EBackgroundStatus = EBackgroundStatus.Empty
        Friend m_DisplayStyle As IXTETO.UI_General.EDisplayStyle
        Friend m_tree As CTree
        Friend m_nodeRendering As CNode
        Friend beSelectRelStart As Integer = EOrthoCoords.Null
        Friend beSelectRelEnd As Integer = EOrthoCoords.Null
    End Class

    Friend Interface IContentChange
        Function Redo(ByVal NoteRoot As INodelistContainer, ByVal TreeEdit As CTree) As CNode
        Function Undo(ByVal NoteRoot As INodelistContainer, ByVal TreeEdit As CTree) As CNode
    End Interface

    ''' <summary>
    ''' Tells each node, as it renders, how much of it the selection covers.
    ''' </summary>
    Friend Class CSelectionTraverse
        Private m_Selection As CSelection

        Public Sub New(ByVal sel As CSelection)
            m_Selection = sel
        End Sub

        Public Function GetHeaderSelection(ByVal node As CNode, ByRef stChild As CSelectionTraverse, ByRef SelectionItem As CSelectionPart) As EHeaderSelectionType
            stChild = Me
            SelectionItem = Nothing
            Dim index As Integer = node.p_index
            Select Case m_Selection.m_selectionType
                Case ESelectionType.Content
                    Dim epTop As CEndPoint = m_Selection.m_epTop
                    Dim epBot As CEndPoint = m_Selection.m_epBottom
                    If epTop Is Nothing Or epBot Is Nothing Then Return EHeaderSelectionType.NotSelected
                    If node.p_treeParent Is Nothing OrElse node.p_nodesParent IsNot node.p_treeParent.p_Nodes Then
                        Return EHeaderSelectionType.NotSelected
                    End If
                    If index < epTop.m_indexAt Then Return EHeaderSelectionType.Before
                    If index > epBot.m_indexAt Then Return EHeaderSelectionType.After
                    If index > epTop.m_indexAt And index < epBot.m_indexAt Then Return EHeaderSelectionType.WholeContent
                    SelectionItem = New CSelectionPart
                    If index = epTop.m_indexAt And index = epBot.m_indexAt Then
                        SelectionItem.m_SelectionPart = ESelectionPart.ContentBoth
                        SelectionItem.m_exactTop = epTop.m_beOffset
                        SelectionItem.m_exactBottom = epBot.m_beOffset
                    ElseIf index = epTop.m_indexAt Then
                        SelectionItem.m_SelectionPart = ESelectionPart.ContentStart
                        SelectionItem.m_exactTop = epTop.m_beOffset
                    Else
                        SelectionItem.m_SelectionPart = ESelectionPart.ContentEnd
                        SelectionItem.m_exactBottom = epBot.m_beOffset
                    End If
                    Return EHeaderSelectionType.PartialContent
                Case ESelectionType.Nodes
                    If node.p_nodesParent IsNot m_Selection.m_rnSelectParent Then Return EHeaderSelectionType.NotSelected
                    For Each nsb As CNodeSelectiongBit In m_Selection.m_zNodeSelectiongBits
                        If index >= nsb.m_indexTop And index <= nsb.m_indexBottom Then Return EHeaderSelectionType.WholeNode
                    Next
            End Select
            Return EHeaderSelectionType.NotSelected
        End Function
    End Class

End Namespace
