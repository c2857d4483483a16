' Tracks what is selected in a node view and supports the text layout and painting of nodes.
' CSelection holds either a content range between two CEndPoint positions or a list of
' CNodeSelectiongBit index ranges over the children of one CRackOfNodes. It keeps those ranges
' sorted and merged, toggles a range in or out, answers hit tests, and turns the selection into
' CNoteGroup lists. CAddBlockArgs collects IBlock runs into lines while a node is laid out.
' CBlock_Text draws one run of text with its selected part highlighted and maps between pixel
' offsets and character offsets.
Imports System.Collections.ObjectModel
Imports IXTETO.Myrtf_NoteTree
Imports IXTETO.Myrtf_NoteTree.CContentContainer

Namespace MyRtf_NodeView

''' <summary>
''' Only the fields that match m_selectionType are read: m_epTop/m_epBottom in Content mode, and
''' m_zNodeSelectiongBits with m_rnSelectParent in Nodes mode. Node bits are index ranges into
''' m_rnSelectParent and are expected in ascending, non-overlapping order.
''' </summary>
Friend Class CSelection
    Friend m_selectionType As ESelectionType = ESelectionType.Nodes
    Friend m_epTop, m_epBottom As CEndPoint
    Friend m_zNodeSelectiongBits As New System.Collections.ObjectModel.Collection(Of CNodeSelectiongBit)
    Friend m_rnSelectParent As CRackOfNodes
    ''' <summary>
    ''' Both ends are inclusive and are ordered by CEndPoint.Compare. The result is False whenever
    ''' the selection is not a content selection, whatever ep is.
    ''' </summary>
    Friend Function IsInContentSelection(ByVal ep As CEndPoint) As Boolean
        IsInContentSelection = False
        If m_selectionType = ESelectionType.Content Then _
            Return ep.Compare(m_epTop) >= 0 And ep.Compare(m_epBottom) <= 0
    End Function
    ''' <summary>
    ''' Checks that each bit starts after the bottom of the bit before it, which is the order the
    ''' other methods here rely on. For example, [1,3],[5,6] passes and [1,3],[3,6] fails. The
    ''' result is also False when the selection is not in Nodes mode.
    ''' </summary>
    Friend Function CheckNodeSelectionBitIntegrity() As Boolean
        If m_selectionType = ESelectionType.Nodes Then
            Dim indexBotLast As Integer = -1
            For Each nsb As CNodeSelectiongBit In m_zNodeSelectiongBits
                If indexBotLast >= nsb.m_indexTop Then
                    IXTETO.modRtf.modDebuging.gStop()
                    Return False
                End If
                indexBotLast = nsb.m_indexBottom
            Next
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Phase of the walk in EnsureIncludesNodes relative to the range being toggled: before it
    ''' starts, inside it, or after its end.
    ''' </summary>
    Enum EAltState
        Pre
        During
        Post
    End Enum
    ''' <summary>
    ''' Drops bits whose ends fall outside 0..Count-1 of the parent rack, then merges each bit into
    ''' the last kept one when they overlap or touch. Example with Count 10: [1,3],[4,6],[9,12]
    ''' becomes [1,6] and [9,12] is dropped. The kept bit objects are reused and their bottoms are
    ''' changed in place. With no parent rack, the selection type falls back to None.
    ''' </summary>
    Sub RationalizeNodeSelectionBits()
        If m_selectionType = ESelectionType.Nodes Then
            If m_rnSelectParent IsNot Nothing Then
                Dim zNsb As Collection(Of CNodeSelectiongBit) = m_zNodeSelectiongBits
                m_zNodeSelectiongBits = New Collection(Of CNodeSelectiongBit)
                Dim nsbPrev As CNodeSelectiongBit = Nothing
                For Each nsb As CNodeSelectiongBit In zNsb
                    If nsb.m_indexTop >= 0 And nsb.m_indexTop < m_rnSelectParent.Count And _
                        nsb.m_indexBottom >= 0 And nsb.m_indexBottom < m_rnSelectParent.Count Then
                        If nsbPrev Is Nothing Then
                            m_zNodeSelectiongBits.Add(nsb)
                            nsbPrev = nsb
                        Else
                            ' This merge assumes sorted input. The later bit's bottom simply
                            ' replaces the previous bottom.
                            If nsb.m_indexTop <= nsbPrev.m_indexBottom + 1 Then
                                nsbPrev.m_indexBottom = nsb.m_indexBottom
                            Else
                                m_zNodeSelectiongBits.Add(nsb)
                                nsbPrev = nsb
                            End If
                        End If
                    End If
                Next
            Else
                m_selectionType = ESelectionType.None
            End If
        End If
    End Sub
    ''' <summary>
    ''' Closes the in-progress bit at iBot and appends it, then always clears nsbInProg. If the last
    ''' appended bit ends right before this one, that bit is extended to iBot instead and stays as
    ''' nsbPrevNew. Passing Nothing for nsbInProg sets nsbPrevNew to Nothing.
    ''' </summary>
    Sub EndNsb(ByVal iBot As Integer, ByRef nsbPrevNew As CNodeSelectiongBit, ByRef nsbInProg As CNodeSelectiongBit)
        ' Set when the finished bit was folded into nsbPrevNew. In that case nsbPrevNew must keep
        ' pointing at the extended bit instead of the discarded in-progress one.
        Dim bCombined As Boolean = False
        If nsbInProg IsNot Nothing Then
            If nsbPrevNew IsNot Nothing AndAlso (nsbPrevNew.m_indexBottom = nsbInProg.m_indexTop - 1) Then
                nsbPrevNew.m_indexBottom = iBot
                bCombined = True
            Else
                nsbInProg.m_indexBottom = iBot
                m_zNodeSelectiongBits.Add(nsbInProg)
            End If
        End If
        If Not bCombined Then _
            nsbPrevNew = nsbInProg
        nsbInProg = Nothing
    End Sub
    ''' <summary>
    ''' Ignores the current selection type and bits, and replaces them with one bit spanning the two
    ''' indexes in ascending order. For example, (7,3) gives [3,7].
    ''' </summary>
    Sub EnsureIncludesNodes(ByVal i1 As Integer, ByVal i2 As Integer)
        If i2 < i1 Then
            Dim i As Integer = i1
            i1 = i2
            i2 = i
        End If
        m_zNodeSelectiongBits = New Collection(Of CNodeSelectiongBit)
        m_zNodeSelectiongBits.Add(New CNodeSelectiongBit(i1, i2))
    End Sub
    ''' <summary>
    ''' Builds a new bit list that is the symmetric difference of znsbOriginal and i1..i2. Indexes
    ''' in exactly one of the two become selected. For example, original [2,4] with range 3..6 gives
    ''' [2,2],[5,6]. Original bits are only read, because new bits are created for the output. Bits
    ''' outside the parent's index range are skipped. Nothing changes unless the selection is in
    ''' Nodes mode with a parent rack. The caller may pass the current collection, since the field
    ''' gets a fresh collection before the loop.
    ''' </summary>
    Sub EnsureIncludesNodes(ByVal i1 As Integer, ByVal i2 As Integer, ByVal znsbOriginal As Collection(Of CNodeSelectiongBit))
        If m_selectionType = ESelectionType.Nodes And m_rnSelectParent IsNot Nothing Then
            If i2 < i1 Then
                Dim i As Integer = i1
                i1 = i2
                i2 = i
            End If
            ' Output bits are created open, with bottom -1, and are closed by EndNsb. A bit that
            ' starts one past nsbPrevNew is merged into it. For example, original [2,3] with range
            ' 4..5 ends as the single bit [2,5].
            m_zNodeSelectiongBits = New Collection(Of CNodeSelectiongBit)
            Dim bFirstTime As Boolean = True
            Dim eState As EAltState = EAltState.Pre
            Dim nsbPrevNew As CNodeSelectiongBit = Nothing
            Dim nsbInProgressNew As CNodeSelectiongBit = Nothing

            For Each nsb As CNodeSelectiongBit In znsbOriginal
                If nsb.m_indexTop >= 0 And nsb.m_indexTop < m_rnSelectParent.Count And _
                    nsb.m_indexBottom >= 0 And nsb.m_indexBottom < m_rnSelectParent.Count Then
                    ' The range starts in the gap before this bit, so a new bit opens at i1 and
                    ' the walk enters During.
                    If eState = EAltState.Pre AndAlso i1 < nsb.m_indexTop Then
                        nsbInProgressNew = New CNodeSelectiongBit(i1, -1)
                        eState = EAltState.During
                    End If
                    ' The range also ends before this bit, so the bit opened at i1 is closed at i2
                    ' and the walk moves to Post.
                    If eState = EAltState.During AndAlso i2 < nsb.m_indexTop Then
                        If nsbInProgressNew IsNot Nothing Then
                            EndNsb(i2, nsbPrevNew, nsbInProgressNew)
                        Else
                            IXTETO.modRtf.modDebuging.gStop()
                        End If
                        eState = EAltState.Post
                    End If
                    ' Outside the range, an original bit starts an output bit at its own top.
                    ' Inside the range, the gap before this bit is selected up to top-1.
                    Select Case eState
                        Case EAltState.Post, EAltState.Pre
                            nsbInProgressNew = New CNodeSelectiongBit(nsb.m_indexTop, -1)
                        Case EAltState.During
                            EndNsb(nsb.m_indexTop - 1, nsbPrevNew, nsbInProgressNew)
                    End Select
                    ' The range starts inside this bit. The bit's part before i1 is kept, and the
                    ' part from i1 on is toggled off. When i1 equals the bit's top, the closed
                    ' part is [top, top-1], which covers no index.
                    If eState = EAltState.Pre AndAlso i1 <= nsb.m_indexBottom Then
                        EndNsb(i1 - 1, nsbPrevNew, nsbInProgressNew)
                        eState = EAltState.During
                    End If
                    ' The range ends inside this bit, so an output bit reopens just after i2 to
                    ' keep the rest of the original bit.
                    If eState = EAltState.During AndAlso i2 <= nsb.m_indexBottom Then
                        nsbInProgressNew = New CNodeSelectiongBit(i2 + 1, -1)
                        eState = EAltState.Post
                    End If

                    ' Outside the range, the open output bit is closed at this bit's bottom.
                    ' Inside the range, the indexes after this bit are selected, so a bit opens at
                    ' bottom+1.
                    Select Case eState
                        Case EAltState.Post, EAltState.Pre
                            EndNsb(nsb.m_indexBottom, nsbPrevNew, nsbInProgressNew)
                        Case EAltState.During
                            nsbInProgressNew = New CNodeSelectiongBit(nsb.m_indexBottom + 1, -1)
                    End Select
                End If
            Next
            ' After the last original bit: in Pre, the whole range lies after every bit and is
            ' appended. In During, the open bit runs to i2. In Post, nothing remains open.
            Select Case eState
                Case EAltState.Pre
                    nsbInProgressNew = New CNodeSelectiongBit(i1, -1)
                    EndNsb(i2, nsbPrevNew, nsbInProgressNew)
                Case EAltState.During
                    EndNsb(i2, nsbPrevNew, nsbInProgressNew)
            End Select
        End If
    End Sub
    ''' <summary>
    ''' True only in Nodes mode for a node whose parent is the same rack object as m_rnSelectParent
    ''' and whose p_index lies inside some bit, both ends inclusive. Bits with top greater than
    ''' bottom match nothing.
    ''' </summary>
    Function IsNodeSelected(ByVal node As CNode) As Boolean
        IsNodeSelected = False
        If node IsNot Nothing Then
            If m_selectionType = ESelectionType.Nodes Then
                If node.p_nodesParent Is m_rnSelectParent Then
                    Dim iResult As Integer = node.p_index
                    For Each nsb As CNodeSelectiongBit In m_zNodeSelectiongBits
                        If iResult >= nsb.m_indexTop And iResult <= nsb.m_indexBottom Then
                            Return True
                        End If
                    Next
                End If
            End If
        End If
    End Function
    ''' <summary>
    ''' Swaps the two references so that epTop compares no greater than epBot. Equal points are left
    ''' as they are.
    ''' </summary>
    Shared Sub EnsureEndPointOrder(ByRef epTop As CEndPoint, ByRef epBot As CEndPoint)
        If epBot.Compare(epTop) < 0 Then
            Dim ep As CEndPoint = epBot
            epBot = epTop
            epTop = ep
        End If

    End Sub
    ''' <summary>
    ''' Applies the ordering only to a content selection. Node bits are kept ordered by the methods
    ''' above instead.
    ''' </summary>
    Sub EnsureEndPointOrder()
        If (m_selectionType = ESelectionType.Content) Then
            EnsureEndPointOrder(m_epTop, m_epBottom)
        End If
    End Sub

    ''' <summary>
    ''' Content mode gives one group. Its "on" notes are the siblings of the note bound to the node
    ''' at m_epTop, taken at indexes m_epTop.m_indexAt through m_epBottom.m_indexAt of that note's
    ''' parent. Every later sibling goes into "after". Nodes mode gives one group per bit: "on"
    ''' holds the notes of the bit's nodes, and "after" holds the notes up to the next bit's top, or
    ''' to the rack's end for the last bit.
    ''' </summary>
    Function GetSiblingNoteGroups(ByVal tree As CTree) As Collection(Of IXTETO.Myrtf_NoteTree.CNoteGroup)
        GetSiblingNoteGroups = New Collection(Of IXTETO.Myrtf_NoteTree.CNoteGroup)
        Select Case m_selectionType
            Case ESelectionType.Content
                Dim ns As CNode = m_epTop.GetNodeAt(tree)
                Dim ep1 As CEndPoint = m_epTop
                Dim ep2 As CEndPoint = m_epBottom
                Dim notebound As IXTETO.Myrtf_NoteTree.CNote = ns.m_noteBoundTo
                Dim ng As New IXTETO.Myrtf_NoteTree.CNoteGroup
                Dim i As Integer
                For i = ep1.m_indexAt To ep2.m_indexAt
                    ng.m_znOn.Add(notebound.p_notesParent.Note(i))
                Next i
                GetSiblingNoteGroups.Add(ng)

                For i = ep2.m_indexAt + 1 To notebound.p_notesParent.Count - 1
                    ng.m_znAfter.Add(notebound.p_notesParent.Note(i))
                Next i

            Case ESelectionType.Nodes
                Dim i As Integer
                ' Collection(Of T) is zero-based, so starting at 1 makes
                ' m_zNodeSelectiongBits(iNsb) the bit after the current one. For example, bits
                ' [1,2],[5,5] in a rack of 8 give on 1..2 / after 3..4, then on 5 / after 6..7.
                Dim iNsb As Integer = 1

                For Each nbs As CNodeSelectiongBit In m_zNodeSelectiongBits
                    i = m_rnSelectParent.Count - 1
                    If m_zNodeSelectiongBits.Count > iNsb Then
                        Dim nsbNext As CNodeSelectiongBit = m_zNodeSelectiongBits(iNsb)
                        i = nsbNext.m_indexTop - 1
                    End If
                    Dim ng As New IXTETO.Myrtf_NoteTree.CNoteGroup
                    Dim nsAt As CNode
                    Dim j As Integer
                    For j = nbs.m_indexTop To nbs.m_indexBottom
                        nsAt = m_rnSelectParent.item(j)
                        If nsAt IsNot Nothing Then _
                            ng.m_znOn.Add(nsAt.m_noteBoundTo)
                    Next

                    For j = nbs.m_indexBottom + 1 To i
                        nsAt = m_rnSelectParent.item(j)
                        If nsAt IsNot Nothing Then _
                            ng.m_znAfter.Add(nsAt.m_noteBoundTo)
                    Next

                    ' A bit whose indexes yield no nodes produces no group.
                    If ng.m_znOn.Count > 0 Then _
                        GetSiblingNoteGroups.Add(ng)
                    iNsb += 1
                Next
        End Select

    End Function
    ''' <summary>
    ''' Node selections repaint only the selected nodes' lines. Content selections repaint the whole
    ''' tree.
    ''' </summary>
    Sub Invallidate(ByVal t As CTree)
        Select Case m_selectionType
            Case ESelectionType.Nodes
                For Each nbs As CNodeSelectiongBit In m_zNodeSelectiongBits
                    nbs.Invallidate(m_rnSelectParent)
                Next
            Case ESelectionType.Content
                t.Invalidate()
        End Select
    End Sub
    Sub New()
        MyBase.New()
    End Sub

End Class
'========================================================================================
Friend Class CEndPoint
    ''' <summary>
    ''' Index of the node in its container, used by GetNodeAt. m_beOffset is a position inside that
    ''' node. Both start at -1.
    ''' </summary>
    Friend m_indexAt As Integer = -1
    Friend m_beOffset As Integer = -1
    Sub New()
        MyBase.New()
    End Sub
    ''' <summary>
    ''' Returns the key of the node at m_indexAt and sets ceAt by converting m_beOffset through the
    ''' node's BeToCe. When there is no node there, the result is "" and ceAt is left as passed in.
    ''' </summary>
    Function GetCeAndKey(ByVal tree As CTree, ByRef ceAt As Integer) As String
        Dim ns As CNode
        GetCeAndKey = ""
        ns = GetNodeAt(tree)
        If ns IsNot Nothing Then
            GetCeAndKey = ns.p_sKey
            ceAt = ns.BeToCe(Me.p_epLast.m_beOffset)
        End If
    End Function

    ''' <summary>
    ''' Independent copy holding the same index and offset, so later changes to one do not move the
    ''' other.
    ''' </summary>
    Function Copy() As CEndPoint
        Copy = New CEndPoint
        Copy.m_indexAt = m_indexAt
        Copy.m_beOffset = m_beOffset
    End Function
    Function GetNodeAt(ByVal rnp As INodelistContainer) As CNode
        GetNodeAt = Nothing
        If rnp IsNot Nothing Then _
            GetNodeAt = rnp.p_Nodes(m_indexAt)
    End Function
    ''' <summary>
    ''' Orders by node index first and by offset only within the same node. For example, (3,50) is
    ''' before (4,0), and (4,2) is after (4,1).
    ''' </summary>
    Function Compare(ByVal ep As CEndPoint) As Integer
        If m_indexAt > ep.m_indexAt Then
            Return 1
        ElseIf m_indexAt < ep.m_indexAt Then
            Return -1
        ElseIf m_beOffset > ep.m_beOffset Then
            Return 1
        ElseIf m_beOffset < ep.m_beOffset Then
            Return -1
        Else
            Return 0
        End If

    End Function
    ''' <summary>
    ''' Returns this same instance, so GetCeAndKey reads this point's own offset.
    ''' </summary>
    ReadOnly Property p_epLast() As CEndPoint
        Get
            Return Me
        End Get
    End Property
End Class
'========================================================================================
Friend Class CNodeSelectiongBit
    ''' <summary>
    ''' The defaults give top -1 and bottom -2, a bit with bottom below top that covers no index.
    ''' </summary>
    Friend m_indexTop As Integer = -1
    Friend m_indexBottom As Integer = -2
    Function Copy() As CNodeSelectiongBit
        Copy = New CNodeSelectiongBit(Me.m_indexTop, Me.m_indexBottom)
    End Function
    Sub New(ByVal indexTop As Integer, ByVal indexBottom As Integer)
        MyBase.New()
        m_indexTop = indexTop
        m_indexBottom = indexBottom
    End Sub
    ''' <summary>
    ''' Stores the two indexes in ascending order whatever order they come in.
    ''' </summary>
    Sub SetIndexes(ByVal index1 As Integer, ByVal index2 As Integer)
        If index1 > index2 Then
            m_indexTop = index2
            m_indexBottom = index1
        Else
            m_indexTop = index1
            m_indexBottom = index2
        End If
    End Sub
    ''' <summary>
    ''' Asks each existing node in the bit's range, both ends inclusive, to invalidate its whole
    ''' line.
    ''' </summary>
    Sub Invallidate(ByVal rnParent As CRackOfNodes)
        Dim ns As CNode
        Dim i As Integer
        For i = m_indexTop To m_indexBottom
            ns = rnParent(i)
            If ns IsNot Nothing Then _
                ns.InvalidateTotalLine()
        Next
    End Sub
End Class
'========================================================================================
Friend Class CRenderInfo
    ''' <summary>
    ''' Per-pass painting state. Child passes copy it through the second constructor, and a copy
    ''' starts with m_SubListOccupied at its default of No.
    ''' </summary>
    Friend m_graphics As System.Drawing.Graphics
    Friend m_scsClip As System.Drawing.Rectangle
    Friend m_bAllContentHeighlighted As Boolean
    Friend m_iNetScale As Integer = 0
    Friend m_PostSelection As EPostSelection = EPostSelection.No
    Friend m_BackgroundStatus As EBackgroundStatus = EBackgroundStatus.Empty
    Friend m_SelectionTraverse As CSelectionTraverse
    Friend m_DisplayStyle As IXTETO.UI_General.EDisplayStyle
    Friend m_SubListOccupied As IXTETO.modRtf.EOccupiedList = IXTETO.modRtf.EOccupiedList.No
    Friend m_LastWholeLine As EUptoLastWholeLine = EUptoLastWholeLine.No
    Friend m_iNumLinesRendered As Integer = 0
    Friend m_scLowestRender As Integer = 0
    Friend m_bBottomLineWasRendered As Boolean = False
    Sub NullInit()
    End Sub
    Sub New(ByVal g As System.Drawing.Graphics, ByVal SelectionTraverse As CSelectionTraverse, ByVal DisplayStyle As IXTETO.UI_General.EDisplayStyle)
        MyBase.New()
        m_graphics = g
        ' The clip is captured once, rounded to whole pixels, when the info is created from a
        ' Graphics.
        m_scsClip = System.Drawing.Rectangle.Round(g.ClipBounds)
        m_SelectionTraverse = SelectionTraverse
        m_DisplayStyle = DisplayStyle
    End Sub
    Sub New(ByVal ri As CRenderInfo)
        MyBase.New()
        m_graphics = ri.m_graphics
        m_BackgroundStatus = ri.m_BackgroundStatus
        m_scsClip = ri.m_scsClip
        m_bAllContentHeighlighted = ri.m_bAllContentHeighlighted
        m_SelectionTraverse = ri.m_SelectionTraverse
        m_iNetScale = ri.m_iNetScale
        m_PostSelection = ri.m_PostSelection
        m_DisplayStyle = ri.m_DisplayStyle
        m_LastWholeLine = ri.m_LastWholeLine
        m_iNumLinesRendered = ri.m_iNumLinesRendered
        m_scLowestRender = ri.m_scLowestRender
        m_bBottomLineWasRendered = ri.m_bBottomLineWasRendered
    End Sub



End Class
'========================================================================================
Friend Class CRecacheInfo
    ''' <summary>
    ''' Layout inputs for measuring: scale, indent, right edge of the page, drawing surface and
    ''' display style.
    ''' </summary>
    Friend m_iNetScale As Integer
    Friend m_iIndent As Integer
    Friend m_scdTreeRight As Integer
    Friend m_g As System.Drawing.Graphics
    Friend m_DisplayStyle As IXTETO.UI_General.EDisplayStyle

    Sub New(ByVal rnFor As CRackOfNodes, ByVal tree As CTree, ByVal DisplayStyle As IXTETO.UI_General.EDisplayStyle)
        MyBase.New()
        ' Taken from the rack. The node-based constructor instead takes the scale from the tree.
        m_iNetScale = rnFor.p_iNetRelScale
        m_iIndent = rnFor.GetIndentSlowly
        m_scdTreeRight = tree.m_scPageWidth
        m_g = tree.m_graphicsAdhoc
        m_DisplayStyle = DisplayStyle
    End Sub
    Sub New(ByVal nodeFor As CNode, ByVal tree As CTree, ByVal DisplayStyle As IXTETO.UI_General.EDisplayStyle)
        MyBase.New()
        m_iNetScale = tree.p_iScale
        m_iIndent = nodeFor.GetIndentSlowly
        m_scdTreeRight = tree.m_scPageWidth
        m_g = tree.m_graphicsAdhoc
        m_DisplayStyle = DisplayStyle
    End Sub
    Sub New(ByVal g As System.Drawing.Graphics, ByVal iNetScale As Integer, ByVal iIndent As Integer, _
        ByVal sctreeright As Integer, ByVal DisplayStyle As IXTETO.UI_General.EDisplayStyle)
        MyBase.New()
        m_iNetScale = iNetScale
        m_iIndent = iIndent
        m_g = g
        m_scdTreeRight = sctreeright
        m_DisplayStyle = DisplayStyle
    End Sub
    ''' <summary>
    ''' Copies ri, replaces the scale, and makes the indent one more than ri's.
    ''' </summary>
    Sub New(ByVal ri As CRecacheInfo, ByVal iNetScale As Integer)
        Me.New(ri)
        m_iNetScale = iNetScale
        m_iIndent += 1
    End Sub
    Sub New(ByVal ri As CRecacheInfo)
        MyBase.new()
        m_iNetScale = ri.m_iNetScale
        m_iIndent = ri.m_iIndent
        m_scdTreeRight = ri.m_scdTreeRight
        m_g = ri.m_g
        m_DisplayStyle = ri.m_DisplayStyle
    End Sub


End Class
'========================================================================================
Friend Class CSelectionPart
    Friend m_SelectionPart As ESelectionPart = ESelectionPart.None
    Friend m_exactTop As Integer = Integer.MinValue + 100000
    Friend m_exactBottom As Integer = Integer.MinValue + 100000
    Sub New()
        MyBase.New()

    End Sub

End Class
'========================================================================================
Friend Class CAddBlockArgs
    ''' <summary>
    ''' Working state while a node's text is split into blocks and lines. AddBlock grows the current
    ''' line. SetLastBlocInListAsLastBlockOnLine closes it and stores its final CLineInfo on its
    ''' first and last blocks.
    ''' </summary>
    Friend m_nodeTarget As CNode
    Friend m_tree As CTree
    Friend m_fNetScaledDefault As modRtf.CFont
    Friend m_NextBlockIsFirstOnLine As EFirstOnLine
    Friend m_scWidth As Double
    Friend m_LineInfo As CLineInfo
    Friend m_fontDefault As modRtf.CFont
    Friend m_iNumLines As Integer
    Friend m_bLastContent As Boolean = False
    Friend m_scdLeft As Integer
    Friend m_Line As ELine = ELine.First
    Friend m_zBlocks As New Collection(Of IBlock)
    Friend m_exactFaceLen As Integer = 0
    Friend m_blockFirstOnCurrentLine As IBlock
    Friend m_scParagraphHeight As Integer = 0
    Function GetLineWidth(ByVal Line As ELine) As Double
        Return m_nodeTarget.GetLineWidth(Line)
    End Function
    Function GetLineZLeft(ByVal Line As ELine) As Integer
        Return m_nodeTarget.GetLineZLeft(Line)
    End Function
    ''' <summary>
    ''' When a block starting a new line arrives after earlier blocks, the previous line is closed
    ''' first, so line metrics never mix. The last line of a paragraph is closed only by a separate
    ''' call to SetLastBlocInListAsLastBlockOnLine.
    ''' </summary>
    Sub AddBlock(ByVal blockNew As IBlock)
        m_exactFaceLen += blockNew.p_exactLen
        If blockNew.p_bIsFirstOnLine Then
            If m_zBlocks.Count > 0 Then _
            SetLastBlocInListAsLastBlockOnLine()
            m_blockFirstOnCurrentLine = blockNew
        End If
        Dim sc As Integer = blockNew.p_scHeight
        If m_LineInfo.m_scHeight < sc Then _
        m_LineInfo.m_scHeight = sc
        m_LineInfo.m_scWidth += blockNew.p_scWidth
        If m_LineInfo.m_scDrop < blockNew.p_scDrop Then _
        m_LineInfo.m_scDrop = blockNew.p_scDrop
        If m_LineInfo.m_scBottom < blockNew.p_scBottom Then _
        m_LineInfo.m_scBottom = blockNew.p_scBottom
        ' Line height is at least drop plus bottom. For example, drop 10 and bottom 4 with a
        ' tallest block of 12 give a height of 14.
        If m_LineInfo.m_scHeight < (m_LineInfo.m_scDrop + m_LineInfo.m_scBottom) Then _
        m_LineInfo.m_scHeight = m_LineInfo.m_scDrop + m_LineInfo.m_scBottom
        m_zBlocks.Add(blockNew)

    End Sub
    ''' <summary>
    ''' Left offset depends on the node's alignment. Left takes the node's line start. Mid centers
    ''' within m_scWidth: a width of 300 and a line of 200 give 50. Right gives 100 for the same
    ''' numbers.
    ''' </summary>
    Sub SetLastBlocInListAsLastBlockOnLine()
        Dim nfo As CLineInfo = m_LineInfo.Clone
        Select Case Me.m_nodeTarget.p_Allignemnt
            Case EParaAligh.Left
                nfo.m_sczLeft = GetLineZLeft(m_Line)
            Case EParaAligh.Mid
                nfo.m_sczLeft = CInt((m_scWidth - nfo.m_scWidth) / 2)
            Case EParaAligh.Right
                nfo.m_sczLeft = CInt(m_scWidth - nfo.m_scWidth)
        End Select

        If nfo.m_scHeight < (nfo.m_scDrop + nfo.m_scBottom) Then _
        nfo.m_scHeight = nfo.m_scDrop + nfo.m_scBottom

        ' The same cloned info goes on both the first and the last block of the line. The first
        ' block is set only if one has been recorded.
        If m_blockFirstOnCurrentLine IsNot Nothing Then _
         m_blockFirstOnCurrentLine.p_LineInfo = nfo

        If m_zBlocks.Count > 0 Then
            m_zBlocks.Item(m_zBlocks.Count - 1).p_bIsLastOnLine = True
            m_zBlocks.Item(m_zBlocks.Count - 1).p_LineInfo = nfo
        End If

        ' Adds the finished line to the paragraph height. It then starts a fresh line, marks later
        ' lines as non-first, and counts the line.
        m_scParagraphHeight += m_LineInfo.m_scHeight
        m_LineInfo = New CLineInfo
        m_Line = ELine.NonFirst
        m_iNumLines += 1
    End Sub

End Class
'========================================================================================
Friend Class CBlock_Text
    Implements MyRtf_NodeView.IBlock
    ''' <summary>
    ''' Holds the m_iLen characters of m_Text starting at m_i1stChar, together with their measured
    ''' width.
    ''' </summary>
    Friend m_Text As IXTETO.Myrtf_NoteTree.CContent_Text
    Friend m_i1stChar As Integer
    Friend m_iLen As Integer
    Friend m_scWidth As Double
    Friend m_bFirstOnLine As EFirstOnLine
    Friend m_bLastOnLine As Boolean = False
    Friend m_font As modRtf.CFont
    ReadOnly Property p_scBottom() As Integer Implements MyRtf_NodeView.IBlock.p_scBottom
        Get
            Return m_font.m_scBottom
        End Get
    End Property
    Private m_LineInfo As IXTETO.MyRtf_NodeView.CLineInfo
    Public Property p_LineInfo() As IXTETO.MyRtf_NodeView.CLineInfo Implements IXTETO.MyRtf_NodeView.IBlock.p_LineInfo
        Get
            Return m_LineInfo
        End Get
        Set(ByVal Value As IXTETO.MyRtf_NodeView.CLineInfo)
            m_LineInfo = Value
        End Set
    End Property
    ReadOnly Property p_FontDesc() As IXTETO.modRtf.CFontDesc Implements IXTETO.MyRtf_NodeView.IBlock.p_FontDesc
        Get
            Return m_Text.p_FontDesc()
        End Get
    End Property

    ReadOnly Property p_scDrop() As Integer Implements MyRtf_NodeView.IBlock.p_scDrop
        Get
            Return m_font.m_scDrop
        End Get
    End Property

    ''' <summary>
    ''' Empty body, so it returns the default False.
    ''' </summary>
    Function OnDblClik(ByVal MouseArgs As IXTETO.Myrtf_NoteTree.CMouseArgs) As Boolean Implements MyRtf_NodeView.IBlock.OnDblClik
    End Function

    ''' <summary>
    ''' Empty body, so it returns Nothing and captures no mouse.
    ''' </summary>
    Function OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs, ByVal MouseArgs As IXTETO.Myrtf_NoteTree.CMouseArgs) As IMouseCaptor Implements MyRtf_NodeView.IBlock.OnMouseDown
    End Function

    ReadOnly Property p_scHeight() As Integer Implements MyRtf_NodeView.IBlock.p_scHeight
        Get
            Return m_font.m_scFontHeight
        End Get
    End Property

    Overridable ReadOnly Property p_MouseOverCursor(ByVal scsBlockRect As System.Drawing.Rectangle, _
        ByVal scAt As System.Drawing.Point) As System.Windows.Forms.Cursor Implements IBlock.p_MouseOverCursor
        Get
            Return m_Text.p_MouseOverCursor
        End Get
    End Property

    ReadOnly Property p_contentBound() As IContent Implements MyRtf_NodeView.IBlock.p_contentBound
        Get
            Return m_Text
        End Get
    End Property
    Sub New(ByVal contentBoundTo As IXTETO.Myrtf_NoteTree.CContent_Text, ByVal i1stChar As Integer, _
    ByVal iLen As Integer, ByVal scWidth As Double, ByVal FirstOnLine As EFirstOnLine, ByVal f As modRtf.CFont)
        MyBase.new()
        m_Text = contentBoundTo
        m_i1stChar = i1stChar
        m_iLen = iLen
        m_scWidth = scWidth
        m_bFirstOnLine = FirstOnLine
        m_font = f
    End Sub
    Public Enum ESelectionOverlap
        None
        All
        [Partial]
    End Enum
    ''' <summary>
    ''' beSelectRelStart and beSelectRelEnd are positions relative to this run's first character.
    ''' For a 10-character run with 3 and 7, characters 0-2 are plain, 3-6 are selected and 7-9 are
    ''' plain. The pixel widths of the parts come from prefix measurements. The pen position scsPtAt
    ''' moves right by the run's width.
    ''' </summary>
    Public Sub Render(ByVal fri As IXTETO.MyRtf_NodeView.CFaceRenderInfo, ByVal scsRectFace As System.Drawing.Rectangle, ByRef scsPtAt As System.Drawing.Point) Implements IXTETO.MyRtf_NodeView.IBlock.Render
        Dim g As System.Drawing.Graphics = fri.m_graphics
        Dim scForeOne As System.Drawing.Color
        Dim displayStyle As IXTETO.UI_General.EDisplayStyle
        Dim iecLeftBead As Integer = 0
        Dim iecLeftLen As Integer = 0
        Dim scLeftClpped As Integer = 0
        Dim iecSelectBead As Integer = 0
        Dim iecSelectLen As Integer = 0
        Dim scSelectClpped As Integer = 0
        Dim iecRightBead As Integer = 0
        Dim iecRightLen As Integer = 0
        Dim scRightClpped As Integer = 0

        displayStyle = fri.m_DisplayStyle

        Dim esoverlap As ESelectionOverlap = ESelectionOverlap.None
        ' A highlighted background makes the whole run count as selected. The selection overlaps
        ' the run only when it starts before the run's end and ends after its start.
        If fri.m_BackgroundStatus = IXTETO.MyRtf_NodeView.EBackgroundStatus.Highlighted Then
            esoverlap = ESelectionOverlap.All
        ElseIf fri.beSelectRelStart < m_iLen AndAlso fri.beSelectRelEnd > 0 Then
            If fri.beSelectRelStart >= 0 Then
                esoverlap = ESelectionOverlap.Partial
                iecLeftBead = m_i1stChar
                iecLeftLen = fri.beSelectRelStart
                scLeftClpped = CInt(IXTETO.Myrtf_NoteTree.CContent_Text.MyMeasureText(g, m_font.m_font, m_Text.p_sText, m_i1stChar, fri.beSelectRelStart, displayStyle).Width)
                If fri.beSelectRelEnd < m_iLen Then
                    iecSelectBead = m_i1stChar + fri.beSelectRelStart
                    iecSelectLen = fri.beSelectRelEnd - fri.beSelectRelStart
                    ' Width of the selected part is the prefix up to the selection end minus the
                    ' left width. The right width is what remains of m_scWidth, so no third
                    ' measurement is needed.
                    scSelectClpped = CInt(IXTETO.Myrtf_NoteTree.CContent_Text.MyMeasureText(g, m_font.m_font, m_Text.p_sText, m_i1stChar, fri.beSelectRelEnd, displayStyle).Width) - scLeftClpped
                    iecRightBead = iecSelectBead + iecSelectLen
                    iecRightLen = m_i1stChar + m_iLen - iecRightBead
                    scRightClpped = CInt(m_scWidth) - (scLeftClpped + scSelectClpped)
                Else
                    iecSelectBead = m_i1stChar + fri.beSelectRelStart
                    iecSelectLen = m_iLen - fri.beSelectRelStart
                    scSelectClpped = CInt(m_scWidth) - scLeftClpped
                End If
            Else
                ' The selection starts before this run. It covers the whole run, or only a leading
                ' part with the rest drawn plain.
                If fri.beSelectRelEnd >= m_iLen Then
                    esoverlap = ESelectionOverlap.All
                Else
                    esoverlap = ESelectionOverlap.Partial
                    iecSelectBead = m_i1stChar
                    iecSelectLen = fri.beSelectRelEnd
                    scSelectClpped = CInt(IXTETO.Myrtf_NoteTree.CContent_Text.MyMeasureText(g, m_font.m_font, m_Text.p_sText, m_i1stChar, fri.beSelectRelEnd, displayStyle).Width)
                    iecRightBead = iecSelectBead + iecSelectLen
                    iecRightLen = m_i1stChar + m_iLen - iecRightBead
                    scRightClpped = CInt(m_scWidth) - scSelectClpped
                End If
            End If

        End If
        scForeOne = m_Text.p_colorUnselectedForeground
        Dim rectA As System.Drawing.Rectangle

        Select Case esoverlap
            Case ESelectionOverlap.All
                ' No blue fill is drawn when the background status is Highlighted. Only the white
                ' text is drawn.
                If fri.m_BackgroundStatus <> IXTETO.MyRtf_NodeView.EBackgroundStatus.Highlighted Then
                    rectA = New Rectangle(scsPtAt.X, scsPtAt.Y, CInt(m_scWidth), m_font.m_iscFontHeight)
                    g.FillRectangle(Brushes.Blue, rectA)
                End If
                CContent_Text.MyDrawText(fri.m_graphics, scsPtAt, m_Text.p_sText.Substring(m_i1stChar, m_iLen), Color.White, m_font.m_font, displayStyle)
            Case ESelectionOverlap.None
                CContent_Text.MyDrawText(fri.m_graphics, scsPtAt, m_Text.p_sText.Substring(m_i1stChar, m_iLen), scForeOne, m_font.m_font, displayStyle)
            Case ESelectionOverlap.Partial
                ' Each part draws the whole run at the same origin under a clip limited to that
                ' part's columns, so the glyphs line up across color changes. The earlier clip is
                ' restored afterwards.
                Dim rectClipUcurrent As Region = fri.m_graphics.Clip
                Dim rectClipNew As New Rectangle(0, scsPtAt.Y, 0, m_font.m_iscFontHeight)
                If iecLeftLen > 0 Then
                    rectClipNew.X = scsPtAt.X
                    rectClipNew.Width = scLeftClpped
                    g.SetClip(rectClipNew)
                    CContent_Text.MyDrawText(fri.m_graphics, scsPtAt, m_Text.p_sText.Substring(m_i1stChar, m_iLen), scForeOne, m_font.m_font, displayStyle)
                End If
                If iecSelectLen > 0 Then
                    rectClipNew.X = scsPtAt.X + scLeftClpped
                    rectClipNew.Width = scSelectClpped
                    g.SetClip(rectClipNew)
                    Dim rectA2 As New Rectangle(scsPtAt.X + scLeftClpped, scsPtAt.Y, scSelectClpped, m_font.m_iscFontHeight)
                    g.FillRectangle(Brushes.Blue, rectA2)
                    CContent_Text.MyDrawText(fri.m_graphics, scsPtAt, m_Text.p_sText.Substring(m_i1stChar, m_iLen), Color.White, m_font.m_font, displayStyle)
                End If
                If iecRightLen > 0 Then
                    rectClipNew.X = scsPtAt.X + scLeftClpped + scSelectClpped
                    rectClipNew.Width = scRightClpped
                    g.SetClip(rectClipNew)
                    CContent_Text.MyDrawText(fri.m_graphics, scsPtAt, m_Text.p_sText.Substring(m_i1stChar, m_iLen), scForeOne, m_font.m_font, displayStyle)
                End If
                If rectClipUcurrent IsNot Nothing Then
                    fri.m_graphics.Clip = rectClipUcurrent
                End If
        End Select
        scsPtAt.X = scsPtAt.X + CInt(m_scWidth)
    End Sub
    ReadOnly Property p_bIsFirstOnLine() As Boolean Implements MyRtf_NodeView.IBlock.p_bIsFirstOnLine
        Get
            Return m_bFirstOnLine = EFirstOnLine.Yes
        End Get
    End Property
    ''' <summary>
    ''' The Double width converts to Integer on return, with the usual VB rounding.
    ''' </summary>
    ReadOnly Property p_scWidth() As Integer Implements MyRtf_NodeView.IBlock.p_scWidth
        Get
            Return m_scWidth
        End Get
    End Property
    ''' <summary>
    ''' Hit test that returns the character count before the point. A character is counted once the
    ''' point passes the midpoint between its left and right edges. For example, with prefix widths
    ''' 0, 8 and 16, x=5 is before midpoint 12 of the second character and returns 1. Points at or
    ''' before 0 give 0, and points past the width give m_iLen.
    ''' </summary>
    Function GetBeFromScOffset(ByVal g As System.Drawing.Graphics, ByVal sclAt As Integer, _
        ByVal DisplayStyle As IXTETO.UI_General.EDisplayStyle) As Integer Implements MyRtf_NodeView.IBlock.GetBeFromScOffset
        Dim scdLeft As Integer
        Dim scdLeftNext As Integer
        Dim scdRight As Integer
        Dim i As Integer
        If m_iLen = 0 Then _
            Return 0
        If sclAt <= 0 Then _
            Return 0
        If sclAt > m_scWidth Then
            Return m_iLen
        End If
        scdLeft = 0
        scdRight = 0
        For i = 1 To m_iLen
            scdRight = IXTETO.Myrtf_NoteTree.CContent_Text.MyMeasureText(g, m_font.m_font, m_Text.p_sText, m_i1stChar, i, DisplayStyle).Width
            scdLeftNext = (scdRight + scdLeft) / 2
            If sclAt < scdLeftNext Then
                Return i - 1
            End If
            scdLeft = scdRight
        Next
        Return m_iLen
    End Function
    ''' <summary>
    ''' One more than the character count. AddBlock adds this value into the face length.
    ''' </summary>
    ReadOnly Property p_exactLen() As Integer Implements MyRtf_NodeView.IBlock.p_exactLen
        Get
            Return m_iLen + 1
        End Get
    End Property
    ''' <summary>
    ''' Pixel offset of a position equals the measured width of the first exactAt characters of the
    ''' run.
    ''' </summary>
    Function GetScOffsetFromBe(ByVal g As System.Drawing.Graphics, ByVal exactAt As Integer, _
            ByVal DisplayStyle As IXTETO.UI_General.EDisplayStyle) As Integer Implements MyRtf_NodeView.IBlock.GetScOffsetFromBe
        Return IXTETO.Myrtf_NoteTree.CContent_Text.MyMeasureText(g, m_font.m_font, m_Text.p_sText, m_i1stChar, exactAt, DisplayStyle).Width
    End Function
    ''' <summary>
    ''' True when the text goes on past this run, so more blocks follow for the same content.
    ''' </summary>
    ReadOnly Property p_bChopped() As Boolean Implements MyRtf_NodeView.IBlock.p_bChopped
        Get
            Return m_i1stChar + m_iLen < m_Text.p_sText.Length
        End Get
    End Property
    Property p_bIsLastOnLine() As Boolean Implements MyRtf_NodeView.IBlock.p_bIsLastOnLine
        Get
            Return m_bLastOnLine

        End Get
        Set(ByVal Value As Boolean)
            m_bLastOnLine = Value
        End Set
    End Property
End Class


End Namespace
