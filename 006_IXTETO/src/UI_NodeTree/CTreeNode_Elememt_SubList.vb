' Shows one reference-list field of an element as a tree node whose children are nodes for the
' entries of that list. The node is built from a field definition and a host element id.
' EnsureSynchronized_try opens the host element and its field into m_fBound, and Desynchronize
' drops that link. EnsureSubNodes_try either mirrors the field's list into child nodes, skipping
' the work while the host's local update version is unchanged, or clears the children and shows a
' dummy expander when the node is not synchronized. Drag support lets the list be dragged out as
' an EiidDescriptor list, and lets such a list be dropped in as links, after which the new child
' is selected.
Option Strict On
Option Explicit On
Imports System.Windows.Forms
Imports IXTETO.general
Imports IXTETO.Element
Imports IXTETO.Store
Imports IXTETO.calc
Imports System.ComponentModel
Imports IXTETO.UI_Page
Imports RegVerLib
Imports IXTETO.UI_General
Imports IXTETO.Macro

Namespace UI_NodeTree
Partial Friend Class CTreeNode_Elememt_SubList
    Inherits CTreeNode_Elememt
    ''' <summary>
    ''' Only a node whose field definition is a reference list accepts drops, and only data present
    ''' in the "EiidDescriptor" format without conversion. Otherwise the effect is left as the
    ''' framework set it.
    ''' </summary>
    Public Overrides Sub Event_DragOver(ByVal drgevent As System.Windows.Forms.DragEventArgs)
        If p_bIsMetaRef AndAlso drgevent.Data.GetDataPresent("EiidDescriptor", False) Then
            drgevent.Effect = System.Windows.Forms.DragDropEffects.Link
        End If
    End Sub
    ''' <summary>
    ''' m_refNewlyCreated is cleared first so that SelectNewSubElement, which is passed to the store
    ''' as a callback, can record the element the drop creates. A failure result from the store is
    ''' returned unchanged.
    ''' </summary>
    Friend Function DragDrop_val(ByVal iChildPos As Int32, ByVal drgevent As System.Windows.Forms.DragEventArgs) As EOpenResult
        m_refNewlyCreated = Nothing
        Dim res As EOpenResult = m_store.DropShortcutsIntoMetRefField_val(iChildPos, drgevent, m_fBound, AddressOf SelectNewSubElement)
        If Not res = EOpenResult.OK Then
            Return res
        End If
        drgevent.Effect = DragDropEffects.Link
        ' select the newly created nodes
        If p_bIsVallid() Then
            If Not m_refNewlyCreated Is Nothing Then
                ' Child nodes are keyed by the node id derived from an element's eiid, so this key
                ' lookup finds the child for the dropped element if one exists.
                Dim sNodeId As String = modNodeTree.EiidToNodeId(p_DB.GetEiid(m_refNewlyCreated))
                If Nodes.ContainsKey(sNodeId) Then
                    Dim node As CNode = Nodes.Item(sNodeId)
                    If Not node Is Nothing Then
                        If Not p_treeParent Is Nothing Then
                            p_treeParent.SelectedNode = node
                        End If
                    End If
                End If
            End If
        Else
            ' If the node became invalid during the drop, this returns GeneralFailure even though
            ' the store reported OK.
            Return EOpenResult.GeneralFailure
        End If
        Return res
    End Function
    Public Overrides Sub Event_DragDrop(ByVal drgevent As System.Windows.Forms.DragEventArgs)
        If p_bIsMetaRef Then
            ' The node is expanded before the drop adds to the list. The position -999 is passed
            ' through to the store unchanged.
            If p_bExpandable And p_ExpansionState <> EExpansionState.Open Then Expand(EActionSource.Application)
            If p_bIsVallid() And Not m_fBound Is Nothing Then
                DragDrop_val(-999, drgevent)
            End If
        End If
    End Sub
    ''' <summary>
    ''' True only when a field definition is bound and it describes a reference list. This gates
    ''' both drag-over and drop.
    ''' </summary>
    Public ReadOnly Property p_bIsMetaRef() As Boolean
        Get
            Return Not m_fdBound Is Nothing AndAlso m_fdBound.p_bIsRefList
        End Get
    End Property
    ''' <summary>
    ''' Builds a descriptor array sized to the count of m_zeiidAparantList and fills it in list
    ''' order, tagging it with the store's database id. m_fBound must be set.
    ''' </summary>
    Friend Overrides Function MakeEdl() As CEiidDescriptorList
        Dim edl As New CEiidDescriptorList(m_fBound.m_zeiidAparantList.Count, m_store.m_sDataBaseID)
        Dim eiid As CEIID
        Dim iItem As Integer = 0
        For Each eiid In m_fBound.m_zeiidAparantList
            edl.m_aEiidDescriptors(iItem) = New CEiidDescriptor(eiid)
            iItem += 1
        Next eiid
        Return edl
    End Function
    ''' <summary>
    ''' A drag starts only for the left button, when the node is synchronized and the bound field is
    ''' open. The start is recorded with the macro manager before DoDragDrop, which blocks until the
    ''' drag ends.
    ''' </summary>
    Public Overrides Sub Event_MouseDragStarted(ByVal e As System.Windows.Forms.MouseEventArgs)
        MyBase.Event_MouseDragStarted(e)
        If e.Button <> System.Windows.Forms.MouseButtons.Left Then
            Exit Sub
        End If
        If Not m_bSynchronized Then
            Exit Sub
        End If
        If m_fBound Is Nothing Then Exit Sub
        If Not m_fBound.p_bIsOpen Then Exit Sub
        Dim edl As CEiidDescriptorList = MakeEdl()

        g_MacroManager.AddActorAct(p_treeParent.p_sWinName, "StartDrag", True, New CActArg_StartNodeDrag(Me, edl))
        Dim dobj As New DataObject
        dobj.SetData("EiidDescriptor", False, edl)
        m_tvParent.DoDragDrop(dobj, DragDropEffects.Copy Or DragDropEffects.Move Or DragDropEffects.Link)

    End Sub

    Public Overrides Function EnsureSynchronized_try() As ETryOpenResult
        ' The function name doubles as the status. It stays OK if the node is already
        ' synchronized. Otherwise it becomes OK only if the definition is valid, the host eiid is
        ' not empty, the host element is occupied, and its field is found and opened. Any failure
        ' leaves m_bSynchronized False, so the next call tries again.
        EnsureSynchronized_try = ETryOpenResult.OK
        If Not m_bSynchronized Then
            EnsureSynchronized_try = ETryOpenResult.GeneralFailure
            If Not m_fdBound Is Nothing AndAlso m_fdBound.p_bIsVallid AndAlso Not IsEiidEmptyOrNothing(m_eiidHost) Then
                EnsureSynchronized_try = m_eiidHost.EnsureOccupied_try(Nothing, Nothing)
                If EnsureSynchronized_try = ETryOpenResult.OK Then
                    m_fBound = m_eiidHost.p_e.p_field(m_fdBound.m_fid)
                    If Not m_fBound Is Nothing Then
                        EnsureSynchronized_try = m_fBound.EnsureOpen_try(False)
                    Else
                        EnsureSynchronized_try = ETryOpenResult.GeneralFailure
                    End If
                End If
            End If
        End If
        If EnsureSynchronized_try = ETryOpenResult.OK Then
            m_bSynchronized = True
        End If
        Exit Function
    End Function
    Public ReadOnly Property p_fBound() As CField
        Get
            ' Unlike m_fBound, this looks the field up on the host element on every call, so it
            ' needs the host occupied and m_fdBound set.
            Return p_eiidHost.p_e.p_field(m_fdBound.m_fid)
        End Get
    End Property
    Public Overrides ReadOnly Property p_bEditableProperties() As Boolean
        Get

            ' Properties are editable unless the represented field definition carries the
            ' "Tag_NonUserEditable" tag.
            Return Not p_FieldDefRepresented.IsTag("Tag_NonUserEditable")
        End Get
    End Property
    Friend Overrides Function UserEditProperties_val() As EOpenResult
        ' Reports OK without editing anything.
        UserEditProperties_val = EOpenResult.OK
    End Function
    Friend Overrides ReadOnly Property p_etInsertionType() As CElementType
        Get
            Return m_etList
        End Get
    End Property

    Protected Overrides Sub Desynchronize()
        m_fBound = Nothing
        ' The -1 marker makes the version comparison in EnsureFlatListOpenedToNodes_try see a
        ' change after resynchronizing, as long as the host does not itself report -1.
        m_iHostLocalUpdateVersion = -1
        MyBase.Desynchronize()
    End Sub

    Public Overrides Sub Test_Validate(ByVal ua As CUpdateArgs)
        ' Checks that the displayed text equals the field definition's marker and, when the node
        ' is expanded, that the list element type is valid.
        gAssert(Text = MakeText, "")
        If IsExpanded Then
            If Not m_etList Is Nothing Then
                gAssert(m_etList.p_bIsVallid, "")
            End If
            If Not m_etList Is Nothing Then
                gAssert(m_etList.p_bIsVallid, "")
            End If
        End If
        MyBase.Test_Validate(ua)
    End Sub

    Private Sub EnsureFieldClosed()
        If Not m_fBound Is Nothing Then
            m_fBound = Nothing
        End If
    End Sub
    '--------------------------------
    ' Return true if this node is good.
    ' If it has children, they do their own weeding.
    Friend Overrides Function p_bIsVallid() As Boolean
        ' Fails when the list element type exists but is invalid, when the host is not occupied,
        ' or when a bound field exists but is invalid. A missing type or field does not fail the
        ' check. Only after these checks does the base class decide.
        p_bIsVallid = False
        If Not m_etList Is Nothing Then
            If Not m_etList.p_bIsVallid Then
                Exit Function
            End If
        End If
        If Not m_eiidHost.p_bIsOccupied Then
            Exit Function
        End If
        If Not m_fBound Is Nothing Then
            If Not m_fBound.p_bIsVallid Then
                Exit Function
            End If
        End If
        p_bIsVallid = MyBase.p_bIsVallid
        Exit Function
    End Function

    Public Overloads Shared Function MakeNodeIdFromFd(ByVal fd As CFieldDef) As String
        ' The node id is the field id as text, so two nodes for the same field id share an id.
        Return fd.m_fid.ToString
    End Function
    '-------------------------------------------------------------------------------------------
    ' this is like an unrolled list node
    '-------------------------------------------------------------------------------------------
    Protected Function EnsureFlatListOpenedToNodes_try() As ETryOpenResult
        ' Children are rebuilt only when the node is synchronized and the host element's local
        ' update version differs from the last one mirrored. For example, if the host is at
        ' version 7 and 7 is stored, nothing is done; after the host moves to 8, the children are
        ' matched again.
        EnsureFlatListOpenedToNodes_try = ETryOpenResult.OK
        If m_bSynchronized Then
            If m_eiidHost.p_e.p_iLocalUpdateVersion <> m_iHostLocalUpdateVersion Then
                m_iHostLocalUpdateVersion = m_eiidHost.p_e.p_iLocalUpdateVersion
                ' Display updates are suspended for the rebuild, and the returned token is handed
                ' back to ResumeDisplayUpdates.
                Dim iPause As Int32 = m_tvParent.SuspendDisplayUpdates
                If m_fBound.m_zeiidList.Count = 0 Then
                    EnsureOnlyEmptyListSubNode()
                Else
                    Dim eiid As CEIID
                    Dim iListPos As Int32 = 0
                    For Each eiid In m_fBound.m_zeiidList
                        ' Each list entry is ensured at its own index, so child i ends up
                        ' representing entry i. The first failure resets the version to -1 so the
                        ' next call retries, and jumps to FallOut.
                        EnsureFlatListOpenedToNodes_try = EnsureEiidNodeAt_try(iListPos, eiid)
                        If Not EnsureFlatListOpenedToNodes_try = ETryOpenResult.OK Then
                            m_iHostLocalUpdateVersion = -1
                            GoTo FallOut
                        End If
                        iListPos += 1
                    Next eiid
FallOut:
                    If EnsureFlatListOpenedToNodes_try = ETryOpenResult.OK Then
                        ' Only after success are surplus children removed. The index stays fixed
                        ' because each destroyed node leaves the collection and Nodes.Count
                        ' shrinks. For example, with a 2-entry list and 4 children, the child at
                        ' index 2 is destroyed twice.
                        While iListPos < Nodes.Count
                            p_SubTreeNode(iListPos).DeselectAndDestroySelf()
                        End While
                    End If
                End If
                ' The node update should be the last operation
                ' Otherwise, this call would confuse to believe that we are up to date
                m_tvParent.ResumeDisplayUpdates(iPause, EResumeAtZeroPolicy.IfMissed)
                '------------------------------------------------------------------------
            End If
        End If
        If EnsureFlatListOpenedToNodes_try = ETryOpenResult.OK Then
            ' Records the version after the update. On failure the -1 set inside the loop stays in
            ' place.
            m_iHostLocalUpdateVersion = m_eiidHost.p_e.p_iLocalUpdateVersion
        End If
    End Function
    Friend Function FindAndRemove(ByVal eiidRemove As CEIID) As EFindAndDestroyResult
        ' Searches below this node for a descendant bound to the eiid and destroys it. Otherwise
        ' it reports NotFount.
        Dim nodeDescendent As CTreeNode_Elememt = Search(eiidRemove, Me)
        If Not nodeDescendent Is Nothing Then
            nodeDescendent.DeselectAndDestroySelf()
            nodeDescendent = Nothing
            Return EFindAndDestroyResult.Destroyed
        Else
            Return EFindAndDestroyResult.NotFount
        End If
    End Function
    Friend Overrides ReadOnly Property p_FieldDefRepresented() As CFieldDef
        Get
            Return m_fdBound
        End Get
    End Property
    '-----------------------------------------------------------------------------------------------
    ' Call after the field has been positioned
    '-----------------------------------------------------------------------------------------------
    Public Overrides Function Update_try(ByVal ua As CUpdateArgs) As ETryOpenResult
        Update_try = ETryOpenResult.OK
        ' An invalid node returns Invallid without touching its children or text. On the valid
        ' path the text is reset even if the child refresh fails, but the base update runs only on
        ' success.
        If Not p_bIsVallid() Then
            Update_try = ETryOpenResult.Invallid
        End If
        If Update_try = ETryOpenResult.OK Then
            Update_try = EnsureSubNodes_try()
            ResetText()
            If Update_try = ETryOpenResult.OK Then
                Update_try = MyBase.Update_try(ua)
            End If
        End If
    End Function

    Friend Overrides Sub Do_ApplyNodeText()
        SetText()
    End Sub
    Friend Function MakeText() As String
        Dim sText As String = m_fdBound.p_sMarker
        Return sText
    End Function
    Friend Sub SetText()
        Dim sTextNew As String = Me.MakeText
        ' Text is assigned only when the marker differs from what is shown.
        If Not Text = sTextNew Then
            Text = MakeText()

        End If
    End Sub
    Friend Overrides Sub ResetText()
        SetText()
    End Sub
    Private Sub SetFieldDef(ByVal fd As CFieldDef)
        ' The element type of the list comes from the definition's reference type, and the node
        ' text is applied at once.
        m_etList = fd.p_etRefType
        m_fdBound = fd
        Do_ApplyNodeText()
    End Sub

    Friend Sub New(ByVal field As CField, ByVal store As CStore, ByVal tveParent As CTreeView_eiid)
        ' The host is taken from the field's parent eiid, and the field is asserted to be a
        ' CompRefCol with a reference type.
        Me.New(field.m_eiidParent, field.p_FieldDef, store, tveParent)
        gAssert(field.p_FieldDef.p_dt = EDataType.CompRefCol, "")
        gAssert(Not field.p_FieldDef.p_etRefType Is Nothing, "")
    End Sub
    Friend Sub New(ByVal eiidContext As CEIID, ByVal fd As CFieldDef, ByVal store As CStore, ByVal tveParent As CTreeView_eiid)
        MyBase.new(store, eiidContext, tveParent, MakeNodeIdFromFd(fd))
        ' Starts at version -1 so the first synchronized refresh always builds the children.
        Me.m_iHostLocalUpdateVersion = -1
        Me.m_bSheetEnabled = True
        SetFieldDef(fd)
    End Sub
    Public ReadOnly Property p_et() As CElementType
        Get
            Return m_etList
        End Get
    End Property
    Public Overrides ReadOnly Property p_iImg() As Integer
        Get
            Return modNodeTree.k_imgind_Tree_SubList
        End Get
    End Property
    Public Overrides ReadOnly Property p_bIsOpenable() As Boolean
        Get
            Return True
        End Get
    End Property

    Friend Overrides ReadOnly Property p_sType() As String
        Get
            Return modNodeTree.k_sTreeNodeType_SubList
        End Get
    End Property
    Public Overrides ReadOnly Property p_eiidHost() As CEIID
        Get
            Return Me.m_eiidHost
        End Get
    End Property

    Public Overrides Function EnsureSubNodes_try() As ETryOpenResult
        Dim iPause As Int32
        EnsureSubNodes_try = ETryOpenResult.OK
        ' This suspend/resume pair wraps the whole refresh, and the flat-list routine nests its
        ' own pair inside it.
        iPause = m_tvParent.SuspendDisplayUpdates
        If m_bSynchronized Then
            EnsureSubNodes_try = EnsureFlatListOpenedToNodes_try()
        Else
            EnsureUnsynchronizedSubNodes()
        End If
        m_tvParent.ResumeDisplayUpdates(iPause, EResumeAtZeroPolicy.IfMissed)
    End Function
    Protected Overrides Sub EnsureUnsynchronizedSubNodes()
        ' When unsynchronized, all children are cleared and replaced by a dummy expander.
        DeselectAndClearNodes()
        p_bDummyExpander = True
    End Sub
  End Class
End Namespace
