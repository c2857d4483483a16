' Represents one saved location that points at a tree address in the store. Clicking it browses
' there, dragging it offers its resolved element as "EiidDescriptor" data, and dropping element
' data on it passes the drop to the parent folder. Deleting it asks that parent folder to remove
' the location by name. The target element is resolved from the address on every read, so it can
' become Nothing if the address no longer resolves.
Imports System.Windows.Forms
Imports System

Namespace UI_Shortcuts

Friend Class CTreeNode_L_Location
    Inherits CTreeNode_L


    Public Overrides Sub Event_MouseDragStarted(ByVal e As System.Windows.Forms.MouseEventArgs)
        MyBase.Event_MouseDragStarted(e)

        ' A drag starts only with the left button and only when the address resolves to an
        ' element. The single-item descriptor list carries this store's database id, which the
        ' drop side compares before accepting.
        If e.Button = Windows.Forms.MouseButtons.Left Then

            If Me.p_eiidTarget Is Nothing = False Then

                Dim dataObject As New Windows.Forms.DataObject
                dataObject.SetData("EiidDescriptor", False, New UI_NodeTree.CEiidDescriptorList(Me.p_eiidTarget, m_store.m_sDataBaseID))

                m_tvParent.DoDragDrop(dataObject, System.Windows.Forms.DragDropEffects.Link Or System.Windows.Forms.DragDropEffects.Copy Or Windows.Forms.DragDropEffects.Move)

            End If

        End If


    End Sub

    ''' <summary>
    ''' Resolves m_location's tree address against the current database on each read, returning
    ''' Nothing when no target is found.
    ''' </summary>
    Public ReadOnly Property p_eiidTarget() As Element.CEIID
        Get
            Dim target As Store.CTarget = Store.TreeAddressToTarget(m_store.p_db, m_location.m_sTreeAddress)

            If target Is Nothing = False Then
                Return target.m_eiidTarget
            End If
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Location nodes add Delete to the base flags, so a selected location enables only Delete.
    ''' </summary>
    Public Overrides ReadOnly Property p_LocationCmdsEnabled() As mod_Locations.ELocationCmds
        Get
            Return MyBase.p_LocationCmdsEnabled Or mod_Locations.ELocationCmds.Delete
        End Get
    End Property


    Public Overrides Sub Event_DragDrop(ByVal drgevent As System.Windows.Forms.DragEventArgs)
        MyBase.Event_DragDrop(drgevent)

        ' Dropping onto a location adds the shortcuts to the containing folder, because the
        ' parent's DragDrop does all the checking and adding.
        If drgevent.Data.GetDataPresent("EiidDescriptor", False) Then

            Me.p_TreeNode_Parent.DragDrop(drgevent)

        End If


    End Sub

    Friend ReadOnly Property p_Location() As Reports.CTreeLink
        Get
            Return Me.m_location
        End Get
    End Property

    ''' <summary>
    ''' The cast throws if the node's parent is not a CTreeNode_L_Parent.
    ''' </summary>
    Public ReadOnly Property p_TreeNode_Parent() As CTreeNode_L_Parent
        Get
            Return CType(Me.p_tnParent, CTreeNode_L_Parent)
        End Get
    End Property


    ''' <summary>
    ''' Removal goes through the parent by location name, so the parent's own DeleteLocation
    ''' override decides how the location is removed.
    ''' </summary>
    Friend Overridable Sub DeleteLocation()

        p_TreeNode_Parent.DeleteLocation(m_location.m_sName)

    End Sub

    Sub New(ByVal store As Store.CStore, ByVal locationtreeParent As CTreeView_LocationTree, ByVal location As Reports.CTreeLink)
        MyBase.New(store, locationtreeParent)

        Me.m_location = location

        ' The caption is the location's name, which is also the key used for matching and
        ' deleting.
        Me.Text = p_sLocationName

    End Sub

    Public Overrides ReadOnly Property p_iImg() As Integer
        Get
            Return GenericUI.modGenericUI.g_iImg_ElementBrowseTo
        End Get
    End Property

    Public ReadOnly Property p_sLocationName() As String
        Get
            Return Me.m_location.m_sName
        End Get
    End Property

    Public Overrides Sub Event_MouseClick()
        MyBase.Event_MouseClick()
        m_locationtreeParent.BrowseTo(m_location)
    End Sub

    Private m_location As Reports.CTreeLink

End Class
End Namespace
