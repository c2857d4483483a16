' Shared helpers for the table views. GetValueFromText_Fd turns typed text into a value through a
' field definition, with a formatter as fallback. GetReturnTypeFromTermSuplier works out which
' element type the rows of a term's collection result have. RegisterCmdManagers builds and
' registers the ElementGrid and SpinTable command managers. InitializeContextMenu fills the grid's
' shared context menu from named managers, one of which is the "ElementGrid" manager registered
' above.
Imports IXTETO.Element
Imports IXTETO.calc
Imports IXTETO.general
Imports IXTETO.Store
Imports IXTETO.GenericUI
Imports IXTETO.UI_Commands
Imports IXTETO.UI_General
Imports IXTETO.UI_Help

Namespace UI_Table
Friend Module modUITable

	Friend Const k_sLink_ImplicitHostAndTTerm As String = "ImplicitHostAndTTerm"
	Friend Const k_sKeyWord_FilteredList As String = "VisibleElements"
	Friend Const k_sKeyWord_RowCount As String = "NumberOfRows"
	Friend Const k_sLink_Cmd_OpenSublist As String = "OpenSublist"
	Friend Const k_sCheckType_ElementGrid_Selection As String = "ElementGrid_Selection"

	'~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~
	'~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~
	Public Function GetValueFromText_Fd(ByVal store As CStore, ByVal sText As String, ByVal fd As CFieldDef, ByVal formatter As CFormatter, ByRef sError As String) As Object
		'Get a typed value from a fd and a text value
		Dim vNew As Object = Nothing
		' Cleared first so that a successful conversion through the field definition leaves no
		' stale error for the caller.
		sError = ""

		If fd IsNot Nothing Then 
            vNew = fd.GetObjectFromTextValue(store, sText)
		End If
		' Falls back to the formatter when there is no field definition or it cannot convert the
		' text; formatter must not be Nothing on this path, and only the formatter reports into
		' sError.
		If vNew Is Nothing Then
			vNew = formatter.GetObjectFromStringValue(sText, sError)
		End If
		Return vNew
	End Function


	'~~~~~~~~~~~~~~~~~~~~~~~~~~~~~
	Friend Function GetReturnTypeFromTermSuplier(ByVal ts As ITermSuplier, ByVal env As IEnv) As CElementType
		' Each guard returns Nothing rather than raising, so callers read Nothing as "no row
		' element type can be derived".
		If ts Is Nothing Then Return Nothing
		If env Is Nothing Then Return Nothing  'env is needed to resolve the real elementType fromt he virtual ID
		If ts.p_term Is Nothing Then Return Nothing
		If ts.p_iobjContext Is Nothing Then Return Nothing
		If Not ts.p_bIsVallid Then Return Nothing
		
		' The term is typed against its context object, given as an Obj data type that carries the
		' context's id.
		Dim dtContext As CDataType = New CDataType(EDataType.Obj, ts.p_iobjContext.p_id)
		Dim estrError As String = ""
		Dim dt As CDataType = ts.p_term.GetReturnType(dtContext, estrError)
		If dt Is Nothing Then Return Nothing
		' A result that comes with a non-empty error message is rejected even when a type was
		' returned.
		If estrError <> "" Then Return Nothing
		
        Dim dtBase As EDataType = ConvertDataTypeToCalcOnlyDataType(dt.m_dt)
		' Only terms that yield a collection of objects have a row type; a scalar or single-object
		' result returns Nothing.
		If dtBase <> EDataType.ObjCollection Then Return Nothing
		
		' The collection's element-type uid is resolved through env, which is why env is required
		' above.
		Dim od As IObjDef = env.GetObjDef(dt.p_uidElementType, EGhost.No)
		If od Is Nothing Then Return Nothing
		
		If IsType(od, GetType(CElementType)) Then Return CType(od, CElementType)
		' A row-context definition stands for rows of a host type, so its host element type is
		' returned; any other kind of object definition yields Nothing.
		If IsType(od, GetType(CObjDef_RowContext)) Then Return DirectCast(od, CObjDef_RowContext).p_etHost
		Return Nothing
	End Function

	'~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~
    Friend Sub RegisterCmdManagers(ByVal cmr As CCmdManager_Repository, ByVal store As CStore)
    'Build the ElementGrid and SpinTable command managers.

        'ElementGrid Window toolbar ================================================
		Dim cmANewToolbar As CCmdManager = New CCmdManager(GenericUI.g_ilViews, "ElementGrid", "Table", GetType(EFlatListToolBarindex))
		' Ids from EFlatListMenuItemIndex and EFlatListToolBarindex are mixed in this one manager,
		' all converted to Integer.
		cmANewToolbar.aAddCommand("Select All", CInt(EFlatListMenuItemIndex.SelectAll), - 1, ECmdType.Click, Keys.A Or Keys.Control, "")

        'Column Menu ============================
        cmANewToolbar.aAddCommand("Delete Column", CInt(EFlatListMenuItemIndex.DeleteColumn), GenericUI.[Global].g_iImgIndex_ColumnHide, ECmdType.Click, Keys.Delete Or Keys.Shift, "")
        cmANewToolbar.aAddCommand("Move Column Left", CInt(EFlatListMenuItemIndex.MoveColumnLeft), GenericUI.[Global].g_iImgIndex_ColumnLeft, ECmdType.Click, Keys.Left Or Keys.Alt, "")
        cmANewToolbar.aAddCommand("Move Column Right", CInt(EFlatListMenuItemIndex.MoveColumnRight), GenericUI.[Global].g_iImgIndex_ColumnRight, ECmdType.Click, Keys.Right Or Keys.Alt, "")
        cmANewToolbar.aAddCommand("Column Properties", CInt(EFlatListMenuItemIndex.ColumnProperties), GenericUI.[Global].g_iImgIndex_ColumnProperties, ECmdType.Click, Keys.P Or Keys.Control, "")
        ' Freeze commands use the literal ids 20 and 21 and reuse the column-properties image;
        ' handlers must match these same numbers, since no enum member names them.
        cmANewToolbar.aAddCommand("Freeze Column", 20, GenericUI.[Global].g_iImgIndex_ColumnProperties, ECmdType.Click, Keys.None, "")
        cmANewToolbar.aAddCommand("Unfreeze All Columns", 21, GenericUI.[Global].g_iImgIndex_ColumnProperties, ECmdType.Click, Keys.None, "")

        cmANewToolbar.AddSeparator("")

        'Maximize Menu ============================
        cmANewToolbar.aAddCommand("Minimize", 10, - 1, ECmdType.Click, Keys.M Or Keys.Control, "")
        cmANewToolbar.aAddCommand("Maximize All Columns", 11, - 1, ECmdType.Click, Keys.M Or Keys.Control Or Keys.Shift, "")

        cmANewToolbar.AddSeparator("")

        'Filter Menu ============================
        cmANewToolbar.aAddCommand("Column Filters", CInt(EFlatListToolBarindex.ColumnFilters), GenericUI.[Global].g_iImgIndex_FilterCols, ECmdType.Toggle, Keys.None, "Filter")
        cmANewToolbar.aAddCommand("Reapply Filters", CInt(EFlatListToolBarindex.ReapplyFilters), GenericUI.[Global].g_iImgIndex_Refilter, ECmdType.Click, Keys.F2, "Filter")
        cmANewToolbar.AddHelpMenuItem(store, k_linkdescElementGrid_Filtering, CInt(EFlatListToolBarindex.HelpWithFilters), "Filter", EEnableType.GlobalHelp)

        'Sort Menu ============================
        cmANewToolbar.aAddCommand("Reapply Sort Order", CInt(EFlatListToolBarindex.ReapplySortOrder), GenericUI.[Global].g_iImgIndex_Resort, ECmdType.Click, Keys.F2, "Sort")
        cmANewToolbar.aAddCommand("Edit Sort Order", CInt(EFlatListToolBarindex.EditSortOrder), GenericUI.[Global].g_iImgIndex_SortProperties, ECmdType.Click, Keys.F6 Or Keys.Shift, "Sort")
        cmANewToolbar.aAddCommand("Clear Sorts", CInt(EFlatListMenuItemIndex.SortClearAll), GenericUI.[Global].g_iImgIndex_ClearSorts, ECmdType.Click, Keys.None, "Sort")


        'save As menu
        cmANewToolbar.aAddCommand("CSV File ...", CInt(EFlatListMenuItemIndex.FileSaveAsCsv), - 1, ECmdType.Click, Keys.None, "Save Table As")
        cmANewToolbar.aAddCommand("Text File (Tab Delimited) ...", CInt(EFlatListMenuItemIndex.FileSaveAsTxt), - 1, ECmdType.Click, Keys.None, "Save Table As")

        ' The sorting help joins the "Sort" commands by group name, although it is added after the
        ' save-as commands.
        cmANewToolbar.AddHelpMenuItem(store, k_linkdescElementGrid_Sorting, CInt(EFlatListToolBarindex.HelpWithSorts), "Sort", EEnableType.GlobalHelp)

        'register the tool managers
        cmr.RegisterCmdManager(cmANewToolbar, "focus")


        'SpinTable Window toolbar ================================================
        Dim cmSpinTableToolbar As New CCmdManager(GenericUI.g_ilViews, "SpinTable", "Spin Table", GetType(ECmds_SpinTable))

        cmSpinTableToolbar.aAddCommand("Delete Column", CInt(ECmds_SpinTable.ColDelete), GenericUI.[Global].g_iImgIndex_ColumnHide, ECmdType.Click, Keys.Delete Or Keys.Shift, "")
        cmSpinTableToolbar.aAddCommand("Move Column Left", CInt(ECmds_SpinTable.ColLeft), GenericUI.[Global].g_iImgIndex_ColumnLeft, ECmdType.Click, Keys.Left Or Keys.Alt, "")
        cmSpinTableToolbar.aAddCommand("Move Column Right", CInt(ECmds_SpinTable.ColRight), GenericUI.[Global].g_iImgIndex_ColumnRight, ECmdType.Click, Keys.Right Or Keys.Alt, "")
        cmSpinTableToolbar.aAddCommand("Column Properites", CInt(ECmds_SpinTable.ColProperties), - 1, ECmdType.Click, Keys.P Or Keys.Control, "")
        cmSpinTableToolbar.AddSeparator("")

        cmSpinTableToolbar.aAddCommand("Delete Row", CInt(ECmds_SpinTable.RowDelete), g_iImgIndex_RowDelete, ECmdType.Click, Keys.Delete Or Keys.Shift, "")
        cmSpinTableToolbar.aAddCommand("Move Summary Row Up", CInt(ECmds_SpinTable.RowUp), g_iImgIndex_RowUp, ECmdType.Click, Keys.Up Or Keys.Alt, "")
        cmSpinTableToolbar.aAddCommand("Move Summary Row Down", CInt(ECmds_SpinTable.RowDown), g_iImgIndex_RowDown, ECmdType.Click, Keys.Down Or Keys.Alt, "")
        cmSpinTableToolbar.aAddCommand("Summary Row Properites", CInt(ECmds_SpinTable.RowProperties), - 1, ECmdType.Click, Keys.P Or Keys.Control, "")

        cmSpinTableToolbar.AddSeparator("")

        'register the tool managers
        cmr.RegisterCmdManager(cmSpinTableToolbar, "focus")

    End Sub

    ''' <summary>
    ''' Four named managers are added, in this order, to the one shared grid context menu;
    ''' "ElementGrid" is the name RegisterCmdManagers gives the table manager.
    ''' </summary>
    Friend Sub InitializeContextMenu(ByVal store As CStore, ByVal cmr As CCmdManager_Repository)
        'make the context menu for tables
        cmr.InitToolStrip(store, "Edit", g_contextmenustripElementGrid)
        cmr.InitToolStrip(store, "ElementManageemnt", g_contextmenustripElementGrid)
        cmr.InitToolStrip(store, "ElementGrid", g_contextmenustripElementGrid)
        cmr.InitToolStrip(store, "Find", g_contextmenustripElementGrid)
        ' The separator and help item are appended on every call, so calling this twice would add
        ' them twice.
        g_contextmenustripElementGrid.Items.Add(New System.Windows.Forms.ToolStripSeparator)
        g_contextmenustripElementGrid.Items.Add(New CTSMenuItem_Help(store, k_linkdescElementGrid_Intro, Nothing))
    End Sub


End Module '__________________________________________________________________________
End Namespace
