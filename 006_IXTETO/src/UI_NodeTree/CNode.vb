' Implements a custom-drawn tree node: each node owns a rack of child nodes, links to its parent
' node and its tree, and keeps bit flags for expansion, selection, drag target and a forced
' expander. Layout is a separate pass: RedoTopAndHeight assigns each node's top, total height and
' width recursively. Render, GetNode and GetSubNodeIndex then rely on those cached values to paint
' and to hit-test by y. The rack reports additions, removals and clears back through the IRNParent
' events, which rewire the links and tell the tree its size changed. A node with no tree link
' counts as detached, and several tree-dependent members then return empty results.
Option Explicit On
Option Strict On
Imports IXTETO.UI_Shortcuts
Imports IXTETO.Element
Imports IXTETO.Store
Imports IXTETO.general
Imports IXTETO.general.CAccessor
Imports IXTETO.general.CMultiSafe
Imports IXTETO.general.modGeneral
Imports IXTETO.Reports
Imports IXTETO.Persistent
Imports IXTETO.UI_NodeTree

Namespace UI_NodeTree
Partial Friend MustInherit Class CNode
    Implements IRNParent

#Region "Methods and Properties"
  ''' <summary>
  ''' Recurses depth-first through the children; an override that skips the base call leaves the
  ''' subtree untouched.
  ''' </summary>
  Public Overridable Sub TearDown()
    Dim node As CNode
    For Each node In m_RackOfNodes
      node.TearDown()
    Next node
  End Sub
  ''' <summary>
  ''' Drops the tree link for this node and every descendant, so p_bIsVallid turns false and Bounds,
  ''' p_Store and p_DB return empty results for them; the parent-node links stay in place.
  ''' </summary>
  Friend Sub Invallidate()
    m_treeParent = Nothing
    Dim node As CNode
    For Each node In Nodes
      node.Invallidate()
    Next node
  End Sub
  Friend Overridable Function p_bIsVallid() As Boolean
    Return (m_treeParent IsNot Nothing)
  End Function
  Public Overridable Sub Event_DoubleClick() 'this happends on for a node the user doule clicks on
  End Sub
  Public Overridable Sub Event_TextChangedByUser() 'The text has changed, probably necessitating a new sort.
  End Sub
  ''' <summary>
  ''' Searches direct children only and returns the first exact match, so later children with the
  ''' same text are never found.
  ''' </summary>
  Friend Overloads Function GetSubNodeFromText(ByVal sText As String) As CNode
    For Each node As CNode In Nodes
      If node.Text = sText Then Return node
    Next node
    Return Nothing
  End Function
  Public Function MakeDuplicateListOfNodes() As System.Collections.IList
    'Modification of the child list inside a For Each breaks IEnumerators
    Dim nodeChild As CNode
    ' A VB Collection implements IList, and because it is a separate copy, callers can iterate it
    ' while adding to or removing from the rack.
    Dim Children As New Collection
    For Each nodeChild In Nodes
      Children.Add(nodeChild)
    Next nodeChild
    Return Children
  End Function
  Public Overridable Sub Event_MouseDragStarted(ByVal e As System.Windows.Forms.MouseEventArgs)
  End Sub
  ''' <summary>
  ''' Base nodes refuse both drag-over and drop; a derived node must override these to accept drops.
  ''' </summary>
  Public Overridable Sub Event_DragOver(ByVal drgevent As System.Windows.Forms.DragEventArgs)
    drgevent.Effect = DragDropEffects.None
  End Sub
  Public Overridable Sub Event_DragDrop(ByVal drgevent As System.Windows.Forms.DragEventArgs)
    drgevent.Effect = DragDropEffects.None
  End Sub
  ''' <summary>
  ''' Follows the last child while each node is expanded and ends at the lowest row shown in this
  ''' subtree. IsExpanded is false for an empty rack, so Nodes(Count - 1) is never reached without
  ''' children.
  ''' </summary>
  Public ReadOnly Property p_nodeFurthestVisibleDescendant() As CNode
    Get
      If IsExpanded Then
        Return Nodes(Nodes.Count - 1).p_nodeFurthestVisibleDescendant
      Else
        Return Me
      End If
    End Get
  End Property
  Public ReadOnly Property p_index() As Integer
    Get
      Return p_rnParent.IndexOf(Me)
    End Get
  End Property
  ''' <summary>
  ''' The row above is the previous sibling's deepest visible descendant, or the parent for a first
  ''' child. A first top-level node returns Nothing because m_nodeParent is Nothing.
  ''' </summary>
  Public ReadOnly Property p_nodeAbove() As CNode
    Get
      Dim index As Integer = p_rnParent.IndexOf(Me)
      If index > 0 Then
        Return p_rnParent(index - 1).p_nodeFurthestVisibleDescendant()
      Else
        Return m_nodeParent
      End If
    End Get
  End Property
  ''' <summary>
  ''' Next sibling in the same rack, or Nothing for the last one.
  ''' </summary>
  Public ReadOnly Property p_nodeNext() As CNode
    Get
      Dim iThis As Integer = p_index
      If iThis < p_rnParent.Count - 1 Then
        Return p_rnParent(iThis + 1)
      Else
        Return Nothing
      End If
    End Get
  End Property
  ''' <summary>
  ''' An expanded node goes down to its first child. Otherwise the loop climbs ancestors until one
  ''' has a next sibling: the last child of a last child climbs two levels. Past the last top-level
  ''' node, the result is Nothing.
  ''' </summary>
  Public ReadOnly Property p_nodeBelow() As CNode
    Get
      If IsExpanded = False Then
        Dim nodeNext As CNode
        Dim nodeThis As CNode = Me
        While (nodeThis Is Nothing = False)
          nodeNext = nodeThis.p_nodeNext()
          If nodeNext Is Nothing = False Then Return nodeNext
          nodeThis = nodeThis.p_nodeParent
        End While 'looking for anode to the right, then up
        Return Nothing
      Else
        Return Nodes(0)
      End If
    End Get
  End Property
  ''' <summary>
  ''' Adds the parent's depth plus one to the sibling index; for example, the third child (index 2)
  ''' of a top-level node gives 2 + 0 + 1 = 3. When no rack or no position is found, it stops and
  ''' returns -1.
  ''' </summary>
  Friend Function GetGlobalIndexSlowly() As Integer
    'If the parent is in a collapsed state, this calculation won't work
    'return the index of this node in its parent, adjusted for tree-lines
    Dim rnParent As CRackOfNodes = p_rnParent
    If rnParent Is Nothing = False Then
      Dim index As Integer = rnParent.IndexOf(Me)
      If index >= 0 Then
        If m_nodeParent Is Nothing = False Then
          index += m_nodeParent.GetIndentSlowly + 1
        End If
        Return index
      Else
        gStop() : Return -1
      End If
    Else
      gStop()
      Return -1
    End If
  End Function
  ''' <summary>
  ''' Full-width row strip from the tree's left edge to its right edge. Only the Y of p_ptDTL shifts
  ''' the cached top, and the rectangle stays empty while the node is detached.
  ''' </summary>
  Public ReadOnly Property p_rectStrip() As System.Drawing.Rectangle
    Get
      Dim rect As New Rectangle
      If m_treeParent Is Nothing = False Then
        Dim pt As System.Drawing.Point = m_treeParent.p_ptDTL
        rect.X = m_treeParent.p_LeftEdge
        rect.Width = m_treeParent.p_RightEdge - rect.X
        rect.Y = m_iTop + pt.Y
        rect.Height = m_treeParent.p_iNodeHeight
      End If
      Return rect
    End Get
  End Property
  ''' <summary>
  ''' The text area starts after the indent (depth times indent width) and two node-height columns. The
  ''' rectangle is empty while the node is detached.
  ''' </summary>
  Public ReadOnly Property Bounds() As Rectangle
    Get
      Dim rect As New Rectangle
      If m_treeParent Is Nothing = False Then
        Dim pt As System.Drawing.Point = m_treeParent.p_ptDTL
        Dim indent As Integer = GetIndentSlowly()
        ' Example: at depth 2, indent width 16, node height 18 and a zero offset, X = 32 + 0 + 36
        ' = 68.
        rect.X = indent * m_treeParent.p_iIndentWidth + pt.X + m_treeParent.p_iNodeHeight * 2
        rect.Width = m_treeParent.p_RightEdge - rect.X
        rect.Y = m_iTop + pt.Y
        rect.Height = m_treeParent.p_iNodeHeight
      End If
      Return rect
    End Get
  End Property
  Public Sub EnsureVisible()
    If m_treeParent Is Nothing = False Then
      m_treeParent.EnsureNodeVisible(Me)
    End If
  End Sub
  Public ReadOnly Property Nodes() As CRackOfNodes
    Get
      Return m_RackOfNodes
    End Get
  End Property
  Public ReadOnly Property p_Store() As CStore
    Get
      If m_treeParent Is Nothing = False Then
        Return m_treeParent.p_Store
      Else
        Return Nothing
      End If
    End Get
  End Property
  Public ReadOnly Property p_DB() As CDataBase
    Get
      If m_treeParent Is Nothing = False Then
        Return m_treeParent.p_DB
      Else
        Return Nothing
      End If
    End Get
  End Property
  ''' <summary>
  ''' True with children or with the forced-expander flag, so a childless node can still show an
  ''' expander.
  ''' </summary>
  Public ReadOnly Property p_bExpandable() As Boolean
    Get
      Return p_bDummyExpander Or (m_RackOfNodes.Count > 0)
    End Get
  End Property
  Public Sub Expand(Optional ByVal ActionSource As EActionSource = EActionSource.Application)
    ' Changes no flags itself; the tree is asked to expand. A childless node with the dummy flag
    ' passes the check because IsExpanded is false for any empty rack.
    If IsExpanded = False And p_bExpandable Then m_treeParent.Event_NodeRequestsExpansion(Me, ActionSource)
  End Sub
  Public Sub Collapse(ByVal ActionSource As EActionSource)
    If IsExpanded Then
      m_treeParent.Event_NodeRequestsColapse(Me, ActionSource)
    End If
  End Sub
  Public Property Text() As String
    Get
      Return m_sText
    End Get
    Set(ByVal Value As String)
      ' Only a real change notifies the tree, so assigning the same text sends no event.
      If m_sText <> Value Then
        m_sText = Value
        If m_treeParent Is Nothing = False Then
          m_treeParent.Event_TextChanged(Me)
        End If
      End If
    End Set
  End Property
  Friend Overridable Sub OnBeforeExpand()
  End Sub
  Friend Overridable Sub OnAfterExpand()
  End Sub
  Friend Overridable Sub OnBeforeContract()
  End Sub
  Friend Overridable Sub OnAfterContract()
  End Sub
  Friend Overridable Sub OnAfterSelect()
  End Sub
  ''' <summary>
  ''' The expander is one node-height square right after the indent. Both bounds are exclusive and y
  ''' is not checked, so the caller must already know the row. Example: depth 1, indent width 16,
  ''' height 18 gives hits for x from 17 to 33.
  ''' </summary>
  Public Function IsHitOnExpander(ByVal x As Integer, ByVal y As Integer) As Boolean
    Dim nodeHeight As Integer
    Dim iStartOfExpander As Integer
    iStartOfExpander = GetIndentSlowly() * m_treeParent.p_iIndentWidth
    nodeHeight = m_treeParent.p_iNodeHeight
    Return (x > iStartOfExpander) And (x < iStartOfExpander + nodeHeight)
  End Function
  Friend ReadOnly Property p_iWidth() As Integer
    Get
      Return m_iWidth
    End Get
  End Property
  Friend Property IsExpanded() As Boolean
    Get
      ' The stored flag counts only while there are children, so a node whose rack empties reads
      ' as collapsed. The setter writes the flag alone and does not notify the tree.
      Return ((m_NodeFlags And ENodeFlags.Expanded) <> 0) And (Nodes.Count > 0)
    End Get
    Set(ByVal Value As Boolean)
      If Value = True Then
        m_NodeFlags = m_NodeFlags Or ENodeFlags.Expanded
      Else
        m_NodeFlags = m_NodeFlags And Not ENodeFlags.Expanded
      End If
    End Set
  End Property
  Public Property p_bSelected() As Boolean
    Get
      Return ((m_NodeFlags And ENodeFlags.Selected) <> 0)
    End Get
    Set(ByVal Value As Boolean)
      If Value = True Then
        m_NodeFlags = m_NodeFlags Or ENodeFlags.Selected
      Else
        m_NodeFlags = m_NodeFlags And Not ENodeFlags.Selected
      End If
    End Set
  End Property
  Public Overridable Property p_bTargetted() As Boolean
    Get
      Return ((m_NodeFlags And ENodeFlags.Targetted) <> 0)
    End Get
    Set(ByVal Value As Boolean)
      If Value = True Then
        m_NodeFlags = m_NodeFlags Or ENodeFlags.Targetted
      Else
        m_NodeFlags = m_NodeFlags And Not ENodeFlags.Targetted
      End If
    End Set
  End Property
  Public Property p_bDummyExpander() As Boolean
    Get
      Return ((m_NodeFlags And ENodeFlags.DummyExpander) <> 0)
    End Get
    Set(ByVal Value As Boolean)
      ' Unlike the other flag setters, this one ignores a no-op assignment and asks the tree to
      ' redraw the node when the value changes, because the expander glyph appears or disappears.
      If Value <> p_bDummyExpander Then
        If Value = True Then
          m_NodeFlags = m_NodeFlags Or ENodeFlags.DummyExpander
        Else
          m_NodeFlags = m_NodeFlags And Not ENodeFlags.DummyExpander
        End If
        If m_treeParent Is Nothing = False Then m_treeParent.Event_NodeRenderIsInvallid(Me)
      End If
    End Set
  End Property
  ''' <summary>
  ''' Children decide between Open and Closed. With no children, the dummy flag gives ClosedDummy,
  ''' else None. Render draws a box for every state but None and adds the vertical bar for all but
  ''' Open, so Closed and ClosedDummy both show a plus.
  ''' </summary>
  Public ReadOnly Property p_ExpansionState() As EExpansionState
    Get
      If m_RackOfNodes.Count > 0 Then
        If IsExpanded = True Then Return EExpansionState.Open Else Return EExpansionState.Closed
      Else
        If p_bDummyExpander = True Then
          Return EExpansionState.ClosedDummy
        End If
        Return EExpansionState.None
      End If
    End Get
  End Property
  ''' <summary>
  ''' Draws this node and, if expanded, its visible children from the layout cached by
  ''' RedoTopAndHeight. Returns False once a row lies below nra.iBotBounds, so callers stop walking
  ''' later siblings. Returns True early for a subtree wholly above iTopBounds, so the next sibling
  ''' is tried.
  ''' </summary>
  Friend Function Render(ByVal nra As CNodeRenderArgs, ByVal indent As Integer) As Boolean
    Dim bContinueRendering As Boolean = True
    Dim bDrawLines As Boolean = m_treeParent.p_bShowLines
    Dim iTopOfNode As Integer = m_iTop + nra.iRenderOffset_Y

    If m_iTop > nra.iBotBounds Then Return False
    If m_iTop + m_iHeight < nra.iTopBounds Then Return True
    Dim bDrawChildren As Boolean = IsExpanded
    Dim nMidHeight As Integer
    Dim nodeHgt As Integer = m_treeParent.p_iNodeHeight
    nMidHeight = CInt(nodeHgt / 2)
    ' Static drawing objects are created once and shared by every node and every call, so each
    ' call resets their colors before use; rect is also overwritten several times below.
    Static rect As New System.Drawing.Rectangle
    Static brush As New System.Drawing.SolidBrush(Color.White)
    Static brushText As New System.Drawing.SolidBrush(Color.Black)
    Static penLines As New Pen(Color.Black)
    Static m_PenStrip As New Pen(Color.Black)
    penLines.DashStyle = Drawing2D.DashStyle.Dot
    rect.X = m_treeParent.p_LeftEdge
    rect.Width = m_treeParent.p_HGap
    rect.Height = m_treeParent.p_iNodeHeight
    rect.Y = iTopOfNode
    ' A drag target wins over selection. A selected node fills blue in a focused tree, or light
    ' gray when unfocused unless HideSelection is set; otherwise nothing is filled. The strip pen
    ' color then also sets the text color.
    If p_bTargetted Then
      brush.Color = Color.Green
      m_PenStrip.Color = Color.White
      nra.g.FillRectangle(brush, rect)
    ElseIf p_bSelected And (IsFocused(m_treeParent)) Then
      brush.Color = Color.Blue
      m_PenStrip.Color = Color.White
      nra.g.FillRectangle(brush, rect)
    ElseIf p_bSelected And (Not IsFocused(m_treeParent)) And (Not m_treeParent.HideSelection) Then
      brush.Color = Color.LightGray
      m_PenStrip.Color = Color.Black
      nra.g.FillRectangle(brush, rect)
    Else
      brush.Color = Color.White
      m_PenStrip.Color = Color.Black
    End If
    penLines.Color = Color.Black
    brushText.Color = m_PenStrip.Color
    Static aptLinePart(1) As System.Drawing.Point
    ' pt2 walks rightward along the row: indent, expander column, icon column one node height
    ' later, then text another node height later. With offset 0, depth 1, indent 16 and height 18,
    ' these come at 16, 34 and 52.
    Dim pt2 As Integer = nra.iRenderOffset_X + indent * m_treeParent.p_iIndentWidth
    If bDrawLines Then
      aptLinePart(0).X = pt2 + nMidHeight
      aptLinePart(0).Y = iTopOfNode + nMidHeight
      aptLinePart(1).X = pt2 + nodeHgt
      aptLinePart(1).Y = iTopOfNode + nMidHeight
      nra.g.DrawLine(penLines, aptLinePart(0).X, aptLinePart(0).Y, aptLinePart(1).X, aptLinePart(1).Y)
    End If
    Dim state As EExpansionState = p_ExpansionState()
    'Expander Images 
    If p_ExpansionState <> EExpansionState.None Then
      rect = m_treeParent.p_rectImgExpander
      rect.Y += m_iTop + nra.iRenderOffset_Y
      rect.X += pt2
      nra.g.FillRectangle(brush, rect)
      nra.g.DrawRectangle(m_PenStrip, rect)
      Dim x As Integer
      Dim y As Integer
      ' Center of the expander box. The dash is always drawn, and the vertical stroke turns it
      ' into a plus for every state except Open.
      x = CInt((rect.Left + rect.Right) / 2)
      y = CInt((rect.Top + rect.Bottom) / 2)
      nra.g.DrawLine(m_PenStrip, x - 2, y, x + 2, y) 'the dash
      If state <> EExpansionState.Open Then nra.g.DrawLine(m_PenStrip, x, y - 2, x, y + 2)
    End If
    'Icons
    pt2 += nodeHgt

    If m_treeParent.p_imglistUser Is Nothing = False Then
      If p_iImg >= 0 Then
        rect = m_treeParent.p_rectImg
        rect.Y += iTopOfNode
        rect.X += pt2
        nra.g.DrawImage(m_treeParent.p_imglistUser.Images(p_iImg), rect)
      End If
    End If

    'UserNodes
    pt2 += nodeHgt
    nra.g.DrawString(Text, m_treeParent.Font, brushText, pt2, iTopOfNode + m_treeParent.p_iTextYOffset)
    ' Stops the whole render once this row's bottom passes the lower bound, before any child is
    ' considered.
    If m_iTop + m_treeParent.p_iNodeHeight > nra.iBotBounds Then Return False
    Dim i As Integer
    Dim subnodeIndex As Integer
    If bDrawChildren = True Then
      ' Finds the first child at the top of the visible area. A result of -1 (bound inside this
      ' node's own row, or no child matched) starts at child 0, and -2 (subtree above the bound)
      ' ends rendering.
      subnodeIndex = GetSubNodeIndex(nra.iTopBounds)
      If subnodeIndex = -1 Then
        subnodeIndex = 0
      ElseIf subnodeIndex = -2 Then
        Return False
      End If

      If subnodeIndex >= 0 Then
        If bDrawLines Then
          ' Vertical connector at a fixed x derived from indent and node height. It runs from
          ' below this row to the middle of the last child's row, is clipped to the tree's top and
          ' bottom edges, and is skipped when clipping leaves no length.
          Dim iYOffsetLineForNonLeafs As Integer = indent * m_treeParent.p_iIndentWidth + nodeHgt + nMidHeight + nra.iRenderOffset_X

          aptLinePart(0).X = iYOffsetLineForNonLeafs
          aptLinePart(0).Y = iTopOfNode + nodeHgt

          aptLinePart(1).X = iYOffsetLineForNonLeafs
          aptLinePart(1).Y = m_RackOfNodes(m_RackOfNodes.Count - 1).m_iTop + nMidHeight + nra.iRenderOffset_Y

          If aptLinePart(0).Y < m_treeParent.p_TopEdge Then aptLinePart(0).Y = m_treeParent.p_TopEdge
          If aptLinePart(1).Y > m_treeParent.p_BottomEdge Then aptLinePart(1).Y = m_treeParent.p_BottomEdge
          If aptLinePart(1).Y > aptLinePart(0).Y Then nra.g.DrawLines(penLines, aptLinePart)
        End If
        ' Children render in order from the first visible one. The first that reports False ends
        ' the loop, and the False propagates up so ancestors stop too.
        For i = subnodeIndex To m_RackOfNodes.Count - 1
          If m_RackOfNodes.Item(i).Render(nra, indent + 1) = False Then
            bContinueRendering = False
            Exit For
          End If
        Next i
      End If
    End If
    Return bContinueRendering
  End Function
  ''' <summary>
  ''' Depth found by walking parent links, so cost grows with depth; top-level nodes give 0.
  ''' </summary>
  Public Function GetIndentSlowly() As Integer
    If m_nodeParent Is Nothing Then Return 0
    Return m_nodeParent.GetIndentSlowly + 1
  End Function
  ''' <summary>
  ''' Binary search over the children's cached tops, which RedoTopAndHeight stacks contiguously in
  ''' rack order. CInt rounds halves to even, so (0+3)/2 gives 2 and (0+1)/2 gives 0. With two
  ''' candidates left, the iBot = iTop - 1 branch returns the one not just tested, without checking
  ''' it.
  ''' </summary>
  Public Function GetSubNodeIndex(ByVal y As Integer) As Integer
    If y < m_iTop + m_treeParent.p_iNodeHeight Then
      Return -1
    ElseIf y > m_iTop + m_iHeight Then
      Return -2
    Else
      Dim iBot As Integer = 0
      Dim iTop As Integer = p_rnSubNodes.Count - 1
      Dim iMid As Integer = -1
      Dim nodeMid As CNode
      Do
        iMid = CInt((iBot + iTop) / 2)
        nodeMid = p_rnSubNodes(iMid)
        If nodeMid.IsInside(y) Then : Return iMid
        ElseIf (iBot = iMid) And (iTop = iMid) Then : Return -1
        ElseIf iBot = iTop - 1 Then
          If iMid = iTop Then Return iBot Else Return iTop
        ElseIf y <= nodeMid.p_iTop Then : iTop = iMid
        Else : iBot = iMid
        End If
      Loop Until False
    End If
  End Function
  ''' <summary>
  ''' Hit-tests downward: outside this subtree gives Nothing, inside this row gives Me, and
  ''' otherwise the search descends into the child chosen by GetSubNodeIndex.
  ''' </summary>
  Public Function GetNode(ByVal y As Integer) As CNode
    If (y < m_iTop) Then Return Nothing
    If (y > m_iTop + m_iHeight) Then Return Nothing
    If (y < m_iTop + m_treeParent.p_iNodeHeight) Then Return Me
    If IsExpanded = True Then
      Dim iIndex As Integer = GetSubNodeIndex(y)
      If iIndex < 0 Then Return Nothing
      Dim node As CNode = m_RackOfNodes(iIndex)
      If node Is Nothing = False Then Return node.GetNode(y)
    End If
    Return Nothing
  End Function
  Friend Function IsInside(ByVal y As Integer) As Boolean
    ' Half-open range: y equal to top + height belongs to the next row, not this one.
    Return (y >= m_iTop) And (y < m_iTop + m_iHeight)
  End Function
  ''' <summary>
  ''' Lays out this subtree from iTop: the node's own row is one node height, and each child of an
  ''' expanded node is stacked directly below, adding its returned height. With height 18 and two
  ''' leaf children, the children get iTop+18 and iTop+36 and the total is 54. Descendants of
  ''' collapsed nodes keep their old cached values.
  ''' </summary>
  Friend Function RedoTopAndHeight(ByVal indent As Integer, ByVal iTop As Integer) As Integer
    ' iTop is the top of the node
    ' it does not include indent and does not include padding

    Dim node As CNode
    Dim nHeightOfNode As Integer
    m_iTop = iTop
    m_iHeight = m_treeParent.p_iNodeHeight
    ' Width covers the indent, two node-height columns and an estimated text width; at depth 1,
    ' indent 16, height 18 and 10 characters at 7 each, it is 16 + 36 + 70 = 122. Children may
    ' widen it.
    m_iWidth = indent * (m_treeParent.p_iIndentWidth) + m_treeParent.p_iNodeHeight * 2 + CInt(m_sText.Length * m_treeParent.p_nAverageCharWidth)

    If IsExpanded Then
      iTop += m_treeParent.p_iNodeHeight ' iTop of first Child is where first child starts and doesn't include padding
      For Each node In m_RackOfNodes
        nHeightOfNode = node.RedoTopAndHeight(indent + 1, iTop)
        If m_iWidth < node.p_iWidth Then m_iWidth = node.p_iWidth
        m_iHeight += nHeightOfNode
        iTop += nHeightOfNode
      Next node
    End If
    Return m_iHeight
  End Function
  Public Property p_iTop() As Integer
    Get
      Return m_iTop
    End Get
    Set(ByVal Value As Integer)
      m_iTop = Value
    End Set
  End Property
  Public Property p_iHeight() As Integer
    Get
      Return m_iHeight
    End Get
    Set(ByVal Value As Integer)
      m_iHeight = Value
    End Set
  End Property
#End Region
#Region "Creation, Destruction and Load"


#End Region
#Region "Node Properties exposed to derived node classes"
  Public Sub New(ByVal sKey As String)
    MyBase.New()
    m_RackOfNodes = New CRackOfNodes(Me)
    ' An empty key is replaced by K plus a counter shared by all nodes, so the first two unnamed
    ' nodes become K0 and K1; a given key is kept as is.
    If sKey = "" Then
      sKey = "K" & m_iNextKey.ToString
      m_iNextKey += 1
    End If
    m_sKey = sKey
  End Sub
  Public ReadOnly Property p_sKey() As String
    Get
      Return m_sKey
    End Get
  End Property
  Public ReadOnly Property p_rnNodes() As CRackOfNodes
    Get
      Return m_RackOfNodes
    End Get
  End Property
  ''' <summary>
  ''' Base nodes have no icon; Render draws one only for a non-negative index and only when the tree
  ''' has an image list.
  ''' </summary>
  Public Overridable ReadOnly Property p_iImg() As Integer
    Get
      Return -1
    End Get
  End Property
  Public Overridable ReadOnly Property p_colorBackground() As System.Drawing.Color
    Get
      Return Color.White
    End Get
  End Property
  Public Overridable ReadOnly Property p_colorForeground() As System.Drawing.Color
    Get
      Return Color.Black
    End Get
  End Property
  Friend Property p_nodeParent() As CNode
    Get
      Return m_nodeParent
    End Get
    Private Set(ByVal Value As CNode)
      m_nodeParent = Value
    End Set
  End Property
  Friend Property p_treeParent() As CTree
    Get
      Return m_treeParent
    End Get
    Set(ByVal value As CTree)
      ' Pushes the new tree down the subtree. The walk stops at any node already pointing at that
      ' tree, so its children are not revisited.
      If m_treeParent IsNot value Then
        m_treeParent = value
        Dim subNode As CNode
        For Each subNode In Nodes
          subNode.p_treeParent = value
        Next subnode
      End If
    End Set
  End Property
  ''' <summary>
  ''' The rack holding this node: the parent's children, or the tree's top-level rack for a root
  ''' node, which therefore needs an attached tree.
  ''' </summary>
  Friend ReadOnly Property p_rnParent() As CRackOfNodes
    Get
      If m_nodeParent Is Nothing = False Then
        Return m_nodeParent.Nodes
      Else
        Return m_treeParent.Nodes
      End If
    End Get
  End Property
  Public ReadOnly Property p_rnSubNodes() As CRackOfNodes
    Get
      Return m_RackOfNodes
    End Get
  End Property
#End Region
#Region "Events"
  Public Sub Event_ListChangedSize() 'an add or remove or the main tree event 
    Dim treeParent As CTree = p_treeParent
    ' Clears the expanded flag when the last child goes, so a later first child does not appear
    ' already expanded.
    If m_RackOfNodes.Count = 0 Then IsExpanded = False

    If treeParent Is Nothing = False Then
      treeParent.Event_NodeTreeChangedSize()
    End If
  End Sub
  Public Sub Event_NodeAdded(ByVal Node As CNode) Implements IRNParent.Event_NodeAdded
    ' Called by the rack after an add; setting the tree link also pushes it down through the new
    ' child's subtree.
    Node.p_nodeParent = Me
    Node.p_treeParent = p_treeParent
    Event_ListChangedSize()
  End Sub
  Public Sub Event_NodeRemoved(ByVal Node As CNode) Implements IRNParent.Event_NodeRemoved
    ' The tree is asked to deselect the node before both links are dropped, leaving it detached.
    If m_treeParent Is Nothing = False Then m_treeParent.EnsureNodeIsnotSelected(Node)
    Node.p_treeParent = Nothing
    Node.p_nodeParent = Nothing
    Event_ListChangedSize()
  End Sub
  Public Sub Event_SubNodesCleared() Implements IRNParent.Event_SubNodesCleared
    'Called after all nodes removed from the list
    'The event is called by the list.

    If m_treeParent Is Nothing = False Then
      If m_treeParent.SelectedNode Is Nothing = False Then
        ' A selected node that went with the cleared children, at any depth, is deselected.
        If m_treeParent.SelectedNode.p_treeParent Is Nothing Then
          m_treeParent.SelectedNode = Nothing
        End If
      End If
    End If
    Event_ListChangedSize()
  End Sub
#End Region
End Class
End Namespace
