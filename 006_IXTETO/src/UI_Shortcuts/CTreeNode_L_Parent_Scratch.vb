' Implements a scratch folder of shortcuts that live only as nodes in the tree. Drops of many
' elements are accepted and each becomes a child, skipping elements already shown. User-made
' folders can be renamed by double-click and deleted, while the built-in scratch folder created
' with EDeletable.No can be neither.
Namespace UI_Shortcuts
Friend Class CTreeNode_L_Parent_Scratch
    Inherits CTreeNode_L_Parent

    Public Overrides ReadOnly Property p_bMultipleDragDropAllowed() As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Title editing is enabled only for deletable folders, so the built-in scratch folder cannot
    ''' be renamed.
    ''' </summary>
    Public Overrides Sub Event_DoubleClick()

        If m_bEditableTitle Then
            p_treeParent.StartTextEdit(Me)
        End If

    End Sub


    Public Overrides ReadOnly Property p_bIsDeletable() As Boolean
        Get
            Return m_bDeletable
        End Get
    End Property

    Public Overrides ReadOnly Property p_LocationCmdsEnabled() As mod_Locations.ELocationCmds
        Get
            If m_bDeletable Then
                Return MyBase.p_LocationCmdsEnabled Or mod_Locations.ELocationCmds.Delete
            Else
                Return MyBase.p_LocationCmdsEnabled
            End If
        End Get
    End Property
    ''' <summary>
    ''' Always returns True, so a multi-item drop adds every valid descriptor.
    ''' </summary>
    Public Overrides Function AddShortCut(ByVal eiidTarget As Element.CEIID) As Boolean
        AddScratch(eiidTarget)
        Return True
    End Function
    ''' <summary>
    ''' Keys the new location by the eiid's reference string and builds its tree address from the
    ''' eiid alone. The key is returned even when the eiid is already in the list and nothing is
    ''' added, so callers still get an id they can select.
    ''' </summary>
    Public Function AddScratch(ByVal eiid As Element.CEIID) As String
        Dim sKey As String = eiid.p_sReference
        If IsEiidInList(eiid) = False Then
            Dim location As New Reports.CLocation(sKey, Store.EiidTargetAndSubFieldDefAndEiidRootToTreeAddress(eiid, Nothing, Nothing))
            Dim nodeScratch As New CTreeNode_L_Location_Scratch(m_store, m_locationtreeParent, location)

            Me.Nodes.Add(nodeScratch)
            ' The new node is scrolled into view and the folder expanded so the user sees the
            ' addition.
            nodeScratch.EnsureVisible()


            If Me.IsExpanded = False Then
                Me.Expand(general.EActionSource.Application)
            End If
        End If
        Return sKey

    End Function

    Sub New(ByVal store As Store.CStore, ByVal locationtreeParent As CTreeView_LocationTree, ByVal sName As String, ByVal Deletable As EDeletable)
        MyBase.New(store, locationtreeParent)

        Me.Text = sName
        m_bDeletable = (Deletable = EDeletable.Yes)
        ' Deletable folders are exactly the ones whose title can be edited.
        m_bEditableTitle = m_bDeletable


    End Sub

    Dim m_bDeletable As Boolean = False
    Dim m_bEditableTitle As Boolean = False

    Public Overrides Function Update_try(ByVal ua As calc.CUpdateArgs) As general.ETryOpenResult

        Return MyBase.Update_try(ua)

    End Function


    Public Overrides Sub DeleteLocation(ByVal sLocationName As String)

        ' Removes by node key rather than through a display-manager folder, since scratch entries
        ' are kept only as nodes here.
        Me.Nodes.RemoveByKey(sLocationName)

    End Sub

    Public Overrides Sub NewLocation(ByVal eiidTarget As Element.CEIID)
        AddScratch(eiidTarget)
    End Sub

End Class


End Namespace
