' Shows one element as a tree node; when the element is of the reference type, the node acts as a
' shortcut whose children, text and drag payload come from the element its reference field points
' at, falling back to the host when that field is empty. EnsureSynchronized_try loads the host and
' then any reference target, and sets m_bSynchronized. Only after that does EnsureSubNodes_try
' build one sublist child per composite list field; until then it leaves a dummy expander.
' Update_try compares stored versions with the store and element to decide whether children must
' be rebuilt before the text is refreshed. Drags carry an EiidDescriptor list, and drops on a
' shortcut go to the sublist that holds it.
Imports IXTETO.Element
Imports IXTETO.general
Imports IXTETO.calc
Imports IXTETO.Macro
Imports IXTETO.Storage

Namespace UI_NodeTree
    Partial Friend Class CTreeNode_Elememt_Single
        Inherits CTreeNode_Elememt

        Private Partial Class CProArgs_GetSheetControl
            Sub New(ByVal eiidHostt As CEIID, ByVal DisplayStyle As IXTETO.UI_General.EDisplayStyle)
                '<remarks>Sets the argubents for a state procedure.</remarks>
                m_eiidHost = eiidHostt
                m_DisplayStyle = DisplayStyle
            End Sub
        End Class

  
        ''' <summary>
        ''' Only shortcut nodes accept a drop, and only as a link, and only when the payload is in
        ''' the "EiidDescriptor" format written by Event_MouseDragStarted; otherwise the effect is
        ''' left as the caller set it.
        ''' </summary>
        Public Overrides Sub Event_DragOver(ByVal drgevent As System.Windows.Forms.DragEventArgs)

            If p_bIsMetaRef Then
                If drgevent.Data.GetDataPresent("EiidDescriptor", False) Then
                    drgevent.Effect = DragDropEffects.Link
                End If
            End If
        End Sub

        ''' <summary>
        ''' Returns the parent cast to CTreeNode_Elememt_SubList when the parent is that class or
        ''' derives from it, and Nothing for any other parent type.
        ''' </summary>
        Friend ReadOnly Property p_SubListParent() As CTreeNode_Elememt_SubList
            Get
                Dim nodeParent As CNode = p_nodeParent
                If nodeParent.GetType.IsSubclassOf(GetType(CTreeNode_Elememt_SubList)) Or nodeParent.GetType Is GetType(CTreeNode_Elememt_SubList) Then
                    Return CType(p_nodeParent, CTreeNode_Elememt_SubList)
                End If

                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' A shortcut does not handle the drop itself: it passes its own index to the parent
        ''' sublist's DragDrop_val, so the drop is placed relative to this entry in that list. The
        ''' host must be occupied and the parent must be a sublist, otherwise nothing happens.
        ''' </summary>
        Public Overrides Sub Event_DragDrop(ByVal drgevent As System.Windows.Forms.DragEventArgs)

            If p_eiidHost.p_bIsOccupied And p_bIsMetaRef Then
                Dim node As CTreeNode_Elememt_SubList
                node = p_SubListParent
                If node IsNot Nothing Then
                    node.DragDrop_val(p_index, drgevent)
                End If
            End If
        End Sub

        ''' <summary>
        ''' True when the host element's type uid equals k_uidEt_Ref. For an empty or missing host
        ''' it calls gStop and then reports False.
        ''' </summary>
        Public ReadOnly Property p_bIsMetaRef() As Boolean
            Get
                If Not IsEiidEmptyOrNothing(m_eiidHost) Then
                    Return m_eiidHost.p_et.m_uid = k_uidEt_Ref
                End If

                gStop()
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Reads the element reference stored in the host's k_fidRef_Ref field. It returns Nothing
        ''' when the host is loaded but has no element object, and calls gStop before returning
        ''' Nothing when the host is not loaded.
        ''' </summary>
        Public ReadOnly Property p_eiidMetaRef() As CEIID
            Get
                If IsEiidLoaded(m_eiidHost) Then
                    If m_eiidHost.p_e IsNot Nothing Then
                        Return m_eiidHost.p_e.p_field(k_fidRef_Ref).p_eiidRef
                    End If
                    Return Nothing
                End If

                gStop()
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Resolves which element the node stands for: the reference target for a shortcut whose
        ''' target is set, and otherwise the host itself. Most of the display and child logic goes
        ''' through this rather than m_eiidHost.
        ''' </summary>
        Public ReadOnly Property p_eiidAparant() As CEIID
            Get
                If p_bIsMetaRef Then
                    If IsEiidEmptyOrNothing(p_eiidMetaRef) Then
                        Return m_eiidHost
                    Else
                        Return p_eiidMetaRef
                    End If
                Else
                    Return m_eiidHost
                End If
            End Get
        End Property


        ''' <summary>
        ''' The drag payload describes the apparent element, so dragging a shortcut drags the
        ''' element it points at, tagged with the store's database id.
        ''' </summary>
        Friend Overrides Function MakeEdl() As CEiidDescriptorList

            Return New CEiidDescriptorList(p_eiidAparant, m_store.m_sDataBaseID)
        End Function

        Public Overrides Sub Event_MouseDragStarted(ByVal e As System.Windows.Forms.MouseEventArgs)
            MyBase.Event_MouseDragStarted(e)

            If e.Button = MouseButtons.Left Then
                Dim dataObject As New DataObject
                Dim edl As CEiidDescriptorList

                ' The same descriptor list is recorded with the macro manager and placed in the
                ' DataObject, so a recorded StartDrag act refers to the payload that was actually
                ' dragged.
                edl = MakeEdl()
                g_MacroManager.AddActorAct(p_treeParent.p_sWinName, "StartDrag", True, New CActArg_StartNodeDrag(Me, edl))
                dataObject.SetData("EiidDescriptor", False, edl)


                ' Allows copy, link and move; Event_DragOver on a shortcut narrows this to link.
                m_tvParent.DoDragDrop(dataObject, DragDropEffects.Copy Or DragDropEffects.Link Or DragDropEffects.Move)
            End If
        End Sub

        Public Overrides Property p_bTargetted() As Boolean
            Get
                ' The getter ignores the stored value and compares identity with the tree view's
                ' targeted node, while the setter still goes through the base class.
                Return m_tvParent.p_nodeTargeted Is Me
            End Get
            Set(ByVal value As Boolean)
                MyBase.p_bTargetted = value
            End Set
        End Property

        ''' <summary>
        ''' Matches by reference identity of the CEIID object, not by value; if there is no match,
        ''' the search continues in the base class.
        ''' </summary>
        Friend Overrides Function GetBoundNode(ByVal eiid As CEIID) As CTreeNode
            If m_eiidHost Is eiid Then
                Return Me
            End If

            Return MyBase.GetBoundNode(eiid)
        End Function

        Protected Overrides Sub Desynchronize()
            ' Resetting the recorded local version to -1 makes the early-return check in
            ' Update_try fail, so the next update rebuilds the text and children.
            m_iLocalUpdateVersion_Current = -1
            MyBase.Desynchronize()
        End Sub

        Public Overrides Function EnsureSynchronized_try() As ETryOpenResult
            Dim eiidMeta As CEIID
            Dim result As ETryOpenResult = ETryOpenResult.OK
            ' Once synchronized, further calls do nothing and return OK until Desynchronize clears
            ' the flag.
            If Not m_bSynchronized Then
                If Not IsEiidEmptyOrNothing(m_eiidHost) Then
                    result = m_eiidHost.EnsureLoaded_try(ECacheOlderSiblngs.No, Nothing, Nothing)
                    If result = ETryOpenResult.OK Then
                        ' For a shortcut, the target must be loaded too; an empty reference is
                        ' accepted as OK, so the node can synchronize while pointing nowhere.
                        If p_bIsMetaRef Then
                            eiidMeta = p_eiidMetaRef
                            If Not eiidMeta.p_bEmpty Then
                                result = eiidMeta.EnsureLoaded_try(ECacheOlderSiblngs.No, Nothing, Nothing)
                            Else
                                result = ETryOpenResult.OK
                            End If
                        End If
                    End If
                Else
                    result = ETryOpenResult.Invallid 'Host was passed as nothing or dummy value of -1
                End If

                ' The flag is set only when every load succeeded, so a failed load is retried on
                ' the next call.
                If result = ETryOpenResult.OK Then
                    m_bSynchronized = True
                End If
            End If

            Return result
        End Function

        Public Overrides ReadOnly Property p_bEditableProperties() As Boolean
            Get
                ' Editable only for a solo reference whose field definition is not tagged
                ' "Tag_NonUserEditable".
                Return p_bIsSolRef AndAlso (Not p_FieldDefRepresented.IsTag("Tag_NonUserEditable"))
            End Get
        End Property

        ''' <summary>
        ''' The field definition is taken from the field that contains the host element; it is
        ''' Nothing when the host is not loaded.
        ''' </summary>
        Friend Overrides ReadOnly Property p_FieldDefRepresented() As CFieldDef
            Get
                If IsEiidLoaded(m_eiidHost) Then
                    Return m_eiidHost.p_e.p_fContainer.p_FieldDef
                Else
                    Return Nothing
                End If
            End Get
        End Property

        ''' <summary>
        ''' For a host that is not a solo reference and is occupied, this gives the apparent
        ''' reference type declared by the containing field's definition; in all other cases it
        ''' returns Nothing.
        ''' </summary>
        Friend Overrides ReadOnly Property p_etInsertionType() As CElementType
            Get
                Dim f As CField

                If (Not p_bIsSolRef) And (m_eiidHost.p_bIsOccupied) Then
                    f = m_eiidHost.p_e.p_fContainer
                    If f IsNot Nothing Then
                        Return f.p_FieldDef.p_etAparantRefType
                    End If
                End If

                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' True only when the host is occupied, has a containing field, and that field's data type
        ''' is CompRefSolo. The AndAlso chain stops before touching p_e on an unoccupied host.
        ''' </summary>
        Public ReadOnly Property p_bIsSolRef() As Boolean
            Get
                Return (m_eiidHost.p_bIsOccupied AndAlso m_eiidHost.p_e.p_fContainer IsNot Nothing AndAlso m_eiidHost.p_e.p_fContainer.p_dt = EDataType.CompRefSolo)
            End Get
        End Property


        ''' <summary>
        ''' When expanded, the child count must equal the composite list field definitions plus the
        ''' solo field definitions. When collapsed, a host that can bear children must still show at
        ''' least one node, the expander.
        ''' </summary>
        Public Overrides Sub Test_Validate(ByVal ua As calc.CUpdateArgs)
            If Me.IsExpanded Then
                Dim lstFieldDefs As Collection
                lstFieldDefs = MakeListOfFieldDefsToBeIncluded()
                Dim lstSolos As Collection
                lstSolos = MakeListOfSolos()
                gAssert(Me.Nodes.Count = lstFieldDefs.Count + lstSolos.Count, "")
            Else 'This node is not expanded.
                If IsHostCapableOfBearingChildren() Then
                    gAssert(Me.Nodes.Count >= 1, "")
                End If
            End If

            gAssert(Me.Text = MakeText(), "")

            MyBase.Test_Validate(ua)
        End Sub

        ''' <summary>
        ''' Marks only the shortcut's target itself, not its descendants, as live for this cycle
        ''' before the base class marks the rest.
        ''' </summary>
        Public Overrides Sub MarkNonGarbage(ByVal idGarbageCollectionCycle As calc.CUpdateArgs)
            If p_bIsMetaRef Then
                Dim eiidTarge As CEIID = p_eiidMetaRef
                If eiidTarge IsNot Nothing Then
                    eiidTarge.MarkAsNonGarbage(idGarbageCollectionCycle, EAllDescendants.No)
                End If
            End If
            MyBase.MarkNonGarbage(idGarbageCollectionCycle)
        End Sub


        Public Overrides Function Update_try(ByVal ua As CUpdateArgs) As ETryOpenResult

            Dim result As ETryOpenResult = ETryOpenResult.OK
            Dim bSubNodesNeedExamination As Boolean = False

            ' An empty or missing apparent element makes the whole update fail with Invallid; no
            ' children or text are touched.
            If IsEiidEmptyOrNothing(p_eiidAparant) Then result = ETryOpenResult.Invallid

            If result = ETryOpenResult.OK Then
                If p_eiidAparant.p_bIsOccupied Then
                    If m_iDataDesignVersion <> m_store.p_iDataDictionaryVersion Then
                        bSubNodesNeedExamination = True
                    End If
                Else
                    ' For an unoccupied element, any recorded design version other than -1 forces
                    ' re-examination.
                    If m_iDataDesignVersion <> -1 Then
                        bSubNodesNeedExamination = True ' The existence of one constituent of a field is not enought. 
                    End If
                End If

                If m_HiddenFieldsVisible_Current <> m_store.p_bHiddenFieldsVisible Then
                    bSubNodesNeedExamination = True ' When the visibility of hidden fields changes a field could come into existence or vanish.
                End If

                ' Early exit applies only to an occupied element whose local update version
                ' matches the one recorded by ResetText or EnsureSubNodes_try, and when nothing
                ' above asked for re-examination. An unoccupied element always goes on to refresh.
                If p_eiidAparant.p_bIsOccupied AndAlso (m_iLocalUpdateVersion_Current = p_eiidAparant.p_e.p_iLocalUpdateVersion And Not bSubNodesNeedExamination) Then
                    Return ETryOpenResult.OK
                End If

            End If

            If result = ETryOpenResult.OK Then
                Dim bTempDisabled As Boolean = False
                If bSubNodesNeedExamination Then
                    result = EnsureSubNodes_try()
                End If

                If result = ETryOpenResult.OK Then
                    ResetText()

                    If Not bTempDisabled Then
                        ' The dictionary version is recorded only after the subnodes and text
                        ' succeeded, so a failure leaves the old value and the check repeats next
                        ' time.
                        m_iDataDesignVersion = m_store.p_iDataDictionaryVersion
                        result = MyBase.Update_try(ua)
                    Else
                        result = ETryOpenResult.Invallid
                    End If
                End If
            End If

            Return result
        End Function


        Public Overrides ReadOnly Property p_eiidHost() As CEIID
            Get
                Return m_eiidHost
            End Get
        End Property

        ''' <summary>
        ''' Compares by object identity against the host, not against the apparent element.
        ''' </summary>
        Friend Overrides Function IsElement(ByVal eiidSubject As CEIID) As Boolean
            Return Me.m_eiidHost Is eiidSubject
        End Function

        Friend Overrides Sub Do_ApplyNodeText()
            ResetText()
        End Sub

        ''' <summary>
        ''' A solo reference shows the host's reference, or "Empty" when the host is not loaded; any
        ''' other node shows the apparent element's reference, so a shortcut displays its target's
        ''' name.
        ''' </summary>
        Private Function MakeText() As String

            If p_bIsSolRef Then
                If m_eiidHost.p_bIsLoaded Then
                    Return m_eiidHost.p_sReference
                Else
                    Return "Empty"
                End If
            Else
                Return p_eiidAparant.p_sReference
            End If
        End Function

        Friend Overrides Sub ResetText()
            ' Recording the element's local update version here lets Update_try skip work until
            ' the element changes again.
            If p_eiidAparant.p_bIsOccupied Then
                m_iLocalUpdateVersion_Current = p_eiidAparant.p_e.p_iLocalUpdateVersion
            End If

            Dim sText As String
            sText = MakeText()

            Text = sText
        End Sub

        ''' <summary>
        ''' Shortcuts use the shortcut icon, in its committed variant when the host's own
        ''' p_eiidAparant is occupied and flagged AnyCommitted. Other nodes choose between the
        ''' element icons by the host's committed state.
        ''' </summary>
        Public Overrides ReadOnly Property p_iImg() As Integer
            Get
                If p_bIsMetaRef Then
                    Dim bIsFullyCommited As Boolean = False
                    Dim eiidFinal As CEIID

                    eiidFinal = m_eiidHost.p_eiidAparant
                    If eiidFinal IsNot Nothing Then
                        If eiidFinal.p_bIsOccupied Then
                            bIsFullyCommited = eiidFinal.p_e(EElementFlags.AnyCommitted)
                        End If
                    End If

                    If bIsFullyCommited Then
                        Return k_imgind_Tree_Shortcut_committed
                    Else
                        Return k_imgind_Tree_Shortcut
                    End If
                Else
                    If m_eiidHost.p_bIsCommitted Then
                        Return k_imgind_Tree_Element_Committed
                    Else
                        Return k_imgind_Tree_Element
                    End If
                End If
            End Get
        End Property

        ''' <summary>
        ''' For a shortcut this is the type of the resolved element, or Nothing when that is empty;
        ''' for any other node it is the host's own type.
        ''' </summary>
        Public ReadOnly Property p_etAparant() As CElementType
            Get
                If p_bIsMetaRef Then
                    If Not IsEiidEmptyOrNothing(p_eiidAparant) Then
                        Return p_eiidAparant.p_et
                    End If
                Else
                    Return p_etHost
                End If

                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' An unknown apparent type yields an empty collection, so EnsureSubNodes_try then removes
        ''' all children.
        ''' </summary>
        Private Function MakeListOfFieldDefsToBeIncluded() As Collection
            Dim etAparant As CElementType = p_etAparant
            If etAparant Is Nothing Then
                Return New Collection
            Else
                Return etAparant.MakeListOfCompListFieldDefs()
            End If
        End Function

        Friend ReadOnly Property p_etHost() As CElementType
            Get
                Return m_eiidHost.p_et
            End Get
        End Property

        ''' <summary>
        ''' Collects, in the host type's field definition order, every field definition of data type
        ''' CompRefSolo.
        ''' </summary>
        Friend Function MakeListOfSolos() As Collection
            Dim f As CFieldDef
            Dim defsFullDef As New Collection
            For Each f In m_eiidHost.p_et.p_zFieldDefs
                If f.p_dt = EDataType.CompRefSolo Then
                    defsFullDef.Add(f)
                End If
            Next

            Return defsFullDef
        End Function

        ''' <summary>
        ''' The node id comes from the host and field id. An existing node at that index with that
        ''' id is kept; otherwise a new empty solo reference node is created and attached there.
        ''' </summary>
        Protected Sub EnusreEmptySoloNodeAt(ByVal idNodeAt As Integer, ByVal fid As Integer)
            Dim idNode As String
            Dim nodeSolo As CTreeNode_Elememt_EmptySoloRef

            idNode = CTreeNode_Elememt_EmptySoloRef.MakeNodeId(m_eiidHost, fid)

            If Not EnsureTreeNodeIs(idNodeAt, idNode) Then
                nodeSolo = New CTreeNode_Elememt_EmptySoloRef(m_eiidHost, fid, m_store, m_tveParent)
                nodeSolo.AttachTo(Me.Nodes, idNodeAt)
            End If
        End Sub

        Public Overrides Function EnsureSubNodes_try() As ETryOpenResult
            Dim result As ETryOpenResult = ETryOpenResult.OK
            If m_bSynchronized Then

                Dim defsFullDef As Collection
                defsFullDef = MakeListOfFieldDefsToBeIncluded()
                ' Children are built only when the apparent type has composite list fields and the
                ' apparent element is occupied.
                Dim bHostHasChildren As Boolean = defsFullDef.Count > 0 And p_eiidAparant.p_bIsOccupied

                If bHostHasChildren Then
                    Dim iIndex As Integer = 0
                    Dim sIdNode As String
                    Dim nodeOwner As CTreeNode_Elememt_SubList
                    If result = ETryOpenResult.OK Then
                        For Each f As CFieldDef In defsFullDef
                            ' Each sublist child is identified by its field id, so a child already
                            ' in place for the same field is reused instead of recreated.
                            sIdNode = f.m_fid.ToString
                            If Not EnsureTreeNodeIs(iIndex, sIdNode) Then
                                nodeOwner = New CTreeNode_Elememt_SubList(p_eiidAparant, f, m_store, m_tveParent)
                                nodeOwner.AttachTo(Me.Nodes, iIndex)
                            End If

                            iIndex = iIndex + 1
                        Next

                        ' Removes every node left past the last field; the loop does not advance
                        ' iIndex, so it relies on each DeselectAndDestroySelf taking the node out
                        ' of Nodes.
                        Do Until iIndex >= Me.Nodes.Count
                            p_SubTreeNode(iIndex).DeselectAndDestroySelf()
                        Loop
                    End If
                Else
                    Do Until Me.Nodes.Count <= 0
                        p_SubTreeNode(0).DeselectAndDestroySelf()
                    Loop
                End If

            Else
                ' Before synchronization, children are not built: the node is cleared and given a
                ' dummy expander if the element could have children.
                EnsureExpansionDummyIfApropriate()
            End If

            If p_eiidAparant.p_bIsOccupied Then
                m_iLocalUpdateVersion_Current = p_eiidAparant.p_e.p_iLocalUpdateVersion
            End If
            ' Both recorded values feed the change checks at the start of Update_try.
            m_HiddenFieldsVisible_Current = m_store.p_bHiddenFieldsVisible

            Return result
        End Function

        Protected Overrides Sub EnsureUnsynchronizedSubNodes()
            EnsureExpansionDummyIfApropriate()
        End Sub

        Protected Sub EnsureExpansionDummyIfApropriate()
            ' The nodes are cleared first, so a dummy expander is never left beside real children.
            Me.DeselectAndClearNodes()
            p_bDummyExpander = IsHostCapableOfBearingChildren()
        End Sub

        ''' <summary>
        ''' True if the apparent element's type has at least one CompRefCol field not tagged
        ''' "Tag_NonUserEditable"; a missing element or type gives False.
        ''' </summary>
        Private Function IsHostCapableOfBearingChildren() As Boolean
            If p_eiidAparant Is Nothing OrElse p_eiidAparant.p_et Is Nothing Then
                Return False
            Else
                For Each fieldDef As CFieldDef In p_eiidAparant.p_et.p_zFieldDefs
                    If fieldDef.p_dt = EDataType.CompRefCol And (Not fieldDef.IsTag("Tag_NonUserEditable")) Then
                        Return True
                    End If
                Next
            End If

            Return False
        End Function


        Friend Sub New(ByVal eiidHost As CEIID, ByVal store As IXTETO.Store.CStore, ByVal tveParent As CTreeView_eiid)
            ' The node id is derived from the host element, which is what EnsureTreeNodeIs
            ' compares against when a parent reuses nodes.
            MyBase.New(store, eiidHost, tveParent, EiidToNodeId(eiidHost))

            ' -1 marks that nothing has been recorded yet, so, unless the element's own version is
            ' also -1, the first Update_try does not take its early exit; ResetText below may
            ' record a real local version at once if the element is occupied.
            m_iLocalUpdateVersion_Current = -1
            m_HiddenFieldsVisible_Current = False
            m_iDataDesignVersion = -1

            ResetText()
        End Sub

        Friend Overrides ReadOnly Property p_EiidRepresented() As CEIID
            Get
                Return p_eiidHost
            End Get
        End Property

        Friend Overrides ReadOnly Property p_sType() As String
            Get
                Return k_sTreeNodeType_Single
            End Get
        End Property
    End Class
End Namespace
