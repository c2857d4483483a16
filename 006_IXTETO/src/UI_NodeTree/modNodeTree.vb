' Holds node-tree constants, the shared tree image list and helpers that build node ids. The
' module constructor loads six icons into g_imglistTree and sets each k_imgind field to the
' position its icon was added at. An element's node id is its eiid's local instance key, and
' RcldAndEiidToNodeId puts the list definition's node id in front of it.
Imports IXTETO.Store
Imports IXTETO.Element
Imports IXTETO.UI_Commands
Namespace UI_NodeTree
    Friend Module modNodeTree
        Friend Const k_sCheckType_NodeTree As String = "NodeTree"
        Friend k_sTreeNodeType_None As String = "none"
        Friend k_sTreeNodeType_Single As String = "single" 'This is the element instance within the grid
        Friend k_sTreeNodeType_EmptySoloRef As String = "emptysoloref"
        Friend k_sTreeNodeType_SubList As String = "sublist"
        Friend k_sTreeNodeType_Button As String = "button"

        Friend g_imglistTree As New System.Windows.Forms.ImageList
        Friend k_imgind_Tree_Element As Integer
        Friend k_imgind_Tree_Element_Committed As Integer
        Friend k_imgind_Tree_SubList As Integer
        Friend k_imgind_Tree_EmptySoloRef As Integer
        Friend k_imgind_Tree_Shortcut As Integer
        Friend k_imgind_Tree_Shortcut_committed As Integer
        Friend Const k_sCmdMngrID_TreeViewEditor As String = "TreeViewEditor"
        Friend Const k_sEiidDescriptorFormat As String = "EiidDescriptor"
        ''' <summary>
        ''' Holds the type uid, record and unique id of the element passed to SelectNewSubElement,
        ''' overwriting any earlier value.
        ''' </summary>
        Friend m_refNewlyCreated As CERef

        Friend Sub SelectNewSubElement(ByVal eiidNew As CEIID)
            m_refNewlyCreated = New CERef(eiidNew.p_uidEt, eiidNew.p_iRec, eiidNew.p_iUniqueID)
        End Sub

        ''' <summary>
        ''' Each index field is set to the position its icon takes in the order Images.Add runs (0
        ''' to 5), so reordering the adds without changing the numbers would show the wrong icons.
        ''' Image.FromFile raises an error if an icon file is missing.
        ''' </summary>
        Sub New()
            k_imgind_Tree_Element = 0
            g_imglistTree.Images.Add(System.Drawing.Image.FromFile(IXTETO.general.modGeneral.g_sIconPath() & "/Element_Instance.ico"))
            k_imgind_Tree_SubList = 1
            g_imglistTree.Images.Add(System.Drawing.Image.FromFile(IXTETO.general.modGeneral.g_sIconPath() & "/Element_List_Folder.ico"))
            k_imgind_Tree_EmptySoloRef = 2
            g_imglistTree.Images.Add(System.Drawing.Image.FromFile(IXTETO.general.modGeneral.g_sIconPath() & "/EmptySoloRef.ico"))
            k_imgind_Tree_Shortcut = 3
            g_imglistTree.Images.Add(System.Drawing.Image.FromFile(IXTETO.general.modGeneral.g_sIconPath() & "/MetaRef.ico"))

            k_imgind_Tree_Element_Committed = 4
            g_imglistTree.Images.Add(System.Drawing.Image.FromFile(IXTETO.general.modGeneral.g_sIconPath() & "/Element_Instance_Committed.ico"))
            k_imgind_Tree_Shortcut_committed = 5
            g_imglistTree.Images.Add(System.Drawing.Image.FromFile(IXTETO.general.modGeneral.g_sIconPath() & "/MetaRef_committed.ico"))


        End Sub

        ''' <summary>
        ''' Attaches four command groups to the single shared tree view context menu, in the order
        ''' Edit, ElementManageemnt, Search, SubTable.
        ''' </summary>
        Friend Sub InitNodeEiidTreeContextMenu(ByVal store As CStore, ByVal cmr As CCmdManager_Repository)
            cmr.InitToolStrip(store, "Edit", IXTETO.UI_General.modContextMenus.g_contextmenustripTreeView)
            cmr.InitToolStrip(store, "ElementManageemnt", IXTETO.UI_General.modContextMenus.g_contextmenustripTreeView)
            cmr.InitToolStrip(store, k_sCmdMngrID_Search, IXTETO.UI_General.modContextMenus.g_contextmenustripTreeView)
            cmr.InitToolStrip(store, k_sCmdMngrId_SubTable, IXTETO.UI_General.modContextMenus.g_contextmenustripTreeView)
        End Sub
        Friend Function EiidToNodeId(ByVal eiid As CEIID) As String
            Return eiid.p_sLocalInstKey
        End Function

        ''' <summary>
        ''' The two ids are joined with no separator, so a list node id "L" and local key "K" give
        ''' "LK".
        ''' </summary>
        Friend Function RcldAndEiidToNodeId(ByVal rcld As CRecursiveCompListDef, ByVal eiid As CEIID) As String
            Return rcld.p_sNodeId & EiidToNodeId(eiid)
        End Function


    End Module
End Namespace
