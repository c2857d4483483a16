' Turns mouse, keyboard and drag-and-drop input on the tree into caret moves, edits and a
' selection, and draws the nodes to the screen or to one printed page at a time. The selection in
' m_Selection is either a content run between two end points or a list of index ranges inside one
' parent rack of nodes. OnMouseDown picks a mode in m_SweepMode: a block captor, node handles or
' content. OnMouseMove extends the selection in that mode and starts or stops the auto-scroll
' timer, and OnMouseUp resets the mode and raises Event_Action through OnAction. DoReformat saves
' the caret and the selection ends as note key plus character offset, lays the nodes out again,
' then finds them by key.
Imports System.Collections.ObjectModel
Imports RegVerLib
Imports IXTETO.modRtf
Imports IXTETO.modMeasureText
Imports IXTETO.modScale
Imports IXTETO.MyRtf
Imports IXTETO.UI_Page
Imports IXTETO.UI_General
Imports IXTETO.UI_Commands
Imports IXTETO.Myrtf_NoteTree
Imports IXTETO.MyRtf_NodeView
Imports IXTETO.central

Namespace MyRtf_NodeView
Partial Friend Class CTree
    Inherits CMargined
    Implements INodelistContainer

#Region " Construction "
    ''' <summary>
    ''' Timer handed in by the constructor's caller, not created here. Mouse moves enable it while
    ''' the pointer is outside p_ViewRect, and OnMouseUp turns it off; each Tick runs TimerScroll.
    ''' </summary>
    Friend WithEvents c_timerAutoScroll As Timer
    Private Sub c_timerAutoScroll_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_timerAutoScroll.Tick
        TimerScroll()
    End Sub
    ''' <summary>
    ''' Called on every mouse move outside the view rectangle; the check leaves a timer that is
    ''' already running as it is.
    ''' </summary>
    Public Sub EnsusreAutoScroll()
        If Not c_timerAutoScroll.Enabled Then
            c_timerAutoScroll.Enabled = True
        End If
    End Sub
    Public Sub EndAutoScroll()
        c_timerAutoScroll.Enabled = False
    End Sub

    Public Sub ResetNodeHeights()
        m_zNodes.ResetSubNodeHeights()
    End Sub
    ''' <summary>
    ''' m_zNodes is created only after RedoFontRelatedSizes has run. The scale-dependent values are
    ''' reviewed after the rack exists.
    ''' </summary>
    Public Sub New(ByVal imglistUser As ImageList, ByVal RecordCenter As CRecordCenter, ByVal cmr As CCmdManager_Repository, ByVal TimerScroll As Timer, ByVal registry As TRegAccess(Of ERegValues))
        m_registry = registry
        m_MyInvlaidateDelegate = New MyInvlaidateDelegateType(AddressOf MyInvalidate)

        Me.AllowDrop = True

        Me.c_timerAutoScroll = TimerScroll
        m_CmdManager_Repository = cmr
        Me.p_ContextMenuStrip = g_contextmenustripTreeView

        m_RecordCenter = RecordCenter

        Me.BackColor = Color.White

        Me.p_ContextMenuStrip = g_contextmenustripRichText



        ' The control paints everything itself in one buffered pass through Draw, with no separate
        ' background erase.
        Me.SetStyle(ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer, True)
        Me.Controls.Add(Me.c_vscroll)
        Me.Controls.Add(Me.c_hscroll)
        RedoFontRelatedSizes()


        m_imglistUser = imglistUser

        m_zNodes = New CRackOfNodes(Me)

        ReviewSacleDependantValues()
        Me.Width = 150
    End Sub

    Public ReadOnly Property p_imglistUser() As ImageList
        Get
            Return m_imglistUser
        End Get
    End Property


#End Region

#Region " Rendering "


    Public Function GetLineInfo(ByVal iLine As Integer, ByRef LineInfo As CLineInfo, ByRef iSubLine As Integer, ByRef scdTop As Integer) As CNode
        '' return the node and the sub line at the top of the line and the height above the line
        Dim iL As Integer = 0
        Dim node As CNode
        For Each node In Me.Nodes
            iSubLine = 0
            For Each blk In node.m_zBlocks
                If blk.p_bIsFirstOnLine Then
                    LineInfo = blk.p_LineInfo
                    If iLine = iL Then
                        Return node
                    End If
                    scdTop += LineInfo.m_scHeight
                    iSubLine += 1
                    iL += 1
                End If
            Next
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Prints one page: it draws the lines from iLineStart down, within pxMaxHeight, and returns
    ''' the lowest point rendered. iNextLine gets the first line for the following page, or -1 when
    ''' the last line was drawn or iLineStart lies past the end. A caller starts at 0 and repeats
    ''' until -1. Example: start 40 with 25 lines rendered gives iNextLine 65.
    ''' </summary>
    Public Function RenderOnePage(ByVal iLineStart As Integer, ByVal pxMaxHeight As Integer, ByVal g As Graphics, _
                                  ByRef iNextLine As Integer) As Integer
        Dim iSubLine As Integer
        Dim LineInfo As CLineInfo
        Dim nodeTop As CNode
        Dim regionSave As Region
        Dim regionPage As Region
        Dim rectPage As Rectangle
        Dim scdTopOfTopLine As Int32
        Dim scdLowestRender As Int32

        regionSave = g.Clip
        ' The translation is prepended so drawing is relative to the control's position on the
        ' page. It is undone by the negated translation further down.
        g.TranslateTransform(Me.Location.X, CType(Me.Location.Y, Single), Drawing2D.MatrixOrder.Prepend)

        rectPage = New Rectangle(0, 0, Me.Width, pxMaxHeight)
        regionPage = New Region(rectPage)

        g.Clip = regionPage
        scdLowestRender = 0
        iSubLine = 0
        ' scdTopOfTopLine starts at zero as a fresh local, so it ends up as the total height of
        ' the lines above iLineStart.
        nodeTop = GetLineInfo(iLineStart, LineInfo, iSubLine, scdTopOfTopLine)

        If Not nodeTop Is Nothing Then
            ' No selection traverse is passed, so a printed page draws no selection highlight,
            ' unlike Draw.
            Dim ri As New CRenderInfo(g, Nothing, Me.p_DisplayStyle)

            ri.m_iNetScale = p_iScale
            ri.m_BackgroundStatus = EBackgroundStatus.Empty
            ri.m_bAllContentHeighlighted = False ' still unknown which atom heading is at top of screen
            ri.m_PostSelection = EPostSelection.No
            ri.m_LastWholeLine = EUptoLastWholeLine.Yes
            ri.m_iNumLinesRendered = 0
            ' Moving the data top up by the height of the skipped lines puts line iLineStart at y
            ' 0 of the page.
            Nodes.SetNewDataTop(-scdTopOfTopLine)
            Me.Nodes.Render(ri)
            iNextLine = iLineStart + ri.m_iNumLinesRendered
            scdLowestRender = ri.m_scLowestRender
            If ri.m_bBottomLineWasRendered Then
                iNextLine = -1
            End If

        Else
            iNextLine = -1


        End If
        ' Reverses the translation and restores the caller's clip, so the Graphics leaves in the
        ' state it came in.
        g.TranslateTransform(Me.Location.X * (-1), CType(Me.Location.Y * (-1), Single), Drawing2D.MatrixOrder.Prepend)
        g.Clip = regionSave

        Return scdLowestRender
    End Function

#End Region

#Region " Selection "

#Region " Scale "
 
#End Region

#End Region

#Region " Rendering "
    ''' <summary>
    ''' The base paints first. Then the nodes render with a clip cut down to the content area, and a
    ''' selection traverse is passed only when a selection exists. The captor's cursor, the caret
    ''' and the drop marker are drawn after the previous clip is restored.
    ''' </summary>
    Protected Overrides Sub Draw(ByVal g As Graphics)
        Dim ri As CRenderInfo
        Dim regionPrev As Region
        Dim regionNew As Region
        Dim rectNew As Rectangle
        Dim st As CSelectionTraverse = Nothing

        Call MyBase.Draw(g)
        If m_Selection Is Nothing = False Then
            st = New CSelectionTraverse(m_Selection)
        End If
        ' Graphics.Clip returns a new Region on each read, so intersecting regionNew leaves
        ' regionPrev intact for the restore.
        regionPrev = g.Clip()
        regionNew = g.Clip()
        rectNew = New Rectangle(Me.p_LeftEdge, Me.p_TopEdge, Me.p_HGap, Me.p_VGap)
        regionNew.Intersect(rectNew)
        g.Clip = regionNew

        ri = New CRenderInfo(g, st, Me.p_DisplayStyle)
        ri.m_iNetScale = p_iScale
        ri.m_BackgroundStatus = EBackgroundStatus.Empty
        ri.m_bAllContentHeighlighted = False ' still unknown which atom heading is at top of screen
        ri.m_PostSelection = EPostSelection.No
        Me.Nodes.Render(ri)
        g.Clip = regionPrev
        If m_MouseCaptor Is Nothing = False Then
            m_MouseCaptor.RenderCursor(g)
        End If
        Me.ApplyCaret(g)
        If Not m_scsDragIndicator.IsEmpty Then
            ' DestinationInvert ignores the source pixels and inverts what is already painted in
            ' the rectangle. This gives the caret-shaped drop marker that OnDragOver moves by
            ' invalidating the old rectangle.
            g.CopyFromScreen(m_scsDragIndicator.Location, m_scsDragIndicator.Location, m_scsDragIndicator.Size, CopyPixelOperation.DestinationInvert)
        End If
    End Sub

#End Region

#Region " Access "
    ''' <summary>
    ''' Control point to data point, by subtracting m_ptDataOffset. Example: offset (5,-200) maps
    ''' (30,50) to (25,250).
    ''' </summary>
    Friend Function CtoD(ByVal c As Point) As Point
        Dim d As Point

        d = New Point(c.X - m_ptDataOffset.X, c.Y - m_ptDataOffset.Y)
        Return d
    End Function
    ''' <summary>
    ''' Expects a point already in data coordinates; callers convert with CtoD or SubtractPt first.
    ''' </summary>
    Friend Function GetNodeHeaderHitAtDataPt(ByVal ptScd As Point) As CHitResult
        Return Me.Nodes.GetNodeHeaderHitFromDataPt(ptScd)
    End Function
  

#End Region

#Region " CursorPosition "


#Region "Character Entry Point"

#End Region


    ''' <summary>
    ''' Resolves the note key to a node and turns offset oe into a block offset, with Favor deciding
    ''' how OeToBe maps it. An unknown key clears the caret instead of leaving it on a stale node.
    ''' </summary>
    Public Sub SetCharacterEntryLocationFromKeyAndOe(ByVal skeyNoteKeyFocussed As String, ByVal oeFocussed As Integer, ByVal Favor As CNode.EFavor)

        Dim nodeFocussed As CNode
        Dim beFocussed As Integer

        nodeFocussed = Me.FindNodeFromKey(skeyNoteKeyFocussed)
        If nodeFocussed Is Nothing = False Then
            beFocussed = nodeFocussed.OeToBe(oeFocussed, Favor)

            SetCharacterEntryLocationFromNodeAndBe(nodeFocussed, beFocussed, ESetPermanentX.Yes)
        Else
            ClearCharEntryPoint()

        End If

    End Sub
    ''' <summary>
    ''' Same as the Oe variant, but it maps a character offset with CeToBe. DoReformat uses it to
    ''' put the caret back after layout.
    ''' </summary>
    Public Sub SetCharacterEntryLocationFromKeyAndCe(ByVal skeyNoteKeyFocussed As String, ByVal ceFocussed As Integer)

        Dim nodeFocussed As CNode
        Dim beFocussed As Integer

        nodeFocussed = Me.FindNodeFromKey(skeyNoteKeyFocussed)
        If nodeFocussed Is Nothing = False Then
            beFocussed = nodeFocussed.CeToBe(ceFocussed)

            SetCharacterEntryLocationFromNodeAndBe(nodeFocussed, beFocussed, ESetPermanentX.Yes)
        Else
            ClearCharEntryPoint()

        End If

    End Sub

#End Region

#Region " Selection "
    Public Sub ClearSelectionAndCaret()
        ClearSelection()

        ClearCharEntryPoint()

    End Sub


    ''' <summary>
    ''' The old selection is invalidated before it is dropped so its highlight gets repainted.
    ''' ClearPrimes runs even when there was no selection, so the prime markers never outlive a
    ''' clear.
    ''' </summary>
    Public Sub ClearSelection()
        If Not m_Selection Is Nothing Then
            m_Selection.Invallidate(Me)
            m_Selection = Nothing
        End If
        ClearPrimes()

    End Sub
    Public Sub SetFocussedNode(ByVal node As CNode, Optional ByVal exactlyAt As Int32 = 0)

        If Not m_Selection Is Nothing Then
            ClearSelection()
        End If

    End Sub

    Protected Overridable Sub OnBeforeSelect(ByVal node As CNode)
    End Sub
    Protected Overridable Sub OnAfterSelect(ByVal node As CNode)
    End Sub

    ''' <summary>
    ''' While updates are suspended, the skipped update is recorded in p_bUpdateMissed instead of
    ''' being painted.
    ''' </summary>
    Friend Sub UpdateIfNotSuspended()
        If Me.p_bUpdateSuspended = False Then
            Me.Update()
        Else
            Me.p_bUpdateMissed = True
        End If
    End Sub
    Friend Overridable Sub Event_SelectionCleared()

    End Sub
    Protected Overridable Sub OnSelectionChanged(ByVal nodeSelected As CNode)
        RaiseEvent Event_NodeSelectionChanged(Me, New EventArgs)
    End Sub
    ''' <summary>
    ''' Shadows hides the base member of the same name, so a call made through a base-class
    ''' reference does not reach this version.
    ''' </summary>
    Public Shadows Sub InvalidateIfEnabled()

        If Me.p_bUpdateSuspended = False Then
            Me.Invalidate()
        End If

    End Sub


#End Region


#Region "Node Selection"

#Region " Content Selection "


#End Region

#Region "DoubleCick"
    ''' <summary>
    ''' A double-click event carries no location, so the point saved by the last mouse down is used
    ''' and moved into data coordinates. The hit block gets the first chance through OnDblClik. Only
    ''' when it does not handle the click and the hit is the expander do the node and
    ''' Event_NodeDoubleClick fire.
    ''' </summary>
    Protected Overrides Sub OnDoubleClick(ByVal e As System.EventArgs)
        MyBase.OnDoubleClick(e)
        Dim node As CNode = Nothing
        Dim ptScd As Point = m_pointMouseLastDownAt
        Dim hitResult As CHitResult
        ptScd.Offset(-m_ptDataOffset.X, -m_ptDataOffset.Y)
        hitResult = Me.GetNodeHeaderHitAtDataPt(ptScd)
        If Not hitResult Is Nothing Then
            node = hitResult.m_node
        End If
        Dim bHandled As Boolean = False
        If Not hitResult Is Nothing Then
            If hitResult.m_blkHit Is Nothing = False And hitResult.m_ActualBlockHit = EActualBlockHit.Yes Then
                Dim args As New CMouseArgs(Me, Control.MouseButtons, hitResult.m_scsrBlock, m_pointMouseLastDownAt, hitResult.m_node)
                bHandled = hitResult.m_blkHit.OnDblClik(args)
            End If
        End If

        If Not hitResult Is Nothing And bHandled = False Then
            If hitResult.m_NodeHitBit = ENodeHitBit.Expander Then
                node.Event_DoubleClick()

                OnNodeDoubleClick(node, m_pointMouseLastDownAt)
            End If
        End If
        ' Clearing the node pressed on stops a later move from extending from it.
        m_nodeDownOn = Nothing

    End Sub

    Protected Sub OnNodeDoubleClick(ByVal nodeTarget As CNode, ByVal pointAt As Point)
        RaiseEvent Event_NodeDoubleClick(Me, New CEventArgs_Node(nodeTarget, pointAt))
    End Sub
#End Region

#Region "Clicks"
    ''' <summary>
    ''' Focus returns whether the control actually took focus; the selection is cleared only then.
    ''' </summary>
    Private Sub DoClickOnNothing()

        If Me.Focus Then
            ClearSelection()
        End If
    End Sub

#Region "Click Selections"
#Region "Clear 0 length selection"
    ''' <summary>
    ''' Extends a node selection within m_rnSelectParent to the node under the pointer. An index of
    ''' -1 becomes 0 and -2 becomes the last index: with 5 nodes and the pointer giving -2, iNode is
    ''' 4, so an anchor at 1 covers 1 to 4. In AltNodeHandles mode the anchor is the node pressed on
    ''' and m_znsbOriginal is passed along. Otherwise the anchor is m_ndPrimeStart. The area is
    ''' invalidated before and after so both the old and new extents repaint.
    ''' </summary>
    Public Sub UpdateNodeHandleSelection(ByVal HitResult As CHitResult, ByVal scdMouseAt As Point)
        Dim iNode As Integer
        If HitResult Is Nothing Then Return
        If m_Selection Is Nothing Then
            Return
        End If
        Select Case m_Selection.m_selectionType
            Case ESelectionType.Nodes
                If m_Selection.m_rnSelectParent Is Nothing = False Then
                    m_Selection.Invallidate(Me)
                    iNode = m_Selection.m_rnSelectParent.GetNodeIndexFromDataPt(scdMouseAt)
                    If iNode = -1 Then
                        iNode = 0
                    ElseIf iNode = -2 Then
                        iNode = m_Selection.m_rnSelectParent.Count - 1
                    End If
                    If m_SweepMode = ESweepMode.AltNodeHandles Then
                        If m_nodeDownOn Is Nothing = False Then

                            m_Selection.EnsureIncludesNodes(m_nodeDownOn.p_index, iNode, m_znsbOriginal)
                        End If
                    Else
                        If m_ndPrimeStart Is Nothing = False Then

                            m_Selection.EnsureIncludesNodes(m_ndPrimeStart.p_index, iNode)
                        End If
                    End If

                    m_Selection.Invallidate(Me)

                End If
        End Select

    End Sub

    ''' <summary>
    ''' A content selection whose two ends compare equal, as after a press without a drag, is
    ''' dropped; the caret set on mouse down stays.
    ''' </summary>
    Public Sub ClearZeroLengthSelection()
        If m_Selection Is Nothing = False Then
            Select Case m_Selection.m_selectionType
                Case ESelectionType.Content
                    If m_Selection.m_epBottom.Compare(m_Selection.m_epTop) = 0 Then
                        m_Selection = Nothing
                    End If
            End Select
        End If
    End Sub
#End Region

#End Region

#Region "UpdateSelection and level"
    Public Function EnsureEndPoint(ByVal ep As CEndPoint) As Boolean
        Return Me.Nodes.EnsureEndPoint(ep)

    End Function

    ''' <summary>
    ''' Any old selection is cleared first. If either end point cannot be resolved by the rack, the
    ''' control is left with no selection. The selection stores the results of Copy rather than the
    ''' caller's objects, then EnsureEndPointOrder is applied.
    ''' </summary>
    Public Sub SetContentSelection(ByVal epTop As CEndPoint, ByVal epBot As CEndPoint)
        ClearSelection()
        If EnsureEndPoint(epTop) = False OrElse EnsureEndPoint(epBot) = False Then
            Return
        End If

        m_Selection = New CSelection
        m_Selection.m_selectionType = ESelectionType.Content
        m_Selection.m_epTop = epTop.Copy
        m_Selection.m_epBottom = epBot.Copy
        m_Selection.EnsureEndPointOrder()

    End Sub

    ''' <summary>
    ''' The anchor is m_epSweepContentDownAt from the mouse down. A hit that compares after the
    ''' anchor becomes the bottom; otherwise it becomes the top. Example: anchor at offset 10 and
    ''' drag back to 4 in the same node gives top 4 and bottom 10. Nothing changes without an
    ''' anchor, a pressed node or a hit node.
    ''' </summary>
    Public Sub UpdateContentSelection(ByVal HitResult As CHitResult)

        Dim epEnd As CEndPoint
        If m_Selection Is Nothing Then
            Return
        End If
        If HitResult Is Nothing Then
            Return
        End If
        If HitResult.m_node Is Nothing Then
            Return
        End If
        Select Case m_Selection.m_selectionType
            Case ESelectionType.Content
                If m_epSweepContentDownAt Is Nothing = False AndAlso m_nodeDownOn Is Nothing = False Then
                    epEnd = HitResult.m_node.GetEndPoint(HitResult.m_beHit)
                    If epEnd.Compare(m_epSweepContentDownAt) > 0 Then
                        m_Selection.m_epTop = m_epSweepContentDownAt
                        m_Selection.m_epBottom = epEnd
                    Else
                        m_Selection.m_epTop = epEnd
                        m_Selection.m_epBottom = m_epSweepContentDownAt
                    End If
                End If

        End Select

    End Sub
    ''' <summary>
    ''' Selects the single node as the range (index, index) in its own rack. m_ndPrimeStart is set
    ''' last because both SetNodesSelection and ClearPrimes would otherwise wipe it.
    ''' </summary>
    Public Sub SetPrimeSoloNodesSelection(ByVal node As CNode)
        If node Is Nothing = False Then
            Dim i1 As Int32 = node.p_index
            SetNodesSelection(node.p_nodesParent, New CNodeSelectiongBit(i1, i1))
            ClearPrimes()
            m_ndPrimeStart = node
        End If
    End Sub
    ''' <summary>
    ''' The bounds are swapped into ascending order, so (5,2) becomes the range 2 to 5.
    ''' </summary>
    Public Sub SetNodesSelection(ByVal nodesParent As CRackOfNodes, ByVal i1 As Integer, ByVal i2 As Integer)
        Dim i As Integer
        If i1 > i2 Then
            i = i1
            i1 = i2
            i2 = i
        End If

        Dim zNsb As New Collection(Of CNodeSelectiongBit)
        zNsb.Add(New CNodeSelectiongBit(i1, i2))
        SetNodesSelection(nodesParent, zNsb)

    End Sub
#Region "SetNodesSelection"
    ''' <summary>
    ''' Clearing first invalidates any old highlight. A null rack or list leaves no selection at
    ''' all. An empty list gives a Nodes selection with no ranges. Each range is added through Copy,
    ''' and command enablings are reviewed because they depend on the selection.
    ''' </summary>
    Public Sub SetNodesSelection(ByVal nodesParent As CRackOfNodes, ByVal zNsb As Collection(Of CNodeSelectiongBit))
        Dim nsb As CNodeSelectiongBit
        ClearSelection()
        If nodesParent Is Nothing Then
            Return
        End If
        If zNsb Is Nothing Then
            Return
        End If
        m_Selection = New CSelection
        m_Selection.m_selectionType = ESelectionType.Nodes
        m_Selection.m_rnSelectParent = nodesParent
        m_Selection.m_zNodeSelectiongBits = New Collection(Of CNodeSelectiongBit)
        For Each nsb In zNsb
            m_Selection.m_zNodeSelectiongBits.Add(nsb.Copy)
        Next


        Me.ReviewCmdEnablings()

    End Sub

    ''' <summary>
    ''' The bit is added as passed; the overload above adds each bit through Copy.
    ''' </summary>
    Public Sub SetNodesSelection(ByVal nodesParent As CRackOfNodes, ByVal nsb As CNodeSelectiongBit)
        Dim zNsb As Collection(Of CNodeSelectiongBit)

        ClearSelection()
        zNsb = New Collection(Of CNodeSelectiongBit)
        zNsb.Add(nsb)
        Call SetNodesSelection(nodesParent, zNsb)

    End Sub
#End Region

    ''' <summary>
    ''' Returns the selection's own collection, so changes made by a caller change the selection.
    ''' Returns Nothing unless a node selection is active.
    ''' </summary>
    Public ReadOnly Property p_zNodeSelectionBits() As Collection(Of CNodeSelectiongBit)
        Get
            If m_Selection Is Nothing = False AndAlso m_Selection.m_selectionType = ESelectionType.Nodes Then
                Return m_Selection.m_zNodeSelectiongBits
            End If

            Return Nothing
        End Get
    End Property


#End Region

#End Region

#End Region


#Region " Event Handlers "

#Region " Do "
#Region " Mouse Move "
    ''' <summary>
    ''' The auto-scroll test uses control coordinates, and hit testing uses data coordinates. The
    ''' sweep mode set on mouse down decides what a move does. Node-handle sweeps also move
    ''' m_ndPrimeEnd, but only to a node in the same rack as m_ndPrimeStart, so primes never span
    ''' racks. With no sweep, the cursor comes from the block actually hit, Default otherwise. When
    ''' nothing is hit, the cursor is left unchanged.
    ''' </summary>
    Public Sub DoOnMouseMove(ByVal scsAt As Point, ByVal b As MouseButtons)
        If Me.p_ViewRect.Contains(scsAt) Then
            EndAutoScroll()
        Else
            EnsusreAutoScroll()
        End If
        Dim scdAt As Point
        Dim HitResult As CHitResult

        Dim node As CNode

        scdAt = IXTETO.modRtf.modMeasureText.SubtractPt(scsAt, m_ptDataOffset)
        node = Nothing
        HitResult = Me.GetNodeHeaderHitAtDataPt(scdAt)
        If HitResult Is Nothing = False Then
            node = HitResult.m_node
        End If

        Select Case m_SweepMode
            Case ESweepMode.SelectingNodeHandles, ESweepMode.AltNodeHandles
                UpdateNodeHandleSelection(HitResult, scdAt)


                If m_ndPrimeStart Is Nothing = False AndAlso node Is Nothing = False Then
                    If m_ndPrimeStart.p_nodesParent Is node.p_nodesParent Then
                        m_ndPrimeEnd = node
                    End If
                End If

            Case ESweepMode.SelectingContent
                If HitResult Is Nothing Then
                Else
                    UpdateContentSelection(HitResult)
                    ' The whole control is invalidated because the old and new selection extents
                    ' are not tracked separately here.
                    Me.Invalidate()
                End If
            Case ESweepMode.Captor
                If HitResult Is Nothing = False AndAlso m_MouseCaptor Is Nothing = False Then
                    m_MouseCaptor.OnMouseMove(Nothing, New CMouseArgs(Me, Control.MouseButtons, HitResult.m_scsrBlock, scsAt, HitResult.m_node))
                End If
            Case Else
                If HitResult Is Nothing = False Then
                    Dim cur As Cursor = Cursors.Default

                    If HitResult.m_node Is Nothing = False Then

                        Select Case HitResult.m_NodeHitBit
                        End Select
                        If HitResult.m_ActualBlockHit = EActualBlockHit.Yes Then
                            cur = HitResult.m_blkHit(HitResult.m_scsrBlock, scsAt)
                        End If

                    End If

                    Me.Cursor = cur

                End If
        End Select
    End Sub
#End Region

#Region " Mouse "
    ''' <summary>
    ''' A block that captures the mouse takes the drag, a content that handles the press (a link, a
    ''' check box) takes it whole, a press left of the face selects the node, and a press on the
    ''' face puts the caret there and starts a content sweep.
    ''' </summary>
    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        ' Saved for OnDoubleClick, which gets no location of its own.
        m_pointMouseLastDownAt = e.Location
        ' Per-press state is reset so nothing from the previous press carries into this one.
        m_nodeDownOn = Nothing
        m_MouseCaptor = Nothing
        m_SweepMode = ESweepMode.None
        ' The right button opens the context menu on the selection as it stands.
        If e.Button = MouseButtons.Right Then
            ' Focus is taken but the selection is left as it is, so the context menu acts on it.
            Me.Focus()
            Return
        End If
        Dim HitResult As CHitResult = Me.GetNodeHeaderHitAtDataPt(CtoD(e.Location))
        If HitResult Is Nothing Then
            DoClickOnNothing()
        ElseIf Me.Focus Then
            Dim node As CNode = HitResult.m_node
            Dim args As New CMouseArgs(Me, e.Button, HitResult.m_scsrBlock, e.Location, node)
            If HitResult.m_blkHit Is Nothing = False And HitResult.m_ActualBlockHit = EActualBlockHit.Yes Then
                ' A block that returns a captor receives the following moves and the release; no
                ' selection change happens for this press.
                m_MouseCaptor = HitResult.m_blkHit.OnMouseDown(e, args)
                If m_MouseCaptor Is Nothing = False Then
                    m_SweepMode = ESweepMode.Captor
                    Return
                End If
                ' When the content under the press consumes it, the method stops before
                ' m_nodeDownOn or any selection is set.
                If HitResult.m_cHit Is Nothing = False AndAlso HitResult.m_cHit.ProcessMouseDown(node.m_noteBoundTo, args) Then Return
            End If
            m_nodeDownOn = node
            If HitResult.m_NodeHitBit = ENodeHitBit.Handle Then
                SetPrimeSoloNodesSelection(node)
                m_SweepMode = ESweepMode.SelectingNodeHandles
            Else
                ' A press on the face places the caret and starts a zero-length content selection
                ' at the same end point, which later moves stretch. If the mouse never moves,
                ' OnMouseUp removes it.
                SetCharacterEntryLocationFromNodeAndBe(node, HitResult.m_beHit)
                m_epSweepContentDownAt = node.GetEndPoint(HitResult.m_beHit)
                SetContentSelection(m_epSweepContentDownAt, m_epSweepContentDownAt)
                m_SweepMode = ESweepMode.SelectingContent
            End If
            Me.Invalidate()
        End If
    End Sub

    Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        ' Records the last pointer position before the move is dispatched.
        m_scMouseLastAt = e.Location
        DoOnMouseMove(e.Location, e.Button)
    End Sub

    ''' <summary>
    ''' Ends the sweep or the capture; a sweep that selected nothing leaves only the caret.
    ''' </summary>
    Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
        MyBase.OnMouseUp(e)
        EndAutoScroll()
        ' The captor hears the release only when it happens over a hit. The captor is dropped
        ' either way.
        If m_MouseCaptor Is Nothing = False Then
            Dim HitResult As CHitResult = Me.GetNodeHeaderHitAtDataPt(CtoD(e.Location))
            If HitResult Is Nothing = False Then
                m_MouseCaptor.OnMouseUp(e, New CMouseArgs(Me, e.Button, HitResult.m_scsrBlock, e.Location, HitResult.m_node))
            End If
            m_MouseCaptor = Nothing
        End If
        m_SweepMode = ESweepMode.None
        ClearZeroLengthSelection()
        OnAction()
    End Sub
#End Region

#Region " Keys "
    ''' <summary>
    ''' Caret moves and edits at the caret; WMyRtf leaves the dialog keys to this control.
    ''' Characters come through OnKeyPress.
    ''' </summary>
    Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
        MyBase.OnKeyDown(e)
        ' Handled is set up front and reset only for keys not listed, so OnAction fires just for
        ' keys acted on here.
        e.Handled = True
        Select Case e.KeyCode
            Case Keys.Left, Keys.Right, Keys.Up, Keys.Down, Keys.Home, Keys.End
                ' Arrow, Home and End keys drop the selection rather than extend it, then move the
                ' caret.
                ClearSelection()
                Select Case e.KeyCode
                    Case Keys.Left : MoveCaretLeft()
                    Case Keys.Right : MoveCaretRight()
                    Case Keys.Up : MoveCaretUp()
                    Case Keys.Down : MoveCaretDown()
                    Case Keys.Home : MoveCaretToStartOfLine()
                    Case Keys.End : MoveCaretToEndOfLine()
                End Select
            Case Keys.Back, Keys.Delete
                ' With a selection, Back and Delete both remove the selection. Without one, Back
                ' removes the character before the caret and Delete the one after it.
                If m_Selection Is Nothing = False Then
                    DeleteSelectionWithRecord()
                ElseIf e.KeyCode = Keys.Back Then
                    DeleteCharBeforeCaretViaRecord()
                Else
                    DeleteCharAfterCaretViaRecord()
                End If
            Case Keys.Return
                ' Return first replaces any selection, then splits at the caret.
                If m_Selection Is Nothing = False Then DeleteSelectionWithRecord()
                InsertReturnAtCaretWithRecord()
            Case Keys.Tab
                InsertTabAtSelection()
            Case Else
                e.Handled = False
        End Select
        If e.Handled Then OnAction()
    End Sub

    ''' <summary>
    ''' Return, Tab, Up and Down act here before a page's paragraph takes them as navigation.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, ByVal keyData As Keys) As Boolean
        ' keyData includes modifier bits, so Shift+Tab or Ctrl+Up do not match and go on to the
        ' base. Returning True marks the key as processed, so it is not dispatched further.
        Select Case keyData
            Case Keys.Return, Keys.Tab, Keys.Up, Keys.Down
                OnKeyDown(New KeyEventArgs(keyData))
                Return True
        End Select
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    Protected Overrides Sub OnKeyPress(ByVal e As KeyPressEventArgs)
        MyBase.OnKeyPress(e)
        ' Backspace, Return and Tab arrive here as control characters and are skipped, since
        ' OnKeyDown already acted on them.
        If Char.IsControl(e.KeyChar) = False Then
            InsertCharAtSelectionWithRecord(e.KeyChar)
            e.Handled = True
            OnAction()
        End If
    End Sub
#End Region

#Region " Refresh "
    ''' <summary>
    ''' Every completed mouse or key action ends here by default, which clears m_fdAtomic. Passing
    ''' EClearAtomic.No keeps it while still raising Event_Action.
    ''' </summary>
    Public Sub OnAction(Optional ByVal ClearAtomic As EClearAtomic = EClearAtomic.Yes)

        If ClearAtomic = EClearAtomic.Yes Then
            m_fdAtomic = Nothing
        End If

        RaiseEvent Event_Action(Me, New EventArgs)

    End Sub
#End Region

#Region " DandD "
#Region " Do Drop Content "

    Protected Overrides Sub OnDragEnter(ByVal drgevent As System.Windows.Forms.DragEventArgs)

        Dim sTypes As String()
        sTypes = drgevent.Data.GetFormats(False)

        ' Formats are checked in order: note list image, then URL, then plain text. m_DragType
        ' keeps the choice for OnDragOver and OnDragDrop. The effect is limited to Copy or Move
        ' within what the source allows.
        If drgevent.Data.GetDataPresent("NoteListImg") Then
            m_DragType = EDragType.NoteListImg
            drgevent.Effect = drgevent.AllowedEffect And (DragDropEffects.Copy Or DragDropEffects.Move)

        ElseIf drgevent.Data.GetDataPresent("UniformResourceLocator") Then
            m_DragType = EDragType.URL
            drgevent.Effect = drgevent.AllowedEffect And (DragDropEffects.Copy Or DragDropEffects.Move)

        ElseIf drgevent.Data.GetDataPresent("Text") Then
            m_DragType = EDragType.Text
            drgevent.Effect = drgevent.AllowedEffect And (DragDropEffects.Copy Or DragDropEffects.Move)
        Else
            m_DragType = EDragType.None
            drgevent.Effect = DragDropEffects.None
        End If

        MyBase.OnDragEnter(drgevent)
    End Sub

    ''' <summary>
    ''' Reads the modifier keys directly. Ctrl alone gives Copy, no modifier allows Move or Copy,
    ''' and any other mix (Shift, Alt, Ctrl+Shift) gives None, which refuses the drop.
    ''' </summary>
    Public Function RequestedDropEffect() As DragDropEffects
        Dim keysDown As Keys = Keys.None
        If My.Computer.Keyboard.AltKeyDown Then
            keysDown = keysDown Or Keys.Alt
        End If
        If My.Computer.Keyboard.ShiftKeyDown Then
            keysDown = keysDown Or Keys.Shift
        End If
        If My.Computer.Keyboard.CtrlKeyDown Then
            keysDown = keysDown Or Keys.Control
        End If
        Select Case keysDown
            Case Keys.Control
                Return DragDropEffects.Copy
            Case Keys.None
                Return DragDropEffects.Move Or DragDropEffects.Copy
            Case Else
                Return DragDropEffects.None
        End Select
    End Function
    ''' <summary>
    ''' The event's X and Y are screen coordinates, so they go to control and then data coordinates.
    ''' Move is preferred: with Copy and Move allowed and no key held, Move And (Move Or Copy) gives
    ''' Move. With Ctrl held, Move And Copy gives None, and the Copy branch then yields Copy.
    ''' </summary>
    Protected Overrides Sub OnDragOver(ByVal drgevent As System.Windows.Forms.DragEventArgs)

        If m_DragType <> EDragType.None Then
            Dim ptScs As Point = New Point(drgevent.X, drgevent.Y)
            Dim ptScm As Point
            Dim HitResult As CHitResult

            ptScm = Me.PointToClient(ptScs)
            ptScm = IXTETO.modRtf.modMeasureText.SubtractPt(ptScm, m_ptDataOffset)

            HitResult = Me.GetNodeHeaderHitAtDataPt(ptScm)
            ' The old marker is invalidated before a new one is computed, so the inverted
            ' rectangle never stays on screen.
            Me.Invalidate(m_scsDragIndicator)
            m_scsDragIndicator = Rectangle.Empty
            drgevent.Effect = DragDropEffects.None
            If HitResult Is Nothing = False Then
                If HitResult.m_node Is Nothing = False Then
                    drgevent.Effect = DragDropEffects.None
                    If (drgevent.AllowedEffect And DragDropEffects.Move) <> 0 Then
                        drgevent.Effect = DragDropEffects.Move And Me.RequestedDropEffect
                    End If
                    If drgevent.Effect = DragDropEffects.None _
                                And (drgevent.AllowedEffect And DragDropEffects.Copy) <> 0 Then
                        drgevent.Effect = DragDropEffects.Copy And Me.RequestedDropEffect
                    End If

                    m_scsDragIndicator = HitResult.m_node.GetCaretRect(HitResult.m_beHit)
                End If

            End If


            Me.Invalidate(m_scsDragIndicator)
            ' Update paints at once so the marker follows the pointer during the drag loop.
            Me.Update()
        End If

        MyBase.OnDragOver(drgevent)

    End Sub
    Protected Overrides Sub OnDragDrop(ByVal drgevent As System.Windows.Forms.DragEventArgs)
        If m_DragType <> EDragType.None Then

            Dim ptScs As Point = New Point(drgevent.X, drgevent.Y)
            Dim ptScm As Point
            Dim HitResult As CHitResult

            ptScm = Me.PointToClient(ptScs)
            ptScm = IXTETO.modRtf.modMeasureText.SubtractPt(ptScm, m_ptDataOffset)

            HitResult = Me.GetNodeHeaderHitAtDataPt(ptScm)
            Me.Invalidate(m_scsDragIndicator)
            m_scsDragIndicator = Rectangle.Empty
            drgevent.Effect = DragDropEffects.None

            If HitResult Is Nothing = False Then
                If HitResult.m_node Is Nothing = False Then


                    Select Case m_DragType
                        Case EDragType.Text

                            Dim sText As String = ""
                            ' The True argument asks the data object to convert other text formats
                            ' to Text if it can.
                            Dim oBits As Object = drgevent.Data.GetData("Text", True)

                            If oBits Is Nothing = False Then
                                Try
                                    sText = oBits.ToString
                                Catch ex As Exception
                                    sText = ""
                                End Try
                            End If
                            If sText <> "" Then


                                ' The text becomes a note list image that is inserted at the hit
                                ' character offset of the note bound to the node. The returned
                                ' record is then handed to m_RecordCenter.
                                Dim NoteListImg As CNoteListImg = MakeNoteListImgFromText(sText)
                                Dim record As IRecord = Me.InsertNoteListImgAtCe(NoteListImg, HitResult.m_node.m_noteBoundTo, HitResult.m_ceHit)
                                m_RecordCenter.AddAction(record)

                            End If

                            ' The effect tells the source what happened, for example Move when no
                            ' modifier is held.
                            drgevent.Effect = RequestedDropEffect()

                        Case EDragType.URL
                            Dim sText As String = ""
                            Dim oBits As Object = drgevent.Data.GetData("UniformResourceLocator", True)

                            If oBits Is Nothing = False Then
                                Try
                                    Dim ms As IO.MemoryStream
                                    Dim bits As Byte()
                                    Dim textEncoding As System.Text.Encoding

                                    ' This format is read as a MemoryStream of ASCII bytes, and
                                    ' the text is kept up to the first NUL. If there is no NUL,
                                    ' IndexOf gives -1 and Substring throws. The catch then leaves
                                    ' the text empty and nothing is inserted.
                                    ms = CType(oBits, IO.MemoryStream)
                                    bits = ms.ToArray
                                    textEncoding = System.Text.Encoding.ASCII
                                    sText = textEncoding.GetString(bits)
                                    sText = sText.Substring(0, sText.IndexOf(ChrW(0)))

                                Catch ex As Exception
                                    sText = ""
                                End Try

                                If sText <> "" Then
                                    ' The dropped address serves as both the content's text and
                                    ' its target.
                                    Dim ct As New CContent_URL(sText, sText)

                                    InsertContentWithRecord(ct, HitResult.m_node.m_noteBoundTo, HitResult.m_ceHit)
                                End If
                            End If
                    End Select
                End If

            End If

            Me.Update()
        End If

        MyBase.OnDragDrop(drgevent)


    End Sub

    Protected Overrides Sub OnDragLeave(ByVal e As System.EventArgs)

        ' Removes the drop marker when the drag leaves without dropping.
        Me.Invalidate(m_scsDragIndicator)
        m_scsDragIndicator = Rectangle.Empty
        MyBase.OnDragLeave(e)
    End Sub

#End Region
#Region " Do Drag Content "


#End Region
#Region " Start Drag Content "


#End Region

#End Region

#End Region

#Region " Selection "
    Protected Overridable Sub OnNodeClicked(ByVal node As CNode)
    End Sub
    Public Property p_rDataHeightOverhead() As Double
        Get
            Return m_rDataHeightOverhead
        End Get
        Set(ByVal Value As Double)
            m_rDataHeightOverhead = Value
        End Set
    End Property

    ''' <summary>
    ''' Converts the stored real overhead into device units at the given scale through RtoD.
    ''' </summary>
    Public ReadOnly Property p_dDataHeightOverhead(ByVal iScale As Integer) As Int32
        Get
            Return IXTETO.modRtf.modScale.RtoD(m_rDataHeightOverhead, iScale)
        End Get
    End Property


#End Region

#End Region

#Region " Reformat "
    Friend Overrides Sub Reformat()
        Call MyBase.Reformat()
        ' A Graphics is created for the control's surface and disposed when the layout pass ends.
        Using g As Graphics = Me.CreateGraphics
            DoReformat(g)
        End Using
    End Sub


    ''' <summary>
    ''' m_bReformatting blocks re-entry while a pass is running. While suspended, the pass is only
    ''' noted as missed in m_suspender. The selection ends and the caret are saved as note key plus
    ''' character offset, because block positions may change. After EnsureInterfacePrecalcs they are
    ''' found again by key. A content selection whose nodes are gone is cleared.
    ''' </summary>
    Friend Sub DoReformat(ByVal g As Graphics)
        Dim iTopLineOld As Integer
        Dim iBottomLineOld As Integer

        Dim SkeyTop As String
        Dim SkeyBot As String


        Dim skeyCeFocussed As String
        Dim ceFocussed As Integer
        Dim iSoloBound As Integer

        If m_bReformatting Then
            Return
        End If
        m_bReformatting = True
        If m_suspender.p_bSuspended Then
            m_suspender.p_bMissed = True
            m_bReformatting = False

            Return
        End If
        Dim ric As New CRecacheInfo(g, Me.Nodes.p_iNetRelScale, 0, m_scPageWidth, Me.p_DisplayStyle)

        SkeyTop = ""
        iTopLineOld = 0
        SkeyBot = ""
        iBottomLineOld = 0

        If GetSelectionType() = ESelType.Content Then
            ' GetCeAndKey returns the note key and fills the character offset through its ByRef
            ' argument.
            SkeyTop = m_Selection.m_epTop.GetCeAndKey(Me, iTopLineOld)
            SkeyBot = m_Selection.m_epBottom.GetCeAndKey(Me, iBottomLineOld)
        End If

        skeyCeFocussed = ""
        ceFocussed = 0


        If m_natCaret Is Nothing = False Then
            InvalidateCaret()
            skeyCeFocussed = m_natCaret.m_nodeAt.p_sKey
            ceFocussed = m_natCaret.m_ceAt

            InvalidateCaret()
        End If

        iSoloBound = 0
        If p_bIsSoloBound Then
            iSoloBound = 10
        End If

        Me.Nodes.EnsureInterfacePrecalcs(ric, iSoloBound)
        If (m_natCaret Is Nothing = False) And (skeyCeFocussed Is Nothing = False) Then

            ' Restores the caret by key, which clears it if its node no longer exists.
            Call SetCharacterEntryLocationFromKeyAndCe(skeyCeFocussed, ceFocussed)


        End If
        If GetSelectionType() = ESelType.Content AndAlso SkeyTop <> "" AndAlso SkeyBot <> "" Then
            Dim ndTop As CNode
            Dim ndBot As CNode

            ndTop = FindNodeFromKey(SkeyTop)
            ndBot = FindNodeFromKey(SkeyBot)
            If Not (ndTop Is Nothing) And Not (ndBot Is Nothing) Then
                ' Each end is rebuilt from the new layout: key to node, character offset to block
                ' offset, then an end point.
                m_Selection.m_epTop = ndTop.GetEndPoint(ndTop.CeToBe(iTopLineOld))
                m_Selection.m_epBottom = ndBot.GetEndPoint(ndBot.CeToBe(iBottomLineOld))
            Else
                ClearSelection()
            End If
        End If
        ' Data size, scroll bars and caret are updated only after the selection is restored.
        Me.PostRootFormat()
        ' The missed flag is reset because this pass has now caught up.
        m_suspender.p_bMissed = False
        m_bReformatting = False

    End Sub
    Public Sub RedoCaretBe()
        If Not m_natCaret Is Nothing Then
            m_natCaret.RedoBe()
        End If
    End Sub

    ''' <summary>
    ''' Whether the height changed is decided before the new size is stored. The stored data height
    ''' includes 100 extra units below the last node. EnsureCaret runs last so the caret sees the
    ''' new layout.
    ''' </summary>
    Public Sub PostRootFormat()
        Dim bheightChanged As Boolean = Not m_sizeData.Height = Me.Nodes.p_dHeight
        m_sizeData.Height = Me.Nodes.p_dHeight + 100
        m_sizeData.Width = Nodes.p_dWidth
        If bheightChanged Then Me.ReformatScrollBars()
        Me.EnsureCaret()
    End Sub

    ''' <summary>
    ''' The setter keeps the field and the scroll bar's visibility in step.
    ''' </summary>
    Public Property p_bVScrollVisible() As Boolean
        Get
            Return m_bVscrollVisible
        End Get
        Set(ByVal Value As Boolean)
            m_bVscrollVisible = Value
            Me.c_vscroll.Visible = Value
        End Set
    End Property

#End Region

End Class
End Namespace
