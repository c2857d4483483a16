' Holds the generic UI's shared state and helpers: one image list whose icons are loaded in the
' module constructor, with each icon's index stored into globals across several modules, plus
' string ids for edit controls, command managers and menus. RegisterCmdManagers builds six command
' managers, draws most of their icons from that list and registers them in a repository.
' InitializeSheetContextMenu then fills the sheet context menu using the ids of two of them.
' MakeBindableEditControl picks an edit control name from a property definition's data type and
' builds the control through GetBoundEditControl. The file helpers show an open or save dialog
' seeded from a remembered registry path, open a stream on the chosen file and store the path back
' on success.
Imports IXTETO.calc
Imports IXTETO.general

Namespace GenericUI
    Friend Module modGenericUI

#Region "Various global constants and application level common data."

        ''' <summary>
        ''' Created and filled in Sub New. Every image index global set there is a position in this
        ''' list, and every command manager built in RegisterCmdManagers draws its icons from it
        ''' except Browse.
        ''' </summary>
        Friend g_ilViews As ImageList

        Friend Const k_sWinName_FakeFileDialog As String = "FakeFileDialog"

#End Region

#Region "Constants for EditControl registation at the GenericUI app Level."

        ' These are the mappings from a string identifier to a particular class.
        Friend Const k_sEditControlName_Simple As String = "simple"
        ''' <summary>
        ''' Only "simple", "agrref", "rtf" and "file" have a case in GetBoundEditControl. Any other
        ''' name passed there reaches gStop and then returns Nothing.
        ''' </summary>
        Friend Const k_sEditControlName_AgrRef As String = "agrref"
        Friend Const k_sEditControlName_Input_AgrRef As String = "agrref_in"
        Friend Const k_sEditControlName_RTF As String = "rtf"
        ''' <summary>
        ''' The stored value is "staigthtext" exactly as written, so any lookup by string must use
        ''' that same spelling.
        ''' </summary>
        Friend Const k_sEditControlName_StraightText As String = "staigthtext"
        Friend Const k_sEditControlName_File As String = "file"

        Friend Const k_sRegKey_Template_Dir As String = "RegKey_Template"

#End Region

#Region "Object definitions for reserved and idential services for data structure to associate with the NomadID of the nomad."

        Friend Const k_idObjDef_Page As Long = -200000
        Friend Const k_sObjDef_Page As String = "View"
        Friend Const k_sObjDef_PageHost As String = "ViewBoundTo"

        Friend Const k_sNameObjDef_ViewContext As String = "ViewContext"
        Friend Const k_idObjDef_ViewContext As Long = -2346345494850099

#End Region

#Region "Named Expression Names"

        ''' <summary>
        ''' Used as the registry value name under which Att_GetFileStreamFromUser remembers the last
        ''' opened or saved path, and from which the next dialog takes its starting folder.
        ''' </summary>
        Friend Const k_sRegKey_LastFilePath As String = "LastFilePath"

        Friend Const k_stag_HiddenField As String = "HiddenField"
        Friend Const k_stag_InitToDbId As String = "InitToDbId"
        Friend Const k_stag_InitToOwnId As String = "InitToOwnId"

#End Region

#Region "Register CmdManagers"

        ''' <summary>
        ''' Used as the view sheet manager's id in RegisterCmdManagers, and again by
        ''' InitializeSheetContextMenu to find that manager.
        ''' </summary>
        Friend Const k_sCmdMngrID_View As String = "ViewSheet"
        Friend Const k_sCmdMngrID_ElementGrid As String = "ElementGrid"
        Friend Const k_sCmdMngrID_SpinTable As String = "SpinTable"
        Friend Const k_sCmdMngrID_Browse As String = "Browse"
        Friend Const k_sCmdMngrID_ElementManageemnt As String = "ElementManageemnt"
        ''' <summary>
        ''' Used as the id of the "View Line" command manager and again by
        ''' InitializeSheetContextMenu, so the two places must stay in step.
        ''' </summary>
        Friend Const k_sCmdMngr_PageParasElement As String = "PageParasElement"

#End Region

#Region "Register Application Level images"

        Friend g_iImgIndex_List As Integer
        Friend g_iImgIndex_Refresh As Integer
        Friend g_iImgIndex_AutoRecalc As Integer

        Friend g_iImgIndex_Propeties As Integer

        Friend g_iImg_ElementInsert As Integer
        Friend g_iImg_ElementDelete As Integer
        Friend g_iImg_ElementInsertFromDisk As Integer
        Friend g_iImg_ElementCopyToDisk As Integer
        Friend g_iImg_ElementBrowseTo As Integer
        Friend g_iImg_ElementAddToLocationsMenu As Integer
        Friend g_iImg_ElementAddToScratch As Integer
        Friend g_iImg_ElementAddDataField As Integer
        Friend g_iImg_ElementAddSublist As Integer

        Friend g_imgINSERT_BLANK As Integer
        Friend g_imgINSERT_FROM_DISK As Integer

        ''' <summary>
        ''' Evaluated once when the module is initialised, so it starts as the primary screen until
        ''' something assigns another.
        ''' </summary>
        Friend g_DialogScreen As Screen = Screen.PrimaryScreen

        Friend g_iImg_Table_new As Integer
        Friend g_iImg_Table_Properties As Integer
        Friend g_iImg_Table_Delete As Integer

#End Region

#Region "Menu Ids"

        Friend Const k_sMenuId_System As String = "System"
        Friend Const k_sMenuId_Edit As String = "Edit"
        Friend Const k_sMenuId_Element As String = "Row"
        Friend Const k_sMenuId_Tools As String = "Tools"
        Friend Const k_sMenuId_Help As String = "Help"
        Friend Const k_sMenuId_View As String = "View"
        Friend Const k_sSubMenu_ViewMode As String = "ViewMode"
        Friend Const k_sMenuId_Text As String = "Text"

        Friend Const k_sCmdMngrId_System As String = "System"
        Friend Const k_sCmdMngrId_Print As String = "Print"
        Friend Const k_sCmdMngrId_Recalc As String = "Print"
        Friend Const k_sCmdMngrId_Tools As String = "Tools"
        Friend Const k_sCmdMngrId_Help As String = "Help"

#End Region

        ''' <summary>
        ''' Module constructor: runs once, before any member of this module is first used. It calls
        ''' UI_calc.modUICalc.Init first and then loads every icon. Each index is assigned just
        ''' before the Add that fills that position, so an index equals the number of images added
        ''' before it. Inserting, removing or reordering an Add means renumbering every index after
        ''' it. Image.FromFile throws if an icon file is missing, and the whole module then fails to
        ''' initialise.
        ''' </summary>
        Sub New()
            UI_calc.modUICalc.Init()
            g_ilViews = New ImageList()

            ' Indices 0 to 11 go into [Global] for filter, column, sort and view commands.
            [Global].g_iImgIndex_FilterCols = 0
            g_ilViews.Images.Add(Image.FromFile(g_sIconPath() & "/ColFilters.ico"))
            [Global].g_iImgIndex_FilterTerm = 1
            g_ilViews.Images.Add(Image.FromFile(g_sIconPath() & "/TermFilter.ico"))
            [Global].g_iImgIndex_EditFilterTerm = 2
            g_ilViews.Images.Add(Image.FromFile(g_sIconPath() & "/EditTermFilter.ico"))
            [Global].g_iImgIndex_Refilter = 3
            g_ilViews.Images.Add(Image.FromFile(g_sIconPath() & "/RedoFilters.ico"))
            [Global].g_iImgIndex_ColumnHide = 4
            g_ilViews.Images.Add(Image.FromFile(g_sIconPath() & "/ColumnHide.ico"))
            [Global].g_iImgIndex_ColumnLeft = 5
            g_ilViews.Images.Add(Image.FromFile(g_sIconPath() & "/ColumnLeft.ico"))
            [Global].g_iImgIndex_ColumnRight = 6
            g_ilViews.Images.Add(Image.FromFile(g_sIconPath() & "/ColumnRight.ico"))
            [Global].g_iImgIndex_Resort = 7
            g_ilViews.Images.Add(Image.FromFile(g_sIconPath() & "/SortReapply.ico"))
            [Global].g_iImgIndex_ViewNew = 8
            g_ilViews.Images.Add(Image.FromFile(g_sIconPath() & "/ViewNew.ico"))
            [Global].g_iImgIndex_ViewUpdate = 9
            g_ilViews.Images.Add(Image.FromFile(g_sIconPath() & "/ViewUpdate.ico"))
            [Global].g_iImgIndex_ViewReaply = 10
            g_ilViews.Images.Add(Image.FromFile(g_sIconPath() & "/ViewReaply.ico"))
            [Global].g_iImgIndex_ViewDelete = 11
            g_ilViews.Images.Add(Image.FromFile(g_sIconPath() & "/ViewDelete.ico"))
            ' Clause icons go to UI_Clause.modClause globals. The view line command manager in
            ' RegisterCmdManagers reads indices 13, 14, 15 and 20 back through UI_Clause.
            UI_Clause.modClause.g_iImgIndex_ClauseNew_FieldDef = 12
            g_ilViews.Images.Add(Image.FromFile(g_sIconPath() & "/ClauseNew_FieldDef.ico"))
            UI_Clause.modClause.g_iImgIndex_ClauseDelete = 13
            g_ilViews.Images.Add(Image.FromFile(g_sIconPath() & "/ClauseDelete.ico"))
            UI_Clause.modClause.g_iImgIndex_ClauseUp = 14
            g_ilViews.Images.Add(Image.FromFile(g_sIconPath() & "/ClauseUp.ico"))
            UI_Clause.modClause.g_iImgIndex_ClauseDown = 15
            g_ilViews.Images.Add(Image.FromFile(g_sIconPath() & "/ClauseDown.ico"))
            ' Row icons go to modRow globals, interleaved with clause and column indices; the
            ' numbering follows insertion order only.
            modRow.g_iImgIndex_RowDelete = 16
            g_ilViews.Images.Add(Image.FromFile(g_sIconPath() & "/RowDelete.ico"))
            modRow.g_iImgIndex_RowNew = 17
            g_ilViews.Images.Add(Image.FromFile(g_sIconPath() & "/RowNew.ico"))
            modRow.g_iImgIndex_RowUp = 18
            g_ilViews.Images.Add(Image.FromFile(g_sIconPath() & "/RowUp.ico"))
            modRow.g_iImgIndex_RowDown = 19
            g_ilViews.Images.Add(Image.FromFile(g_sIconPath() & "/RowDown.ico"))
            UI_Clause.modClause.g_iImgIndex_ClauseProperties = 20
            g_ilViews.Images.Add(Image.FromFile(g_sIconPath() & "/ClauseProperties.ico"))
            [Global].g_iImgIndex_ColumnNew_FieldDef = 21
            g_ilViews.Images.Add(Image.FromFile(g_sIconPath() & "/columnnew_FieldDef.ico"))
            [Global].g_iImgIndex_ColumnProperties = 22
            g_ilViews.Images.Add(Image.FromFile(g_sIconPath() & "/columnProperties.ico"))
            modRow.g_iImgIndex_RowProperties = 23
            g_ilViews.Images.Add(Image.FromFile(g_sIconPath() & "/RowProperties.ico"))
            [Global].g_iImgIndex_EditElementType = 24
            g_ilViews.Images.Add(Image.FromFile(g_sIconPath() & "/EditElementType.ico"))
            ' Indices 25 to 27 feed the Cut, Copy and Paste commands of the edit manager built in
            ' RegisterCmdManagers.
            modEdit.g_ImdIndex_Edit_Cut = 25
            g_ilViews.Images.Add(Image.FromFile(g_sIconPath() & "/Cut.ico"))
            modEdit.g_ImdIndex_Edit_Copy = 26
            g_ilViews.Images.Add(Image.FromFile(g_sIconPath() & "/Copy.ico"))
            modEdit.g_ImdIndex_Edit_Paste = 27
            g_ilViews.Images.Add(Image.FromFile(g_sIconPath() & "/Paste.ico"))
            ' Indices 28 to 34 are this module's own element command icons. Index 29 is the icon
            ' used by the Delete Row command.
            g_iImg_ElementInsert = 28
            g_ilViews.Images.Add(Image.FromFile(g_sIconPath() & "/ElementNew.ico"))
            g_iImg_ElementDelete = 29
            g_ilViews.Images.Add(Image.FromFile(g_sIconPath() & "/ElementDelete.ico"))
            g_iImg_ElementInsertFromDisk = 30
            g_ilViews.Images.Add(Image.FromFile(g_sIconPath() & "/ElementFromDisk.ico"))
            g_iImg_ElementCopyToDisk = 31
            g_ilViews.Images.Add(Image.FromFile(g_sIconPath() & "/ElementToDisk.ico"))
            g_iImg_ElementBrowseTo = 32
            g_ilViews.Images.Add(Image.FromFile(g_sIconPath() & "/MetaRef.ico"))
            g_iImg_ElementAddToLocationsMenu = 33
            g_ilViews.Images.Add(Image.FromFile(g_sIconPath() & "/ElementAddToLocation.ico"))
            g_iImg_ElementAddToScratch = 34
            g_ilViews.Images.Add(Image.FromFile(g_sIconPath() & "/ElementAddToScratch.ico"))
            ' Index 35 loads the same ElementNew.ico file as index 28, but as a separate entry in
            ' the list.
            g_imgINSERT_BLANK = 35
            g_ilViews.Images.Add(Image.FromFile(g_sIconPath() & "/ElementNew.ico"))
            g_imgINSERT_FROM_DISK = 36
            g_ilViews.Images.Add(Image.FromFile(g_sIconPath() & "/ElementNew_FromDisk.ico"))
            [Global].g_iImgIndex_SortProperties = 37
            g_ilViews.Images.Add(Image.FromFile(g_sIconPath() & "/SortProperties.ico"))
            [Global].g_iImgIndex_ClearSorts = 38
            g_ilViews.Images.Add(Image.FromFile(g_sIconPath() & "/SortClear.ico"))
            g_iImgIndex_List = 39
            g_ilViews.Images.Add(Image.FromFile(g_sIconPath() & "/foldersmall.ico"))
            g_iImgIndex_Refresh = 40
            g_ilViews.Images.Add(Image.FromFile(g_sIconPath() & "/Refresh.ico"))
            g_iImgIndex_AutoRecalc = 41
            g_ilViews.Images.Add(Image.FromFile(g_sIconPath() & "/AutoRecalc.ico"))
            [Global].g_iImgIndex_Find = 42
            g_ilViews.Images.Add(Image.FromFile(g_sIconPath() & "/Find.ico"))
            [Global].g_iImgIndex_FindNext = 43
            g_ilViews.Images.Add(Image.FromFile(g_sIconPath() & "/FindNext.ico"))
            UI_Clause.modClause.g_iImgIndex_ClauseNew_SubList = 44
            g_ilViews.Images.Add(Image.FromFile(g_sIconPath() & "/ClauseNew_Sublist.ico"))
            UI_Clause.modClause.g_iImgIndex_ClauseNew_V_Calc = 45
            g_ilViews.Images.Add(Image.FromFile(g_sIconPath() & "/ClauseNew_V_Calc.ico"))
            UI_Clause.modClause.g_iImgIndex_ClauseNew_V_List = 46
            g_ilViews.Images.Add(Image.FromFile(g_sIconPath() & "/ClauseNew_V_List.ico"))
            [Global].g_iImgIndex_ColumnNew_V_Calc = 47
            g_ilViews.Images.Add(Image.FromFile(g_sIconPath() & "/columnnew_V_Calc.ico"))
            g_iImgIndex_Propeties = 48
            g_ilViews.Images.Add(Image.FromFile(g_sIconPath() & "/properties.ico"))
            g_iImg_ElementAddDataField = 49
            g_ilViews.Images.Add(Image.FromFile(g_sIconPath() & "/Type_AddDataField.ico"))
            g_iImg_ElementAddSublist = 50
            g_ilViews.Images.Add(Image.FromFile(g_sIconPath() & "/Type_AddSublist.ico"))
            ' Index 53 is the last one, so the list ends up holding 54 images. A new icon appended
            ' after this line would take index 54.
            g_iImg_Table_new = 51
            g_ilViews.Images.Add(Image.FromFile(g_sIconPath() & "/Table_new.ico"))
            g_iImg_Table_Properties = 52
            g_ilViews.Images.Add(Image.FromFile(g_sIconPath() & "/Table_Properties.ico"))
            g_iImg_Table_Delete = 53
            g_ilViews.Images.Add(Image.FromFile(g_sIconPath() & "/Table_Delete.ico"))
        End Sub

        ''' <summary>
        ''' Builds six command managers and registers each with cmr: Browse, Edit, Find, View Sheet,
        ''' Element Management and View Line. Four of them are also handed back through the ByRef
        ''' parameters. Browse and View Line can be reached only through the repository. The integer
        ''' after each caption, the image index, the command type and the shortcut are passed
        ''' straight to aAddCommand. An image index of -1 is used for commands that are given no
        ''' icon from the list.
        ''' </summary>
        Friend Sub RegisterCmdManagers( _
                    ByVal store As Store.CStore, _
                    ByVal cmr As UI_Commands.CCmdManager_Repository, _
                    ByRef cmViewSheet As UI_Commands.CCmdManager, _
                    ByRef cmEdit As UI_Commands.CCmdManager, _
                    ByRef cmFind As UI_Commands.CCmdManager, _
                    ByRef cmElementManageemnt As UI_Commands.CCmdManager)

            ' Reused for the two managers not returned to the caller: first Browse, then View
            ' Line.
            Dim cm As UI_Commands.CCmdManager

            ' Browse (Goto) Commands...
            cm = New UI_Commands.CCmdManager(UI_General.g_imglist, k_sCmdMngrID_Browse, _
                             "Navigation", GetType(ECmdSplitPane))
            With cm
                .aAddCommand("Go to", 2, UI_General.k_idImg_Goto, UI_Commands.ECmdType.Click, Keys.Control + Keys.G, "")
                .aAddCommand("Go Back", 0, UI_General.k_idImg_GoBack, UI_Commands.ECmdType.Click, Keys.Control + Keys.B, "")
                .aAddCommand("Go Forward", 1, UI_General.k_idImg_GoForward, UI_Commands.ECmdType.Click, Keys.Control + Keys.H, "")
                .AddSeparator("")

            End With
            cmr.RegisterCmdManager(cm, "")

            ' Edit Commands...

            cmEdit = New UI_Commands.CCmdManager(g_ilViews, k_sMenuId_Edit, k_sMenuId_Edit, GetType(EEditCmds))
            With cmEdit
                .aAddCommand("Cut", 0, g_ImdIndex_Edit_Cut, UI_Commands.ECmdType.Click, Keys.Control + Keys.X, "")
                .aAddCommand("Copy", 1, g_ImdIndex_Edit_Copy, UI_Commands.ECmdType.Click, Keys.Control + Keys.C, "")
                .aAddCommand("Paste", 2, g_ImdIndex_Edit_Paste, UI_Commands.ECmdType.Click, Keys.Control + Keys.V, "")
                .AddSeparator("")

            End With
            cmr.RegisterCmdManager(cmEdit, "")

            ' Find shares the EEditCmds type with Edit but is a separate manager. Its own command
            ' numbers 0 and 1 therefore sit alongside Cut and Copy's 0 and 1 without being in the
            ' same manager.
            cmFind = New UI_Commands.CCmdManager(g_ilViews, "Find", "Find", GetType(EEditCmds))
            With cmFind
                .aAddCommand("Find", 0, g_iImgIndex_Find, UI_Commands.ECmdType.Click, Keys.Control + Keys.F, "")
                .aAddCommand("Find Next", 1, g_iImgIndex_FindNext, UI_Commands.ECmdType.Click, Keys.Control + Keys.F4, "")
                .AddSeparator("")

            End With
            cmr.RegisterCmdManager(cmFind, "")

            ' View Sheet Commands

            cmViewSheet = New UI_Commands.CCmdManager(g_ilViews, k_sCmdMngrID_View, "View Management", GetType(ECmds_View))
            With cmViewSheet
                .aAddCommand("Normal Mode", 0, -1, UI_Commands.ECmdType.Toggle, Keys.None, "")
                .aAddCommand("Design Mode - Views Only", 1, -1, UI_Commands.ECmdType.Toggle, Keys.None, "")
                .aAddCommand("Design Mode - Views and Storage", 2, -1, UI_Commands.ECmdType.Toggle, Keys.None, "")
                ' Sets the entry numbered 0, the "Normal Mode" toggle added just above with 0, to
                ' True before the manager is registered.
                cmViewSheet(0) = True
                .AddSeparator("")
                ' Adds a help entry numbered 3 that points at the views introduction help link,
                ' with EEnableType.GlobalHelp.
                .AddHelpMenuItem(store, UI_Help.modHelp.k_linkdescHelpLink_Views_Itro, 3, "", UI_Commands.EEnableType.GlobalHelp)
                .AddSeparator("")

            End With
            cmr.RegisterCmdManager(cmViewSheet, "")

            ' Element Management Commands

            cmElementManageemnt = New UI_Commands.CCmdManager(g_ilViews, k_sCmdMngrID_ElementManageemnt, k_sMenuId_Element, GetType(EElementManagementCmds))
            With cmElementManageemnt
                .aAddCommand("Delete Row", 0, g_iImg_ElementDelete, UI_Commands.ECmdType.Click, Keys.Delete, "")
                .aAddCommand("Freeze Row(s)", 1, -1, UI_Commands.ECmdType.Click, Keys.None, "")
                .aAddCommand("Un-Freeze Row(s)", 2, -1, UI_Commands.ECmdType.Click, Keys.None, "")
                .aAddCommand("Insert Blank Row", 3, -1, UI_Commands.ECmdType.Click, Keys.Control + Keys.N, "")
            End With
            cmr.RegisterCmdManager(cmElementManageemnt, "")

            ' The View Line commands are numbered 115 to 121, not in listing order: Properties is
            ' 118, Delete 115, Shift Up 116. Delete uses Shift+Delete, while the element manager's
            ' Delete Row already holds the bare Delete key.
            cm = New UI_Commands.CCmdManager(g_ilViews, k_sCmdMngr_PageParasElement, "View Line", GetType(EInstanceCommands))
            With cm
                .AddSeparator("")
                .aAddCommand("Properties", 118, UI_Clause.g_iImgIndex_ClauseProperties, UI_Commands.ECmdType.Click, Keys.Control + Keys.P, "")
                .aAddCommand("Delete", 115, UI_Clause.g_iImgIndex_ClauseDelete, UI_Commands.ECmdType.Click, Keys.Shift + Keys.Delete, "")
                .aAddCommand("Minimize", 119, -1, UI_Commands.ECmdType.Toggle, Keys.Control + Keys.M, "")
                .aAddCommand("Maximize All.", 120, -1, UI_Commands.ECmdType.Click, Keys.Shift + Keys.Control + Keys.M, "")
                .AddSeparator("")
                .aAddCommand("Autosize", 121, -1, UI_Commands.ECmdType.Toggle, Keys.None, "")
                .aAddCommand("Shift Up", 116, UI_Clause.g_iImgIndex_ClauseUp, UI_Commands.ECmdType.Click, Keys.Alt + Keys.Up, "")
                .aAddCommand("Shift Down", 117, UI_Clause.g_iImgIndex_ClauseDown, UI_Commands.ECmdType.Click, Keys.Alt + Keys.Down, "")
            End With
            ' This is the only registration that passes "focus" as the second argument; every
            ' other manager here passes an empty string.
            cmr.RegisterCmdManager(cm, "focus")

        End Sub

        ''' <summary>
        ''' Fills the shared sheet context menu strip from two managers registered by
        ''' RegisterCmdManagers, looked up by id: first View Line, then View Sheet.
        ''' </summary>
        Friend Sub InitializeSheetContextMenu( _
                    ByVal store As Store.CStore, _
                    ByVal cmr As UI_Commands.CCmdManager_Repository)
            cmr.InitToolStrip(store, k_sCmdMngr_PageParasElement, UI_General.modContextMenus.g_contextmenustripSheet)
            cmr.InitToolStrip(store, k_sCmdMngrID_View, UI_General.modContextMenus.g_contextmenustripSheet)
        End Sub

        ' Returns the name of the default edit control for the given PropDef type.
        Public Function GetDefaultEditControlName(ByVal store As Store.CStore, ByVal pdBound As IXTETO.calc.IPropDef) As String

            Dim et As Element.CElementType
            Dim BTM As Store.CBespokeTypeManager

            ' Maps the bound property's data type to an edit control name. The scalar types and
            ' ObjCollection give "simple", and AggReference gives "agrref". CompRefSolo asks the
            ' bespoke type manager registered for the referenced element type. If that element
            ' type or its manager is absent, control falls through to return "". Any other data
            ' type calls gStop and also returns "". For example, a Str property yields "simple".
            Select Case pdBound.p_dt
                Case _
                    EDataType.Bool, EDataType.D8, EDataType.Enumeration, EDataType.Int, EDataType.Float, _
                    EDataType.Str, EDataType.Duration, EDataType.ObjCollection

                    Return k_sEditControlName_Simple

                Case EDataType.AggReference

                    Return k_sEditControlName_AgrRef

                Case EDataType.CompRefSolo

                    ' Resolves the referenced object definition to an element type. Its m_uid is
                    ' the key under which a bespoke type manager is looked up.
                    et = Element.modElement.ObjDefToElementType(pdBound.p_RefObjDef)
                    If Not et Is Nothing Then
                        BTM = store.GetRegisteredBespokeTypeManager(et.m_uid)
                        If Not BTM Is Nothing Then
                            Return BTM.GetDefaultBoundEditControlName()
                        End If
                    End If

                Case Else
                    gStop()
            End Select

            Return ""

        End Function

        ''' <summary>
        ''' Chooses the access mode and builds the edit control named by sEditControlType. The
        ''' result can be Nothing, for example for "rtf" outside a paragraph context, so callers
        ''' must allow for it.
        ''' </summary>
        Public Function GetBoundEditControl( _
                                        ByVal store As Store.CStore, _
                                        ByVal env As IXTETO.calc.IEnv, _
                                        ByVal sEditControlType As String, _
                                        ByVal pdBound As IXTETO.calc.IPropDef, _
                                        ByVal sTypedFormat As String, _
                                        ByVal bs As System.Windows.Forms.BorderStyle, _
                                        ByVal EditContext As EEditContext _
                                        ) _
                                As CEditControl_BoundRef

            ' Starts as read/write. With no pdBound it stays read/write, and no flag or permission
            ' check is made.
            Dim eam As EAccessMode = EAccessMode.AccessReadWrite

            If Not pdBound Is Nothing Then
                ' Read-only is chosen if the OnlyRead bit is set in p_Flags, or if the store does
                ' not affirm data write permission. The permission check is asked not to review
                ' with the user. Because Or evaluates both sides, the permission check runs even
                ' when the flag alone already decides. Example: flags containing OnlyRead give a
                ' nonzero And, so Not(… = 0) is True and eam becomes read-only.
                If Not (pdBound.p_Flags And EPropDefFlags.OnlyRead) = 0 Or Not store.AffirmWritePermissions(UI_User.EUserPermissions.Data, IXTETO.Store.CStore.EReviewWithUser.No) Then
                    eam = EAccessMode.AccessReadOnly
                End If

            End If
            ' Only "simple" receives pdBound as it is. The agrref, rtf and file controls receive
            ' it converted by PropDefToFieldDef. sTypedFormat reaches only the simple and agrref
            ' controls, and env reaches only the agrref control.
            Select Case sEditControlType
                Case k_sEditControlName_Simple
                    Return New CEditControl_BoundRef_Simple(store, pdBound, sTypedFormat, bs, eam)

                Case k_sEditControlName_AgrRef
                    Return New IXTETO.UI_Ref.CEditControl_BoundRef_AgrRef(store, env, Element.modElement.PropDefToFieldDef(pdBound), bs, eam, sTypedFormat)

                Case k_sEditControlName_RTF
                    ' Rich text is built only in a paragraph context. A column context, like any
                    ' other context, yields Nothing.
                    Select Case EditContext
                        Case EEditContext.Col
                            Return Nothing
                        Case EEditContext.Para
                            Return New IXTETO.UI_DocText.CEditControl_BoundRef_DocText(store, Element.modElement.PropDefToFieldDef(pdBound), bs, eam)
                        Case Else
                            Return Nothing
                    End Select

                Case k_sEditControlName_File
                    Return New IXTETO.UI_File.CEditControl_BoundRef_File(store, Element.modElement.PropDefToFieldDef(pdBound), bs, eam)

                Case Else
                    gStop()
            End Select

            Return Nothing

        End Function

        ''' <summary>
        ''' When sEditControlType is given it overrides the default, and pdBound may then be
        ''' Nothing. When it is empty, pdBound is asserted non-null and the name comes from
        ''' GetDefaultEditControlName. The asserted non-empty name then goes to GetBoundEditControl,
        ''' whose Nothing result is returned unchanged.
        ''' </summary>
        Friend Function MakeBindableEditControl( _
                                ByVal store As Store.CStore, _
                                ByVal env As IXTETO.calc.IEnv, _
                                ByVal pdBound As IXTETO.calc.IPropDef, _
                                ByVal sTypedFormat As String, _
                                ByVal bs As System.Windows.Forms.BorderStyle, _
                                ByVal EditContext As EEditContext, _
                                Optional ByVal sEditControlType As String = "" _
                                ) _
                            As CEditControl_BoundRef

            Dim sEditControlTypeName As String

            If sEditControlType = "" Then
                gAssert(Not pdBound Is Nothing, "")
                sEditControlTypeName = GetDefaultEditControlName(store, pdBound)

            Else
                sEditControlTypeName = sEditControlType
            End If
            gAssert(Not sEditControlTypeName = "", "")

            Dim ecRet As CEditControl_BoundRef = GetBoundEditControl(store, env, sEditControlTypeName, pdBound, sTypedFormat, bs, EditContext)
            Return ecRet

        End Function

        ''' <summary>
        ''' Chooses both the dialog built in GetStandardFileNameFromUser and the FileMode used in
        ''' Att_GetFileStreamFromUser.
        ''' </summary>
        Public Enum EFileStreamType
            Read
            Write
        End Enum
        ''' <summary>
        ''' Shows an open or save dialog and returns the chosen path, or "" when the user cancels.
        ''' An empty result is the cancel signal that Att_GetFileStreamFromUser tests for.
        ''' </summary>
        Public Function GetStandardFileNameFromUser( _
                            ByVal sAdditionalFileExtensionFilters As String, _
                            ByVal sRegKey As String, ByVal FileStreamType As EFileStreamType, _
                            ByVal formParent As System.Windows.Forms.Form, _
                            Optional ByVal sName As String = "") _
                                As String

            Dim fd As CFileDialog
            ' "All" always comes first in the filter list. Extra filters are appended after a "|"
            ' and must themselves be description|pattern pairs. For example, "Text(*.txt)|*.txt"
            ' gives "All(*.*)|*.*|Text(*.txt)|*.txt".
            Dim sFilters As String = "All(*.*)|*.*"
            If sAdditionalFileExtensionFilters <> "" Then
                sFilters &= "|" & sAdditionalFileExtensionFilters
            End If

            Dim sFilePathPrevious As String
            sFilePathPrevious = ""
            ' Reads the remembered path from the application's general registry section. If no
            ' value is stored yet, it defaults to the user's app data path. With an empty sRegKey
            ' the lookup is skipped and the path stays "".
            If Not sRegKey = "" Then
                sFilePathPrevious = GetSetting([Global].g_sAppName, [Global].g_sRegSecGeneral, sRegKey, PubGen.g_AppData.UserAppDataPath)
            End If
            Dim sPath As String = sFilePathPrevious
            Dim sPathLessFilename As String
            Dim sLibDir As String = "", sExt As String = ""
            Dim sFileName As String
            ' From the split, sPathLessFilename becomes the dialog's starting folder and sFileName
            ' becomes the suggested name when the caller gives no sName.
            gSplitFilePath(sPath, sPathLessFilename, sLibDir, sExt, sFileName)
            If sName = "" Then
                sName = sFileName
            End If

            Select Case FileStreamType

                ' Loading requires an existing file and adds no extension. Saving adds an
                ' extension and does not require the file to exist.
                Case EFileStreamType.Read
                    fd = New COpenFileDialog
                    fd.CheckFileExists = True
                    fd.Title = "Load File"
                    fd.AddExtension = False

                Case EFileStreamType.Write
                    fd = New CSaveFileDialog
                    fd.Title = "Save File"
                    fd.AddExtension = True
                    fd.CheckFileExists = False

                Case Else
                    gStop()

            End Select

            ' These settings apply to both dialog kinds once one has been chosen above.
            fd.CheckPathExists = True
            fd.InitialDirectory = sPathLessFilename
            fd.Filter = sFilters

            fd.FileName = sName

            If fd.ShowDialog(formParent) = DialogResult.OK Then
                Return fd.FileName
            Else
                Return ""
            End If
        End Function

        ''' <summary>
        ''' Stores the path under k_sRegKey_LastFilePath. GetStandardFileNameFromUser reads it back
        ''' when called with that key.
        ''' </summary>
        Public Sub SaveStandardFilePathToRegistry(ByVal sFilePath As String)
            SaveSetting([Global].g_sAppName, [Global].g_sRegSecGeneral, k_sRegKey_LastFilePath, sFilePath)
        End Sub

        ''' <summary>
        ''' Asks the user for a file, opens a stream on it and returns OK, or CancelledByUser when
        ''' the dialog is dismissed or the open fails. fsRet is set only on OK; otherwise it keeps
        ''' whatever the caller passed in. The stream is returned open, and nothing here closes it.
        ''' </summary>
        Public Function Att_GetFileStreamFromUser( _
                        ByVal sAdditionalFileExtensionFilters As String, _
                        ByVal FileStreamType As EFileStreamType, _
                        ByVal formParent As System.Windows.Forms.Form, _
                        ByRef fsRet As System.IO.FileStream, _
                        Optional ByVal sName As String = "" _
                            ) As EOpenResult

            Dim result As EOpenResult = EOpenResult.OK
            Dim fs As System.IO.FileStream

            Dim sFilePathNew As String = GetStandardFileNameFromUser(sAdditionalFileExtensionFilters, k_sRegKey_LastFilePath, FileStreamType, formParent, sName)
            If Not sFilePathNew = "" Then
                Dim FileStreamMode As System.IO.FileMode
                ' Reading uses FileMode.Open. Writing uses FileMode.Create, which replaces the
                ' contents of an existing file.
                Select Case FileStreamType
                    Case EFileStreamType.Read
                        FileStreamMode = System.IO.FileMode.Open
                    Case EFileStreamType.Write
                        FileStreamMode = System.IO.FileMode.Create
                    Case Else
                        gStop()
                End Select

                Dim sMsg As String = ""
                ' Both modes open with ReadWrite access and FileShare.None. SafeOpenFileStream
                ' reports failure through sMsg, which this code checks instead of relying on an
                ' exception.
                fs = SafeOpenFileStream(sFilePathNew, FileStreamMode, System.IO.FileAccess.ReadWrite, System.IO.FileShare.None, sMsg)

                ' A failed open is shown to the user and then reported as CancelledByUser, so
                ' callers cannot tell it apart from a dismissed dialog.
                If Not sMsg = "" Then
                    UI_General.modUI_General.MyMsgBox(sMsg, MsgBoxStyle.OkOnly, "Could not open file '" & sFilePathNew & "'", CType(Nothing, Image))
                    fs = Nothing
                    result = EOpenResult.CancelledByUser
                End If

                ' The path is remembered only after the stream opened, so a failed attempt leaves
                ' the previous folder in place for the next dialog.
                If result = EOpenResult.OK Then
                    SaveStandardFilePathToRegistry(sFilePathNew)
                End If
            Else
                result = EOpenResult.CancelledByUser
            End If

            If result = EOpenResult.OK Then
                fsRet = fs
            End If

            Return result

        End Function

    End Module
End Namespace
