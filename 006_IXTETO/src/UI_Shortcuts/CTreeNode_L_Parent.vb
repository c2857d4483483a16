' Holds a folder of location nodes in the shortcut tree. It accepts "EiidDescriptor" drops and
' turns each resolvable element into a shortcut through AddShortCut. Its child nodes can also be
' dragged out as one descriptor list. For database-backed folders, the protected helpers add,
' delete and clear entries in a display-manager folder chosen by globality. UpdateLocationSubList
' rebuilds the children from that folder only when its update version differs from
' m_iLocalUpdateVersion, and Clear resets that field so the next update always rebuilds.
Imports System
Imports System.Windows.Forms
Imports System.ComponentModel
Imports System.Collections
Imports System.Drawing

Namespace UI_Shortcuts
Friend MustInherit Class CTreeNode_L_Parent
    Inherits CTreeNode_L

    ''' <summary>
    ''' Compares each child's resolved target to eiid by reference (Is), not by value. A child whose
    ''' address no longer resolves yields Nothing and never matches a non-Nothing eiid.
    ''' </summary>
    Public Function IsEiidInList(ByVal eiid As Element.CEIID) As Boolean
        For Each location As CTreeNode_L_Location In Me.Nodes
            If CObj(location.p_eiidTarget) Is eiid Then
                Return True
            End If
        Next

        Return False

    End Function


    ''' <summary>
    ''' Uses two passes over the children: the first counts non-empty targets so the descriptor list
    ''' can be sized exactly, and the second fills it in order. For example, 4 children with one
    ''' unresolvable give a list of 3 entries at indexes 0 to 2. An empty folder, or one with
    ''' nothing resolvable, starts no drag.
    ''' </summary>
    Public Overrides Sub Event_MouseDragStarted(ByVal e As System.Windows.Forms.MouseEventArgs)
        MyBase.Event_MouseDragStarted(e)

        If e.Button = Windows.Forms.MouseButtons.Left Then

            Dim eiid As Element.CEIID
            Dim iCount As Int32 = 0

            For Each location As CTreeNode_L_Location In Me.Nodes
                eiid = location.p_eiidTarget
                If Element.IsEiidEmptyOrNothing(eiid) = False Then
                    iCount += 1
                End If
            Next

            If iCount > 0 Then

                Dim eiidDescriptorList As New UI_NodeTree.CEiidDescriptorList(iCount, m_store.m_sDataBaseID)

                Dim iCount2 As Int32 = 0
                For Each location As CTreeNode_L_Location In Me.Nodes
                    eiid = location.p_eiidTarget
                    If Element.IsEiidEmptyOrNothing(eiid) = False Then
                        eiidDescriptorList.m_aEiidDescriptors(iCount2) = New UI_NodeTree.CEiidDescriptor(eiid)
                        iCount2 += 1
                    End If
                Next

                Dim dataObject As New Windows.Forms.DataObject
                dataObject.SetData("EiidDescriptor", False, eiidDescriptorList)

                ' Unlike a single location node, a whole folder offers only Link.
                m_tvParent.DoDragDrop(dataObject, System.Windows.Forms.DragDropEffects.Link)

            End If

        End If

    End Sub


    Public Overridable Function ClearLocations_val() As Boolean
        Me.Nodes.Clear()
    End Function


    Public Overridable ReadOnly Property p_bIsDeletable() As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property p_LocationCmdsEnabled() As mod_Locations.ELocationCmds
        Get
            ' Folders add NewLocation and Clear to the base flags; subclasses may Or in more, such
            ' as Delete.
            Return MyBase.p_LocationCmdsEnabled Or mod_Locations.ELocationCmds.NewLocation Or mod_Locations.ELocationCmds.Clear
        End Get
    End Property


    Public Overrides Sub Event_DragDrop(ByVal drgevent As System.Windows.Forms.DragEventArgs)
        MyBase.Event_DragDrop(drgevent)
        If drgevent.Data.GetDataPresent("EiidDescriptor", False) Then
            Me.DragDrop(drgevent)

        End If

    End Sub


    ''' <summary>
    ''' When False, a drop that carries more than one descriptor is refused with a message box.
    ''' </summary>
    Public Overridable ReadOnly Property p_bMultipleDragDropAllowed() As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Each descriptor is resolved through the store's data dictionary by element type name and
    ''' unique id. It is kept only if an existing eiid is found and its record number equals the
    ''' descriptor's m_iRec. Descriptors that fail any of these checks are skipped silently.
    ''' </summary>
    Public Overridable Sub DragDrop(ByVal drgevent As System.Windows.Forms.DragEventArgs)

        If drgevent.Data.GetDataPresent("EiidDescriptor", False) Then

            Dim eiidDescriptorList As UI_NodeTree.CEiidDescriptorList = CType(drgevent.Data.GetData("EiidDescriptor", False), UI_NodeTree.CEiidDescriptorList)

            If eiidDescriptorList Is Nothing = False Then

                Dim bAllowLinkCreation As Boolean = True

                ' Outside macro playback, a drop is accepted only if the list was created with
                ' this store's database id. During playback that check is skipped.
                If Macro.g_MacroManager.p_mode <> Macro.CMacroManager.EMode.Playback Then

                    bAllowLinkCreation = (eiidDescriptorList.m_sDatabasePsudoGid = m_store.m_sDataBaseID)

                End If

                If bAllowLinkCreation Then

                    ' A single descriptor, or none, is always allowed; more than one needs
                    ' p_bMultipleDragDropAllowed.
                    If eiidDescriptorList.m_aEiidDescriptors.Length <= 1 Or p_bMultipleDragDropAllowed Then

                        Dim EltTyp As Element.CElementType
                        Dim eiid As Element.CEIID

                        For Each eiidDescriptor As UI_NodeTree.CEiidDescriptor In eiidDescriptorList.m_aEiidDescriptors

                            EltTyp = m_store.p_dd.GetElementType(eiidDescriptor.m_sElementType)

                            If EltTyp Is Nothing = False Then

                                eiid = EltTyp.GetExistingEiid(eiidDescriptor.m_iUniqueId)

                                If eiid Is Nothing = False Then
                                    If eiid.p_iRec = eiidDescriptor.m_iRec Then

                                        ' Adding stops at the first AddShortCut that returns
                                        ' False. With the base AddShortCut, which always returns
                                        ' False, at most one shortcut is attempted per drop.
                                        If AddShortCut(eiid) = False Then
                                            Exit For
                                        End If

                                    End If
                                End If

                            End If

                        Next

                    Else

                        UI_General.MyMsgBox("Can not create multiple shortcuts simultaneously on this node.", MsgBoxStyle.OkOnly, "", Nothing)

                    End If
                End If

            End If

        End If

    End Sub
    ''' <summary>
    ''' Adds a shortcut for the element and returns whether a multi-item drop should continue; the
    ''' base adds nothing.
    ''' </summary>
    Public Overridable Function AddShortCut(ByVal eiidTarget As Element.CEIID) As Boolean
        Return False
    End Function

    Public MustOverride Sub DeleteLocation(ByVal sLocationName As String)

    Public MustOverride Sub NewLocation(ByVal eiidTarget As Element.CEIID)

    ''' <summary>
    ''' Setting the version back to -1 makes the next UpdateLocationSubList rebuild even if the
    ''' folder's version has not changed.
    ''' </summary>
    Friend Sub Clear()
        m_iLocalUpdateVersion = -1
        Me.Nodes.Clear()
    End Sub


#Region "All Locations"

    ''' <summary>
    ''' Holds the display-manager folder version last synced into the child nodes; -1 means never
    ''' synced.
    ''' </summary>
    Private m_iLocalUpdateVersion As Int32 = -1

    ''' <summary>
    ''' Asks the user for the location details and, on OK, stores eiidTarget under the returned
    ''' title in the folder for this globality. The node is expanded whatever the user chose. Any
    ''' result other than Cancel returns True, including OK when no folder exists.
    ''' </summary>
    Protected Function AddLocationToDatabase(ByVal eiidTarget As Element.CEIID, ByVal Globality As Reports.EGlobality) As Boolean

        Dim eResult As UI_General.EGenericDlgResult
        Dim sTitle As String = ""

        eResult = m_store.GetLocationDetailsFromUser(eiidTarget, m_locationtreeParent.FindForm, sTitle, Globality)
        If eResult = UI_General.EGenericDlgResult.OK Then

            Dim folder As Reports.CDisplayManagerFolder = m_store.GetDisplayManagerFolder(Globality)

            If folder Is Nothing = False Then

                folder.Att_EnsureEiidIsInLocationsList_Val(eiidTarget, sTitle)

            End If
        End If

        If Me.IsExpanded = False Then
            Me.Expand(general.EActionSource.Application)
        End If

        Return (eResult <> UI_General.EGenericDlgResult.Cancel)

    End Function

    Public Sub New(ByVal store As Store.CStore, ByVal locationtreeParent As CTreeView_LocationTree)
        MyBase.new(store, locationtreeParent)
    End Sub


    Public Overrides ReadOnly Property p_iImg() As Integer
        Get
            Return GenericUI.modGenericUI.g_iImgIndex_List
        End Get
    End Property

    ''' <summary>
    ''' Returns False only when clearing the folder reports Disconnected. A missing folder counts as
    ''' success.
    ''' </summary>
    Protected Function DeleteAllLocations(ByVal Globality As Reports.EGlobality) As Boolean
        Dim eResult As general.EOpenResult = general.EOpenResult.OK
        Dim folder As Reports.CDisplayManagerFolder = m_store.GetDisplayManagerFolder(Globality)

        If folder Is Nothing = False Then

            eResult = folder.Att_EnsureClear()

        End If

        Return eResult <> general.EOpenResult.Disconnected
    End Function

    ''' <summary>
    ''' Removes the entry by location name from this globality's folder. Nothing happens if the
    ''' folder is missing.
    ''' </summary>
    Protected Sub DeleteLocation(ByVal sLocationName As String, ByVal Globality As Reports.EGlobality)

        Dim folder As Reports.CDisplayManagerFolder = m_store.GetDisplayManagerFolder(Globality)

        If folder Is Nothing = False Then

            folder.Att_EnsureEiidIsNotInLocationsList_Val(sLocationName)

        End If
    End Sub

    ''' <summary>
    ''' Worked case: after Clear the local version is -1. If the folder reports version 5, the nodes
    ''' are re-synced and 5 is stored, so later calls do nothing until the folder's version changes.
    ''' </summary>
    Protected Sub UpdateLocationSubList(ByVal Globality As Reports.EGlobality)

        Dim folder As Reports.CDisplayManagerFolder = m_store.GetDisplayManagerFolder(Globality)

        If folder Is Nothing = False Then
            If (m_iLocalUpdateVersion <> folder.p_iLocalUpdateVersion) Then
                m_iLocalUpdateVersion = folder.p_iLocalUpdateVersion
                EnsureListOfLocationNodesIsUptodate(folder.p_zLocations)

            End If
        End If

    End Sub

    ''' <summary>
    ''' Matches on location name only, so a location whose name is already shown is not added again
    ''' even if its address differs.
    ''' </summary>
    Private Sub EnsureLocationNodeIsInSublist(ByVal location As Reports.CLocation)
        Dim bExists As Boolean = False
        For Each locationnode As CTreeNode_L_Location In Me.Nodes

            If locationnode.p_sLocationName = location.m_sName Then
                bExists = True
                Exit For

            End If

        Next

        If bExists = False Then
            Me.Nodes.Add(New CTreeNode_L_Location(m_store, m_locationtreeParent, location))
        End If

    End Sub

    ''' <summary>
    ''' Syncs children to the location table in two passes: first it adds a node for each location
    ''' not yet shown, then it destroys each node whose name matches no location. The removal pass
    ''' walks the list from MakeDuplicateListOfNodes rather than Me.Nodes. Each pass compares names
    ''' across all nodes and locations, so the cost grows with their product.
    ''' </summary>
    Protected Sub EnsureListOfLocationNodesIsUptodate(ByVal zLocations As Hashtable)

        Dim bExists As Boolean
        Dim location As Reports.CLocation
        Dim locationNode As CTreeNode_L_Location
        Dim lstNodes As IList


        'make sure every single item in the list is a node.
        For Each location In zLocations.Values

            EnsureLocationNodeIsInSublist(location)

        Next

        'Make sure every Node is in the list, if not, then delete the node.
        'get list of nodes.
        lstNodes = MakeDuplicateListOfNodes()

        For Each locationNode In lstNodes

            bExists = False
            'check the node is in the list.
            For Each location In zLocations.Values

                If locationNode.p_sLocationName = location.m_sName Then
                    bExists = True
                    Exit For

                End If

            Next

            If bExists = False Then
                'Get rid of this node, it is ourphant.
                locationNode.DeselectAndDestroySelf()
            End If

        Next

    End Sub
#End Region

End Class
End Namespace
