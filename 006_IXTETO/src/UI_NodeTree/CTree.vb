' Implements a custom-drawn tree control. It keeps a collection of root nodes and stacks them
' vertically by asking each root to recompute its top and height. It sizes two scrollbars from the
' total data size and paints by giving each root a render-args object that carries the scroll
' offset. The scroll state lives in m_pointDataTopLeft, which is set from the scrollbar values and
' used by hit-testing, painting, header rectangles and the inline editor's placement. Mouse,
' keyboard and scripted actions all lead into the same selection and expansion paths, and user
' actions are recorded through g_MacroManager so DoAct can replay them. Layout and repaint are
' gated by a suspender: while it is suspended, Reformat only marks the update as missed, and the
' suspender's deferred action later runs Reformat and Invalidate again.
Imports IXTETO.general.modGeneral
Imports IXTETO.general.modGenerlPublic

Imports IXTETO.UI_Page.modUI_Page
Imports IXTETO.UI_Page.modCanvas

Imports IXTETO.UI_General
Imports IXTETO.UI_General.modUI_General

Imports IXTETO.Macro.Macro

Namespace UI_NodeTree
      Friend Class CTree
        Inherits IXTETO.UI_Page.CMargined
        Implements IRNParent


' ---------------------------------------------------------------------------
' ------------------   Creation,  linking,  and  dying  --------------------
' ---------------------------------------------------------------------------
    Public Overrides Sub DoTearDown()
        Dim nodeTree As CNode

        ' The base class is torn down before the root nodes; each root's TearDown is then called
        ' in collection order.
        MyBase.DoTearDown()

        For Each nodeTree In Nodes
            nodeTree.TearDown()
        Next

    End Sub

    ''' <summary>
    ''' Searches only the root collection, not descendants, and returns the first root whose Text
    ''' matches with VB string equality; it returns Nothing when no root matches.
    ''' </summary>
    Friend Function GetSubNodeFromText(ByVal sText As String) As CNode
        Dim nodeTree As CNode

        For Each nodeTree In Nodes
            If nodeTree.Text = sText Then
                Return nodeTree
            End If
        Next

        Return Nothing
    End Function


' ---------------------------------------------------------------------------
' ------------------------------------   ----------------------------
' ---------------------------------------------------------------------------

    ' p_rectVisible gives the region of the device-derived client rectangle
    ' which DOESN'T have the scrollbars in it.  In other words, the area
    ' into which I can render text / tree lines etc.
    Friend Property p_rectVisible() As System.Drawing.Rectangle
        Get
            Return m_rectVisible
        End Get
        Private Set(ByVal value As System.Drawing.Rectangle)
            ' The change event fires only when the rectangle really differs, so repeated
            ' ReformatScrollBars passes at the same size raise nothing.
            If m_rectVisible <> value Then
                m_rectVisible = value
                Event_VisibleRectangleChanged()
            End If
        End Set
    End Property
    Private m_rectVisible As System.Drawing.Rectangle
    ''' <summary>
    ''' Overridable hook, empty here, called from the p_rectVisible setter after ReformatScrollBars
    ''' has computed a new visible area.
    ''' </summary>
    Public Overridable Sub Event_VisibleRectangleChanged()

    End Sub

    Public Property HideSelection() As Boolean
        Get
            Return m_bHideSelection
        End Get
        Set(ByVal Value As Boolean)
            m_bHideSelection = Value
        End Set
    End Property
    ''' <summary>
    ''' Defaults to True.
    ''' </summary>
    Private m_bHideSelection As Boolean = True

    Protected Overrides Sub OnDragOver(ByVal drgevent As System.Windows.Forms.DragEventArgs)
        ' Drag coordinates arrive in screen space, so they are converted to client space before
        ' the hit-test; only Y is needed because GetNodeAt treats each row as spanning the full
        ' width.
        Dim node As CNode = Me.GetNodeAt(Me.PointToClient(New System.Drawing.Point(drgevent.X, drgevent.Y)).Y)

        If node IsNot Nothing Then
            node.Event_DragOver(drgevent)
        Else
            ' With no row under the pointer, the drop is refused.
            drgevent.Effect = System.Windows.Forms.DragDropEffects.None
        End If

        MyBase.OnDragOver(drgevent)
    End Sub

    Protected Overrides Sub OnLostFocus(ByVal e As System.EventArgs)
        MyBase.OnLostFocus(e)
        ' Only the selected row's strip is invalidated, not the whole control, so that row is
        ' repainted whenever focus leaves.
        If SelectedNode IsNot Nothing Then
            Invalidate(SelectedNode.p_rectStrip)
        End If
    End Sub

    Protected Overrides Sub OnGotFocus(ByVal e As System.EventArgs)
        MyBase.OnGotFocus(e)
        ' Same as on losing focus: only the selected row's strip is repainted when focus arrives.
        If SelectedNode IsNot Nothing Then
            Invalidate(SelectedNode.p_rectStrip)
        End If
    End Sub

    Protected Function GetTargetTreeNode(ByVal TreeNodePath As CTreeNodePath) As CTreeNode
        ' Resolves a recorded path against the root collection; whether it finds a node depends on
        ' the current tree shape, and DoAct treats Nothing as failure.
        Return TreeNodePath.GetTarget(Nodes)
    End Function

    Protected Function GetTargetTreeNode(ByVal aaNtp As CActArg_NodeTreePath) As CTreeNode
        Return GetTargetTreeNode(aaNtp.m_NodeTreePath)
    End Function

    ''' <summary>
    ''' Replay entry point for recorded acts. It returns an empty string on success, "Target node
    ''' not found" when a recorded path no longer resolves, and defers unknown ids to the base
    ''' class.
    ''' </summary>
    Friend Overrides Function DoAct(ByVal idAct As String, ByVal arg As TestScript.CActArg, ByRef bufferAck As Byte()) As String
        Select Case idAct
            Case "Navigate"
                Dim aaNav As Macro.CActArg_Navigate = DirectCast(arg, Macro.CActArg_Navigate)
                Act_Navigate(New CEventArgs_Navigate(aaNav.m_Nav, aaNav.m_NavSource))
            Case "NodeDragDrop"
                Dim nodeTarget As CTreeNode = GetTargetTreeNode(DirectCast(arg, CActArg_NodeTreePath))

                If nodeTarget IsNot Nothing Then
                    ' Builds a synthetic DragEventArgs with zero coordinates and a Link effect.
                    ' Its data object holds the macro manager's recorded dragged item under the
                    ' "EiidDescriptor" format, so the node's drop handler sees the same shape as a
                    ' real drop.
                    nodeTarget.Event_DragDrop(New System.Windows.Forms.DragEventArgs(New System.Windows.Forms.DataObject("EiidDescriptor", CType(g_MacroManager.GetDraggedEDL, Object)), 0, 0, 0, System.Windows.Forms.DragDropEffects.Link, System.Windows.Forms.DragDropEffects.Link))
                Else
                    Return "Target node not found"
                End If

            Case "DblClick"
                Dim nodeTarget As CTreeNode = GetTargetTreeNode(DirectCast(arg, CActArg_NodeTreePath))

                If nodeTarget IsNot Nothing Then
                    nodeTarget.Event_DoubleClick()
                Else
                    Return "Target node not found"
                End If

            Case "ClickOnBack"
                ' Replays a click on empty space, which clears the selection when focus can be
                ' taken.
                DoClickOnNothing()

            Case Else
                Return MyBase.DoAct(idAct, arg, bufferAck)
        End Select

        Return ""
    End Function


    Private Sub Act_Navigate(ByVal e As CEventArgs_Navigate)
        ' The navigation is recorded before it is applied, so the replay log lists it even when
        ' nothing is selected and the step does nothing.
        g_MacroManager.AddActorAct(p_sWinName, "Navigate", New Macro.CActArg_Navigate(e))

        Select Case e.m_NavType
            ' Right and Tab both expand the selected node, and Left collapses it;
            ' ApplicationSource marks these as not coming from a direct mouse click.
            Case ENavType.Right, ENavType.Tab
                If SelectedNode IsNot Nothing Then
                    SelectedNode.Expand(general.EActionSource.Application)
                End If

            Case ENavType.Left
                If SelectedNode IsNot Nothing Then
                    SelectedNode.Collapse(general.EActionSource.Application)
                End If

            Case ENavType.Up
                If SelectedNode IsNot Nothing Then
                    Dim nodeAbove As CNode = SelectedNode.p_nodeAbove

                    If nodeAbove IsNot Nothing Then
                        ' Moves one visible row at a time, and staying put at the top or bottom is
                        ' not an error.
                        SelectedNode = nodeAbove
                    End If
                End If

            Case ENavType.Down
                If SelectedNode IsNot Nothing Then
                    Dim nodeBelow As CNode = SelectedNode.p_nodeBelow

                    If nodeBelow IsNot Nothing Then
                        SelectedNode = nodeBelow
                    End If
                End If

            Case ENavType.Ret
                If SelectedNode IsNot Nothing Then
                    ' Return acts like a completed click on the selected row, through the same
                    ' hook that OnMouseUp uses.
                    OnNodeClicked(SelectedNode)
                End If

            Case ENavType.PgUp
                If SelectedNode IsNot Nothing Then
                    Dim nodeFurthest As CNode = SelectedNode
                    Dim nodeAbove As CNode = nodeFurthest
                    Dim i As Integer

                    ' The page size in rows is the view height divided by the row height; for
                    ' example 180 / 18 gives up to 10 steps. The loop stops at the first missing
                    ' neighbour, so the selection lands on the furthest row it could reach.
                    For i = 1 To (p_VGap / m_iNodeHeight)
                        nodeAbove = nodeAbove.p_nodeAbove
                        If nodeAbove Is Nothing Then
                            Exit For
                        End If

                        nodeFurthest = nodeAbove
                    Next

                    SelectedNode = nodeFurthest
                End If

            Case ENavType.PgDown
                If SelectedNode IsNot Nothing Then
                    Dim nodeFurthest As CNode = SelectedNode
                    Dim nodeBelow As CNode = nodeFurthest
                    Dim i As Integer

                    ' Mirrors PgUp, walking downward through the visible rows.
                    For i = 1 To (p_VGap / m_iNodeHeight)
                        nodeBelow = nodeBelow.p_nodeBelow
                        If nodeBelow Is Nothing Then
                            Exit For
                        End If

                        nodeFurthest = nodeBelow
                    Next

                    SelectedNode = nodeFurthest
                End If

            Case ENavType.Home
                ' Home selects the first root.
                SelectedNode = Nodes(0)

            Case ENavType.Nd
                    ' End selects whatever the first root reports as its furthest visible
                    ' descendant.
                    Dim nodeFurthest As CNode = Nodes(0)

                    If nodeFurthest IsNot Nothing Then
                        SelectedNode = nodeFurthest.p_nodeFurthestVisibleDescendant
                    End If

        End Select
    End Sub


    ''' <summary>
    ''' The base class gets the key first. Otherwise the key is turned into a Navigation and, only
    ''' while the tree is focused, passed to StandardCmdKeyNavigation with Act_Navigate as the
    ''' handler. Returning True stops WinForms from processing the key further.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As System.Windows.Forms.Message, ByVal keyData As System.Windows.Forms.Keys) As Boolean
        Dim bHandled As Boolean = False

        If MyBase.ProcessCmdKey(msg, keyData) = False Then
            Dim nav As Navigation = Navigation.Make(keyData)

            If nav.m_NavType <> ENavType.None Then
                If p_bIsFocused Then
                    If StandardCmdKeyNavigation(nav, AddressOf Act_Navigate) Then
                        bHandled = True
                    End If
                End If
            End If
        Else
            bHandled = True
        End If

        Return bHandled
    End Function


    ''' <summary>
    ''' The vertical text inset within a row, set once in the constructor; a row height of 18 and a
    ''' font height of 13 give Int(5 / 2) = 2.
    ''' </summary>
    Public ReadOnly Property p_iTextYOffset() As Integer
        Get
            Return m_iTextYOffset
        End Get
    End Property
    Private m_iTextYOffset As Integer
    Friend Sub Event_NodeRenderIsInvallid(ByVal node As CNode)
        ' Repaints only that node's strip instead of the whole control.
        Invalidate(node.p_rectStrip)
    End Sub

    ''' <summary>
    ''' The data-to-client offset. Its X and Y are set to the negated scrollbar values, so they are
    ''' normally zero or negative; adding them converts a data coordinate to a client coordinate.
    ''' </summary>
    Public ReadOnly Property p_ptDTL() As System.Drawing.Point
        Get
            Return m_pointDataTopLeft
        End Get
    End Property
    Private m_pointDataTopLeft As New System.Drawing.Point()
    ''' <summary>
    ''' Expands every ancestor first so the node has a laid-out position, then scrolls vertically
    ''' only, and only when the vertical bar is visible. Horizontal scrolling is never changed here.
    ''' </summary>
    Public Sub EnsureNodeVisible(ByVal node As CNode)
        Dim	thorns As Collection = New Collection()
        Dim	parent As CNode = node.p_nodeParent
        Dim	iTopNode As Integer
        Dim	iBotNode As Integer
        Dim	iDMaxHorzVisible As Integer

        While parent IsNot Nothing
            parent.Expand(general.EActionSource.Application)
            parent = parent.p_nodeParent
        End While

        ' Converts the node's data-space top into view space using the current scroll offset.
        iTopNode = node.p_iTop + m_pointDataTopLeft.y
        iBotNode = iTopNode + m_iNodeHeight
        ' Despite its name, this holds the usable vertical extent: the view height minus the
        ' horizontal bar when that bar is shown.
        iDMaxHorzVisible = p_VGap

        If c_hscroll.Visible Then
            iDMaxHorzVisible -= c_hscroll.Height
        End If

        If c_vscroll.p_Visible Then
            ' This branch runs when the visible height is smaller than one row. It scrolls so the
            ' node's top sits PadBorder pixels below the view top. PadBorder starts at 100 and
            ' drops to half the view when 100 exceeds view - 50; with a 40 px view it becomes 20.
            ' The new value is clamped at 0.
            If m_iNodeHeight > iDMaxHorzVisible Then
                Dim PadBorder As Integer = 100
                If PadBorder > (iDMaxHorzVisible - 50) Then
                    PadBorder = iDMaxHorzVisible / 2
                End If

                If (iTopNode > iDMaxHorzVisible - 50) Or _
                   (iTopNode < p_TopEdge) Then
                    Dim newTop As Integer = -m_pointDataTopLeft.y + iTopNode - PadBorder

                    If newTop < 0 Then
                        newTop = 0
                    End If

                    c_vscroll.Value = newTop
                End If
            ElseIf iTopNode < 0 Then
                c_vscroll.Value = -m_pointDataTopLeft.y + iTopNode
            ElseIf iBotNode > iDMaxHorzVisible Then
                ' The node is below the view, so scroll until its bottom meets the view bottom.
                ' For example, offset -36, bottom 200 and view 180 give a value of 36 + 200 - 180
                ' = 56.
                c_vscroll.Value = -m_pointDataTopLeft.y + iBotNode - iDMaxHorzVisible
            End If
        End If
    End Sub

    Public Property p_bShowLines() As Boolean
        Get
            Return m_bShowLines
        End Get
        Set(ByVal Value As Boolean)
            m_bShowLines = Value
        End Set
    End Property
    ''' <summary>
    ''' Defaults to True.
    ''' </summary>
    Private m_bShowLines As Boolean = True

    Public Property p_ImageList() As System.Windows.Forms.ImageList
        Get
            Return m_imglistUser
        End Get

        Set(ByVal Value As System.Windows.Forms.ImageList)
            ' Writes the same field that the constructor fills and that p_imglistUser reads.
            m_imglistUser = Value
        End Set
    End Property


    Public ReadOnly Property Nodes() As CRackOfNodes
        Get
            ' Created in the constructor with this tree as its owner.
            Return m_zNodes
        End Get
    End Property
    Private m_zNodes As CRackOfNodes

    Friend Sub Event_TextChanged(ByVal node As CNode)
        ' Text width feeds the horizontal scroll range, so a text change triggers a full relayout.
        Redo()
    End Sub

    Friend Sub Event_NodeTreeChangedSize()
        Redo()
    End Sub

    ''' <summary>
    ''' Reformat always runs because it checks suspension itself; only the repaint is skipped while
    ''' updates are suspended.
    ''' </summary>
    Public Sub Redo()
        Reformat()
        If p_bUpdateSuspended = False Then
            Invalidate()
        End If
    End Sub

    Friend Function SuspendDisplayUpdates() As Integer
        ' Returns a token from the suspender that must be passed back to ResumeDisplayUpdates, so
        ' calls are meant to be paired.
        Return m_suspender.Suspend()
    End Function
    Friend Function ResumeDisplayUpdates(ByVal isl As Integer, Optional ByVal ResumeAtZeroPolicy As general.EResumeAtZeroPolicy = general.EResumeAtZeroPolicy.IfMissed) As Integer
        ' The policy, IfMissed by default, is passed to the suspender; its Event_DoSuspendedAction
        ' handler below is what reruns layout and repaint.
        m_suspender.Resumme(isl, ResumeAtZeroPolicy)
    End Function

    ''' <summary>
    ''' The inline editor exists only during an edit and is Nothing otherwise.
    ''' </summary>
    Private WithEvents c_text As CText = Nothing
    Private c_nodeTextEdit As CNode = Nothing
    ''' <summary>
    ''' Set by Esc in the editor; the editor's LostFocus handler reads it to decide between commit
    ''' and discard.
    ''' </summary>
    Private m_bTextEditAborted As Boolean = False
    ''' <summary>
    ''' A Nothing node is ignored. Any earlier editor is removed through EndTextEdit, which does not
    ''' copy its text back. c_nodeTextEdit must be set before ReformatEditControl, which needs both
    ''' the node and the editor. Focus moves last, so a later loss of focus is what commits or
    ''' discards the edit.
    ''' </summary>
    Friend Sub StartTextEdit(ByVal nodeEdit As CNode)
        If nodeEdit IsNot Nothing Then
            m_bTextEditAborted = False

            If c_text IsNot Nothing Then
                EndTextEdit()
            End If

            c_nodeTextEdit = nodeEdit
            c_text = New CText()
            c_text.Text = nodeEdit.Text
            c_text.BorderStyle = System.Windows.Forms.BorderStyle.None
            c_text.SetWinName(p_sWinName & ".TextEdit")
            Me.Controls.Add(c_text)
            ReformatEditControl()
            FocusOn(c_text)
        End If
    End Sub

    ''' <summary>
    ''' Does nothing when no edit is open. Otherwise it detaches the editor from the control tree,
    ''' clears its script name, tears it down and forgets the edited node.
    ''' </summary>
    Private Sub EndTextEdit()
        If c_text IsNot Nothing Then
            Me.Controls.Remove(c_text)
            c_text.ClearWinName()
            TearDownAndDispose_ControlTree(c_text)
            c_text = Nothing
            c_nodeTextEdit = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Losing focus ends every edit. The text is copied to the node and the node is told of a user
    ''' change only when the edit was not aborted; the editor is then removed either way.
    ''' </summary>
    Private Sub c_text_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_text.LostFocus
        If c_text IsNot Nothing Then
            If (c_nodeTextEdit IsNot Nothing) And (m_bTextEditAborted = False) Then
                c_nodeTextEdit.Text = c_text.Text
                c_nodeTextEdit.Event_TextChangedByUser()
            End If
            EndTextEdit()
        End If
    End Sub
    Private Sub c_text_Event_Navigate(ByVal sender As Object, ByVal e As CEventArgs_Navigate) Handles c_text.Event_Navigate
        If e.m_NavType = ENavType.Esc Then
            ' Esc marks the edit aborted before moving focus back to the tree, so the LostFocus
            ' that follows discards the text. Return only moves focus, so the same path commits
            ' it.
            m_bTextEditAborted = True
            FocusOn(Me)
        ElseIf e.m_NavType = ENavType.Ret Then
            FocusOn(Me)
        End If
    End Sub

    Private WithEvents m_suspender As New general.CSuspender()
    ''' <summary>
    ''' The suspender's deferred action: once updates resume, it runs the layout and a full repaint
    ''' that were skipped.
    ''' </summary>
    Private Sub m_suspender_Event_DoSuspendedAction(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_suspender.Event_DoSuspendedAction
        Reformat()
        Invalidate()
    End Sub

    Public Property p_bUpdateMissed() As Boolean
        Get
            ' Reflects whether a Reformat or Update was skipped while suspended.
            Return m_suspender.p_bMissed
        End Get
        Set(ByVal bMissed As Boolean)
            m_suspender.p_bMissed = bMissed
        End Set
    End Property

    Private ReadOnly Property p_bUpdateSuspended() As Boolean
        Get
            Return m_suspender.p_bSuspended
        End Get
    End Property

    Public Overrides Sub SetWinName(ByVal sWinName As String)
        ' The scrollbars get names derived from the tree's name; the inline editor gets its
        ' ".TextEdit" name in StartTextEdit.
        MyBase.SetWinName(sWinName)
        c_vscroll.SetWinName(sWinName & ".vscroll")
        c_hscroll.SetWinName(sWinName & ".hscroll")
    End Sub
    Public Overrides Sub ClearWinName()
        MyBase.ClearWinName()

        c_vscroll.ClearWinName()
        c_hscroll.ClearWinName()
        ' The editor exists only during an edit, so its name is cleared only when one is open.
        If c_text IsNot Nothing Then
            c_text.ClearWinName()
        End If
    End Sub
'  GETTING / SETTING
    Public ReadOnly Property p_Store() As Store.CStore
        Get
            Return m_store
        End Get
    End Property
    Public ReadOnly Property p_DB() As Element.CDataBase
        Get
            Return m_store.m_dbs
        End Get
    End Property
    Private m_store As Store.CStore

    Public Sub New(ByVal store As Store.CStore, ByVal imglistUser As System.Windows.Forms.ImageList)
        MyBase.New()

        ' The base class's mouse-action recording is switched off; this class records higher-level
        ' acts such as ClickOnBack, DblClick and NodeDragDrop itself through g_MacroManager.
        SetMouseActionRecordingState(False)

        Me.BackColor = System.Drawing.Color.White
        ' User painting with double buffering; all drawing goes through Draw.
        Me.SetStyle(System.Windows.Forms.ControlStyles.UserPaint Or _
                                        System.Windows.Forms.ControlStyles.AllPaintingInWmPaint Or _
                                        System.Windows.Forms.ControlStyles.OptimizedDoubleBuffer, True)
        Me.p_bPaintBackground = True

		Me.Controls.Add(c_vscroll)
		Me.Controls.Add(c_hscroll)
		Me.SetBorder(IXTETO.UI_Page.CMargined.E3dBorder.Sunk)
		Me.SetAllMargins(0)

		m_store = store

		' Row geometry: rows are 18 px tall, the indent equals the row height, and the text starts
		' at twice the row height (36 px). The expander box (8x8 at 5,5) and the icon (16x16 at
		' 1,1) are rectangles that nodes read through p_rectImgExpander and p_rectImg.
		m_iNodeHeight = 18

		m_rectExpander.X = 5
		m_rectExpander.Y = 5
		m_rectExpander.Width = 8
		m_rectExpander.Height = 8

		m_rectIcon.X = 1
		m_rectIcon.Y = 1
		m_rectIcon.Width = 16
		m_rectIcon.Height = 16

		' Centres the text vertically in the row; Int truncates, so an odd gap leaves the extra
		' pixel below.
		m_iTextYOffset = Int((m_iNodeHeight - Me.Font.Height) / 2)
		m_iIndentWidth = m_iNodeHeight

		m_imglistUser = imglistUser

		' A rough character width estimate of 0.6 times the font height; a 13 px font gives 7.8.
		m_nAverageCharWidth = Me.Font.Height * 0.6

		m_zNodes = New CRackOfNodes(Me)

		Me.Width = 150
	End Sub

    Public ReadOnly Property p_iNodeHeight() As Integer
        Get
            Return m_iNodeHeight
        End Get
    End Property
    Private m_iNodeHeight As Integer
    Public ReadOnly Property p_iNodeTextXOffset() As Integer
        Get
            ' Computed on each call from the row height, so it tracks m_iNodeHeight rather than
            ' being stored.
            Return m_iNodeHeight * 2
        End Get
    End Property
    ''' <summary>
    ''' The total laid-out data size, written by Reformat and read by ReformatScrollBars to size the
    ''' scroll ranges.
    ''' </summary>
    Private m_sizeData As New System.Drawing.Size()

    Public ReadOnly Property p_imglistUser() As System.Windows.Forms.ImageList
        Get
            Return m_imglistUser
        End Get
    End Property
    Private m_imglistUser As System.Windows.Forms.ImageList

    Public ReadOnly Property p_iIndentWidth() As Integer
        Get
            Return m_iIndentWidth
        End Get
    End Property
    Private m_iIndentWidth As Integer

    Public ReadOnly Property p_rectImg() As System.Drawing.Rectangle
        Get
            Return m_rectIcon
        End Get
    End Property
    Public ReadOnly Property p_rectImgExpander() As System.Drawing.Rectangle
        Get
            Return m_rectExpander
        End Get
    End Property
    Private m_rectIcon As New System.Drawing.Rectangle()
    Private m_rectExpander As New System.Drawing.Rectangle()

    Public ReadOnly Property p_nAverageCharWidth() As Double
        Get
            Return m_nAverageCharWidth
        End Get
    End Property
    Private m_nAverageCharWidth As Double

    ''' <summary>
    ''' Paints the base, then renders the roots clipped to the margined content rectangle.
    ''' iTopBounds and iBotBounds are the visible window in data space; for example, top edge 2 and
    ''' offset -90 give 92. A root returning False from Render stops the loop, so roots below the
    ''' visible area are skipped.
    ''' </summary>
    Protected Overrides Sub Draw(ByVal g As System.Drawing.Graphics)
        Dim node As CNode

        MyBase.Draw(g)

        ' Graphics.Clip returns a new Region on each read, so rgOrig and rgNew are separate
        ' objects; both are disposed after the original clip is restored.
        Dim rgOrig As System.Drawing.Region = g.Clip
        Dim rgNew As System.Drawing.Region = g.Clip
        rgNew.Intersect(New System.Drawing.Rectangle(p_LeftEdge, p_TopEdge, p_HGap, p_VGap))
        g.Clip = rgNew
        Dim nrArgs As CNodeRenderArgs

        nrArgs = New CNodeRenderArgs()
        nrArgs.g = g
        nrArgs.iRenderOffset_X = m_pointDataTopLeft.X
        nrArgs.iRenderOffset_Y = m_pointDataTopLeft.Y
        nrArgs.iTopBounds = Me.p_TopEdge + -m_pointDataTopLeft.Y
        nrArgs.iBotBounds = Me.p_BottomEdge + -m_pointDataTopLeft.Y

        For Each node In m_zNodes
            If node.Render(nrArgs, 0) = False Then
                Exit For
            End If
        Next

        g.Clip = rgOrig
        rgNew.Dispose()
        rgOrig.Dispose()
    End Sub
    ''' <summary>
    ''' Converts a client Y to data space by subtracting the offset, which adds the scroll amount,
    ''' and asks each root in turn. For example, y 10 with offset -36 searches for 46; with 18 px
    ''' rows stacked from 0, that is the third row (36 to 53).
    ''' </summary>
    Friend Function GetNodeAt(ByVal y As Integer) As CNode
        Dim nodeT As CNode
        Dim nodeReturn As CNode = Nothing

        For Each nodeT In m_zNodes
            nodeReturn = nodeT.GetNode(y - m_pointDataTopLeft.Y)
            If nodeReturn IsNot Nothing Then
                Return nodeReturn
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Stacks the roots: each root receives the running top i and recomputes its own height, then i
    ''' advances by that height. If the first root reports 54, the second starts at 54.
    ''' </summary>
    Private Sub RedoTopsAndHeights()
        Dim i As Integer = 0
        Dim	nodeTree As CNode

        For Each nodeTree In m_zNodes
            nodeTree.RedoTopAndHeight(0, i)
            i += nodeTree.p_iHeight
        Next
    End Sub

    Private m_nodeFocussed As CNode
    ''' <summary>
    ''' Only a change of node does anything. The old and new nodes have p_bTargetted swapped and
    ''' their header rows repainted, and OnSelectionChanged is then raised with the current selected
    ''' node, not the focused one.
    ''' </summary>
    Public Property FocussedNode() As CNode
        Get
            Return m_nodeFocussed
        End Get
        Set(ByVal Value As CNode)
            If m_nodeFocussed IsNot Value Then
                If (m_nodeFocussed IsNot Nothing) Then
                    m_nodeFocussed.p_bTargetted = False
                    Invalidate(GetNodeHeaderRect(m_nodeFocussed))
                End If

                m_nodeFocussed = Value

                If (m_nodeFocussed IsNot Nothing) Then
                    m_nodeFocussed.p_bTargetted = True
                    Invalidate(GetNodeHeaderRect(m_nodeFocussed))
                End If
                OnSelectionChanged(m_nodeSelected)
            End If
        End Set
    End Property

    Protected Overridable Sub OnBeforeSelect(ByVal node As CNode)
    End Sub

    Protected Overridable Sub OnAfterSelect(ByVal node As CNode)
    End Sub

    ''' <summary>
    ''' Forces a synchronous paint; while suspended it sets the missed flag instead, so resuming
    ''' still repaints.
    ''' </summary>
    Friend Sub UpdateIfNotSuspended()
        If p_bUpdateSuspended = False Then
            Update()
        Else
            p_bUpdateMissed = True
        End If
    End Sub

    Private m_nodeSelected As CNode
    ''' <summary>
    ''' Assigning the node already selected does nothing. On a change, the old node is unflagged and
    ''' repainted. A new node then passes through the tree's OnBeforeSelect, its flag, the node's
    ''' OnAfterSelect, the tree's OnAfterSelect, a repaint and the node's EnsureVisible, which may
    ''' scroll. Nothing raises Event_SelectionCleared instead. Both cases end with a synchronous
    ''' update and OnSelectionChanged.
    ''' </summary>
    Public Property SelectedNode() As CNode
        Get
            Return m_nodeSelected
        End Get
        Set(ByVal Value As CNode)
            If (m_nodeSelected IsNot Value) Then
                If (m_nodeSelected IsNot Nothing) Then
                    m_nodeSelected.p_bSelected = False
                    Invalidate(GetNodeHeaderRect(m_nodeSelected))
                End If

                m_nodeSelected = Value

                If m_nodeSelected IsNot Nothing Then
                    OnBeforeSelect(m_nodeSelected)
                    m_nodeSelected.p_bSelected = True
                    m_nodeSelected.OnAfterSelect()
                    OnAfterSelect(m_nodeSelected)
                    Invalidate(GetNodeHeaderRect(m_nodeSelected))
                    m_nodeSelected.EnsureVisible()
                Else
                    Event_SelectionCleared()
                End If
                UpdateIfNotSuspended()
                OnSelectionChanged(m_nodeSelected)
            End If
        End Set
  End Property

    Friend Overridable Sub Event_SelectionCleared()
    End Sub

    Friend Function GetNodeHeaderRect(ByVal node As CNode) As System.Drawing.Rectangle
        Dim rect As System.Drawing.Rectangle

        ' A full-width, one-row rectangle in client coordinates that ignores the horizontal
        ' scroll; for example, top 90 with offset -36 gives y 54.
        rect = New System.Drawing.Rectangle(p_iLeftMargin, node.p_iTop + m_pointDataTopLeft.y, p_HGap, p_iNodeHeight)
        Return rect
    End Function

    Protected Overridable Sub OnSelectionChanged(ByVal nodeSelected As CNode)
    End Sub


    Public Sub InvalidateIfEnabled()
        If p_bUpdateSuspended = False Then
            Invalidate()
        End If
    End Sub

    ''' <summary>
    ''' Returning False vetoes the expansion; Event_NodeRequestsExpansion then leaves the node as it
    ''' was and returns False.
    ''' </summary>
    Protected Overridable Function OnBeforeExpand(ByVal node As CNode, ByVal ActionSource As general.EActionSource) As Boolean
        Return True
    End Function

    Protected Overridable Sub OnAfterExpand(ByVal node As CNode)
    End Sub

    Protected Overridable Sub OnBeforeCollapse(ByVal node As CNode, ByVal ActionSource As general.EActionSource)
    End Sub

    Protected Overridable Sub OnAfterCollapse(ByVal node As CNode)
    End Sub


    ''' <summary>
    ''' When the hook allows it, the node's before-hook runs, the node is flagged expanded and the
    ''' tree is laid out again, because heights below the node change. The node's and then the
    ''' tree's after-hooks run, followed by a repaint. The return value tells the caller whether the
    ''' expansion happened.
    ''' </summary>
    Public Function Event_NodeRequestsExpansion(ByVal node As CNode, ByVal ActionSource As general.EActionSource) As Boolean
        Dim	bDoExpand As Boolean = True

        bDoExpand = OnBeforeExpand(node, ActionSource)

        If bDoExpand Then
            node.OnBeforeExpand()
            node.IsExpanded = True
            Reformat()
            node.OnAfterExpand()
            OnAfterExpand(node)
            InvalidateIfEnabled()
        End If

        Return bDoExpand
    End Function

    '  Collapses the given node.
    Public Sub Event_NodeRequestsColapse(ByVal node As CNode, ByVal ActionSource As general.EActionSource)
        ' A collapse cannot be vetoed. The after-hooks run tree first and then node, the reverse
        ' of the order used for expansion.
        OnBeforeCollapse(node, ActionSource)
        node.OnBeforeContract()
        node.IsExpanded = False
        Reformat()
        OnAfterCollapse(node)
        node.OnAfterContract()
        InvalidateIfEnabled()
    End Sub

    Protected Overrides Sub OnDoubleClick(ByVal e As System.EventArgs)
        MyBase.OnDoubleClick(e)

        ' EventArgs carries no position, so the last mouse-down point is used for the hit-test.
        Dim node As CNode = GetNodeAt(m_pointMouseLastDownAt.y)

        If node IsNot Nothing Then
            ' A double-click on the expander is ignored here because each mouse-down already
            ' toggled the node. Otherwise the act is recorded as a path before the node handles
            ' it.
            If node.IsHitOnExpander((m_pointMouseLastDownAt.x) - m_pointDataTopLeft.x, (m_pointMouseLastDownAt.y) - m_pointDataTopLeft.y) = False Then
                g_MacroManager.AddActorAct(p_sWinName, "DblClick", New CActArg_NodeTreePath(New CTreeNodePath(node)))
                node.Event_DoubleClick()
            End If
        End If

        ' Disarms the pending click, so the mouse-up that follows a double-click does not also
        ' fire OnNodeClicked.
        m_nodeDownOn = Nothing
    End Sub
    Private Sub DoClickOnNothing()
        ' The selection is cleared only when focus could be placed on the tree.
        If FocusOn(Me) Then     ' is my focus on me, or on a child of mine (me being the tree)?
            SelectedNode = Nothing
        End If
    End Sub

    Public Overridable Sub Event_UserAboutToSelectANode(ByVal nodeSelected As CNode)
    End Sub

    Protected Overrides Sub OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs)
        MyBase.OnMouseDown(e)

        ' Mouse input that arrives after disposal is ignored.
        If m_bDisposed = False Then
            Dim node As CNode

            m_pointMouseLastDownAt.x = e.x
            m_pointMouseLastDownAt.y = e.y
            ' Disarmed on every press, and re-armed below only by a left press on a row outside
            ' its expander.
            m_nodeDownOn = Nothing

            node = GetNodeAt(e.y)

            If node Is Nothing Then
                ' A press on empty space is recorded as ClickOnBack, which DoAct replays through
                ' DoClickOnNothing.
                g_MacroManager.AddActorAct(p_sWinName, "ClickOnBack", True, Nothing)
                DoClickOnNothing()
            Else
                If FocusOn(Me) Then             ' is my focus on me, or on a child of mine (me being the tree)?
                    If (e.Button = System.Windows.Forms.MouseButtons.Left) Then            'The left mouse button is down
                        ' The hit-test uses data-space coordinates, so the current scroll offset
                        ' is subtracted from the mouse point first.
                        If node.IsHitOnExpander(e.X - m_pointDataTopLeft.X, e.Y - m_pointDataTopLeft.Y) Then
                            If node.IsExpanded Then
                                node.Collapse(general.EActionSource.User)
                            Else
                                node.Expand(general.EActionSource.User)
                            End If
                        Else
                            Me.Event_UserAboutToSelectANode(node)
                            SelectedNode = node
                            ' Arms click and drag detection for this row: OnMouseMove starts a
                            ' drag when the pointer leaves it, and OnMouseUp reports a click when
                            ' release happens over it.
                            m_nodeDownOn = node
                        End If
                    Else
                        ' Other buttons select the row without arming it, so they never produce a
                        ' click or a drag.
                        Me.Event_UserAboutToSelectANode(node)
                        SelectedNode = node
                    End If
                End If
            End If
        End If
  End Sub


    ''' <summary>
    ''' The row a left press armed; it is cleared by mouse-up, double-click, drop or the start of a
    ''' drag.
    ''' </summary>
    Private m_nodeDownOn As CNode = Nothing
    Private m_pointMouseLastDownAt As New System.Drawing.Point()
    Protected Overrides Sub OnMouseMove(ByVal e As System.Windows.Forms.MouseEventArgs)
        MyBase.OnMouseMove(e)

        Dim node As CNode = GetNodeAt(e.y)

        ' While the pointer is still over the pressed row, nothing happens. Moving to another row
        ' or to empty space starts the drag once and disarms the row.
        If m_nodeDownOn IsNot Nothing Then
            If m_nodeDownOn IsNot node Then
                m_nodeDownOn.Event_MouseDragStarted(e)
                m_nodeDownOn = Nothing
            End If
        End If
    End Sub

    Protected Overrides Sub OnDragDrop(ByVal drgevent As System.Windows.Forms.DragEventArgs)
        Dim node As CNode = Me.GetNodeAt(Me.PointToClient(New System.Drawing.Point(drgevent.X, drgevent.Y)).y)

        If node IsNot Nothing Then
            '  Makes sure that there's no broadcast / rebroadcast nonsense.
            g_MacroManager.AddActorAct(p_sWinName, "NodeDragDrop", True, New CActArg_NodeTreePath(New CTreeNodePath(node)))
            node.Event_DragDrop(drgevent)
        Else
            drgevent.Effect = System.Windows.Forms.DragDropEffects.None
        End If

        ' A drop ends any pending press, so no click fires afterwards.
        m_nodeDownOn = Nothing
        MyBase.OnDragDrop(drgevent)
    End Sub

    Protected Overrides Sub OnMouseUp(ByVal e As System.Windows.Forms.MouseEventArgs)
        MyBase.OnMouseUp(e)

        Dim	node As CNode = GetNodeAt(e.y)

        ' A click needs a left press and a release on the same row; a release elsewhere, or after
        ' a drag has started, fires nothing.
        If (node IsNot Nothing) AndAlso (node Is m_nodeDownOn) Then
            OnNodeClicked(node)
    		End If

        m_nodeDownOn = Nothing
	End Sub

    ''' <summary>
    ''' Overridable hook for a completed click; Return navigation calls it too.
    ''' </summary>
    Protected Overridable Sub OnNodeClicked(ByVal node As CNode)
    End Sub
    Public Property p_iDataHeightOverhead() As Integer
        Get
            Return m_iDataHeightOverhead
        End Get
        Set(ByVal Value As Integer)
            m_iDataHeightOverhead = Value
        End Set
    End Property
    ''' <summary>
    ''' Extra pixels added to the total data height in Reformat; roots totalling 200 plus an
    ''' overhead of 20 give a scroll range of 220.
    ''' </summary>
    Private m_iDataHeightOverhead As Integer = 0

    ''' <summary>
    ''' Places the editor over the node's text. Y is the node top plus the scroll Y and the top
    ''' edge, plus half of (row height - editor height). X is the indent depth times the indent
    ''' width, plus the scroll X, the text offset and the left edge; depth 2, indent 18, no scroll,
    ''' offset 36 and edge 2 give 74. The editor reaches the right side of the visible rectangle.
    ''' </summary>
    Private Sub ReformatEditControl()
        If (c_text IsNot Nothing) And (c_nodeTextEdit IsNot Nothing) Then
            Dim j As Integer = c_nodeTextEdit.p_iTop + m_pointDataTopLeft.y + p_TopEdge + CInt((m_iNodeHeight - c_text.Height) / 2)
            Dim i As Integer = c_nodeTextEdit.GetIndentSlowly() * m_iIndentWidth + m_pointDataTopLeft.x + p_iNodeTextXOffset + p_LeftEdge

            c_text.Location = New System.Drawing.Point(i, j)
            c_text.Width = p_rectVisible.Right - c_text.Left
            c_text.Height = 17
        End If
    End Sub

    Friend Overrides Sub Reformat()
        Dim	nTotalHeight As Integer
        Dim	nMaxWidth As Integer
  Dim	nodeTree As CNode

        ' While suspended, only the missed flag is set, and the suspender's deferred action redoes
        ' this later. Either way the base Reformat still runs.
        If m_suspender.p_bSuspended = False Then
            RedoTopsAndHeights()

            nTotalHeight = 0
            nMaxWidth = 0

            ' The data height is the sum of the root heights and the data width is the widest
            ' root.
            For Each nodeTree In m_zNodes
                nTotalHeight += nodeTree.p_iHeight
                If nMaxWidth < nodeTree.p_iWidth Then
                    nMaxWidth = nodeTree.p_iWidth
                End If
            Next

            nTotalHeight += p_iDataHeightOverhead

            m_sizeData.Width = nMaxWidth
            m_sizeData.Height = nTotalHeight

            ReformatScrollBars()
            ' Clears the missed flag because a full layout has just been done.
            m_suspender.p_bMissed = False
        Else
            m_suspender.p_bMissed = True
        End If

        MyBase.Reformat()
    End Sub

    ''' <summary>
    ''' Lays out the scrollbars along the right and bottom edges over the full control size, then
    ''' decides visibility in two passes. For example, with a 150x180 view and 200x170 content, no
    ''' vertical bar is needed at first. The horizontal bar is needed (200 &gt; 150), which leaves
    ''' about 163 px of height, and 170 &gt; 163 then brings back the vertical bar.
    ''' </summary>
    Private Sub ReformatScrollBars()
        Dim bVWasVisible As Boolean
        Dim bHWasVisible As Boolean
        Dim	nHTotal As Integer
        Dim	nHViewArea As Integer
    	Dim nWTotal As Integer
	    Dim nWViewArea As Integer
        Dim rect As System.Drawing.Rectangle

        rect = New System.Drawing.Rectangle(0, 0, Me.Width, Me.Height)
        nHTotal = m_sizeData.Height
        nWTotal = m_sizeData.Width
        nHViewArea = Me.p_VGap
        nWViewArea = Me.p_HGap

        c_vscroll.Top = 0

        c_vscroll.Height = Me.Height
        c_vscroll.Left = Me.Width - c_vscroll.Width
        c_hscroll.Top = Me.Height - c_hscroll.Height
        c_hscroll.Width = Me.Width
        c_hscroll.Left = 0

        bVWasVisible = c_vscroll.Visible
        bHWasVisible = c_hscroll.Visible

        If nHTotal > nHViewArea Then
            nWViewArea -= c_vscroll.Width
            c_vscroll.Visible = True
        Else
            c_vscroll.Visible = False
        End If

        If nWTotal > nWViewArea Then
            nHViewArea -= c_hscroll.Height
            c_hscroll.Visible = True
            If (nHTotal > nHViewArea) Then
                nWViewArea -= c_vscroll.Width
                c_vscroll.Visible = True
            Else
                c_vscroll.Visible = False
            End If
                Else
            c_hscroll.Visible = False
        End If

        ' Scroll ranges and offsets are updated only when both view dimensions are still positive
        ' after removing the bars.
        If (nHViewArea > 0) And _
           (nWViewArea > 0) Then
            If nHTotal > nHViewArea Then
                ' After the content shrinks, pulls the offset back so the content's bottom meets
                ' the bottom edge instead of leaving a gap.
                If (nHTotal + m_pointDataTopLeft.y) < p_BottomEdge Then
                    m_pointDataTopLeft.y = p_BottomEdge - nHTotal
                End If
                c_vscroll.Minimum = 0
                ' LargeChange is the view height and Maximum is the total height. The highest
                ' value WinForms lets the user reach is Maximum - LargeChange, so the value is
                ' clamped to that. A bar that has just appeared resets to the top.
                c_vscroll.LargeChange = nHViewArea
                c_vscroll.Maximum = nHTotal
                c_vscroll.SmallChange = Me.p_iNodeHeight
                If bVWasVisible = 0 Then
                    c_vscroll.Value = 0
                    m_pointDataTopLeft.y = 0
                Else
                    If c_vscroll.Value > (c_vscroll.Maximum - c_vscroll.LargeChange) Then
                        c_vscroll.Value = c_vscroll.Maximum - c_vscroll.LargeChange
                    End If
                End If
            Else
                m_pointDataTopLeft.y = 0
            End If

            If nWTotal > nWViewArea Then
                If (nWTotal + m_pointDataTopLeft.x) < p_RightEdge Then
                    m_pointDataTopLeft.x = p_RightEdge - nWTotal
                End If

                c_hscroll.Minimum = 0
                c_hscroll.LargeChange = nWViewArea
                c_hscroll.Maximum = nWTotal
                ' A horizontal SmallChange is one fifth of the data width; vertically, SmallChange
                ' is one row.
                c_hscroll.SmallChange = nWTotal / 5
                If bHWasVisible = 0 Then
                    c_hscroll.Value = 0
                    m_pointDataTopLeft.x = 0
                Else
                    If c_hscroll.Value > (c_hscroll.Maximum - c_hscroll.LargeChange) Then
                        c_hscroll.Value = c_hscroll.Maximum - c_hscroll.LargeChange
                    End If
                End If
            Else
                m_pointDataTopLeft.x = 0
            End If
        End If

        ' The visible rectangle excludes any shown bar; setting it raises
        ' Event_VisibleRectangleChanged only when it changes, and the editor is then repositioned.
        If c_vscroll.Visible Then
            rect.Width = c_vscroll.Left
        End If

        If c_hscroll.Visible Then
            rect.Height = c_hscroll.Top
        End If

        p_rectVisible = rect
        Me.ReformatEditControl()
    End Sub

    Private WithEvents c_hscroll As New IXTETO.UI_General.CHScrollBar()
    Private WithEvents c_vscroll As New IXTETO.UI_General.CVScrollBar()

    Private Sub c_hscroll_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_hscroll.ValueChanged
        ' The negated scroll value becomes the offset, the editor follows its row, and Update
        ' paints at once instead of waiting for the message queue.
        m_pointDataTopLeft.x = -c_hscroll.Value
        ReformatEditControl()
        Invalidate()
        Update()
    End Sub

    Private Sub c_vscroll_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_vscroll.ValueChanged
        ' Same as horizontal scrolling, for the Y offset.
        m_pointDataTopLeft.y = -c_vscroll.Value
        ReformatEditControl()
        Invalidate()
        Update()
    End Sub

    Protected Overrides Sub OnSizeChanged(ByVal e As System.EventArgs)
        MyBase.OnSizeChanged(e)
        ' A resize only recomputes the bars and the visible area; the node layout is not redone.
        ReformatScrollBars()
        Invalidate()
    End Sub

    ''' <summary>
    ''' Clears the selection only if this exact node is selected.
    ''' </summary>
    Friend Sub EnsureNodeIsnotSelected(ByVal node As CNode)
        If Me.SelectedNode Is node Then
            SelectedNode = Nothing
        End If
    End Sub

    Public Sub Event_NodeAdded(ByVal Node As CNode) Implements IRNParent.Event_NodeAdded
        ' Sets the node's back-reference to this tree, then lays out again because the total
        ' height changed.
        Node.p_treeParent = Me
        Redo()
    End Sub

    Public Sub Event_NodeRemoved(ByVal Node As CNode) Implements IRNParent.Event_NodeRemoved
        ' Drops the back-reference and the selection if the removed node was the one selected,
        ' then lays out again.
        Node.p_treeParent = Nothing
        EnsureNodeIsnotSelected(Node)
        Redo()
    End Sub

    Public Overridable Sub Event_SubNodesCleared() Implements IRNParent.Event_SubNodesCleared
        ' A selected root is cleared through the setter, so the hooks run. The field is then
        ' cleared directly anyway, which resets any other selection without the setter's
        ' callbacks; the pending click is dropped and the tree is laid out again.
        If (Me.SelectedNode IsNot Nothing) Then
            If Me.SelectedNode.p_nodeParent Is Nothing Then
                SelectedNode = Nothing
            End If
        End If
        m_nodeDownOn = Nothing
        m_nodeSelected = Nothing
        Redo()
    End Sub
End Class
End Namespace
