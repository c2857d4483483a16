' Keeps the ordered child CNodes of one INodelistContainer and lays them out vertically. Each node
' is held in a List for order and in a CHashtable_Nodes for key lookup, and every add or remove
' path updates both and notifies the parent. EnsureSubListPopulation first syncs the nodes with
' the parent's notes. EnsureInterfacePrecalcs then stacks node heights from a top coordinate into
' m_scdRect. Render and the hit-test methods both rely on that layout being current. Validity and
' size-compromised flags live in m_NodeFlags; validity is pushed down to the child nodes, and
' resize notices are pushed up through m_Parent.
Namespace MyRtf_NodeView
Friend Class CRackOfNodes
    Implements IEnumerable


    ''' <summary>
    ''' Key index over the same nodes as m_ArrayList; the two must stay in step, so the list and
    ''' hashtable calls below always come in pairs.
    ''' </summary>
    Private m_Hashtable As CHashtable_Nodes = New CHashtable_Nodes
    Private m_ArrayList As New List(Of CNode)
    Private m_Parent As INodelistContainer
    ''' <summary>
    ''' Layout rectangle in data coordinates: Y is the list's top, Height the sum of the node
    ''' heights, and Width the tree's right edge.
    ''' </summary>
    Private m_scdRect As Rectangle
    Private m_NodeFlags As ENodeFlags

#Region "Deep key Recaching"
    ''' <summary>
    ''' Setting validity flips the Invallid bit and then assigns the same value to every node
    ''' currently in the list.
    ''' </summary>
    Friend Property p_bIsVallid() As Boolean
        Get
            Return (m_NodeFlags And ENodeFlags.Invallid) = 0
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                m_NodeFlags = m_NodeFlags And Not ENodeFlags.Invallid
            Else
                m_NodeFlags = m_NodeFlags Or ENodeFlags.Invallid
            End If
            Dim node As CNode
            For Each node In m_ArrayList
                node.p_bIsVallid = Value
            Next

        End Set
    End Property

    ''' <summary>
    ''' Appends a Copy of each source node through Add. Nodes already in this rack stay. Each copy
    ''' takes this rack's validity and raises Event_NodeAdded.
    ''' </summary>
    Public Sub CopyFrom(ByVal rnSource As CRackOfNodes)

        For Each _node As CNode In rnSource
            Add(_node.Copy)
        Next
    End Sub

    ''' <summary>
    ''' Returns False when the endpoint's index falls outside the list, because the integer indexer
    ''' then yields Nothing.
    ''' </summary>
    Friend Function EnsureEndPoint(ByVal ep As CEndPoint) As Boolean
        'precon: ep.mIndexAt is a legal value
        EnsureEndPoint = True

        Dim np As CNode = Me.Item(ep.m_indexAt)
        If np Is Nothing Then
            EnsureEndPoint = False
        End If
    End Function
#End Region

    Public ReadOnly Property p_nodeParent() As CNode
        Get
            ' GetType Is compares exact runtime types, so a parent whose type derives from CNode,
            ' or any other container, gives Nothing here.
            If m_Parent IsNot Nothing AndAlso m_Parent.GetType() Is GetType(CNode) Then
                Return m_Parent
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Checks Contains first, so a missing key returns Nothing rather than relying on how the
    ''' hashtable indexer treats unknown keys.
    ''' </summary>
    Public Function FindNodeFromKey(ByVal sKey As String) As CNode
        FindNodeFromKey = Nothing
        If m_Hashtable.Contains(sKey) Then
            FindNodeFromKey = m_Hashtable.Item(sKey)
        End If
    End Function
#Region "Visual Node Positioning Recache"


    ''' <summary>
    ''' Restacks nodes down from the current top. For example, top 100 with node heights 20 and 30
    ''' gives node tops 100 and 120, and a list height of 50.
    ''' </summary>
    Friend Sub ResetSubNodeHeights()
        '       assert that scdRect's top is up to date... then update hte bottom
        m_scdRect.Height = 0
        Dim scdTop As Integer = m_scdRect.Top

        For Each nd As CNode In m_ArrayList
            nd.SetNewDataTop(scdTop)
            scdTop += nd.p_scWholeNodeHeight
        Next
        m_scdRect.Height = scdTop - m_scdRect.Y
    End Sub

    Friend Sub SetNewDataTop(ByVal scdTop As Integer)
        'NOTE!!!!!!!!!!!!!!!!!!!!!!!
        'ITS important that the data top moves up the tree this way 
        'because if you go top down, you risk setting the height of NNode before the top is set correctly...
        '(terrible bug)
        If m_scdRect.Y <> scdTop Then
            m_scdRect.Y = scdTop
            ResetSubNodeHeights()
        End If
    End Sub

    ''' <summary>
    ''' Each level recomputes its own height and climbs further only if its height changed and a
    ''' parent exists. The walk up stops at the first level whose height stayed the same.
    ''' </summary>
    Friend Sub PropogateVirticalResizeBackToRoot()
        Dim heightOriginal As Integer = p_dHeight
        ResetSubNodeHeights()
        If Not heightOriginal = p_dHeight And Not m_Parent Is Nothing Then
            m_Parent.PropogateVirticalResizeBackToRoot()
        End If
    End Sub


    ''' <summary>
    ''' Unlike the vertical resize walk, this marks every level up to the root without any check.
    ''' </summary>
    Friend Sub PropogateResizeWarningBackToRoot()
        p_bSizeCompromized = True
        If Not m_Parent Is Nothing Then m_Parent.PropogateResizeWarningBackToRoot()
    End Sub

    Public Property p_bSizeCompromized() As Boolean
        Get
            Return Not ((m_NodeFlags And ENodeFlags.SizeComporomized) = 0)
        End Get
        Set(ByVal Value As Boolean)
            If Value Then
                m_NodeFlags = m_NodeFlags Or ENodeFlags.SizeComporomized
            Else
                m_NodeFlags = m_NodeFlags And Not ENodeFlags.SizeComporomized
            End If
        End Set
    End Property
#End Region


    ''' <summary>
    ''' Requires m_Parent to be set; the notes come from the parent's sublist, not from the nodes.
    ''' </summary>
    Public ReadOnly Property p_notesBound() As IXTETO.Myrtf_NoteTree.CRackOfNotes
        Get
            Return m_Parent.p_notesBoundSublist()
        End Get
    End Property

    ''' <summary>
    ''' Runs in two modes chosen by the parent's sole-required key. With no key, it mirrors the
    ''' parent's notes in order. With a key, it keeps at most that one node.
    ''' </summary>
    Public Sub EnsureSubListPopulation()

        '--- ensures that this list's collection matches its notes buckets (adds missing nodes)
        If m_Parent Is Nothing OrElse m_Parent.p_zNotes Is Nothing Then Exit Sub

        Dim index As Integer
        Dim skeySole As String = m_Parent.p_skeySoleReqiredNode
        If skeySole = "" Then

            '       If it is getting populated for the first time, (or emptied and repopulated)
            '   set the NodeOrder to the nodes order... 
            index = 0
            Dim fnd As CNode
            For Each texsub As IXTETO.Myrtf_NoteTree.CNote In m_Parent.p_zNotes

                fnd = Nothing
                fnd = Me(texsub.p_sKey)

                If fnd Is Nothing Then
                    fnd = New CNode(texsub)
                    Insert(fnd, index)
                ElseIf Not (m_ArrayList(index) Is fnd) Then
                    m_ArrayList.Remove(fnd)
                    m_ArrayList.Insert(index, fnd)
                End If

                index += 1
            Next

            ' Stale nodes are gathered first and removed afterwards, because Remove changes
            ' m_ArrayList and would break the enumeration over it.
            Dim errs As New System.Collections.ObjectModel.Collection(Of CNode)
            ' Scanning only when the counts differ relies on the loop above having placed one node
            ' per note.
            If Not m_Parent.p_zNotes.Count = m_ArrayList.Count Then
                For Each nd As CNode In m_ArrayList
                    If Not m_Parent.p_zNotes.ContainsKey(nd.p_sKey) Then
                        errs.Add(nd)
                    End If
                Next
            End If
            For Each nd As CNode In errs
                Me.Remove(nd)
            Next

        Else
            Dim nd As CNode = Nothing
            nd = Me(skeySole)

            ' If the sole node is absent, everything is cleared before it is recreated, so the
            ' rack never mixes the sole node with others. If the sole node is already present,
            ' other nodes are left as they are.
            If nd Is Nothing AndAlso Me.Count > 0 Then Me.Clear()

            If nd Is Nothing Then
                Dim note As Myrtf_NoteTree.CNote = m_Parent.p_notesBoundSublist.Note(skeySole)
                ' A key with no matching note leaves the rack empty.
                If Not note Is Nothing Then
                    nd = New CNode(note)
                    Insert(nd, 0)
                End If
            End If
        End If

    End Sub

    Public ReadOnly Property p_bSoloBinding() As Boolean
        Get
            ' True whenever the parent names a sole required node; requires m_Parent to be set.
            Return Not m_Parent.p_skeySoleReqiredNode = ""
        End Get
    End Property

    ''' <summary>
    ''' Returns the data bottom after laying out every node from scdTop downward. With no parent it
    ''' returns scdTop unchanged. With no notes it sets the top and X but leaves Width and Height as
    ''' they were.
    ''' </summary>
    Public Function EnsureInterfacePrecalcs(ByVal rii As CRecacheInfo, ByVal scdTop As Integer) As Integer
        '       Returns the DataBottom...

        '--- precon:        parent and parent.p_notesBound are both allocated

        If m_Parent Is Nothing Then Return scdTop

        EnsureSubListPopulation()
        m_scdRect.Y = scdTop
        m_scdRect.X = 0

        If Not m_Parent.p_zNotes Is Nothing Then

            ' All child nodes share one recache info built from the caller's, so the caller's rii
            ' is not passed straight to the children.
            Dim riiLocal As New CRecacheInfo(rii)

            '       continue recaching the subnotes.... 
            For Each nd As CNode In m_ArrayList
                ' Each node lays itself out from the running top and returns its bottom, which
                ' becomes the next node's top.
                scdTop = nd.EnsureInterfacePrecalcs(riiLocal, scdTop)
            Next
            '       --- pre  - conditions for following:
            '           yDest is the line - down from the bottom of the last notes
            '               ( just below the first line, if there are no subnotes )
            m_scdRect.Width = rii.m_scdTreeRight
            m_scdRect.Height = scdTop - m_scdRect.Y

        End If
        Return scdTop
    End Function

#Region "Rendering functions"
    Public Function Render(ByVal ri As CRenderInfo) As ERowListRenderResult

        Dim rendResult As ERowListRenderResult = ERowListRenderResult.OK
        ' Changes the caller's ri in place by adding this list's relative scale and clamping to
        ' -10..20; for example 18 plus 5 becomes 20.
        ri.m_iNetScale = Math.Max(Math.Min(ri.m_iNetScale + p_iRelScale, 20), -10)

        Render = ERowListRenderResult.OK
        '   in scale="ri.m_iScale"
        For Each nd As CNode In m_ArrayList
            rendResult = nd.Render(ri)

            ' Stops at the first node that runs off the bottom; nodes below it are not rendered.
            If rendResult = ERowListRenderResult.RanOffTheBottom Then Exit For
        Next
        ' The flag is also set for an empty list, because the result starts as OK.
        If rendResult <> ERowListRenderResult.RanOffTheBottom Then
            ri.m_bBottomLineWasRendered = True
        End If
        Return rendResult
    End Function
#End Region

    ''' <summary>
    ''' Walks up through every parent, adding 1 per level.
    ''' </summary>
    Public Function GetIndentSlowly() As Integer
        '   this may be slow. 
        Return m_Parent.GetIndentSlowly + 1
    End Function
#Region "Scale Querying (mostly for rendering)"

    Public ReadOnly Property p_iRelScale() As Integer
        Get
            ' A list with no bound notes counts as relative scale 0.
            If p_notesBound Is Nothing Then
                Return 0
            End If
            Return p_notesBound.p_iRelScale

        End Get
    End Property
    Public ReadOnly Property p_iNetRelScale() As Integer
        Get
            ' Same clamp as in Render, but it uses the parent's net scale rather than a render
            ' pass's running value.
            Return Math.Max(Math.Min(m_Parent.p_iNetRelScale + p_iRelScale, 20), -10)
        End Get
    End Property

    '   various Transition between R and D
    Public Function RptToDpt(ByVal rPt As PointF) As Point
        Return modRtf.modScale.RptToDpt(rPt, p_iNetRelScale)
    End Function

    Public Function DtoR(ByVal d As Integer) As Double
        Return modRtf.modScale.DtoR(d, p_iNetRelScale)
    End Function

    Public Function GetScsRect(ByVal ptDataOffest As Point) As Rectangle
        ' Returns a copy of the data rectangle translated by the offset; m_scdRect itself is
        ' unchanged.
        GetScsRect = New Rectangle(m_scdRect.Location, m_scdRect.Size())
        GetScsRect.Offset(ptDataOffest)
    End Function

#End Region

    Public ReadOnly Property p_dRect() As Rectangle
        Get
            Return m_scdRect
        End Get
    End Property

    Public ReadOnly Property p_cRect() As Rectangle
        Get
            ' Converts the data rectangle through the owning tree, so it needs p_treeParent
            ' reachable through m_Parent.
            Return p_treeParent.DrectToCrect(m_scdRect)
        End Get
    End Property
    Public ReadOnly Property p_dBottom() As Integer
        Get
            Return m_scdRect.Bottom
        End Get
    End Property


    Public ReadOnly Property p_dTop() As Integer
        Get
            Return m_scdRect.Y
        End Get
    End Property
    Public Property p_dLeft() As Integer
        Get
            Return m_scdRect.X
        End Get
        Set(ByVal Value As Integer)
            m_scdRect.X = Value
        End Set
    End Property

    Public Property p_dHeight() As Integer
        Get
            Return m_scdRect.Height
        End Get
        Set(ByVal Value As Integer)
            m_scdRect.Height = Value
        End Set
    End Property

    Public Property p_dWidth() As Integer
        Get
            Return m_scdRect.Width
        End Get
        Set(ByVal Value As Integer)
            m_scdRect.Width = Value
        End Set
    End Property

    Public ReadOnly Property p_treeParent() As CTree
        Get
            Return m_Parent.p_treeParent
        End Get
    End Property

#Region "CursorManagement"

    ''' <summary>
    ''' Points above or below the list snap to the first or last node, while indexSubNode still
    ''' receives the sentinel. An empty list returns Nothing and leaves indexSubNode untouched.
    ''' </summary>
    Public Function GetNodeFromDataPt(ByVal scdPt As Point, ByRef indexSubNode As Integer) As CNode
        '       Returns nothing if its not in this list ... 
        GetNodeFromDataPt = Nothing
        If Count > 0 Then
            indexSubNode = GetNodeIndexFromDataPt(scdPt)
            If indexSubNode = NINDEX_ABOVETOP Then
                Return m_ArrayList(0)
            ElseIf indexSubNode = NINDEX_BELOWBOTTOM Then
                Return m_ArrayList(m_ArrayList.Count - 1)
            Else
                Return Item(indexSubNode)
            End If
        End If
    End Function

    Public Function GetNodeHeaderHitFromDataPt(ByVal scdPt As Point) As CHitResult
        '       Returns nothing if its not in this list ... 
        GetNodeHeaderHitFromDataPt = Nothing
        Dim indexSubNode As Integer = 0
        Dim ndFnd As CNode = GetNodeFromDataPt(scdPt, indexSubNode)
        If Not ndFnd Is Nothing Then
            ' Delegates the part-level hit test to the node found, including nodes snapped from
            ' outside the list.
            Return ndFnd.GetPartHitFromDataPt(scdPt)
        End If
    End Function

    ''' <summary>
    ''' Binary search over node tops, valid only after the layout pass has set each node's top.
    ''' </summary>
    Public Function GetNodeIndexFromDataPt(ByVal ptScd As Point) As Integer
        Dim nd As CNode
        Dim yDest As Integer = ptScd.Y
        Dim tree As CTree = p_treeParent


        '   returns              -1               if yDest < top of list
        '   returns              -2               if yDest > bottom of list
        If yDest <= p_dTop Then
            Return NINDEX_ABOVETOP
        End If
        If yDest >= p_dBottom Then
            Return NINDEX_BELOWBOTTOM
        End If

        Dim indexLow As Integer = 0        ' bottom of window
        Dim indexHi As Integer = Count - 1 ' top of window
        Dim index As Integer = -1

        Do
            '---   find the middle of the window
            index = (indexLow + indexHi) / 2

            nd = Item(index)

            If nd.IsScdYInside(yDest) Then
                Return index
            End If

            '   is is SURE yDest isnt in bounds - UNLESS THERES AN ERROR IN CRECACHE-ruMAN!
            If indexLow = index And indexHi = index Then
                '   window couldnt narrow cause it reached something that crapped out during a MultipleOfSize... 
                Return NINDEX_BELOWBOTTOM
            End If


            '   narrow the search...

            If indexLow = indexHi - 1 Then
                If index = indexHi Then
                    Return indexLow
                Else
                    Return indexHi
                End If
            End If

            ' A point at or above the probed node's top moves the upper bound down to it;
            ' otherwise the lower bound moves up.
            If yDest <= nd.p_scdTop Then
                indexHi = index
            Else
                indexLow = index
            End If
        Loop

    End Function
#End Region

#Region "List constructor/functions"

    Public Function IndexOf(ByVal node As CNode) As Integer
        Return m_ArrayList.IndexOf(node)
    End Function

    ''' <summary>
    ''' Only nodes whose key is indexed are removed; others are ignored. Teardown and invalidation
    ''' precede the parent events. The cleared event fires when the last node goes.
    ''' </summary>
    Public Sub Remove(ByVal node As CNode)

        If m_Hashtable.ContainsKey(node.p_sKey) Then
            '   UnHook the NODE:
            node.TearDown()
            m_Hashtable.Remove(node.p_sKey)
            m_ArrayList.Remove(node)
            node.p_bIsVallid = False

            '   Unhook the bindings
            m_Parent.Event_NodeRemoved(node)

            '   notify all bindings if its fully cleared
            If m_Hashtable.Count = 0 Then
                m_Parent.Event_SubNodesCleared()
            End If
        End If
    End Sub

    Public Function ContainsKey(ByVal sKey As String) As Boolean
        Return m_Hashtable.ContainsKey(sKey)
    End Function

    ''' <summary>
    ''' Unlike Remove, this skips TearDown and the cleared event, and notifies the parent before
    ''' marking the node invalid.
    ''' </summary>
    Public Sub RemoveByKey(ByVal sKey As String)

        If m_Hashtable.ContainsKey(sKey) Then
            Dim nd As CNode = m_Hashtable.Item(sKey)
            m_Hashtable.Remove(sKey)
            m_ArrayList.Remove(nd)
            m_Parent.Event_NodeRemoved(nd)
            nd.p_bIsVallid = False
        End If
    End Sub

    Public Sub New(ByVal Parent As INodelistContainer)
        m_Parent = Parent
    End Sub

    Default Public ReadOnly Property item(ByVal index As Integer) As CNode
        Get
            ' Out-of-range indexes give Nothing instead of an exception, which EnsureEndPoint and
            ' the hit tests rely on.
            If index < m_ArrayList.Count And index >= 0 Then
                Return m_ArrayList.Item(index)
            Else
                Return Nothing
            End If
        End Get
    End Property

    Default Public ReadOnly Property item(ByVal sNodeId As String) As CNode
        Get
            Return m_Hashtable.Item(sNodeId)
        End Get
    End Property

    ''' <summary>
    ''' An index of -1 appends, and an index past the end returns False without changing anything.
    ''' Unlike Add, the node's validity flag is not touched.
    ''' </summary>
    Public Function Insert(ByVal tn As CNode, ByVal index As Integer) As Boolean
        If index = -1 Then index = m_ArrayList.Count
        If index > m_ArrayList.Count Then Return False
        If m_ArrayList.Count = index Then
            m_ArrayList.Add(tn)
        Else
            m_ArrayList.Insert(index, tn)
        End If

        m_Hashtable.Add(tn)

        m_Parent.Event_NodeAdded(tn)
        Return True
    End Function

    ''' <summary>
    ''' Appends, and gives the node the rack's current validity before the parent is told.
    ''' </summary>
    Public Function Add(ByVal tn As CNode) As Integer


        m_ArrayList.Add(tn)
        m_Hashtable.Add(tn)
        tn.p_bIsVallid = p_bIsVallid

        m_Parent.Event_NodeAdded(tn)
    End Function

    Public Function GetEnumerator() As IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        ' Enumerates in display order; changing the list during For Each makes the List enumerator
        ' throw.
        Return m_ArrayList.GetEnumerator

    End Function

    Public ReadOnly Property Count() As Integer
        Get
            Return m_ArrayList.Count
        End Get
    End Property

    ''' <summary>
    ''' Swaps in a fresh list before invalidating the old nodes, so the cleared event sees an empty
    ''' rack. The nodes are not torn down and no per-node removal events fire.
    ''' </summary>
    Friend Sub Clear()
        If Count > 0 Then
            Dim arrayInstance As List(Of CNode) = m_ArrayList

            m_Hashtable.Clear()
            m_ArrayList = New List(Of CNode)

            For Each nd As CNode In arrayInstance
                nd.p_bIsVallid = False
            Next

            m_Parent.Event_SubNodesCleared()

        End If
    End Sub
#End Region

End Class
End Namespace
