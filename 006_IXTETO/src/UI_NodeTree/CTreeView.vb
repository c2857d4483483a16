' Hosts a tree of element nodes bound to a store, plus a variant rooted on element ids and a
' clickable button node. User expand, collapse, select and click actions are logged to
' g_MacroManager under string ids, and DoAct replays those same ids against the tree, so the two
' sides must keep their id strings identical. Updates, validation, check-state building and
' garbage marking all fan out from the view to each top-level CTreeNode. The command repository
' must be set through SetCmdManamgerReposotory before Event_Try_Opening is called.
Imports IXTETO.Element
Imports IXTETO.general
Imports IXTETO.calc
Imports IXTETO.Store
Imports IXTETO.Macro
Imports VB = Microsoft.VisualBasic
Imports System.Drawing.Printing
Imports IXTETO.UI_General
Imports IXTETO.UI_Commands
Imports System.Windows.Forms
Imports TestScript

Namespace UI_NodeTree

    Friend Class CTreeView
        Inherits CTree
        Implements ISheetControl

        '''''''''''''''''''''''''''''''''''''''''''
        'Control interface 
        '''''''''''''''''''''''''''''''''''''''''''
        Public Event Event_UnableToContinue As EventType_NoArgs Implements ISheetControl.Event_UnableToContinue

        Friend Event Event_InsituEditPageCreated As EventType_InsituEditPageCreated

        Friend Event Event_SelectedElementChanged As EventType_TreeView
        Friend Event Event_SelectedPathChanged As EventType_TreeView
        Public Event Event_Disconnected As IXTETO.general.EventType_NoArgs
        Friend Overridable Sub OnDisconnected()
            RaiseEvent Event_Disconnected(Me, New System.EventArgs)
        End Sub

        ''' <summary>
        ''' After the base clears the sub nodes, the mouse-down and targeted references would point
        ''' at nodes that no longer exist, so both are dropped.
        ''' </summary>
        Public Overrides Sub Event_SubNodesCleared()
            MyBase.Event_SubNodesCleared()
            m_tnMouseDownOn = Nothing
            m_nodeTargeted = Nothing
        End Sub

        Protected m_ExpansionMode As EExpansionMode = EExpansionMode.MultiplePath

        Protected m_nodeTargeted As CNode = Nothing

        ''' <summary>
        ''' The setter invalidates the old target's strip and then the new one's, so the highlight
        ''' is erased from the previous node and drawn on the next one in the same repaint. Either
        ''' value may be Nothing.
        ''' </summary>
        Public Property p_nodeTargeted() As CNode
            Get
                Return m_nodeTargeted
            End Get
            Set(ByVal Value As CNode)
                If Not m_nodeTargeted Is Nothing Then
                    Invalidate(m_nodeTargeted.p_rectStrip)
                End If
                m_nodeTargeted = Value
                If Not m_nodeTargeted Is Nothing Then
                    Invalidate(m_nodeTargeted.p_rectStrip)
                End If
            End Set
        End Property

        'unhook
        Friend Sub ClearNodeTree()
            ' Each top-level node is disposed before the collection is emptied, so clearing does
            ' not leave live node resources behind.
            For Each tn As CTreeNode In Nodes
                tn.Dispose()
            Next
            Nodes.Clear()
        End Sub

        'Note any changes made here should be refleted in the validate routine.
        '
        Public Function MakeCheckState() As CCheckState Implements ISheetControl.MakeCheckState
            ' Builds one "ViewTree" state with a sub-state for each top-level node, in collection
            ' order, each added at index 0. DoAct returns this as a buffer for the node-tree check
            ' type.
            Dim cs As New CCheckState("ViewTree", Nothing)

            For Each tn As CTreeNode In Nodes
                cs.AddSubState(tn.MakeCheckState(), 0)
            Next
            Return cs
        End Function

        Private Function MakeContextMenuCheckState() As CCheckState
            Return MakeContextMenuStateCheck(ContextMenuStrip)
        End Function

        Protected Overrides Function ProcessDialogKey(ByVal keyData As Keys) As Boolean
            ' Keys the base handles are consumed here. Every other key returns False, so the
            ' form's normal dialog-key processing still runs.
            If MyBase.ProcessDialogKey(keyData) Then
                Return True
            End If

            Select Case keyData
                Case Else
                    'Do nothing
            End Select
            Return False
        End Function

        Public ReadOnly Property p_bIsPrintable() As Boolean Implements ISheetControl.p_bIsPrintable
            Get
                Return False
            End Get
        End Property

        'Untill January 3rd 2003, update code called at the begining of 
        'the validate.  This causes the tree to expand uppon reload,
        'so now it is called in the Update routine after the expand.
        '
        Public Overridable Sub Test_Validate(ByVal ua As IXTETO.calc.CUpdateArgs) Implements IUpdateBubbleConsumer.Test_Validate
            ' Validation is forwarded to each top-level node; the view itself adds no checks.
            For Each tn As CTreeNode In Nodes
                tn.Test_Validate(ua)
            Next
        End Sub


#Region "Link stuff"
        Friend Sub OnLink(ByVal e As CEventArgs_Link)
            m_store.OnLink(e)
        End Sub

#End Region

        Friend Function FindTreeNode(ByVal sNodeText As String) As CTreeNode
            For Each tn As CTreeNode In Nodes
                If tn.Text = sNodeText Then
                    Return tn
                End If
            Next
            Return Nothing
        End Function

        Friend ReadOnly Property p_tnRoot() As CTreeNode
            Get
                ' A root is reported only when exactly one top-level node exists. With zero or
                ' several, callers such as MarkNonGarbage and GetNodeFromEiid get Nothing and skip
                ' their work.
                If Nodes.Count = 1 Then
                    Return CType(Nodes(0), CTreeNode)
                End If
                Return Nothing
            End Get
        End Property

        Friend ReadOnly Property p_eiidSelected() As CEIID
            Get
                Dim node As CNode = SelectedNode
                Dim ctn As CTreeNode_Elememt = Nothing
                ' A selected node that is not a CTreeNode_Elememt, such as a button node, fails
                ' the cast. The exception is swallowed, ctn stays Nothing, and the property
                ' returns Nothing.
                Try
                    ctn = CType(node, CTreeNode_Elememt)
                Catch excpt As Exception

                End Try
                If Not (ctn Is Nothing) Then
                    Return ctn.p_EiidRepresented
                End If
                Return Nothing
            End Get
        End Property
        Public ReadOnly Property p_eiidAparantSelected() As CEIID
            Get
                Dim eiid As CEIID
                eiid = p_eiidSelected
                ' An empty or Nothing id is returned unchanged. Only a real id is replaced by its
                ' p_eiidAparant.
                If Not IsEiidEmptyOrNothing(eiid) Then
                    eiid = eiid.p_eiidAparant
                End If
                Return eiid
            End Get
        End Property

        Friend ReadOnly Property p_FieldSelected() As CField
            Get
                Dim node As CNode = SelectedNode

                ' The test uses exact type identity, so only a node whose runtime type is
                ' CTreeNode_Elememt_SubList yields its bound field. A subclass of it returns
                ' Nothing.
                If node IsNot Nothing AndAlso node.GetType() Is GetType(CTreeNode_Elememt_SubList) Then
                    Return CType(node, CTreeNode_Elememt_SubList).p_fBound
                Else
                    Return Nothing
                End If
            End Get
        End Property

        Friend ReadOnly Property p_FieldDefSelected() As CFieldDef
            Get
                Dim node As CNode = SelectedNode
                Dim ctn As CTreeNode_Elememt = Nothing
                ' Same cast-and-swallow pattern as p_eiidSelected. A non-element selection gives
                ' Nothing instead of an error.
                Try
                    ctn = CType(node, CTreeNode_Elememt)
                Catch excpt As Exception

                End Try
                If Not (ctn Is Nothing) Then
                    Return ctn.p_FieldDefRepresented
                End If
                Return Nothing
            End Get
        End Property


        Friend Overridable Sub OnSelectedElementChanged(ByVal e As CEvantArgs_TreeView)
            RaiseEvent Event_SelectedElementChanged(Me, e)
        End Sub
        Friend Sub OnSelectedPathChanged(ByVal e As CEvantArgs_TreeView)
            RaiseEvent Event_SelectedPathChanged(Me, e)
        End Sub
        Friend Sub OnInsituEditPageCreated(ByVal e As CEvantArgs_InsituEditPageCreated)
            RaiseEvent Event_InsituEditPageCreated(Me, e)
        End Sub

        Public Sub New(ByVal store As CStore)
            MyBase.New(store, Nothing)
            ' Every tree view starts with the shared global context menu.
            ' MakeContextMenuCheckState reports on whatever menu is attached.
            p_ContextMenuStrip = g_contextmenustripTreeView

        End Sub

        Protected Overrides Function OnBeforeExpand(ByVal node As CNode, ByVal ActionSource As EActionSource) As Boolean
            Dim bExpand As Boolean = True

            ' The base may veto the expansion. When it does, nothing is recorded, the node is not
            ' opened and no validation is requested.
            bExpand = MyBase.OnBeforeExpand(node, ActionSource)

            If bExpand Then
                Dim tn As CTreeNode = CType(node, CTreeNode)

                ' Only user expansions are logged. DoAct replays "TN_Expand" with
                ' EActionSource.Application, so a replayed expand is not logged a second time.
                If ActionSource = EActionSource.User AndAlso tn IsNot Nothing Then
                    g_MacroManager.AddActorAct(p_sWinName, "TN_Expand", New CActArg_NodeTreePath(tn.MakeTreeNodePath))
                End If

                ' Any open result other than OK cancels the expansion. Only GeneralFailure shows a
                ' message; other results cancel silently.
                Dim openresult As EOpenResult = tn.OnOpen_Val()

                If openresult <> EOpenResult.OK Then
                    bExpand = False

                    If openresult = EOpenResult.GeneralFailure Then
                        MyMsgBox("The data base may have been altered on another machine", VB.MsgBoxStyle.OkOnly, "Unable to open", Nothing)

                    End If
                End If

                'Now do validate (just a calculation request ),else: the tree does not calculate.  This looks skeety.
                'This is used for tree validate.
                '
                m_store.Test_ValidateRequested()
            End If
            Return bExpand

        End Function

        Protected Overrides Sub OnBeforeCollapse(ByVal node As CNode, ByVal ActionSource As general.EActionSource)
            MyBase.OnBeforeCollapse(node, ActionSource)
            If ActionSource = EActionSource.User Then
                Dim tn As CTreeNode = CType(node, CTreeNode)
                If Not tn Is Nothing Then
                    g_MacroManager.AddActorAct(p_sWinName, "TN_Colapse", New CActArg_NodeTreePath(tn.MakeTreeNodePath))
                End If
            End If
        End Sub

        ''' <summary>
        ''' Child nodes are disposed before the base control, matching ClearNodeTree, so nodes are
        ''' released while the control still exists.
        ''' </summary>
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            For Each tn As CTreeNode In Nodes
                tn.Dispose()
            Next
            MyBase.Dispose(disposing)
        End Sub

        Protected m_iDisplaySuspensionUpdate As Integer = 0
        Protected m_bInProc As Boolean = False
        Protected m_bPrintingInProc As Boolean = False

        Protected m_tnMouseDownOn As CTreeNode

        Protected Overrides Sub OnDoubleClick(ByVal e As System.EventArgs)
            ' The double click goes to the node recorded by the last mouse down. It is forwarded
            ' only while the view has focus, which OnGotFocus and OnLostFocus track.
            If Not m_tnMouseDownOn Is Nothing And m_bFocussed Then
                m_tnMouseDownOn.Event_MouseDoubleClick()
            End If
            MyBase.OnDoubleClick(e)
        End Sub

        Protected Overrides Sub OnGotFocus(ByVal e As System.EventArgs)
            MyBase.OnGotFocus(e)
            m_bFocussed = True
        End Sub

        Protected Overrides Sub OnLostFocus(ByVal e As System.EventArgs)
            MyBase.OnLostFocus(e)
            m_bFocussed = False
        End Sub

        Protected Overridable Sub Event_MouseDownOnNothing(ByVal e As MouseEventArgs)

        End Sub

        Protected m_bFocussed As Boolean

        Public ReadOnly Property p_bIsFocussed() As Boolean
            Get
                Return m_bFocussed
            End Get
        End Property

        Public Overrides Sub Event_UserAboutToSelectANode(ByVal nodeSelected As CNode)
            ' A Nothing selection is still logged, with a Nothing argument. DoAct replays that
            ' case by clearing SelectedNode.
            Dim tn As CTreeNode = CType(nodeSelected, CTreeNode)

            If tn Is Nothing Then
                g_MacroManager.AddActorAct(p_sWinName, "TN_Select", CType(Nothing, CActArg))
            Else
                Dim ctnp As CTreeNodePath = tn.MakeTreeNodePath()
                g_MacroManager.AddActorAct(p_sWinName, "TN_Select", New CActArg_NodeTreePath(ctnp))
            End If
        End Sub

        Protected m_timeMouseButtonAction As Date = Now

        Protected Overrides Sub OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs)
            ' The timestamp is refreshed before the base handler, after it, and at the end. The
            ' base handler can dispose the control, which is why the disposed check follows at
            ' once.
            m_timeMouseButtonAction = VB.Now()
            MyBase.OnMouseDown(e)
            If m_bDisposed Then Exit Sub

            m_timeMouseButtonAction = Now

            Dim nodeDownOn As CNode = GetNodeAt(e.Y)

            If Not nodeDownOn Is Nothing Then

                ' A right click selects the node under the pointer, so the context menu acts on
                ' that node. A left click leaves selection to the base control.
                If e.Button = Windows.Forms.MouseButtons.Right Then
                    SelectedNode = nodeDownOn
                End If
                m_tnMouseDownOn = CType(nodeDownOn, CTreeNode)
            Else
                ' A press on empty space keeps the old m_tnMouseDownOn and notifies subclasses
                ' through this hook.
                Event_MouseDownOnNothing(e)
            End If
            m_timeMouseButtonAction = Now
        End Sub

        Friend Sub EnsureSelected(ByVal tn As CTreeNode)
            ' Assignment happens only when the node differs, so re-selecting the current node does
            ' not fire the select events again.
            If p_tnSelected IsNot tn Then
                SelectedNode = tn
            End If

        End Sub
        Protected Overrides Sub OnNodeClicked(ByVal node As CNode)
            MyBase.OnNodeClicked(node)
            Act_ClickOnTreeNode(CType(node, CTreeNode))
        End Sub
        Private Sub Act_ClickOnTreeNode(ByVal ctn As CTreeNode)
            ' The click is logged first, then handled by the node, then passed to the subclass
            ' hook. DoAct's "TN_Click" replay goes through this same path.
            g_MacroManager.AddActorAct(p_sWinName, "TN_Click", New CActArg_NodeTreePath(ctn.MakeTreeNodePath()))
            ctn.Event_MouseClick()
            Event_NodeClicked(ctn)

        End Sub
        Protected Overridable Sub Event_NodeClicked(ByVal tn As CTreeNode)
        End Sub

        Friend Overridable Sub CmdManagerReposatoryChanged()
        End Sub

        Protected m_CmdManager_Reposatory As UI_Commands.CCmdManager_Repository
        Public Sub SetCmdManamgerReposotory(ByVal cmr As UI_Commands.CCmdManager_Repository) Implements ICmdRepositor.SetCmdManamgerReposotory
            ' Storing the repository and then calling the overridable hook lets subclasses rebuild
            ' anything that depends on it. Event_Try_Opening asserts that this has already
            ' happened.
            m_CmdManager_Reposatory = cmr
            CmdManagerReposatoryChanged()
        End Sub


        Public Overridable Function Event_Try_Opening() As ETryOpenResult Implements ISheetControl.Event_Try_Opening
            gAssert(Not m_CmdManager_Reposatory Is Nothing, "")
            Return ETryOpenResult.OK
        End Function

        Public Overridable ReadOnly Property GetControl() As System.Windows.Forms.Control Implements ISheetControl.GetControl
            Get
                Return Me
            End Get
        End Property


        'Keep checking, if return ture, consider valid
        Public Overridable Function p_bIsVallid() As Boolean
            Return True
        End Function
        Public Overridable Function Update_try(ByVal ua As IXTETO.calc.CUpdateArgs) As ETryOpenResult Implements IUpdateBubbleConsumer.Update_try
            ' Example: nodes A, B, C return Invallid, OK and Disconnected. A is queued and the
            ' result reset to OK, B leaves it at OK, C stops the loop, and the function returns
            ' Disconnected after A is destroyed. Invallid and GeneralFailure never end the loop by
            ' themselves.
            Update_try = ETryOpenResult.OK
            If p_bIsVallid = False Then
                Update_try = ETryOpenResult.Invallid
                Exit Function
            End If

            ' Display updates stay suspended across all node updates and removals, and are resumed
            ' with the Allways policy on every path after the validity check.
            Dim idDisplayUpdateSuspension As Integer = SuspendDisplayUpdates()

            Dim colInvallidNodes As New Collection
            For Each tn As CTreeNode In Nodes
                Update_try = tn.Update_try(ua)
                Select Case Update_try
                    Case ETryOpenResult.Invallid
                        'Must continue to try all othere nodes in case they will clean up
                        colInvallidNodes.Add(tn)
                        Update_try = ETryOpenResult.OK
                    Case ETryOpenResult.GeneralFailure
                        'Try other nodes
                        Update_try = ETryOpenResult.OK
                    Case ETryOpenResult.OK

                    Case ETryOpenResult.NoReadableSession
                        Exit For
                    Case ETryOpenResult.Disconnected
                        Exit For
                    Case Else
                        Exit For
                End Select
            Next

            ' Queued nodes are destroyed only after the loop, so the Nodes collection is not
            ' changed while it is being enumerated.
            For Each tn As CTreeNode In colInvallidNodes
                tn.DeselectAndDestroySelf()
            Next
            ResumeDisplayUpdates(idDisplayUpdateSuspension, EResumeAtZeroPolicy.Allways)

            Return Update_try
        End Function

        Friend Overridable Function Event_Closing(ByVal ReasonForClosure As EReasonForClosure) As Boolean Implements ISheetControl.Event_Closing
            Return True
        End Function

        Public Function MakeDocumentForPrinting(ByVal pd As PrintDocument, ByVal iWidth As Integer) As Object Implements ISheetControl.MakeDocumentForPrinting
            gStop()
            Return Nothing
        End Function

        Friend ReadOnly Property p_tnSelected() As IXTETO.UI_NodeTree.CTreeNode
            Get
                Return CType(SelectedNode, CTreeNode)
            End Get
        End Property

        Public Sub MarkNonGarbage(ByVal idGarbageCollectionCycle As CUpdateArgs) Implements ISheetControl.MarkNonGarbage
            ' Marking begins at the single root, so a view with several or no top-level nodes
            ' marks nothing.
            If Not p_tnRoot Is Nothing Then
                p_tnRoot.MarkNonGarbage(idGarbageCollectionCycle)
            End If
        End Sub

        '''''''
        'Selection 
        '''''''

        Protected Overrides Sub OnBeforeSelect(ByVal node As CNode)
            MyBase.OnBeforeSelect(node)
        End Sub

        Protected Overrides Sub OnAfterSelect(ByVal node As CNode)
            MyBase.OnAfterSelect(node)
            ' Listeners are told about the change before the node's own Event_Selected runs. The
            ' event's id is Nothing when the new selection is not an element node.
            OnSelectedElementChanged(New CEvantArgs_TreeView(p_eiidSelected))
            CType(node, CTreeNode).Event_Selected()
        End Sub

        'Calculation support
        Friend Event Event_CalculationInvalidated As EventType_CalculationInvalidated Implements ISheetControl.Event_CalculationInvalidated

        Public Sub Event_MissedRecalc() Implements ISheetControl.Event_MissedRecalc

        End Sub

        'The root tree node
        Public ReadOnly Property p_RootTreeNode() As CTreeNode
            Get
                ' Unlike p_tnRoot, this returns the first top-level node without checking the
                ' count, so it needs at least one node to exist.
                Return CType(Nodes(0), CTreeNode)
            End Get
        End Property


        ''' <summary>
        ''' Replays a logged act on this view. An empty return means success, and any other text
        ''' describes the failure. Only "CheckState" fills bufferAck; unknown ids go to the base.
        ''' </summary>
        Friend Overrides Function DoAct(ByVal idAct As String, ByVal arg As TestScript.CActArg, ByRef bufferAck() As Byte) As String
            Dim sError As String = ""

            FocusOn(Me)

            Select Case idAct
                Case "Focus"

                Case "StartDrag"
                    Dim sdArg As CActArg_StartNodeDrag = CType(arg, CActArg_StartNodeDrag)
                    ' The node is found from the recorded path, and its descriptor list must equal
                    ' the one recorded at drag start. Only then is the list stored as the dragged
                    ' data, so a replay against changed data reports a mismatch instead of
                    ' dragging.
                    Dim tnSource As CTreeNode_Elememt = CType(GetTargetTreeNode(sdArg.m_NodeTreePath), CTreeNode_Elememt)
                    If Not tnSource Is Nothing Then
                        Dim elm_eiid_dl_onTN As CEiidDescriptorList = tnSource.MakeEdl()
                        If sdArg.m_EiidDescriptorList.Compare(elm_eiid_dl_onTN) Then
                            g_MacroManager.SetDraggedEDL(sdArg.m_EiidDescriptorList)
                        Else
                            sError = "Start Drag EDL does not match."
                        End If

                    Else
                        sError = "Target node not found."
                    End If

                Case "TN_Select"
                    If arg Is Nothing Then
                        SelectedNode = Nothing
                    Else
                        Dim tn As CTreeNode = Me.GetTargetTreeNode(CType(arg, CActArg_NodeTreePath))
                        If Not tn Is Nothing Then
                            FocusOn(Me)
                            SelectedNode = tn
                        Else
                            sError = "Target node not found."
                        End If
                    End If

                Case "TN_Click"
                    Dim tn As CTreeNode = Me.GetTargetTreeNode(CType(arg, CActArg_NodeTreePath))
                    If Not tn Is Nothing Then
                        FocusOn(Me)
                        Act_ClickOnTreeNode(tn)
                    Else
                        sError = "Target node not found."
                    End If

                Case "TN_Colapse"
                    Dim tn As CTreeNode = Me.GetTargetTreeNode(CType(arg, CActArg_NodeTreePath))
                    If Not tn Is Nothing Then
                        FocusOn(Me)
                        ' Application as the source keeps OnBeforeCollapse from logging this
                        ' replayed collapse again.
                        tn.Collapse(EActionSource.Application)
                    Else
                        sError = "Target node not found."
                    End If

                Case "TN_Expand"
                    Dim tn As CTreeNode = Me.GetTargetTreeNode(CType(arg, CActArg_NodeTreePath))
                    If Not tn Is Nothing Then
                        FocusOn(Me)
                        tn.Expand(EActionSource.Application)
                    Else
                        sError = "Target node not found"
                    End If

                Case "CheckState"
                    Dim ats As CActArg_Text = CType(arg, CActArg_Text)
                    ' The text argument picks which state to serialise: the node tree through
                    ' MakeCheckState, or the attached context menu.
                    Select Case ats.p_sText0
                        Case k_sCheckType_NodeTree
                            bufferAck = MakeCheckState().MakeBuffer()
                        Case "ContextMenu"
                            bufferAck = MakeContextMenuCheckState().MakeBuffer()
                        Case Else
                            sError = "StateCheck type '" & ats.p_sText0 & "' not recognized."
                    End Select

                Case Else
                    sError = MyBase.DoAct(idAct, arg, bufferAck)
            End Select
            Return sError
        End Function

    End Class


    '==============================================
    'CTreeView_eiid
    '==============================================
    ' This treeview is used to represent subclasses of CEiid, it has EIids to the root elements
    ' Some of the methods in this class are probably only untill the original has a root element, (then go that root element)
    ' This class represents choises of CElementInst (either CEiid or CEiidList, have method to insert and get 
    ' CEiid represented by indexed position.  Sub class determines what the tree can represent!
    Friend Class CTreeView_eiid
        Inherits CTreeView

        Public Sub New(ByVal store As CStore)
            MyBase.New(store)
            ' Element trees draw their node icons from the shared global tree image list.
            p_ImageList = g_imglistTree
        End Sub

        Protected Function GetNodeFromEiid(ByVal eiid As CEIID) As CTreeNode
            ' The lookup searches only under the single root, so it finds nothing while there are
            ' zero or several top-level nodes.
            If Not p_tnRoot Is Nothing Then
                Return p_tnRoot.GetBoundNode(eiid)
            End If
            Return Nothing

        End Function

        Friend Function SetAsSoleRoot(ByVal eiidRoot As CEIID) As CTreeNode
            ' Clearing first leaves the new node as the only top-level node, so p_tnRoot and
            ' GetNodeFromEiid work on it afterwards.
            ClearNodeTree()
            Return AddRoot(eiidRoot)
        End Function

        Friend Function AddRoot(ByVal eiidRoot As CEIID) As CTreeNode
            ' The root id must exist and be occupied. Display updates are suspended around the
            ' attach and resumed with the IfMissed policy.
            gAssert(Not eiidRoot Is Nothing, "")
            gAssert(eiidRoot.p_bIsOccupied, "")
            Dim iDisplayUpdateSuspension As Integer = SuspendDisplayUpdates()
            Dim tn As New CTreeNode_Elememt_Single(eiidRoot, m_store, Me)
            tn.AttachTo(Nodes, -1)
            ResumeDisplayUpdates(iDisplayUpdateSuspension, EResumeAtZeroPolicy.IfMissed)
            Return tn
        End Function

        Friend Function AddRoot(ByVal fieldRoot As CField) As CTreeNode
            ' A field root is attached without the id asserts or display suspension used by the id
            ' overload.
            Dim tn As New CTreeNode_Elememt_SubList(fieldRoot, m_store, Me)

            tn.AttachTo(Nodes, -1)

            Return tn
        End Function

        Public Overrides Sub Test_Validate(ByVal ua As IXTETO.calc.CUpdateArgs)
            MyBase.Test_Validate(ua)
        End Sub

    End Class
    '==============================================
    'CTreeNode_Button
    '==============================================
    ' Just a node in the treeview, could be a for element method node once it makes its way
    ' into the designer.
    '
    Friend Class CTreeNode_Button
        Inherits CTreeNode

        Friend Event Event_Click As IXTETO.general.EventType_NoArgs

        ''' <summary>
        ''' Button nodes carry no data, so the override leaves out validation entirely.
        ''' </summary>
        Public Overrides Sub Test_Validate(ByVal ua As IXTETO.calc.CUpdateArgs)
        End Sub

        Protected Friend Sub OnClick(ByVal e As System.EventArgs)
            RaiseEvent Event_Click(Me, e)
        End Sub

        Public Sub New(ByVal store As CStore, ByVal tvParent As CTreeView, ByVal sText As String)
            ' The base gets an empty string and the caption is set afterwards through Text.
            MyBase.New(store, tvParent, "")
            Text = sText
        End Sub

        Public Overrides Sub Event_MouseClick()
            ' The parent is told of the click before Event_Click is raised. The cast expects the
            ' button to be attached under a CTreeNode.
            Dim ctnParent As CTreeNode = CType(p_nodeParent, CTreeNode)
            ctnParent.Event_MouseClickOnChild()
            OnClick(New System.EventArgs)
        End Sub


        Friend Overrides ReadOnly Property p_sType() As String
            Get
                Return k_sTreeNodeType_Button
            End Get
        End Property
    End Class

End Namespace
