' Defines the tree-view node layer: an abstract base node, a placeholder node, and a node bound to
' an element identifier (eiid). Most operations are recursive walks over Nodes, such as updating,
' validating, marking for garbage collection, applying text and disposing, and each subclass
' customises the overridable hooks. Opening a node goes through OnOpen_Val, which calls OnOpen_try
' and, when that reports no readable session, opens a read session, retries once and closes the
' session again. During Update_try, child nodes that fail to update are collected and removed from
' the tree once the loop has finished. Store and database access both go through the owning tree
' view, so they yield Nothing when the node is not attached to one.
Namespace UI_NodeTree
    ''' <summary>
    ''' Abstract base for every node in this tree; it adds recursive traversal, open/update plumbing
    ''' and placement helpers on top of CNode.
    ''' </summary>
    Friend MustInherit Class CTreeNode
        Inherits CNode
        Implements IDisposable
        Implements IXTETO.general.IUpdateBubbleConsumer

        Public ReadOnly Property m_tvParent() As CTreeView
            Get
                Return p_treeParent
            End Get
        End Property

        ''' <summary>
        ''' Resolved through the owning tree view each time it is read, so it returns Nothing until
        ''' the node belongs to a tree view.
        ''' </summary>
        Public ReadOnly Property m_store() As IXTETO.Store.CStore
            Get
                If p_treeParent IsNot Nothing Then
                    Return p_treeParent.p_Store
                Else : Return Nothing
                End If
            End Get
        End Property
        Public ReadOnly Property m_dbs() As IXTETO.Element.CDataBase
            Get
                If p_treeParent IsNot Nothing Then
                    Return p_treeParent.p_DB
                Else : Return Nothing
                End If
            End Get
        End Property

        ''' <summary>
        ''' Depth-first search that returns the first child subtree reporting a bound node for eiid;
        ''' this base version never matches itself, so a node without children returns Nothing.
        ''' </summary>
        Friend Overridable Function GetBoundNode(ByVal eiid As IXTETO.Element.CEIID) As CTreeNode
            Dim tnBound As CTreeNode = Nothing
            For Each tn As CTreeNode In Nodes
                tnBound = tn.GetBoundNode(eiid)
                If tnBound IsNot Nothing Then Exit For
            Next
            Return tnBound
        End Function

        Public Overridable ReadOnly Property p_bEditableProperties() As Boolean
            Get
                Return False
            End Get
        End Property

        Friend Overridable Function UserEditProperties_val() As IXTETO.general.EOpenResult
            Return general.EOpenResult.OK
        End Function

        ''' <summary>
        ''' Collapsed nodes contribute only their own text, because children are visited only when
        ''' IsExpanded is true; the snapshot therefore mirrors what is visible.
        ''' </summary>
        Friend Function MakeCheckState() As TestScript.CCheckState
            Dim cs As New TestScript.CCheckState(Text, Nothing)
            If IsExpanded Then
                For Each tn As CTreeNode In Nodes
                    cs.AddSubState(tn.MakeCheckState(), 0)
                Next
            End If
            Return cs
        End Function

        ''' <summary>
        ''' Matches only direct children and ignores case through ToLower on both sides, so "Items"
        ''' finds "items"; FindTreeNode below uses an exact comparison instead.
        ''' </summary>
        Default Public ReadOnly Property p_tnChildNodeFromText(ByVal sNodeText As String) As CTreeNode
            Get
                For Each tn As CTreeNode In Nodes
                    If tn.Text.ToLower() = sNodeText.ToLower() Then Return tn
                Next
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Each ancestor is inserted before position 1, so the finished collection runs from the
        ''' root down to Me. For root R, child A and this node N the collection goes [N], then
        ''' [A,N], then [R,A,N]. Me is always added, so MoveNext succeeds and the path is handed an
        ''' enumerator already positioned on the root.
        ''' </summary>
        Public ReadOnly Property MakeTreeNodePath() As CTreeNodePath
            Get
                Dim itE As IEnumerator
                Dim nd As CNode
                Dim tnp As CTreeNodePath = Nothing
                Dim stackPath As New Microsoft.VisualBasic.Collection
                nd = Me
                stackPath.Add(nd)
                nd = nd.p_nodeParent
                While nd IsNot Nothing
                    stackPath.Add(nd, , 1)
                    nd = nd.p_nodeParent
                End While
                itE = stackPath.GetEnumerator()
                If itE.MoveNext Then
                    tnp = New CTreeNodePath(itE)
                End If
                Return tnp
            End Get
        End Property

        ''' <summary>
        ''' Base nodes cannot be expanded this way: it stops in the debugger and reports
        ''' GeneralFailure, so subclasses that support expansion must override it.
        ''' </summary>
        Friend Overridable Function Expand_try() As IXTETO.general.ETryOpenResult
            general.modGeneral.gStop()
            Return general.ETryOpenResult.GeneralFailure
        End Function

        Friend Overridable Sub Event_Selected()
        End Sub

        Friend Overridable Sub Event_MouseDoubleClick()
        End Sub

        ''' <summary>
        ''' Only expanded branches are validated, which matches what MakeCheckState captures.
        ''' </summary>
        Public Overridable Sub Test_Validate(ByVal ua As calc.CUpdateArgs) Implements general.IUpdateBubbleConsumer.Test_Validate
            If IsExpanded Then
                For Each tn As CTreeNode In Nodes
                    tn.Test_Validate(ua)
                Next
            End If
        End Sub

        ''' <summary>
        ''' Unlike validation, this recurses into every child whether or not it is expanded.
        ''' </summary>
        Public Overridable Sub MarkNonGarbage(ByVal idGarbageCollectionCycle As calc.CUpdateArgs)
            MarkSubNodesAdNonGarbage(idGarbageCollectionCycle)
        End Sub
        Friend Overridable Sub Event_Checked()
        End Sub
        Friend Overridable Sub ResetText()
        End Sub

        Protected Sub MarkSubNodesAdNonGarbage(ByVal idGarbageCollectionCycle As calc.CUpdateArgs)
            For Each tn As CTreeNode In Nodes
                tn.MarkNonGarbage(idGarbageCollectionCycle)
            Next
        End Sub

        ''' <summary>
        ''' Returns Nothing for an index at or past the end; negative indexes are not checked here.
        ''' </summary>
        Protected Function p_SubTreeNode(ByVal index As Integer) As CTreeNode
            If index < Nodes.Count Then
                Return Nodes(index)
            Else
                Return Nothing
            End If
        End Function

        Friend Function FindTreeNode(ByVal sNodeText As String) As CTreeNode
            For Each tn As CTreeNode In Nodes
                If tn.Text = sNodeText Then Return tn
            Next
            Return Nothing
        End Function

        Friend Overridable Function IsType(ByVal sType As String) As Boolean
            Return sType = p_sType
        End Function

        ''' <summary>
        ''' An empty id returns Nothing without any lookup; otherwise the id is used as the key into
        ''' Nodes.
        ''' </summary>
        Friend Function GetSubNodeFromId(ByVal sNodeId As String) As CTreeNode
            If sNodeId <> "" Then
                If Nodes.ContainsKey(sNodeId) Then
                    Return Nodes.Item(sNodeId)
                End If
            End If
            Return Nothing
        End Function
        Friend Overridable ReadOnly Property p_sType() As String
            Get
                Return modNodeTree.k_sTreeNodeType_None
            End Get
        End Property

        Friend Overridable Sub Event_MouseClickOnChild()
        End Sub

        Friend Sub DeselectAndClearNodes()
            Nodes.Clear()
        End Sub

        ''' <summary>
        ''' An invalid node returns Invallid without visiting its children. Children that return
        ''' GeneralFailure or Invallid are queued and tor is reset to OK, so their failure does not
        ''' propagate. Any other result, such as Disconnected, ends the loop and is returned. Queued
        ''' children are removed after the loop, because removing them while For Each enumerates
        ''' Nodes would break the enumeration; children queued before an early exit are still
        ''' removed. With no children, the result is OK.
        ''' </summary>
        Public Overridable Function Update_try(ByVal ua As calc.CUpdateArgs) As IXTETO.general.ETryOpenResult Implements general.IUpdateBubbleConsumer.Update_try
            Dim tor As general.ETryOpenResult = general.ETryOpenResult.OK
            If Not p_bIsVallid() Then tor = general.ETryOpenResult.Invallid
            If tor = general.ETryOpenResult.OK And Nodes.Count > 0 Then
                Dim nodesToBeDestroyed As New Microsoft.VisualBasic.Collection
                For Each tn As CTreeNode In Nodes
                    tor = tn.Update_try(ua)
                    Select Case tor
                        Case general.ETryOpenResult.GeneralFailure, _
                            general.ETryOpenResult.Invallid
                            nodesToBeDestroyed.Add(tn)
                            tor = general.ETryOpenResult.OK
                        Case general.ETryOpenResult.OK
                        Case Else : Exit For
                    End Select
                Next
                For Each tn As CTreeNode In nodesToBeDestroyed
                    tn.DeselectAndDestroySelf()
                Next
            End If

            Return tor
        End Function

        Public Sub New(ByVal store As IXTETO.Store.CStore, ByVal tvParent As CTreeView, ByVal sKey As String)
            MyBase.New(sKey)
        End Sub

        Public Overridable Sub Event_MouseClick()
        End Sub

        ''' <summary>
        ''' Opening first tries without a session. When the try reports NoReadableSession and a
        ''' store is present, a read session is started, the node's validity is checked again,
        ''' OnOpen_try is retried, and the session is always ended afterwards. A failure to end the
        ''' session overrides the result with Disconnected. Disconnected is reported to the tree
        ''' view before the try result is converted to an open result; without a store, the first
        ''' try's result is converted directly.
        ''' </summary>
        Public Function OnOpen_Val() As IXTETO.general.EOpenResult
            Dim tor As general.ETryOpenResult = OnOpen_try()
            Dim storeCurrent As Store.CStore = m_store
            If storeCurrent IsNot Nothing Then
                If tor = general.ETryOpenResult.NoReadableSession Then
                    Dim sessionId As Integer = m_dbs.StartReadSession_att
                    ' A session id that does not map to OK skips the retry, and no
                    ' EndReadSession_att call is made for it.
                    tor = general.modSession.idSessionToTor(sessionId)
                    If tor = general.ETryOpenResult.OK Then
                        If p_bIsVallid() Then
                            tor = OnOpen_try()
                        Else
                            tor = general.ETryOpenResult.Invallid
                        End If
                        If m_dbs.EndReadSession_att(sessionId) = False Then
                            tor = general.ETryOpenResult.Disconnected
                        End If
                    End If
                End If
                If tor = general.ETryOpenResult.Disconnected Then
                    If m_tvParent IsNot Nothing Then
                        m_tvParent.OnDisconnected()
                        tor = general.ETryOpenResult.Disconnected
                    End If
                End If
            End If
            Return general.modGeneral.TorToEor(tor)
        End Function

        Public Overridable Function OnOpen_try() As IXTETO.general.ETryOpenResult
            Return general.ETryOpenResult.OK
        End Function

        Public Overridable Sub OnClose()
        End Sub

        ''' <summary>
        ''' A node counts as openable only when it already has child nodes.
        ''' </summary>
        Public Overridable ReadOnly Property p_bIsOpenable() As Boolean
            Get
                If Nodes.Count > 0 Then
                    Return True
                End If
                Return False
            End Get
        End Property

#Region "Tree node building"
        ''' <summary>
        ''' Removal goes through the parent node's collection, so a top-level node with no parent
        ''' node is left in place.
        ''' </summary>
        Friend Sub DeselectAndDestroySelf()
            If p_nodeParent IsNot Nothing _
                Then p_nodeParent.Nodes.Remove(Me)
        End Sub
        ''' <summary>
        ''' Any exception while converting the CNode parent to CTreeNode is swallowed, and Nothing
        ''' is returned instead.
        ''' </summary>
        Public ReadOnly Property p_tnParent() As CTreeNode
            Get
                Try
                    Return p_nodeParent
                Catch ex As Exception
                End Try
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Walks up to the root, collapsing every sibling at each level so that only the branch
        ''' leading to this node can stay expanded. At the top level it collapses the tree view's
        ''' other root nodes using the plain TreeNode.Collapse.
        ''' </summary>
        Friend Sub CollapseNonPathNodes()
            Dim tnp As CTreeNode = p_tnParent
            If tnp IsNot Nothing Then
                For Each tn As CTreeNode In tnp.Nodes
                    If tn IsNot Me Then tn.Collapse(general.EActionSource.Application)
                Next
                tnp.CollapseNonPathNodes()

            Else
                For Each tn As TreeNode In m_tvParent.Nodes
                    If tn IsNot Me Then tn.Collapse()
                Next
            End If
        End Sub

#End Region

        ''' <summary>
        ''' Pre-order: a node's own text is applied before its children's text.
        ''' </summary>
        Friend Sub ApplyNodeText()
            Do_ApplyNodeText()
            For Each tn As CTreeNode In Nodes
                tn.ApplyNodeText()
            Next
        End Sub
        Friend Overridable Sub Do_ApplyNodeText()
        End Sub

        Friend Sub AttachChild(ByVal tn As CTreeNode, Optional ByVal iPos As Integer = -1)
            tn.AttachTo(Nodes, iPos)
        End Sub
        ''' <summary>
        ''' An iPos of -1, or one at or past the end, appends the node. With 3 nodes, iPos 5 appends
        ''' and iPos 1 inserts at position 1.
        ''' </summary>
        Public Overridable Sub AttachTo(ByVal tvnodes As CRackOfNodes, Optional ByVal iPos As Integer = -1)
            If iPos = -1 Or iPos >= tvnodes.Count Then
                tvnodes.Add(Me)
            Else
                tvnodes.Insert(Me, iPos)
            End If

        End Sub

#Region "IDisposable Support"
        ''' <summary>
        ''' Disposes the whole subtree recursively; the base node releases nothing of its own.
        ''' </summary>
        Public Overridable Sub Dispose() Implements IDisposable.Dispose
            For Each tn As CTreeNode In Nodes
                tn.Dispose()
            Next
        End Sub
#End Region

    End Class


    ''' <summary>
    ''' Placeholder node that shows fixed text and no image (index -1), for example the "List Is
    ''' Empty" entry.
    ''' </summary>
    Friend Class CTreeNode_Dummy
        Inherits CTreeNode

        Public Sub New(ByVal store As IXTETO.Store.CStore, ByVal tvParent As CTreeView, ByVal sText As String, ByVal sKey As String)
            MyBase.New(store, tvParent, sKey)
            Text = sText
        End Sub
        Public Overrides ReadOnly Property p_iImg() As Integer
            Get
                Return -1
            End Get
        End Property

    End Class

    Partial Friend Class CTreeNode_Elememt
        Inherits CTreeNode
        ''' <summary>
        ''' Element-bound hooks; base versions return Nothing and are meant to be overridden by
        ''' concrete element nodes.
        ''' </summary>
        Friend Overridable Function MakeEdl() As CEiidDescriptorList
            Return Nothing
        End Function
        Friend Overridable ReadOnly Property p_etInsertionType() As IXTETO.Element.CElementType
            Get
                Return Nothing
            End Get
        End Property
        Friend Overridable ReadOnly Property p_EiidRepresented() As IXTETO.Element.CEIID
            Get
                Return Nothing
            End Get
        End Property
        Friend Overridable ReadOnly Property p_FieldDefRepresented() As IXTETO.Element.CFieldDef
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Compares the m_eiidHost field by reference among direct children only; children that are
        ''' not element nodes are skipped.
        ''' </summary>
        Friend Function FindTreeNodeInSubNodeList(ByVal eiid As IXTETO.Element.CEIID) As CTreeNode_Elememt
            For Each tnSub As CTreeNode In Nodes
                Dim tn As CTreeNode_Elememt = TryCast(tnSub, CTreeNode_Elememt)
                If tn Is Nothing Then Continue For
                If tn.m_eiidHost Is eiid Then Return tn
            Next
            Return Nothing
        End Function
        ''' <summary>
        ''' Keeps the host element alive for this collection cycle. A collapsed node is
        ''' desynchronised if it was synchronised, and its sub nodes are rebuilt; children are then
        ''' marked through the base recursion.
        ''' </summary>
        Public Overrides Sub MarkNonGarbage(ByVal idGarbageCollectionCycle As calc.CUpdateArgs)
            m_eiidHost.MarkAsNonGarbage(idGarbageCollectionCycle)
            If Not IsExpanded Then
                If m_bSynchronized Then
                    Desynchronize()
                End If
                EnsureSubNodes_try()
            End If
            MyBase.MarkNonGarbage(idGarbageCollectionCycle)
        End Sub
        ''' <summary>
        ''' The flag is cleared before the hook runs, so EnsureUnsynchronizedSubNodes sees the node
        ''' as unsynchronised.
        ''' </summary>
        Protected Overridable Sub Desynchronize()
            m_bSynchronized = False
            EnsureUnsynchronizedSubNodes()
        End Sub
        Protected Overridable Sub EnsureUnsynchronizedSubNodes()
        End Sub

        ''' <summary>
        ''' Asserts that the host element is occupied before validating the visible children.
        ''' </summary>
        Public Overrides Sub Test_Validate(ByVal ua As calc.CUpdateArgs)
            general.modGeneral.gAssert(m_eiidHost.p_bIsOccupied, "")
            MyBase.Test_Validate(ua)
        End Sub
        ''' <summary>
        ''' Leaves the "#EmptyList#" dummy as the only child. It is moved or created at position 0,
        ''' and every later node is then removed one by one. The loop relies on each
        ''' DeselectAndDestroySelf taking the node at index 1 out of this node's list.
        ''' </summary>
        Protected Sub EnsureOnlyEmptyListSubNode()
            If EnsureTreeNodeIs(0, "#EmptyList#") = False Then
                Dim emptyNode As CTreeNode_Dummy
                emptyNode = New CTreeNode_Dummy(m_store, m_tvParent, "List Is Empty", "#EmptyList#")
                emptyNode.AttachTo(Nodes, 0)
            End If
            While Nodes.Count > 1
                p_SubTreeNode(1).DeselectAndDestroySelf()
            End While
        End Sub

        ''' <summary>
        ''' Returns whether a child with key sKey exists, moving it to index if it sits elsewhere.
        ''' After the removal, AttachTo appends the node when index is past the new end.
        ''' </summary>
        Protected Function EnsureTreeNodeIs(ByVal index As Integer, ByVal sKey As String) As Boolean
            Dim tn As CTreeNode
            tn = Nodes(sKey)
            If tn IsNot Nothing Then
                If tn IsNot Nodes(index) Then
                    Nodes.Remove(tn)
                    tn.AttachTo(Nodes, index)
                End If
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' An existing node for eiid is only moved into place and gives OK. Otherwise the element
        ''' is first made occupied, then a new single-element node is created and synchronised. The
        ''' new node is attached only when synchronisation succeeds; otherwise the failing result is
        ''' returned and the node is discarded.
        ''' </summary>
        Protected Function EnsureEiidNodeAt_try(ByVal idNodeAt As Integer, ByVal eiid As IXTETO.Element.CEIID) As IXTETO.general.ETryOpenResult
            Dim tor As general.ETryOpenResult = general.ETryOpenResult.OK

            If Not EnsureTreeNodeIs(idNodeAt, modNodeTree.EiidToNodeId(eiid)) Then
                tor = eiid.EnsureOccupied_try(Nothing, Nothing)
                If tor = IXTETO.general.ETryOpenResult.OK Then
                    Dim tnNewSub As New CTreeNode_Elememt_Single(eiid, m_store, m_tveParent)
                    tor = tnNewSub.EnsureSynchronized_try()
                    If tor = general.ETryOpenResult.OK Then
                        tnNewSub.AttachTo(Nodes, idNodeAt)
                    End If
                End If
            End If
            Return tor
        End Function
        ''' <summary>
        ''' Valid only when the host exists, the host is occupied and the base check also passes;
        ''' the base is consulted only after the host checks succeed.
        ''' </summary>
        Friend Overrides Function p_bIsVallid() As Boolean
            general.modGeneral.gAssert(m_eiidHost IsNot Nothing, "")
            Dim bIsVallid As Boolean = False
            If m_eiidHost IsNot Nothing Then
                If m_eiidHost.p_bIsOccupied Then
                    bIsVallid = True
                End If
            End If
            If bIsVallid Then
                bIsVallid = MyBase.p_bIsVallid()
            End If
            Return bIsVallid
        End Function

        Public Overridable Function EnsureSubNodes_try() As IXTETO.general.ETryOpenResult
            Return general.ETryOpenResult.OK
        End Function

        ''' <summary>
        ''' The node is expanded only when opening succeeds, so a failed synchronisation leaves it
        ''' collapsed.
        ''' </summary>
        Friend Overrides Function Expand_try() As IXTETO.general.ETryOpenResult
            Dim tor As general.ETryOpenResult = general.ETryOpenResult.OK
            tor = OnOpen_try()
            If tor = general.ETryOpenResult.OK Then
                Expand(general.EActionSource.Application)
            End If
            Return tor
        End Function
        ''' <summary>
        ''' The base returns GeneralFailure, so opening fails for any element node that does not
        ''' override this.
        ''' </summary>
        Public Overridable Function EnsureSynchronized_try() As general.ETryOpenResult
            Return IXTETO.general.ETryOpenResult.GeneralFailure
        End Function

        ''' <summary>
        ''' Synchronisation must succeed before sub nodes are built. NoReadableSession is returned
        ''' so that OnOpen_Val can open a session and retry, and a store that is not fully connected
        ''' gives Disconnected.
        ''' </summary>
        Public Overrides Function OnOpen_try() As IXTETO.general.ETryOpenResult
            Dim tor As general.ETryOpenResult = general.ETryOpenResult.OK

            If m_store.p_bFullyConnected Then
                If m_store.m_dbs.p_ReadbleSession Is Nothing Then
                    tor = general.ETryOpenResult.NoReadableSession
                End If
                If tor = general.ETryOpenResult.OK Then
                    tor = EnsureSynchronized_try()
                    If tor = general.ETryOpenResult.OK Then
                        tor = EnsureSubNodes_try()
                    End If
                End If
            Else
                tor = general.ETryOpenResult.Disconnected
            End If

            Return tor
        End Function

        ''' <summary>
        ''' The store and tree-view arguments are passed to the base constructor.
        ''' EnsureUnsynchronizedSubNodes is overridable, so a derived override runs here, before any
        ''' derived constructor body.
        ''' </summary>
        Public Sub New(ByVal store As IXTETO.Store.CStore, ByVal eiidContext As IXTETO.Element.CEIID, ByVal tveParent As CTreeView_eiid, ByVal sKey As String)
            MyBase.New(store, tveParent, sKey)
            m_bSynchronized = False
            m_eiidHost = eiidContext
            m_tveParent = tveParent
            EnsureUnsynchronizedSubNodes()
        End Sub

        Friend Overridable ReadOnly Property p_tihSubTreeHead() As CTreeNode_Elememt
            Get
                Return Nothing
            End Get
        End Property

        Friend Overridable Function IsElement(ByVal eiidSubject As IXTETO.Element.CEIID) As Boolean
            Return False
        End Function

        ''' <summary>
        ''' Compares each direct element child's p_eiidHost by reference, so only the same eiid
        ''' object counts as a match.
        ''' </summary>
        Friend Function IsElementInList(ByVal eiid As IXTETO.Element.CEIID) As Boolean
            For Each tnSub As CTreeNode In Nodes
                Dim tn As CTreeNode_Elememt = TryCast(tnSub, CTreeNode_Elememt)
                If tn Is Nothing Then Continue For
                If tn.p_eiidHost Is eiid _
                    Then Return True
            Next
            Return False
        End Function

        ''' <summary>
        ''' Matches itself first. A child belonging to the tihRoot subtree is searched recursively,
        ''' while any other child is only compared directly, so the search stays within tihRoot's
        ''' part of the tree.
        ''' </summary>
        Friend Overridable Function Search(ByVal eiid As IXTETO.Element.CEIID, ByVal tihRoot As CTreeNode_Elememt) As CTreeNode_Elememt
            If p_eiidHost Is eiid Then
                Return Me
            End If
            For Each tnSub As CTreeNode In Nodes
                Dim tn As CTreeNode_Elememt = TryCast(tnSub, CTreeNode_Elememt)
                If tn Is Nothing Then Continue For
                If tn.p_tihSubTreeHead Is tihRoot Then
                    Dim tn_ret As CTreeNode_Elememt
                    tn_ret = tn.Search(eiid, tihRoot)
                    If tn_ret IsNot Nothing Then _
                        Return tn_ret
                ElseIf tn.p_eiidHost Is eiid Then
                    Return tn
                End If
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Pre-order search over all element descendants, collapsed or not, using IsElement.
        ''' Children that are not element nodes are skipped together with their subtrees.
        ''' </summary>
        Friend Function SearchWholeTreeForElementNode(ByVal eiidSubject As IXTETO.Element.CEIID) As CTreeNode_Elememt
            If IsElement(eiidSubject) Then
                Return Me
            End If
            For Each tnSub As CTreeNode In Nodes
                Dim tn As CTreeNode_Elememt = TryCast(tnSub, CTreeNode_Elememt)
                If tn Is Nothing Then Continue For
                Dim tn_ret As CTreeNode_Elememt = tn.SearchWholeTreeForElementNode(eiidSubject)
                If tn_ret IsNot Nothing Then
                    Return tn_ret
                End If
            Next
            Return Nothing
        End Function
        Public Overridable ReadOnly Property p_eiidHost() As IXTETO.Element.CEIID
            Get
                Return Nothing
            End Get
        End Property
        ''' <summary>
        ''' DirectCast throws if the parent node is not an element node; no parent gives Nothing.
        ''' </summary>
        Friend ReadOnly Property p_tneParent() As CTreeNode_Elememt
            Get
                Return DirectCast(p_nodeParent, CTreeNode_Elememt)
            End Get
        End Property

        Public Overrides Function Update_try(ByVal ua As calc.CUpdateArgs) As IXTETO.general.ETryOpenResult
            Return MyBase.Update_try(ua)
        End Function
    End Class

End Namespace
