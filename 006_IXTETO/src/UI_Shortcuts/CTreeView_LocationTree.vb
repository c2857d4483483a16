' Implements the shortcut side panel: a tree with three fixed top-level folders (global, local and
' scratch) followed by any extra scratch folders the user adds. While the tree has focus it
' registers a "LocationsCmds" command manager and enables Delete, NewLocation, Clear and NewFolder
' from the selected node's flags on each mouse-down. It runs those commands through DoCommand_Val,
' and a small close button raises Event_CloseRequest. Clicking a location browses the store to its
' tree address.
Namespace UI_Shortcuts

Friend Class CTreeView_LocationTree
    Inherits UI_NodeTree.CTreeView
    Implements UI_Commands.ICmdHandler


#Region "Private Objects"

    Private WithEvents c_btnClose As New UI_General.CBtn_SmallClose

    Private m_treenodeGlobalParent As CTreeNode_L_Parent_Global
    Private m_treenodeLocalParent As CTreeNode_L_Parent_Local
    Private m_treenodeScratchParent As CTreeNode_L_Parent_Scratch

    Private m_CmdManagerLocations As UI_Commands.CCmdManager

#End Region

    Friend Event Event_CloseRequest As general.EventType_NoArgs


#Region "Public Declarations"

    ''' <summary>
    ''' Chooses the fixed folder from the id's kind and looks up the child by text; a Temproary id
    ''' is looked up among the top-level nodes instead. If nothing matches, the selection is left
    ''' unchanged.
    ''' </summary>
    Friend Sub SelectLocation(ByVal locId As CLocID)
        If locId Is Nothing = False Then

            Dim nodeList As UI_NodeTree.CNode
            Dim pnodeParent As CTreeNode_L_Parent

            Select Case locId.m_ShorlOC
                Case EShorlOC.Global
                    pnodeParent = m_treenodeGlobalParent
                Case EShorlOC.Local
                    pnodeParent = m_treenodeLocalParent
                Case EShorlOC.Scratch
                    pnodeParent = m_treenodeScratchParent
                Case EShorlOC.Temproary
                    nodeList = GetSubNodeFromText(locId.m_sName)
            End Select

            If pnodeParent Is Nothing = False Then
                nodeList = pnodeParent.GetSubNodeFromText(locId.m_sName)
            End If

            If nodeList Is Nothing = False Then
                Me.SelectedNode = nodeList
            End If

        End If
    End Sub


    ''' <summary>
    ''' Display updates are suspended while the folder and its children are built, then resumed. A
    ''' deletable folder then goes straight into title editing so the user can name it; a fixed one
    ''' is just selected.
    ''' </summary>
    Friend Sub AddScratchFolder(ByVal sFolderName As String, Optional ByVal listReesult As IEnumerable = Nothing, Optional ByVal Deletable As EDeletable = EDeletable.Yes)

        Dim iSuppress As Int32 = SuspendDisplayUpdates()

        Dim pnodeFolder As New CTreeNode_L_Parent_Scratch(m_store, Me, sFolderName, Deletable)

        Dim eiid As Element.CEIID


        If listReesult Is Nothing = False Then
            For Each eiid In listReesult


                ' Each result eiid becomes a scratch location keyed by its reference string.
                pnodeFolder.Nodes.Add(New CTreeNode_L_Location_Scratch(m_store, Me, New Reports.CTreeLink(eiid.p_sReference, Store.EiidTargetAndSubFieldDefAndEiidRootToTreeAddress(eiid, Nothing, Nothing))))
            Next

        End If

        Me.Nodes.Add(pnodeFolder)


        pnodeFolder.Expand(general.EActionSource.Application)

        ResumeDisplayUpdates(iSuppress, general.EResumeAtZeroPolicy.Allways)
        If Deletable = EDeletable.Yes Then
            StartTextEdit(pnodeFolder)
        Else
            Me.SelectedNode = pnodeFolder
        End If
    End Sub


#End Region

#Region "Inherited from Base Class"


    Protected Overrides Sub OnLostFocus(ByVal e As System.EventArgs)
        MyBase.OnLostFocus(e)
        ' Clearing the selection on focus loss means the next mouse-down re-reviews command states
        ' from a fresh selection.
        SelectedNode = Nothing
    End Sub

    Protected Overrides Sub OnEnter(ByVal e As System.EventArgs)
        MyBase.OnEnter(e)

        ' The command manager is only enabled while focus is inside the tree, and OnLeave disables
        ' it again. ReviewCmdEnablings does nothing when it is Nothing.
        If m_CmdManager_Reposatory Is Nothing = False Then

            m_CmdManagerLocations = m_CmdManager_Reposatory.EnableCmdManager("LocationsCmds", Me)
        End If

    End Sub

    Protected Overrides Sub OnLeave(ByVal e As System.EventArgs)
        MyBase.OnLeave(e)

        If m_CmdManagerLocations Is Nothing = False Then
            m_CmdManager_Reposatory.DissableCmdManager("LocationsCmds", Me)

            m_CmdManagerLocations = Nothing
        End If

    End Sub

    Public Overrides Sub SetWinName(ByVal sWinName As String)
        MyBase.SetWinName(sWinName)
        c_btnClose.SetWinName(sWinName & ".btnClose")
    End Sub
    Public Overrides Sub ClearWinName()
        MyBase.ClearWinName()
        c_btnClose.ClearWinName()
    End Sub

#End Region

    Public Sub OnCloseRequest(ByVal e As System.EventArgs)
        RaiseEvent Event_CloseRequest(Me, e)
    End Sub

#Region "Constructor"

    Sub New(ByVal store As Store.CStore)
        MyBase.new(store)

        ' AllowDrop is needed for the nodes' DragOver and DragDrop handlers to receive drops.
        AllowDrop = True

        HideSelection = False

        m_treenodeGlobalParent = New CTreeNode_L_Parent_Global(store, Me)
        m_treenodeLocalParent = New CTreeNode_L_Parent_Local(store, Me)
        m_treenodeScratchParent = New CTreeNode_L_Parent_Scratch(store, Me, "Scratch Shortcuts", EDeletable.No)

        ' The fixed folders must stay the first three top-level nodes, because
        ' ClearNonStandardLocationFolders removes everything after index 2.
        Nodes.Add(m_treenodeGlobalParent)
        Nodes.Add(m_treenodeLocalParent)
        Nodes.Add(m_treenodeScratchParent)


        p_ImageList = GenericUI.modGenericUI.g_ilViews

        ' Places a 14 by 14 close button 20 pixels from the right edge; Reformat keeps it there as
        ' the visible area changes.
        c_btnClose.Width = 14
        c_btnClose.Height = 14
        c_btnClose.Left = Width - 20
        c_btnClose.Top = 2

        Controls.Add(c_btnClose)

        UI_General.modContextMenus.g_contextmenustripScratchLocations.SetRef(Me)

        p_bShowLines = False

    End Sub
#End Region

#Region "Formating"

    Friend Overrides Sub Reformat()

        If c_btnClose Is Nothing = False Then
            c_btnClose.Top = 2
            ' Positions from the visible rectangle rather than Width, so the button stays in the
            ' top-right corner of what is shown.
            c_btnClose.Left = p_rectVisible.Right - 20
        End If

        MyBase.Reformat()

    End Sub

    Public Overrides Sub Event_VisibleRectangleChanged()
        Reformat()
    End Sub
#End Region


    Friend Sub BrowseTo(ByVal location As Reports.CTreeLink)

        m_store.OnLink(New general.CEventArgs_Link(Store.CommandAndArgIntoLink("open", location.m_sTreeAddress)))

    End Sub

    Friend Function AddScratch(ByVal eiid As Element.CEIID) As CLocID
        Dim sScratchName As String
        sScratchName = m_treenodeScratchParent.AddScratch(eiid)

        Return New CLocID(sScratchName, EShorlOC.Scratch)

    End Function

    Private Sub c_btnClose_Evant_Clicked(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_btnClose.Evant_Clicked
        OnCloseRequest(New EventArgs)
    End Sub


#Region "Properity: Reads"

    Private ReadOnly Property p_SelectedLNode() As CTreeNode_L
        Get
            ' The cast throws if the selected node is not a CTreeNode_L.
            Return CType(p_tnSelected, CTreeNode_L)
        End Get
    End Property


    Private ReadOnly Property p_SelectedLocationParentNode() As CTreeNode_L_Parent
        Get
            If p_tnSelected Is Nothing = False Then
                ' IsSubclassOf alone is enough here, because CTreeNode_L_Parent is MustInherit and
                ' cannot be the exact type of a node.
                If p_tnSelected.GetType.IsSubclassOf(GetType(CTreeNode_L_Parent)) Then
                    Return CType(p_tnSelected, CTreeNode_L_Parent)
                Else
                    Return Nothing
                End If
            Else
                Return Nothing
            End If
        End Get
    End Property

    Private ReadOnly Property p_SelectedLocationNode() As CTreeNode_L_Location
        Get
            If p_tnSelected Is Nothing = False Then
                ' Both checks are needed: a plain CTreeNode_L_Location is not a subclass of
                ' itself, while scratch locations are subclasses.
                If p_tnSelected.GetType.IsSubclassOf(GetType(CTreeNode_L_Location)) Or p_tnSelected.GetType.Equals(GetType(CTreeNode_L_Location)) Then
                    Return CType(p_tnSelected, CTreeNode_L_Location)
                Else
                    Return Nothing
                End If
            Else
                Return Nothing
            End If
        End Get
    End Property


#End Region


    Protected Overrides Sub OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs)
        MyBase.OnMouseDown(e)

        If m_bDisposed = False Then

            ReviewCmdEnablings()

        End If
    End Sub


    Public ReadOnly Property p_tnlSelected() As CTreeNode_L
        Get
            Return CType(SelectedNode, CTreeNode_L)
        End Get
    End Property


    ''' <summary>
    ''' Maps the selected node's flags to the four commands. For example, a location in any folder
    ''' enables only Delete, and a deletable scratch folder enables NewLocation, Clear and Delete.
    ''' With nothing selected, Clear and NewFolder are enabled, so Clear then removes the extra
    ''' folders.
    ''' </summary>
    Private Sub ReviewCmdEnablings()

        If m_CmdManagerLocations Is Nothing = False Then

            If m_CmdManagerLocations.p_bEnabled Then

                Dim eLCmds As mod_Locations.ELocationCmds = mod_Locations.ELocationCmds.None

                If p_tnlSelected Is Nothing = False Then

                    eLCmds = p_tnlSelected.p_LocationCmdsEnabled

                Else

                    eLCmds = eLCmds Or mod_Locations.ELocationCmds.Clear Or mod_Locations.ELocationCmds.NewFolder

                End If

                m_CmdManagerLocations.SetCmdEnableState(mod_Locations.ELocationCmds.Delete, CBool(eLCmds And mod_Locations.ELocationCmds.Delete))
                m_CmdManagerLocations.SetCmdEnableState(mod_Locations.ELocationCmds.NewLocation, CBool(eLCmds And mod_Locations.ELocationCmds.NewLocation))
                m_CmdManagerLocations.SetCmdEnableState(mod_Locations.ELocationCmds.Clear, CBool(eLCmds And mod_Locations.ELocationCmds.Clear))
                m_CmdManagerLocations.SetCmdEnableState(mod_Locations.ELocationCmds.NewFolder, CBool(eLCmds And mod_Locations.ELocationCmds.NewFolder))

            End If

        End If

    End Sub

    ''' <summary>
    ''' With a folder selected, only that folder's children are cleared; with no folder selected,
    ''' the extra top-level folders are removed instead.
    ''' </summary>
    Private Sub Cmd_ClearLocationFolder()

        If p_SelectedLocationParentNode Is Nothing = False Then

            p_SelectedLocationParentNode.ClearLocations_val()
        Else

            ClearNonStandardLocationFolders()

        End If


    End Sub


    ''' <summary>
    ''' A location is deleted through its own DeleteLocation, so scratch and database entries each
    ''' use their own path. A folder is removed only if it reports itself deletable.
    ''' </summary>
    Private Sub Cmd_Delete()

        If p_SelectedLocationNode Is Nothing = False Then

            p_SelectedLocationNode.DeleteLocation()

        ElseIf p_SelectedLocationParentNode Is Nothing = False Then

            If p_SelectedLocationParentNode.p_bIsDeletable Then

                ' Only top-level folders can be removed this way, because the removal is from
                ' Me.Nodes.
                Me.Nodes.Remove(p_SelectedLocationParentNode)

            End If
        End If

    End Sub

    Private Sub Cmd_NewScratchFolder()
        ' The counter is a per-instance Static local that never resets, so names go Scratch 1,
        ' Scratch 2 and so on, even after folders are deleted.
        Static s_iTempScratchCount As Int32 = 1

        AddScratchFolder("Scratch " & s_iTempScratchCount.ToString, Nothing, EDeletable.Yes)
        s_iTempScratchCount += 1

    End Sub

    Private Sub Cmd_NewLocation()

        Dim ptn As CTreeNode_L_Parent = p_SelectedLocationParentNode

        If ptn Is Nothing = False Then

            ' The browse dialog is modal; its result is used only on OK, and it is disposed either
            ' way.
            Dim dlg As New WGenericDlg_Browse_ForLocation(ptn.m_store, "ElBrowse")

            dlg.ShowDialog()

            If dlg.p_Result = UI_General.EGenericDlgResult.OK Then

                ptn.NewLocation(dlg.p_eiidSelected)

            End If
            dlg.Dispose()

        End If

    End Sub


    Public Sub DoCommand_Val(ByVal sID As String, ByVal CmdId As Integer, ByVal context As Object) Implements UI_Commands.ICmdHandler.DoCommand_Val

        ' Commands are ignored unless this tree has focus, so a shared command id does not act on
        ' a hidden panel.
        If general.FocusOn(Me) Then

            Select Case CmdId

                Case mod_Locations.ELocationCmds.Delete
                    Cmd_Delete()
                Case mod_Locations.ELocationCmds.NewLocation
                    Cmd_NewLocation()

                Case mod_Locations.ELocationCmds.Clear
                    Cmd_ClearLocationFolder()

                Case mod_Locations.ELocationCmds.NewFolder
                    Cmd_NewScratchFolder()

                Case Else
                    general.gStop()

            End Select

        End If

    End Sub


    Public ReadOnly Property p_sWinName() As String Implements UI_Commands.ICmdHandler.p_sWinName
        Get
            Return MyBase.p_sWinName
        End Get
    End Property

#Region "All Locations"

    Friend Sub ClearNonStandardLocationFolders()

        ' Removes index 3 repeatedly until only the three fixed folders remain; a tree with three
        ' or fewer nodes is left as it is.
        While Nodes.Count > 3
            Nodes.Remove(Nodes.Item(3))
        End While

    End Sub

    ''' <summary>
    ''' Empties the three fixed folders and resets their sync versions, then drops all extra
    ''' folders.
    ''' </summary>
    Friend Sub ClearLocations()

        m_treenodeGlobalParent.Clear()
        m_treenodeLocalParent.Clear()
        m_treenodeScratchParent.Clear()

        ClearNonStandardLocationFolders()

    End Sub


#End Region

End Class


End Namespace
