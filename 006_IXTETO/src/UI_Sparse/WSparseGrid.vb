' A grid whose columns come from two list suppliers and whose rows are elements. UpdateValues_try
' resolves the X list into element columns, adds one column for each qualifying property def of
' the Y element type, and resolves the Y list into rows kept in a table keyed by unique ID. It
' then pushes updates to the rows' cells. SetSparseDesc and EnsureListHosts must build and root
' the suppliers first, since UpdateValues_try does nothing while either supplier or the host is
' Nothing. Column widths are recorded before columns are cleared, or taken once from a view set by
' SetView, and reapplied in column order after each restructure.
Option Strict On
Option Explicit On

Imports ixteto.general
Imports IXTETO.Datagrid

Namespace UI_Sparse

''' <summary>
''' I bind to an ot, and each col is bound to one or more of its descendent pds
''' I do not show scrolling back, there are simply too many cols
''' </summary>
''' <remarks></remarks>
Friend MustInherit Class WSparseGrid
	Inherits UI_General.WEGrid

	Public m_sd As CSparseDesc 'can be null!
	''' <summary>
	''' Widths taken from the simple-column items of the last view passed to SetView;
	''' UpdateValues_try uses them in place of recorded widths, then sets this to Nothing after a
	''' successful pass so they apply only once.
	''' </summary>
	Private m_zReadyColWidths As Collection
	Public MustOverride ReadOnly Property p_SparseDesc() As CSparseDesc
	Public MustOverride ReadOnly Property p_objHost() As IXTETO.calc.IObj
	Public MustOverride ReadOnly Property p_odHost() As IXTETO.calc.IObjDef
	Public MustOverride ReadOnly Property p_CellFormatter() As IXTETO.general.CFormatter
	''' <summary>
	''' Maps each row element's unique ID, as a string, to its CRow_Sparse. AddSparseEiidRow,
	''' DeleteSparseRow and ClearRows keep it in step with the grid's rows.
	''' </summary>
	Private m_zSparseEiidRows As New System.Collections.Hashtable 'CRow_Sparse_Eiid
	Friend ReadOnly m_weight As UI_General.EWeight
	Friend m_listX As UI_Table.CListSupplier
	Friend m_listY As UI_Table.CListSupplier

	Friend m_etSetAsRow As element.CElementType
	Private m_etSetAsCol As element.CElementType
	''' <summary>
	''' Set by each UpdateValues_try to the number of property-bound columns that still pass
	''' ShouldBoundColBeIncluded. ReviewCommandEnabling uses it to bound the move-column commands.
	''' </summary>
	Private m_iNumBoundCols As Int32 = 0 'cahce that can be updated by derived classes
	''' <summary>
	''' Column widths in display order. RecordColumnWidths fills it and the restore step in
	''' UpdateValues_try pairs it with columns by position; extra trailing widths are kept for
	''' columns that may appear later.
	''' </summary>
	Friend m_zColWidths As New Collection


	''' <summary>
	''' One column's permanent id and width, as saved by PrePrint GetDetail. An empty id marks the
	''' row-header width entry.
	''' </summary>
	Public Class CPrintableCol
		Public m_sidPermanent As String = ""
		Public m_iWidth As Integer
		Public Sub New(ByVal sidPermanent As String, ByVal iWidth As Integer)
			m_sidPermanent = sidPermanent
			m_iWidth = iWidth
		End Sub
	End Class




	Public Overrides Sub Event_CmdEnablingReview_Requested()
		MyBase.Event_CmdEnablingReview_Requested()
		ReviewCommandEnabling()
	End Sub

	''' <summary>
	''' Recomputes which edit and grid commands are enabled or visible. It runs only when the grid
	''' is valid and locally active; while reviews are suspended it just sets p_bCmdReviewMissed so
	''' the review can be repeated later.
	''' </summary>
	Private Sub ReviewCommandEnabling()

		'row and col cmd enabling
		If p_bIsVallid() And p_bLcalActivation Then
			If p_bCmdReviewSupended = False Then
				p_bCmdReviewMissed = False

				'vars that determine which commads are enabled (SKIP ON)
				Dim bColHasLabel As Boolean
				Dim bCanAddCol As Boolean
				Dim bCanDeleteCol As Boolean
				Dim bCanDeleteRow As Boolean
				Dim bCurBlockInaccurate As Boolean
				Dim bHasRowLabel As Boolean
				Dim bHasColLabel As Boolean
				Dim bIsPseudoSelected As Boolean

				'set the selected factors
				Dim zRowsSelected As Collection = GetSelectedRows()
				Dim zColsSelected As Collection = GetSelectedCols()

				bColHasLabel = zColsSelected.Count = 1

				bHasColLabel = 0 < zColsSelected.Count
				Dim colsel1 As CColumn = Nothing
				Dim iSelectedColIndex As Int32 = -1
				' The move commands work only on a single selected column, so its index stays -1
				' unless exactly one column is selected.
				If zColsSelected.Count = 1 Then
					colsel1 = CType(zColsSelected.Item(1), CColumn)
					iSelectedColIndex = colsel1.m_ind
				End If

				bCanDeleteCol = 1 < zColsSelected.Count

				'set hte can React factors
				bCanDeleteRow = 0 = zColsSelected.Count And 0 < zRowsSelected.Count

				bHasRowLabel = 0 < p_iNumColumns(Datagrid.CDataGrid.EIncludeMinimzed.Yes) And 0 < p_iNumRows
				bCurBlockInaccurate = p_bIsBlockSelected 'can only serve to unconstrain can react conditions

				bIsPseudoSelected = p_bIsPseudoBlockSelected

				'set add can reacts
				bCanAddCol = Not bCurBlockInaccurate

				'set the manager enalbling of Edit
				If Not m_CmdManager_Edit Is Nothing Then

					If m_CmdManager_Edit.p_CmdHandler Is Me Then
						m_CmdManager_Edit.SetCmdEnableState(UI_Utility.CGridCommands.EditCmds.Cut, False)
						' Copy is offered for a pseudo-block selection, or for whole rows with no
						' columns selected.
						m_CmdManager_Edit.SetCmdEnableState(UI_Utility.CGridCommands.EditCmds.Copy, bIsPseudoSelected Or bCanDeleteRow)
						Dim bHisAggListOnClipboard As Boolean = False
						' With elements on the clipboard, paste needs no column and at most one
						' row selected; otherwise it needs a pseudo-block selection.
						If IXTETO.Element.modElement.IsElementsOnClipboard() Then
							bHisAggListOnClipboard = zColsSelected.Count = 0 And zRowsSelected.Count <= 1
						Else
							bHisAggListOnClipboard = bIsPseudoSelected
						End If
						m_CmdManager_Edit.SetCmdEnableState(UI_Utility.CGridCommands.EditCmds.Paste, bHisAggListOnClipboard)
					End If

				End If

				If Not m_CmdManager Is Nothing Then


					m_CmdManager.SetCmdEnableState(UI_Utility.CGridCommands.ElementGridCmds.RefreshCurView, p_Rows.Count > 0)
					Dim bDelCanReact As Boolean
					' Moving needs more than one bound column and a selected column whose index is
					' inside the bound count. For example, with 3 bound columns, index 1 enables
					' both directions, index 2 only left, and index 0 only right.
					If m_iNumBoundCols > 1 And Not colsel1 Is Nothing Then bDelCanReact = colsel1.m_ind < m_iNumBoundCols

					m_CmdManager.SetCmdEnableState(UI_Utility.CGridCommands.ElementGridCmds.MoveCol2Right, bDelCanReact And zRowsSelected.Count = 0 And iSelectedColIndex < m_iNumBoundCols - 1)
					m_CmdManager.SetCmdEnableState(UI_Utility.CGridCommands.ElementGridCmds.MoveCol2Left, bDelCanReact And zRowsSelected.Count = 0 And iSelectedColIndex > 0)
					m_CmdManager.SetCmdEnableState(UI_Utility.CGridCommands.ElementGridCmds.FreezeCols, False)
					m_CmdManager.SetCmdEnableState(UI_Utility.CGridCommands.ElementGridCmds.FreezeRows, False)

					' Move items show only when no rows are selected and no block selection is in
					' effect.
					Dim bOnDeleteMenu As Boolean = zRowsSelected.Count = 0 And bCanAddCol


					m_CmdManager.SetCmdMenuItemVisibility(UI_Utility.CGridCommands.ElementGridCmds.Insert, False)
					m_CmdManager.SetCmdMenuItemVisibility(UI_Utility.CGridCommands.ElementGridCmds.MoveCol2Right, bOnDeleteMenu And bHasColLabel)
					m_CmdManager.SetCmdMenuItemVisibility(UI_Utility.CGridCommands.ElementGridCmds.MoveCol2Left, bOnDeleteMenu And bHasColLabel)
					m_CmdManager.SetCmdMenuItemVisibility(UI_Utility.CGridCommands.ElementGridCmds.DeleteCols, False)

					m_CmdManager.SetCmdMenuItemVisibility(UI_Utility.CGridCommands.ElementGridCmds.AddRow, False)
					m_CmdManager.SetCmdMenuItemVisibility(UI_Utility.CGridCommands.ElementGridCmds.DeleteRows, False)

					m_CmdManager.SetCmdMenuItemVisibility(UI_Utility.CGridCommands.ElementGridCmds.Delete, False)
					m_CmdManager.SetCmdMenuItemVisibility(UI_Utility.CGridCommands.ElementGridCmds.AddCol, False)

					m_CmdManager.SetCmdMenuItemVisibility(UI_Utility.CGridCommands.ElementGridCmds.FreezeCols, False)
					m_CmdManager.SetCmdMenuItemVisibility(UI_Utility.CGridCommands.ElementGridCmds.FreezeRows, False)

					m_CmdManager.HideCmdMenuItem(UI_Utility.CGridCommands.ElementGridCmds.InsertRow2Above)
					m_CmdManager.HideCmdMenuItem(UI_Utility.CGridCommands.ElementGridCmds.InsertRow2Below)

					m_CmdManager.SetCmdEnableState(UI_Utility.CGridCommands.ElementGridCmds.GetSelection, False)
					m_CmdManager.SetCmdEnableState(UI_Utility.CGridCommands.ElementGridCmds.RestoreSelection, False)
					m_CmdManager.SetCmdEnableState(UI_Utility.CGridCommands.ElementGridCmds.FilterSelectedRows, False)

					m_CmdManager.SetCmdMenuItemVisibility(UI_Utility.CGridCommands.ElementGridCmds.GetSelection, False)
					m_CmdManager.SetCmdMenuItemVisibility(UI_Utility.CGridCommands.ElementGridCmds.RestoreSelection, False)
					m_CmdManager.SetCmdMenuItemVisibility(UI_Utility.CGridCommands.ElementGridCmds.FilterSelectedRows, False)

					m_CmdManager.SetCmdMenuItemVisibility(UI_Utility.CGridCommands.ElementGridCmds.Remove, False)

					m_CmdManager(UI_Utility.CGridCommands.RowHeaderCmds.ShowSparse) = False 'if alert clicked later this is reset to true

				End If

			Else
				p_bCmdReviewMissed = True
			End If
		End If

	End Sub

	''' <summary>
	''' GetDetail stores the visible rows and every column width, plus the row-header width, under
	''' the grid name and the name plus "_cols@@@". SetDetail reads both back.
	''' </summary>
	Friend Overrides Sub PrePrint(ByVal PrePrintCmd As general.EPrePrintCmd, ByVal PrePrintDetail As general.CPrePrintDetail)
		Select Case PrePrintCmd
			Case general.EPrePrintCmd.GetDetail
				Dim zPrintables As New Collection
				' Each CRow_Sparse is wrapped in a CPrintSparseRowDetail. Hidden rows are left
				' out, so only they are missing from the printout.
				For Each row As CRow_Sparse In p_Rows
					If row.p_bIsVisible Then
						zPrintables.Add(New CPrintSparseRowDetail(row))
					End If
				Next row
				PrePrintDetail.m_zDetail.Add(zPrintables, p_sName)


				'store col info
				Dim zColInvo As New Collection
				For Each col As CColumn In p_zColumns
					zColInvo.Add(New CPrintableCol(col.p_sidPermanent, col(CColumn.EWidthType.Aparrant)))
				Next col
				' The row-header width is stored last with an empty id, which SetDetail recognises
				' to route it to the row-header grid.
				zColInvo.Add(New CPrintableCol("", p_iRowHeaderWidth))

				PrePrintDetail.m_zDetail.Add(zColInvo, p_sName & "_cols@@@")



			Case general.EPrePrintCmd.SetDetail
				' Renderers and layout are refreshed before the printable rows are rebuilt from
				' the saved detail.
				EnsureRenderers()
				RefactorDisplay()
				m_zPrintableRows = New Collection

				If PrePrintDetail.m_zDetail.Contains(p_sName) Then

					Dim zPrintables As Collection = CType(PrePrintDetail.m_zDetail.Item(p_sName), Collection)
					Dim id As String = ""
					' Each saved row is found again through its element unique-ID key. Rows no
					' longer in the grid are skipped silently.
					For Each rd As CPrintSparseRowDetail In zPrintables
						id = rd.m_sLocalInstKey
						Dim rSparsePrint As CRow_Sparse = GetRowFromEiidUniqueId(id)
						If Not rSparsePrint Is Nothing Then
							m_zPrintableRows.Add(New Datagrid.CDataGrid.CPrintableRow(rSparsePrint, rSparsePrint.m_iHeight))
						End If
					Next rd

					'apply widths
					Dim sSCode As String = p_sName & "_cols@@@"
					If PrePrintDetail.m_zDetail.Contains(sSCode) Then

						Dim zColInvo As Collection = CType(PrePrintDetail.m_zDetail.Item(sSCode), Collection)
						For Each ColInfo As CPrintableCol In zColInvo
							If ColInfo.m_sidPermanent = "" Then
								SetColumnWidth(0, ColInfo.m_iWidth, Datagrid.CDataGrid.EGrid.RowHeader)
							Else
								' Columns are matched by permanent id; a saved width whose column
								' no longer exists is dropped.
								Dim c As CColumn = p_Col(ColInfo.m_sidPermanent)
								If Not c Is Nothing Then
									SetColumnWidth(c.m_ind, ColInfo.m_iWidth, Datagrid.CDataGrid.EGrid.Grid)
								End If
							End If
						Next
					End If

				Else
					' With no saved detail for this grid name, the base class handles SetDetail.
					MyBase.PrePrint(PrePrintCmd, PrePrintDetail)
				End If

		End Select


	End Sub

	Public Overrides ReadOnly Property p_bIsSortable() As Boolean
		Get
			Return False
		End Get
	End Property

	''' <summary>
	''' Copies a saved view into the grid. Bound pids are added keyed by themselves, so a repeated
	''' pid in the view makes Collection.Add throw.
	''' </summary>
	Public Sub SetView(ByVal v As UI_Table.CView_Grid_Element)
		Me.m_zBoundPids = New Collection
		For Each sPid As String In v.m_zBoundPids
			m_zBoundPids.Add(sPid, sPid)
		Next
		' Only widths are kept here, in view-item order. They are applied by the next
		' UpdateValues_try, after the columns exist.
		m_zReadyColWidths = New Collection
		For Each vi As UI_General.CViewItem In v.p_zViewItems()
			If general.modGeneral.IsType(vi, GetType(UI_Table.CViewItem_SimpleCol)) Then
				Dim vic As UI_Table.CViewItem_SimpleCol = CType(vi, UI_Table.CViewItem_SimpleCol)
				m_zReadyColWidths.Add(vic.m_iWidth)
			End If
		Next vi


		SetGenericGridView(v)
		p_iRowHeaderWidth = v.m_iRowHeaderWidth

	End Sub


	''' <summary>
	''' Builds a view snapshot of the current grid. It returns Nothing when the grid is invalid,
	''' because the function value is never assigned in that case.
	''' </summary>
	Friend Function MakeViewElementGrid() As UI_Table.CView_Grid_Element
		If p_bIsVallid() Then
			MakeViewElementGrid = New UI_Table.CView_Grid_Element(m_store, p_etSetAsRow)
			MakeViewElementGrid.m_bBackAdder = False
			MakeViewElementGrid.p_idPropDef_LowestUsed = -1
			MakeViewElementGrid.m_idObjDef_RowContext = -1
			MakeViewElementGrid.m_bColumnFilters = False
			MakeViewElementGrid.m_bFilterTermApplied = False
			MakeViewElementGrid.m_termFilterCond = Nothing
			MakeViewElementGrid.m_iNextPermanentColumnId = -1
			MakeViewElementGrid.m_iRowHeaderWidth = p_iRowHeaderWidth
			MakeViewElementGrid.m_bShowRowTexts = True
			' Walks the leading run of frozen columns and keeps the permanent id of the last one.
			' The loop stops at the first unfrozen column.
			For Each c As CColumn In p_zColumns()
				If c.m_bFrozen = False Then Exit For
				MakeViewElementGrid.m_idPermanentRightMostFrozenCol = c.p_idPermanent
			Next c

			MakeViewElementGrid.p_zViewItems.Clear()
			' One simple-column view item per column, in display order, carrying its actual width.
			' SetView reads these back by position.
			For Each c As CCol_Sparse In p_zColumns
				Dim civ As New UI_Table.CViewItem_SimpleCol(m_store, p_etSetAsRow)
				civ.m_iWidth = c(CColumn.EWidthType.Actual)
				MakeViewElementGrid.p_zViewItems.Add(civ)
			Next c
			MakeViewElementGrid.m_zSortLevels = New Collection
			PopulateGenericGridView(MakeViewElementGrid)
			MakeViewElementGrid.m_zBoundPids = New Collection
			For Each s As String In m_zBoundPids
				' Nothing entries in the bound-pid list are skipped, since they cannot serve as a
				' Collection key.
				If s Is Nothing Then Continue For
				MakeViewElementGrid.m_zBoundPids.Add(s, s)
			Next s


		End If

	End Function

	Public Overrides ReadOnly Property p_etSetAsRow() As element.CElementType
		Get
			Return m_etSetAsRow
		End Get
	End Property

	''' <summary>
	''' Returns Nothing unless both the sparse description and the host object definition are
	''' present.
	''' </summary>
	Public ReadOnly Property p_etDesignedRow() As element.CElementType
		Get
			If Not Me.p_SparseDesc Is Nothing And Not p_odHost Is Nothing Then
				p_etDesignedRow = Me.p_SparseDesc.m_listY.GetListObjTypeWithCheck(m_env)
				Exit Property
			End If

		End Get
	End Property

	''' <summary>
	''' Returns Nothing when the row index or the column key has no match. Otherwise it returns the
	''' row item at the column's index, cast to CItem_Sparse.
	''' </summary>
	Public Function GetSparseCellItem(ByVal sCol As String, ByVal iRow As Int32) As CItem_Sparse
		Dim row As CRow_Sparse = GetSparseRow(iRow)
		Dim col As CCol_Sparse = GetSparseCol(sCol)
		If Not row Is Nothing And Not col Is Nothing Then
			Return CType(row.p_Item(col.m_ind), CItem_Sparse)
		End If
	End Function
	''' <summary>
	''' The managed element type is the row (Y) list's element type.
	''' </summary>
	Public Overrides ReadOnly Property p_etManaged() As element.CElementType
		Get
			p_etManaged = p_etYaxis
		End Get
	End Property
	''' <summary>
	''' Nothing when there is no sparse description. UpdateValues_try reads this without a check, so
	''' it relies on p_SparseDesc being set by then.
	''' </summary>
	Public ReadOnly Property p_etYaxis() As element.CElementType
		Get
			p_etYaxis = Nothing
			If Not p_SparseDesc Is Nothing Then
				p_etYaxis = p_SparseDesc.m_listY.GetListObjTypeWithCheck(m_env)
			End If
		End Get
	End Property


	''' <summary>
	''' The manage-bindings button is always hidden at Storage weight. At other weights it shows
	''' only while the edit mode includes the View flag.
	''' </summary>
	Private Sub ReviewButtonEnabling()
		If Not c_btnManageBindings Is Nothing Then
			If m_weight = UI_General.EWeight.Storage Then
				Me.c_btnManageBindings.Visible = False
			Else
				c_btnManageBindings.Visible = ((Me.m_EditMode And UI_General.EEditMode.View) <> 0)
			End If
		End If
	End Sub
	Public Overrides Sub SetEditMode(ByVal EditMode As UI_General.EEditMode)
		MyBase.SetEditMode(EditMode)
		ReviewButtonEnabling()
		RefactorDisplay()
	End Sub


	''' <summary>
	''' Returns Nothing when no column exists at the index. A column of another class makes CType
	''' throw InvalidCastException.
	''' </summary>
	Default Public Overloads ReadOnly Property p_ColSparse_eiid(ByVal iRow As Int32) As CCol_Sparse_Eiid
		Get
			Dim c As CColumn = p_Col(iRow)
			If Not c Is Nothing Then Return CType(c, CCol_Sparse_Eiid)
		End Get
	End Property

	Public Overloads ReadOnly Property p_ColSparse(ByVal iRow As Int32) As CCol_Sparse
		Get
			Dim c As CColumn = p_Col(iRow)
			If Not c Is Nothing Then Return CType(c, CCol_Sparse)
		End Get
	End Property

	Public Overloads ReadOnly Property p_RowSparse(ByVal iRow As Int32) As CRow_Sparse
		Get
			Dim r As Datagrid.CRow = p_Row(iRow)
			If Not r Is Nothing Then Return CType(r, CRow_Sparse)
		End Get
	End Property

	'---------------------------             LOCAL ACTIVATION
	Protected Overrides Sub event_LocallyActivated()
		MyBase.event_LocallyActivated()
		Event_CmdEnablingReview_Requested()
	End Sub

	Protected Overrides Sub OnEnter(ByVal e As System.EventArgs)
		MyBase.OnEnter(e)
		ReviewLocalActivationState()

	End Sub

	Protected Overrides Sub OnLeave(ByVal e As EventArgs)
		MyBase.OnLeave(e)
		ReviewLocalActivationState()
	End Sub

	''' <summary>
	''' Local activation needs both focus entry and a hosting form. It is rechecked on every enter
	''' and leave, and it gates ReviewCommandEnabling.
	''' </summary>
	Sub ReviewLocalActivationState()
		Dim bHasForm As Boolean = Not Me.FindForm Is Nothing
		p_bLcalActivation = p_bIsEntered And bHasForm
	End Sub
	''''THIS Grid visually needs cmd enabling to be rechecked when there is any user initiated change to sel.
	''''not necessary for any other grid nor gic etc
	Public Overrides Sub OnSelectionChanged(ByVal e As Datagrid.CEventArgs_Selectable)
		MyBase.OnSelectionChanged(e)
		Me.Event_CmdEnablingReview_Requested()
	End Sub

	'---------------------------             STD array Cmds -- some  may be overloaded later
	Public Sub Cmd_Copy_Val()
		Dim zRSels As Collection = GetSelectedRows()
		Dim zCSels As Collection = GetSelectedCols()
		If Me.p_bIsPseudoBlockSelected Then WriteRectToClipboard(GetPseudoSelectedBlock())
		Me.Event_CmdEnablingReview_Requested()
	End Sub
	'overloaded in wselector grids
	Public Overridable Sub Cmd_Cutt_MightWrite()
	End Sub
	Public Overridable Sub Cmd_Paste()
		IXTETO.general.modGeneral.gStop()
	End Sub


	''' <summary>
	''' Commands are handled only when the grid is not disposed and FocusOn accepts it. The command
	''' review at the end runs on every call, including the disposed case.
	''' </summary>
	Public Overrides Sub DoCommand_Val(ByVal sId As String, ByVal CmdId As Integer, ByVal context As Object)
		If Not m_bDisposed Then
			If IXTETO.general.modGeneral.FocusOn(Me) Then
				Select Case sId
					Case "Edit"
						Select Case CType(CmdId, UI_Utility.CGridCommands.EditCmds)
							Case UI_Utility.CGridCommands.EditCmds.Copy : Cmd_Copy_Val()
							Case UI_Utility.CGridCommands.EditCmds.Cut : Cmd_Cutt_MightWrite()
							Case UI_Utility.CGridCommands.EditCmds.Paste : Cmd_Paste()
						End Select
					Case "ElementGrid"
						Select Case CType(CmdId, UI_Utility.CGridCommands.ElementGridCmds)
							Case UI_Utility.CGridCommands.ElementGridCmds.RefreshCurView
							Case UI_Utility.CGridCommands.ElementGridCmds.MoveCol2Right : Cmd_MoveColumn(Datagrid.EMoveColumnDirection.Right)
							Case UI_Utility.CGridCommands.ElementGridCmds.MoveCol2Left : Cmd_MoveColumn(Datagrid.EMoveColumnDirection.Left)
							Case UI_Utility.CGridCommands.ElementGridCmds.FreezeCols
						End Select

					Case "ElementManageemnt"

				End Select
			End If
		Else
			IXTETO.general.modGeneral.gStop()
		End If
		Me.Event_CmdEnablingReview_Requested()
	End Sub


	'--------------------------------------------------------   cellstyle enabling
	Public Overridable Sub ClearForNewSd()
		ClearNewRowButton()
		ClearNewColButton()
		m_listX = Nothing
		m_listY = Nothing
		ClearRows()
		ClearColumns()
	End Sub

	Friend Overridable Sub Event_TargetCommitting(ByVal e As UI_General.CEventArgs_EditFinished)

	End Sub


	''' <summary>
	''' Rebuilds the column (X) and row (Y) suppliers and their element types from sd. sd itself
	''' must not be Nothing, because its lists are read without a check. A list that is Nothing
	''' leaves that supplier and element type Nothing.
	''' </summary>
	Sub SetSparseDesc(ByVal sd As CSparseDesc)

		m_listX = Nothing
		m_listY = Nothing
		m_etSetAsRow = Nothing
		m_etSetAsCol = Nothing

		If Not sd.m_listX Is Nothing Then
			m_listX = sd.m_listX.MakeListSupplier(m_env, m_store)
			m_etSetAsCol = sd.m_listX.GetListObjTypeWithCheck(m_env)
		End If

		If Not sd.m_listY Is Nothing Then
			m_listY = sd.m_listY.MakeListSupplier(m_env, m_store)
			m_etSetAsRow = sd.m_listY.GetListObjTypeWithCheck(m_env)
		End If

		' Suppliers must be rooted at the host object before they can resolve. With no host yet
		' they stay unrooted until EnsureListHosts is called again.
		EnsureListHosts()
	End Sub


	''' <summary>
	''' Gives each existing supplier the store's user-object root and the host object to resolve
	''' against.
	''' </summary>
	Sub EnsureListHosts()
		If Not Me.p_objHost Is Nothing Then
			If Not Me.m_listX Is Nothing Then m_listX.SetRootEiid(m_store.p_eiidUserObjectRoot, Me.p_objHost)
			If Not Me.m_listY Is Nothing Then m_listY.SetRootEiid(m_store.p_eiidUserObjectRoot, Me.p_objHost)
		End If
	End Sub
	''' <summary>
	''' Store, env and weight are assigned before the first command review so later reviews and
	''' supplier creation have them.
	''' </summary>
	Public Sub New(ByVal SessionManager As general.ISessionManager, ByVal store As Store.CStore, ByVal env As calc.IEnv, ByVal StandardCmdManagerDisplayPolicy As UI_General.EStandardCmdManagerDisplayPolicy, ByVal DisplayStyle As UI_General.EDisplayStyle, ByVal weight As UI_General.EWeight)
		MyBase.New(SessionManager, StandardCmdManagerDisplayPolicy, -1, DisplayStyle)
		m_store = store
		m_env = env
		m_weight = weight
		Me.Event_CmdEnablingReview_Requested()
		Me.SetContextMenu(UI_General.modContextMenus.g_contextmenustripSparseEdit)
	End Sub

	Friend Overrides Function UpdateDesign_try(ByVal ua As calc.CUpdateArgs, ByRef Changed As UI_Page.EChanged) As general.ETryOpenResult
		Return general.ETryOpenResult.OK
	End Function

	''' <summary>
	''' Resolves term against the host object and passes the result out through zEiids. A Nothing
	''' term, a failed resolve or a result that is not a ZObj yields a non-OK value and leaves
	''' zEiids unchanged.
	''' </summary>
	Friend Function GetListFromTerm_try(ByVal ua As calc.CUpdateArgs, ByVal term As calc.CTerm, ByRef zEiids As calc.ZObj) As general.ETryOpenResult
		GetListFromTerm_try = ETryOpenResult.OK
		If Not term Is Nothing Then
			Dim sTitle As String = ""
			Dim o As Object = Nothing
			GetListFromTerm_try = term.Resolve_try(p_objHost, New calc.CResAssist(p_objHost), ua, sTitle, o)
			If GetListFromTerm_try = ETryOpenResult.OK Then
				If general.modGeneral.IsType(o, GetType(calc.ZObj)) Then
					zEiids = CType(o, calc.ZObj)
				Else
					GetListFromTerm_try = ETryOpenResult.GeneralFailure
				End If
			End If
		Else
			GetListFromTerm_try = ETryOpenResult.GeneralFailure
		End If
	End Function
	''' <summary>
	''' Creates a property-bound column only when the context is an IPropDef. For any other context
	''' it returns Nothing.
	''' </summary>
	Friend Overrides Function MakeNewColumn(ByVal skey As String, ByVal idPermanent As Int32, ByVal coldesc As Datagrid.CColDesc, ByVal context As Object) As Datagrid.CColumn
		If general.modGeneral.IsInterface(context, GetType(calc.IPropDef)) Then
			Return New CCol_Sparse_Bound(skey, coldesc, idPermanent, CType(context, calc.IPropDef))
		End If
	End Function

	Public Function GetSparseRow(ByVal iRow As Int32) As CRow_Sparse
		Return CType(p_Row(iRow), CRow_Sparse)
	End Function

	Public Function GetSparseCol(ByVal sId As String) As CCol_Sparse
		Return CType(p_Col(sId), CCol_Sparse)
	End Function

	Public Function GetSparseCol_Eiid(ByVal sId As String) As CCol_Sparse_Eiid
		Return CType(p_Col(sId), CCol_Sparse_Eiid)
	End Function
	Public Function GetRowFromEiid(ByVal eiid As element.CEIID) As CRow_Sparse
		Return GetRowFromEiidUniqueId(eiid.p_iUniqueID.ToString)
	End Function
	Public Function GetRowFromEiidUniqueId(ByVal id As String) As CRow_Sparse
		Dim o As Object = m_zSparseEiidRows.Item(id)
		If Not o Is Nothing Then GetRowFromEiidUniqueId = CType(o, CRow_Sparse)
	End Function
	''' <summary>
	''' Creates and registers a row for Eiid. It returns Nothing for a Nothing element or one whose
	''' unique ID is already registered. The row enters the lookup table even when AddRow reports a
	''' negative index, but it is named only on success.
	''' </summary>
	Public Function AddSparseEiidRow(ByVal Eiid As element.CEIID) As CRow_Sparse
		AddSparseEiidRow = Nothing
		If Not Eiid Is Nothing Then
			If Not m_zSparseEiidRows.Contains(Eiid.p_iUniqueID.ToString) Then
				AddSparseEiidRow = New CRow_Sparse(Eiid)
				AddSparseEiidRow.m_eiid = Eiid
				Dim i As Int32 = AddRow(AddSparseEiidRow)
				If i >= 0 Then
					AddSparseEiidRow.p_sName = Eiid.p_sReference
				End If
				m_zSparseEiidRows.Add(Eiid.p_iUniqueID.ToString, AddSparseEiidRow)
			End If
		End If
	End Function
	''' <summary>
	''' Removes the grid row at the row's current index, then its entry in the unique-ID table, so
	''' both stay in step.
	''' </summary>
	Public Sub DeleteSparseRow(ByVal sr As CRow_Sparse)
		If Not sr Is Nothing Then
			DeleteRow(sr.p_index)
			m_zSparseEiidRows.Remove(sr.m_eiid.p_iUniqueID.ToString)
		End If
	End Sub
	Public Sub DeleteSparseRow(ByVal eiid As element.CEIID)
		Dim sr As CRow_Sparse = GetRowFromEiid(eiid)
		If Not sr Is Nothing Then DeleteSparseRow(sr)
	End Sub
	''' <summary>
	''' A fresh table replaces the old one so lookups cannot find rows that have just been cleared.
	''' </summary>
	Public Overrides Sub ClearRows()
		MyBase.ClearRows()
		m_zSparseEiidRows = New System.Collections.Hashtable
	End Sub
	''' <summary>
	''' The absolute value of the pd id serves as the permanent id, and its string form as the
	''' column key. For example, p_id -12 gives key "12".
	''' </summary>
	Public Shared Function MakePdPermanentId(ByVal pd As calc.IPropDef) As Int32
		Return Math.Abs(pd.p_id) * 1
	End Function
	Public Function ShouldBoundColBeIncluded(ByVal csb As CCol_Sparse_Bound) As Boolean
		Return ShouldPdBeIncluded(csb.m_pdBound)
	End Function
	''' <summary>
	''' Invalid property defs are always excluded. Otherwise inclusion follows IsPdBound.
	''' </summary>
	Public Function ShouldPdBeIncluded(ByVal pd As calc.IPropDef) As Boolean
		'this is functional. simply returns whether on the Y eneter (hence other col) was initiated with this pd
		If Not pd.p_bIsVallid = True Then Return False
		Return IsPdBound(pd)
	End Function

	''' <summary>
	''' Widths are captured before the columns go, so UpdateValues_try can restore them when the
	''' columns are rebuilt.
	''' </summary>
	Public Overrides Sub Event_ColumnsAboutTobCleared()
		MyBase.Event_ColumnsAboutTobCleared()
		RecordColumnWidths()
	End Sub

	''' <summary>
	''' Replaces m_zColWidths with the current apparent widths, then appends any old widths beyond
	''' the current column count. For example, old [50,60,70,80] with two columns of 55 and 65 gives
	''' [55,65,70,80]. Old [50] with the same columns gives [55,65], because the enumerator runs out
	''' first. It does nothing when there are no columns.
	''' </summary>
	Private Sub RecordColumnWidths()
		If Me.p_zColumns.Count > 0 Then
			Dim zOldWidths As Collection = m_zColWidths
			m_zColWidths = New Collection
			Dim zEn As System.Collections.IEnumerator = zOldWidths.GetEnumerator
			Dim bTerminatedEarly As Boolean = False

			'existing widths
			bTerminatedEarly = zOldWidths.Count = 0
			For Each c As CColumn In Me.p_zColumns
				If Not bTerminatedEarly Then
					If Not zEn.MoveNext Then bTerminatedEarly = True
				End If
				m_zColWidths.Add(c(CColumn.EWidthType.Aparrant))
			Next c

			'keep widths that are neever going to find a home (ie new wider table had defined widths which are currently nt used)
			If Not bTerminatedEarly Then
				Do While zEn.MoveNext
					m_zColWidths.Add(CType(zEn.Current, Int32))
				Loop
			End If

		End If
	End Sub

	Friend Overridable Function Update_PreCellActions_try(ByVal ua As calc.CUpdateArgs) As general.ETryOpenResult
		Return ETryOpenResult.OK
	End Function


	''' <summary>
	''' Syncs the grid with its lists in this order: widths, columns from the X list, bound property
	''' columns, column deletion, width restore, rows from the Y list, row deletion, pre-cell
	''' actions, then cell updates. Each step runs only while the result is still OK. Any change to
	''' the structure triggers a whole-display invalidate at the end.
	''' </summary>
	Friend Overridable Function UpdateValues_try(ByVal ua As calc.CUpdateArgs) As general.ETryOpenResult
		UpdateValues_try = ETryOpenResult.OK
		Dim bAnyStructualChanges As Boolean = False 'bound pd cell labelly changes are not reprted as changes here
		Dim sd As CSparseDesc = p_SparseDesc
		If Not p_bIsVallid() Then UpdateValues_try = ETryOpenResult.Invallid

		'clog up
		bAnyStructualChanges = False
		If UpdateValues_try = ETryOpenResult.OK And Not sd Is Nothing And Not p_objHost Is Nothing And Not m_listX Is Nothing And Not m_listY Is Nothing Then

			' Pending view widths take priority over recording the current ones.
			If Not m_zReadyColWidths Is Nothing Then
				m_zColWidths = m_zReadyColWidths
			Else
				RecordColumnWidths()
			End If

			If UpdateValues_try = ETryOpenResult.OK Then
				Dim zColList As calc.ZObj = Nothing
				UpdateValues_try = m_listX.ResolveToZObj_try(ua, zColList)
				If UpdateValues_try = ETryOpenResult.OK AndAlso zColList Is Nothing Then UpdateValues_try = ETryOpenResult.GeneralFailure
				' The column list is sorted before columns are added, so new element columns are
				' appended in sorted order.
				If UpdateValues_try = ETryOpenResult.OK Then UpdateValues_try = zColList.Sort_try(zColList)


				If UpdateValues_try = ETryOpenResult.OK Then
					For Each o As calc.IObj In zColList
						If general.modGeneral.IsType(o, GetType(element.CEIID)) Then
							Dim eiid As element.CEIID = CType(o, element.CEIID)
							UpdateValues_try = eiid.EnsureLoaded_try
							If UpdateValues_try <> ETryOpenResult.OK Then Exit For
							' Element columns are keyed by the element's unique-ID string, so an
							' existing column is reused rather than added again.
							If Me.p_Col(eiid.p_iUniqueID.ToString) Is Nothing Then
								Dim c As Datagrid.CColumn = Me.AddColumn_Ignores(o.p_sInstanceTitle, o, eiid.p_iUniqueID, New Datagrid.CColDesc(Datagrid.EEditOptions.ReadWrite, p_CellFormatter, Datagrid.EColDescFlags.None), UI_Page.EMinimizedState.MAximized, -1)
								bAnyStructualChanges = True
							End If
						End If
					Next o


					'add bound cols
					For Each pd As calc.IPropDef In p_etYaxis.p_zPropDefs_Data_Calc_id
						If ShouldPdBeIncluded(pd) Then
							Dim iPermId As Int32 = MakePdPermanentId(pd)
							If Me.p_Col(iPermId.ToString) Is Nothing Then
								AddColumn_Ignores(pd.p_sMarker, pd, iPermId, New Datagrid.CColDesc(Datagrid.EEditOptions.ReadWrite, UI_General.modFormatter.MakeFormatter(m_store, pd, pd.p_sTypedFormat), Datagrid.EColDescFlags.None), UI_Page.EMinimizedState.MAximized, 0)
								bAnyStructualChanges = True
							End If
						End If
					Next

					'delete unwanted  columsn
					m_iNumBoundCols = 0 'reset from update to update
					Dim zColsPreserved As New Collection
					Dim zColsBound2Delete As New Collection
					'seive out eiids and unwanted cols
					For Each c As CCol_Sparse In Me.p_zColumns
						If c.p_SparseType = ESparseType.Eiid Then
							zColsBound2Delete.Add(c, c.p_sKey)
						Else
							Dim csb As CCol_Sparse_Bound = CType(c, CCol_Sparse_Bound)
							If Not ShouldBoundColBeIncluded(csb) Then
								zColsPreserved.Add(c)
								bAnyStructualChanges = True
							Else
								Me.m_iNumBoundCols += 1
							End If
						End If
					Next c
					'delete needed elemental cols - unwanted ones are already removed into the preserved
					For Each o As calc.IObj In zColList
						If general.modGeneral.IsType(o, GetType(element.CEIID)) Then
							Dim eiid As element.CEIID = CType(o, element.CEIID)
							' Unmarking relies on the element column's key being the same
							' unique-ID string used at the p_Col lookup above.
							If zColsBound2Delete.Contains(eiid.p_iUniqueID.ToString) Then
								zColsBound2Delete.Remove(eiid.p_iUniqueID.ToString)
								bAnyStructualChanges = True
							End If
						End If
					Next o

					If zColsBound2Delete.Count > 0 Then
						DeleteColumns(zColsBound2Delete)
						bAnyStructualChanges = True
					End If

					' zColsPreserved is always created above, so this line runs on every pass and
					' marks a structural change.
					If Not zColsPreserved Is Nothing Then DeleteColumns(zColsPreserved) : bAnyStructualChanges = True

					'RESTORE WIDTHS-starting point for all tables, must not just show all cols equal, else may be 4 part way through restructuting at initialization time etc
					If Not Me.m_zColWidths Is Nothing Then
						' Widths are paired with columns by position and set only where they
						' differ. Columns beyond the recorded widths keep their current width.
						Dim zEn As System.Collections.IEnumerator = Me.m_zColWidths.GetEnumerator
						For Each c As CColumn In Me.p_zColumns
							If Not zEn.MoveNext Then Exit For
							If c(CColumn.EWidthType.Aparrant) <> CType(zEn.Current, Int32) Then SetColumnWidth(c.m_ind, CType(zEn.Current, Int32), Datagrid.CDataGrid.EGrid.Grid)
						Next c

					End If

					' Labels are reviewed for all columns after the restructure.
					For Each c As CCol_Sparse In p_zColumns
						c.Review_Label()
					Next c

				End If
			End If 'ColList

			If UpdateValues_try = ETryOpenResult.OK Then
				Dim zRowList As calc.ZObj = Nothing
				' Rows follow the same pattern as columns: resolve, check for Nothing, sort,
				' ensure loaded, then add missing rows by unique ID.
				UpdateValues_try = m_listY.ResolveToZObj_try(ua, zRowList)
				If UpdateValues_try = ETryOpenResult.OK AndAlso zRowList Is Nothing Then UpdateValues_try = ETryOpenResult.GeneralFailure
				If UpdateValues_try = ETryOpenResult.OK Then UpdateValues_try = zRowList.Sort_try(zRowList)


				If UpdateValues_try = ETryOpenResult.OK Then
					For Each o As calc.IObj In zRowList
						If general.modGeneral.IsType(o, GetType(element.CEIID)) Then
							Dim eiid As element.CEIID = CType(o, element.CEIID)
							UpdateValues_try = eiid.EnsureLoaded_try
							If UpdateValues_try <> ETryOpenResult.OK Then Exit For

							'here should : ensure there exisits a col for all eiids and prop keys
							If Me.GetRowFromEiid(eiid) Is Nothing Then
								Me.AddSparseEiidRow(eiid)
								bAnyStructualChanges = True
							End If
						End If
					Next o

					'NOW Delete the unwanted columns - we are not deleting bound ones as they continueu to exist
					If UpdateValues_try = ETryOpenResult.OK And Me.p_iNumRows <> zRowList.Count Then
						Dim zRowsPreserved As New Collection
						' All registered rows are gathered, keyed by row key, and those still in
						' the list are removed by unique-ID string. What remains is deleted
						' through DeleteSparseRow so the lookup table stays in step.
						For Each de As System.Collections.DictionaryEntry In m_zSparseEiidRows
							Dim r As CRow_Sparse = CType(de.Value, CRow_Sparse)
							zRowsPreserved.Add(r, r.p_sKey)
						Next

						For Each o As calc.IObj In zRowList
							If general.modGeneral.IsType(o, GetType(element.CEIID)) Then
								Dim eiid As element.CEIID = CType(o, element.CEIID)
								If zRowsPreserved.Contains(eiid.p_iUniqueID.ToString) Then
									zRowsPreserved.Remove(eiid.p_iUniqueID.ToString)
								End If
							End If
						Next

						For Each sr As CRow_Sparse In zRowsPreserved
							DeleteSparseRow(sr)
							bAnyStructualChanges = True
						Next sr
					End If

					'Review dominat lablel cos an aggr that trumps all old bound i.e. eiid
					For Each r As CRow_Sparse In Me.p_zRows
						r.Review_Label()
					Next r

				End If
			End If 'rowlist

			If UpdateValues_try = ETryOpenResult.OK Then
				UpdateValues_try = Update_PreCellActions_try(ua)
			End If

			If UpdateValues_try = ETryOpenResult.OK Then

				Dim uc As IXTETO.Element.CColUpdatePattern = MakeUpdatePattern(ua)
				' Rows are updated only when at least one column is due. A NoReadableSession or
				' Disconnected result from any row stops the loop and becomes the overall result.
				If uc.m_xDos.Count > 0 Then
					bAnyStructualChanges = True
					For Each r As CRow_Sparse In Me.p_Rows
						Select Case r.Update_try(ua, uc)
							Case ETryOpenResult.NoReadableSession : UpdateValues_try = ETryOpenResult.NoReadableSession
							Case ETryOpenResult.Disconnected : UpdateValues_try = ETryOpenResult.Disconnected
						End Select
						If UpdateValues_try <> ETryOpenResult.OK Then Exit For
					Next r
				End If

			End If
		End If  'update

		If bAnyStructualChanges Then InvalidateWholeDisplay()
		If UpdateValues_try = ETryOpenResult.OK Then
			m_zReadyColWidths = Nothing 'only ever needs to be consulted ONCE!
		End If
	End Function


	''' <summary>
	''' Collects every column that IsColumnDueForUpdate accepts for this update; its m_xDos count
	''' decides whether rows are updated at all.
	''' </summary>
	Friend Function MakeUpdatePattern(ByVal ua As calc.CUpdateArgs) As IXTETO.Element.CColUpdatePattern
		MakeUpdatePattern = New IXTETO.Element.CColUpdatePattern
		For Each c As CCol_Sparse In Me.p_zColumns
			If IsColumnDueForUpdate(c, ua) Then
				MakeUpdatePattern.AddCol(c)
			End If
		Next c
	End Function

	Public Overridable Function ShouldSparseColumnBeUpdated(ByVal ua As calc.CUpdateArgs, ByVal ce As CCol_Sparse) As Boolean
		Return False
	End Function

	''' <summary>
	''' Minimised columns are never due. A calculation-bound column is due on recalc unless its type
	''' is an object or value list. A non-calculation bound column is due on rebind only for
	''' AggReference. Any other column type defers to ShouldSparseColumnBeUpdated, which returns
	''' False unless overridden.
	''' </summary>
	Friend Function IsColumnDueForUpdate(ByVal ce As CCol_Sparse, ByVal ua As calc.CUpdateArgs) As Boolean
		'barring labels
		IsColumnDueForUpdate = False
		If Not ce.p_bIsMinized Then
			Dim bRecalc As Boolean = ua.p_bRecalc
			Dim bRebind As Boolean = ua.p_bRebind

			Select Case ce.p_SparseType
				Case ESparseType.Pd
					Dim cb As CCol_Sparse_Bound = CType(ce, CCol_Sparse_Bound)
					If (cb.m_pdBound.p_Flags And calc.EPropDefFlags.Calculation) <> 0 Then
						If bRecalc Then
							Select Case calc.modCalc.ToCalcType(cb.m_pdBound.p_dt)
								Case calc.modCalc.ECalcDataType.ObjList, calc.modCalc.ECalcDataType.ValueList 'Do nothing - handled by List Rebiind below
								Case Else : IsColumnDueForUpdate = True
							End Select
						End If
					ElseIf bRebind Then
						Select Case cb.m_pdBound.p_dt
							Case calc.EDataType.AggReference : IsColumnDueForUpdate = True 'DO I SHOW BOUND CALCS? for nom no
						End Select
					End If
				Case Else
					IsColumnDueForUpdate = ShouldSparseColumnBeUpdated(ua, ce)
			End Select

		End If

	End Function

#Region "Overrides"

	Protected Overrides Sub OnLink(ByVal e As general.CEventArgs_Link)

	End Sub

	Public Overrides Sub Test_Validate(ByVal ua As calc.CUpdateArgs)


	End Sub

#End Region

End Class

End Namespace
