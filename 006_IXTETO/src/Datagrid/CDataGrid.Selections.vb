' Keeps the grid's row and column selection in step across the body panel, the row-header panel,
' the column-header panel and the optional column-filter row. It also caches the selected rows and
' columns as lists that other members read. Those lists are rebuilt from the header panels'
' selection flags. While a suspension counter is above zero, a rebuild is only recorded as missed
' and is done when the last suspension is resumed. Mouse drags on the row headers, hit-testing,
' targeted cells, block selection, and moving columns and rows all end up writing into the panels
' and then refreshing the cached lists. Most multi-step changes are wrapped in display-update
' suspensions so the screen repaints once.
Imports IXTETO.General
Imports IXTETO.UI_General
Imports IXTETO.UI_Commands
Imports IXTETO.UI_Page

Namespace Datagrid
Partial Friend MustInherit Class CDataGrid
	Inherits CSelectable
	Implements ICmdHandler
	Implements IMyControl
	Implements IPrintable

#Region "Row And Col Props"

#Region "Get Accessors"

#Region "Col Getters"
	Friend ReadOnly Property p_Col(ByVal spid As String) As CColumn
		Get
			Return c_pnlGrid.p_col(spid)
		End Get
	End Property

	''' <summary>
	''' Raises Event_ColFilterNeedsList to this grid's subscribers, with the grid as sender and the
	''' given filter arguments unchanged.
	''' </summary>
	Friend Overridable Sub OnColFilterNeedsList_Ignores(ByVal e As CEventArgs_ColFilter)
		RaiseEvent Event_ColFilterNeedsList(Me, e)
	End Sub
#End Region

#Region "Row Getters"

	'Gets row index rtrurn by p_Row
	Friend Function GetRowIndex(ByVal r As CRow) As Integer
		' The body panel resolves the index, so the number returned is the same one that p_Row
		' accepts.
		Return c_pnlGrid.GetRowIndex(r)
	End Function

	Public ReadOnly Property p_Row(ByVal index As Integer) As CRow
		Get
			Return c_pnlGrid.p_Row(index)
		End Get
	End Property
#End Region

#End Region

#Region "Col Setters"

	''' <summary>
	''' With the default Yes, every column is counted; with No, the count comes from the loop below.
	''' </summary>
	Friend ReadOnly Property p_iNumColumns(Optional ByVal IncludeMinimzed As EIncludeMinimzed = EIncludeMinimzed.Yes) As Integer
		Get
			Dim cres As Integer
			Dim col As CColumn
			If IncludeMinimzed = EIncludeMinimzed.Yes Then
				cres = c_pnlGrid.m_zColumns.Count

			Else
				' The loop stops at the first minimized column, so the result is the number of
				' leading non-minimized columns. For example, the states shown, shown, minimized,
				' shown give 2. MoveColumnRel uses this value as the upper bound of the range in
				' which a column may move.
				For Each col In c_pnlGrid.m_zColumns
					If col.p_bIsMinized Then Exit For
					cres = cres + 1
				Next
			End If
			Return cres
		End Get
	End Property
#End Region

#Region "Row Setters"
	Friend ReadOnly Property p_iNumRows() As Integer
		Get
			Return c_pnlGrid.p_iNumRows
		End Get
	End Property

	''' <summary>
	''' Holds a per-row user object. The getter returns Nothing when no row exists at iRow, and the
	''' setter then does nothing.
	''' </summary>
	Public Property p_RowTag(ByVal iRow As Integer) As Object
		Get
			Dim Row As CRow
			Row = c_pnlGrid.p_Row(iRow)
			If Not Row Is Nothing Then p_RowTag = Row.m_Tag
		End Get
		Set(ByVal Value As Object)
			Dim Row As CRow
			Row = c_pnlGrid.p_Row(iRow)
			If Not Row Is Nothing Then Row.m_Tag = Value
		End Set
	End Property



#End Region

#End Region

#Region "Title Setters"

#End Region

#Region "Title Getters"


#End Region

#Region "Col Filters"
	''' <summary>
	''' c_ColFilters is only non-Nothing between ColFiltersEnabling(True) and
	''' ColFiltersEnabling(False), so Nothing here means the filter row is not shown.
	''' </summary>
	Public ReadOnly Property p_IsColumnFiltersDeployed() As Boolean
		Get
			Return Not c_ColFilters Is Nothing
		End Get
	End Property

	Public ReadOnly Property p_zColumns() As Collection
		Get
			' Returns the body panel's own collection object, so changes made through it act on
			' the grid's column list.
			Return c_pnlGrid.m_zColumns
		End Get

	End Property

#End Region

#Region "Row Setters"

	''' <summary>
	''' Adds a row, writes sName into the row header's cell in column 0, and stores the same name as
	''' the row key. The assert expects the header write to succeed.
	''' </summary>
	Friend Function AddRow_Ignores(ByVal sName As String, Optional ByVal index As Integer = -1) As Integer
		Dim iRow As Integer
		Dim wres As IXTETO.General.ETryOpenResult

		iRow = AddRow(index)
		wres = c_pnlRowHeaders.SetCellValue_Try(iRow, 0, sName)
		gAssert(wres = ETryOpenResult.OK, "")
		p_Row(iRow).m_sKey = sName
		Return iRow
	End Function
#End Region

#Region "Selections"

#Region "Update Selection Lists"


	''' <summary>
	''' Reads the selection flags from the row-header rows, skips hidden rows, and stores the body's
	''' CRow at the same index. While updates are suspended, only the missed flag is set, so
	''' ResumeSelectionUpdate can rebuild the list later.
	''' </summary>
	Private Sub UpdateSelectedRowList()
		Dim row As CRow

		If p_bIsSelectionUpdateSuspended Then
			m_bSelectionUpdateMissed = True
		Else
			m_zSelectedRows = New Collection
			For Each row In c_pnlRowHeaders.m_aRows
				If (row.m_bSelected And row.p_bIsVisible) Then m_zSelectedRows.Add(c_pnlGrid.p_Row(row.p_index))
			Next
			m_bSelectionUpdateMissed = False
		End If
	End Sub

	''' <summary>
	''' Maps each selected, non-minimized header column to its body column through m_ind. Each entry
	''' is keyed by its permanent id so IsSelectedCols can use Contains. Collection.Add throws if
	''' the same key arrives twice.
	''' </summary>
	Private Sub UpdateSelectedColumnList()
		Dim col1 As CColumn '....... hdr col
		Dim col2 As CColumn '....... corresponding column in the grid propper
		If p_bIsSelectionUpdateSuspended Then
			m_bSelectionUpdateMissed = True
		Else
			m_zSelectedColumns = New Collection
			For Each col1 In c_pnlColHeaders.m_zColumns
				If col1.p_bSelected And Not col1.p_bIsMinized Then
					col2 = c_pnlGrid.p_col(col1.m_ind)
					m_zSelectedColumns.Add(col2, col2.p_sidPermanent)
				End If
			Next
			m_bSelectionUpdateMissed = False
		End If
	End Sub
	'Suspends updating of selection lists.
	'When updates to selection lists are suspended, these lists
	'are not updated as the user makes selections. Instead
	'the m_bSelectionUpdateMissed boolean (state flag) is set
	'to TRUE, it implies that (one or more) update to selection
	'list was bypased.
	'------------------------------------------------------------
	'16jujl2008 m_bIsSelectionUpdateSuspendeded => m_iSelectionUpdateSuspensionCounter
	Private ReadOnly Property p_bIsSelectionUpdateSuspended() As Boolean
		Get
			gAssert(m_iSelectionUpdateSuspensionCounter >= 0, "p_bIsSelectionUpdateSuspended >> invallid suspension counter")
			' The counter is a nesting depth, and any value above zero means suspended.
			Return m_iSelectionUpdateSuspensionCounter > 0
		End Get
	End Property

	''' <summary>
	''' The returned count is a token that must be handed back to ResumeSelectionUpdate in reverse
	''' order. Two nested calls return 1 and then 2, so 2 has to be resumed first and then 1,
	''' otherwise the assert fires.
	''' </summary>
	Protected Function SuspendSelectionUpdate() As Integer
		m_iSelectionUpdateSuspensionCounter += 1
		Return m_iSelectionUpdateSuspensionCounter
	End Function

	''' <summary>
	''' Only the resume that brings the counter to zero acts, and the policy decides whether the
	''' skipped rebuild happens.
	''' </summary>
	Protected Sub ResumeSelectionUpdate(ByVal isl As Integer, Optional ByVal r As EResumeAtZeroPolicy = EResumeAtZeroPolicy.IfMissed)
		gAssert(m_iSelectionUpdateSuspensionCounter = isl, "ResumeSelectionUpdate >> isl mismatch.")
		m_iSelectionUpdateSuspensionCounter -= 1

		If m_iSelectionUpdateSuspensionCounter = 0 Then
			Select Case r
				Case EResumeAtZeroPolicy.Allways
					UpdateSelectionLists()
				Case EResumeAtZeroPolicy.IfMissed
					If m_bSelectionUpdateMissed Then UpdateSelectionLists()
				Case EResumeAtZeroPolicy.Never
					' Never drops the pending rebuild, so the cached lists keep their old
					' contents.
					m_bSelectionUpdateMissed = False
			End Select
		End If
	End Sub

	''' <summary>
	''' Rows are rebuilt first and columns second; each rebuild resets the missed flag when it runs.
	''' </summary>
	Private Sub UpdateSelectionLists()
		UpdateSelectedRowList()
		UpdateSelectedColumnList()
	End Sub
#End Region

#Region "Setters - Imparative - Rows"
	''' <summary>
	''' When no row is passed, a new one is built and handed back through the ByRef argument. The
	''' outer display suspension batches the repaint of the overload it calls.
	''' </summary>
	Friend Function AddRow(Optional ByVal irowAt As Integer = -1, _
	Optional ByRef rowNew As CRow = Nothing) As Integer
		Dim slDispUpdate As Integer

		slDispUpdate = SuspendDisplayUpdates()

		If rowNew Is Nothing Then rowNew = MakeRow()

		' The CRow-first argument order selects the other overload.
		AddRow(rowNew, irowAt)

		ResumeDisplayUpdates(slDispUpdate, EResumeAtZeroPolicy.IfMissed)
		Return rowNew.p_index
	End Function

	Friend Function AddRow(ByVal rowNew As CRow, Optional ByVal irowAt As Integer = -1) As Integer
		Dim slDispUpdate As Integer
		slDispUpdate = SuspendDisplayUpdates()
		' The body is added before the header, which uses the row's height, so both panels hold
		' the row at the same index. The list is then rebuilt because the indexes of later rows
		' may have shifted.
		c_pnlGrid.AddRow(rowNew, irowAt, 0)
		'-------------------------------
		c_pnlRowHeaders.AddRow(irowAt, rowNew.m_iHeight)
		UpdateSelectedRowList()
		RefactorDisplay()
		'-------------------------------
		ResumeDisplayUpdates(slDispUpdate, EResumeAtZeroPolicy.IfMissed)
		Return rowNew.p_index
	End Function

#End Region

#Region "Setters - Imparative Columns"

	''' <summary>
	''' Wraps one id in a collection so both single and multiple selection go through
	''' SetSelectedCols.
	''' </summary>
	Public Sub SetSelectedCol(ByVal spid As String)
		Dim zspids As New Collection
		zspids.Add(spid)
		SetSelectedCols(zspids)
	End Sub
	''' <summary>
	''' Keys with no matching column are dropped. The result is keyed by permanent id, so two keys
	''' that name the same column make Add throw.
	''' </summary>
	Private Function ConvertListOfKeysToListOfPermanentIds(ByVal zskeys As Collection) As Collection
		Dim col As CColumn
		Dim sKey As String
		Dim zRes As New Collection

		For Each sKey In zskeys
			col = p_Col(sKey)
			If Not col Is Nothing Then zRes.Add(col.p_sidPermanent, col.p_sidPermanent)
		Next
		Return zRes
	End Function

	''' <summary>
	''' Order is ignored and only membership and count are compared. With {A,B} selected, the input
	''' {B,A} gives True and {A} gives False.
	''' </summary>
	Friend Function IsSelectedCols(ByVal zsidPermanents As Collection) As Boolean
		Dim sidPermanent As String

		If zsidPermanents.Count <> m_zSelectedColumns.Count Then Return False
		For Each sidPermanent In zsidPermanents
			If Not m_zSelectedColumns.Contains(sidPermanent) Then Return False
		Next
		Return True
	End Function
	''' <summary>
	''' Nothing happens if either index is invalid. Reversed bounds are swapped, so (5,2) selects
	''' columns 2 through 5, four columns in all.
	''' </summary>
	Public Sub SetSelectedCols(ByVal icolLeft As Integer, ByVal icolRight As Integer)
		Dim i As Integer
		Dim zspids As Collection

		'Check validity of indexes.
		'--------------------------
		If IsValidColIndex(icolLeft) And IsValidColIndex(icolRight) Then

			'Normalize indexes => icolLeft <= icolRight
			'-------------------------------------------
			If icolRight < icolLeft Then
				Dim t As Integer
				t = icolLeft
				icolLeft = icolRight
				icolRight = t
			End If

			'Make a collection of spids for the spids between
			'icolLeft AND icolRight; then redirect.
			'-------------------------------------------------
			zspids = New Collection
			For i = icolLeft To icolRight
				zspids.Add(p_Col(i).p_sidPermanent)
			Next
			SetSelectedCols(zspids)
		End If
	End Sub
	Public Sub SetSelectedCols(ByVal zspids As Collection)
		Dim slDisUpdate As Integer

		' The reset is skipped only when exactly these columns are already selected and no rows
		' are selected, because a column selection has to clear any row selection.
		' SelectionChanged is raised in every case.
		If Not IsSelectedCols(ConvertListOfKeysToListOfPermanentIds(zspids)) Or GetSelectedRows().Count > 0 Then
			slDisUpdate = SuspendDisplayUpdates()
			'..........................
			c_pnlGrid.ClearSelections()
			c_pnlGrid.SetSelectedCols(zspids)
			c_pnlColHeaders.ClearSelections()
			c_pnlColHeaders.SetSelectedCols(zspids)
			If Not c_ColFilters Is Nothing Then c_ColFilters.SetSelectedCols(zspids)
			c_pnlRowHeaders.ClearSelections()
			UpdateSelectedRowList()
			UpdateSelectedColumnList()
			'..........................
			ResumeDisplayUpdates(slDisUpdate, EResumeAtZeroPolicy.IfMissed)
		End If
		OnSelectionChanged(New CEventArgs_Selectable)
	End Sub
#End Region

#Region "Setters - Imparative Cells"

	Private Function IsPointInsideControl(ByVal x As Integer, ByVal y As Integer, ByVal c As Control) As Boolean
		' The right and bottom edges are excluded, so a point on an edge shared by two panels
		' belongs to the next panel. All coordinates are in this control's client space.
		Return x >= c.Left And x < c.Right And y >= c.Top And y < c.Bottom
	End Function

	Private Function GetCellFromLocalPointOnWGrid(ByVal wg As WGrid, ByVal x As Integer, ByVal y As Integer) As CCellAddress
		' Subtracts the panel's position to turn parent coordinates into panel-local ones before
		' the cell lookup.
		Return wg.DataCellFromLocalPoint(x - wg.Left, y - wg.Top)
	End Function

	Friend Function GetRowColFromPoint(ByVal x As Integer, ByVal y As Integer) As SPointInfo
		Dim absoluteAddress As CCellAddress
		Dim res As SPointInfo

		' Corner is the answer when the point lies in none of the three panels.
		res.m_ePart = EGridPart.Corner

		'Is point inside the top header?
		'-------------------------------
		If IsPointInsideControl(x, y, c_pnlColHeaders) Then
			res.m_ePart = EGridPart.ColHeader
			absoluteAddress = GetCellFromLocalPointOnWGrid(c_pnlColHeaders, x, y)
			'..............
			'absoluteAddress.m_iCol is index
			'..............
			'Return spid not index.
			'As point is in the header row absoluteAddress.row = 0.
			'-------------------------------------------------------
			res.m_sCol = p_Col(absoluteAddress.m_iCol).p_sidPermanent
			Return res
		End If

		'Is point inside the left header?
		'--------------------------------
		If IsPointInsideControl(x, y, c_pnlRowHeaders) Then
			res.m_ePart = EGridPart.RowHeader
			absoluteAddress = GetCellFromLocalPointOnWGrid(c_pnlRowHeaders, x, y)
			res.m_iRow = absoluteAddress.m_iRow
			Return res
		End If

		'Is point inside the grid propper?
		'---------------------------------
		If IsPointInsideControl(x, y, c_pnlGrid) Then
			res.m_ePart = EGridPart.Grid
			absoluteAddress = GetCellFromLocalPointOnWGrid(c_pnlGrid, x, y)
			res.m_iRow = absoluteAddress.m_iRow
			res.m_sCol = p_Col(absoluteAddress.m_iCol).p_sidPermanent
			Return res
		End If

		Return res
	End Function

	'-------------------------------------------------------------------------------------------
	Dim WithEvents m_suspenderSelectionClearance As New IXTETO.General.CSuspender
	''' <summary>
	''' When the suspender raises its deferred action, the clearance that was skipped is carried
	''' out.
	''' </summary>
	Private Sub m_suspenderSelectionClearance_Event_DoSuspendedAction(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_suspenderSelectionClearance.Event_DoSuspendedAction
		ClearSelections()
	End Sub
	Private ReadOnly Property p_SelectionClearanceSuspended() As Boolean
		Get
			Return m_suspenderSelectionClearance.p_bSuspended
		End Get
	End Property

	Private Property p_bSelectionClearanceMissed() As Boolean
		Get
			Return m_suspenderSelectionClearance.p_bMissed
		End Get
		Set(ByVal Value As Boolean)
			m_suspenderSelectionClearance.p_bMissed = Value
		End Set
	End Property

	Protected Function SuspendSelectionClearance() As Integer
		Return m_suspenderSelectionClearance.Suspend()
	End Function

	Protected Sub ResumeSelectionClearance(ByVal isl As Integer, ByVal rzp As EResumeAtZeroPolicy)
		m_suspenderSelectionClearance.Resumme(isl, rzp)
	End Sub

	''' <summary>
	''' While clearance is suspended, only the missed flag is recorded. Otherwise rows, columns and
	''' blocks are cleared in that order, then the hook runs, then the flag is reset.
	''' </summary>
	Friend Sub ClearSelections()
		If p_SelectionClearanceSuspended Then
			p_bSelectionClearanceMissed = True
		Else
			ClearRowSelections()
			ClearColumnSelections()
			ClearBlockSelections()
			Event_SelectionsCleared()
			p_bSelectionClearanceMissed = False
		End If
	End Sub

	''' <summary>
	''' An empty hook that subclasses can override to react after all selections are cleared.
	''' </summary>
	Overridable Sub Event_SelectionsCleared()
	End Sub

	'Clear block selection
	'---------------------
	Friend Sub ClearBlockSelections()
		Dim slDispUpdate As Integer

		slDispUpdate = SuspendDisplayUpdates()
		'---------------------------------------
		c_pnlGrid.ClearBlockSelections()
		'..........................
		ResumeDisplayUpdates(slDispUpdate, EResumeAtZeroPolicy.IfMissed)
	End Sub

	'Clear column selection
	'----------------------
	Friend Sub ClearColumnSelections()
		Dim slDispUpdate As Integer

		slDispUpdate = SuspendDisplayUpdates()
		'---------------------------------------
		c_pnlGrid.ClearColumnSelections()
		c_pnlColHeaders.ClearColumnSelections()
		' Passing Nothing clears the filter row's column highlight.
		If Not c_ColFilters Is Nothing Then c_ColFilters.SetSelectedCols(Nothing)

		UpdateSelectedColumnList()
		'..........................

		ResumeDisplayUpdates(slDispUpdate, EResumeAtZeroPolicy.IfMissed)
	End Sub

	'Clear row selection
	'--------------------
	Friend Sub ClearRowSelections()
		Dim slDispUpdate As Integer

		slDispUpdate = SuspendDisplayUpdates()

		c_pnlGrid.ClearRowSelections()
		c_pnlRowHeaders.ClearRowSelections()
		' Forgets the anchor that Shift range selection starts from.
		m_rowLastSelected = Nothing
		UpdateSelectedRowList()
		'..................................
		ResumeDisplayUpdates(slDispUpdate, EResumeAtZeroPolicy.IfMissed)
	End Sub

	''' <summary>
	''' Reversed bounds are swapped, so (7,3) selects rows 3 through 7, five indexes. If the top is
	''' negative after the swap, nothing is selected.
	''' </summary>
	Public Sub SetSelectedRows(ByVal iRowTop As Integer, ByVal iRowBottom As Integer, ByVal RowSelectionAction As ERowSelectionAction, ByVal RedoSelectedRowList As ERedoSelectedRowList)
		Dim dispUpdate As Boolean
		Dim row As Integer
		Dim t As Integer
		Dim zRowIndexes As Collection

		If iRowBottom < iRowTop Then
			t = iRowBottom
			iRowBottom = iRowTop
			iRowTop = t
		End If

		dispUpdate = False

		If iRowTop >= 0 Then
			zRowIndexes = New Collection
			For row = iRowTop To iRowBottom
				zRowIndexes.Add(row)
			Next
			SetSelectedRows(zRowIndexes, RowSelectionAction, RedoSelectedRowList)
		End If
	End Sub

	Public Sub SetSelectedRows(ByVal zRowIndexes As Collection, ByVal RowSelectionAction As ERowSelectionAction, ByVal RedoSelectedRowList As ERedoSelectedRowList)
		Dim dispUpdate As Boolean

		dispUpdate = False
		If zRowIndexes.Count > 0 Then
			dispUpdate = c_pnlGrid.SetSelectedRows(zRowIndexes, RowSelectionAction)
			c_pnlRowHeaders.SetSelectedRows(zRowIndexes, RowSelectionAction)
		End If

		' The cached list is rebuilt only when the body reports a change and the caller asks for
		' it. The drag handler passes No and rebuilds the list itself once it is done.
		If dispUpdate And RedoSelectedRowList = ERedoSelectedRowList.Yes Then
			UpdateSelectedRowList()
		End If
	End Sub

	''' <summary>
	''' Handles press, move and release on the row headers. On press it checks whether the press
	''' landed on an already-selected row, which is only possible when no columns are selected. If
	''' so, the selection is kept and later moves report a row-drag opportunity. Otherwise columns
	''' are cleared, and rows are cleared too unless Ctrl or Shift is held. On each move the rows of
	''' the previous range are restored before the new range is applied, so shrinking a drag
	''' unselects rows again.
	''' </summary>
	Private Sub c_pnlRowHeaders_SelectionDragged(ByVal sender As Object, ByVal e As CEventArgs_GridSelectionDrag) Handles c_pnlRowHeaders.Event_SelectionDragged
		Dim slSelUpdate As Integer
		Dim bOkOnCurrent As Boolean
		Dim bExtendSelection As Boolean
		Dim bReferenced As Boolean
		Dim RowSelectionAction As ERowSelectionAction
		Dim iTop As Integer
		Dim iBot As Integer

		'Disable selection update during operation
		'-----------------------------------------
		slSelUpdate = SuspendSelectionUpdate()

		bOkOnCurrent = e.m_DragPart = EDragPart.Down And e.m_button = MouseButtons.Left
		' Ctrl toggles rows and Shift selects a range from the anchor row.
		bExtendSelection = (ModifierKeys And Keys.Control) <> 0
		bReferenced = (ModifierKeys And Keys.Shift) <> 0

		If e.m_DragPart = EDragPart.Up Then
			Dim StopStop As Integer = 89
		End If

		'If this is finalization of mouse dragged (MouseUP)
		'then item selection on row and col headers is unplausible
		'---------------------------------------------------------
		If e.m_DragPart = EDragPart.Down Then
			m_bDownOnSelectedRow = False
			If GetSelectedCols.Count = 0 Then
				For Each row As CRow In GetSelectedRows()
					If row.p_index = e.m_iRowDown Then
						m_bDownOnSelectedRow = True
						Exit For
					End If
				Next

			End If
			If Not m_bDownOnSelectedRow Then
				'Clear absolutelly everything
				'----------------------------
				ClearColumnSelections()
				' An anchor whose row is no longer valid is discarded before it can be used.
				If (Not m_rowLastSelected Is Nothing) AndAlso Not IsValidRow(m_rowLastSelected) Then m_rowLastSelected = Nothing
				If Not (bExtendSelection Or bReferenced) Then ClearRowSelections()
			End If
			' -1 means no range has been applied yet in this drag.
			m_iDragTop = -1
			m_iDragBot = -1
		Else
			' A press on a selected row followed by a move to another row is treated as a row
			' drag, and the selection is left as it is.
			If (m_bDownOnSelectedRow AndAlso e.m_iRowDown <> e.m_iRowAt) Then
				Me.Event_SelectedRowDragOportunity(e.m_iRowDown)
			End If
		End If

		If Not m_bDownOnSelectedRow Then
			iTop = e.m_irowSelectedTop
			iBot = e.m_irowSelectedBottom
			' With Shift held, the range runs from the anchor row to the pointer row in either
			' direction. For example, anchor 8 and pointer 3 select rows 3 through 8.
			If bReferenced And Not m_rowLastSelected Is Nothing Then
				iTop = m_rowLastSelected.p_index
				iBot = e.m_iRowAt
				If iTop > iBot Then
					Dim t As Integer = iTop      'Swap
					iTop = iBot
					iBot = t
				End If
			End If
			' Puts back the selection states recorded for the last applied range, so each move
			' replaces the previous range rather than adding to it.
			If m_iDragTop >= 0 Then ReinstateRecordedRowSelectionStates(m_iDragTop, m_iDragBot)
			If iTop >= 0 Then    'Scope selection
				RowSelectionAction = ERowSelectionAction.DoSelect

				' Ctrl without Shift inverts rows instead of selecting them.
				If bExtendSelection And Not bReferenced Then  'Extend selection
					RowSelectionAction = ERowSelectionAction.DoInvert
				End If
				SetSelectedRows(iTop, iBot, RowSelectionAction, ERedoSelectedRowList.No)
				m_iDragTop = iTop
				m_iDragBot = iBot

			Else

				' A negative top row means the drag is outside any row, so everything is cleared.
				ClearSelections()

			End If

			' The anchor follows the pointer unless Shift is held mid-drag; on release it is
			' updated in every case.
			If Not bReferenced Or e.m_DragPart = EDragPart.Up Then
				'User is not in referenced selection mode => dissable referenced selection
				If e.m_iRowAt >= 0 Then
					m_rowLastSelected = Me.p_Row(e.m_iRowAt)
				Else
					m_rowLastSelected = Nothing
				End If
			End If
			m_iSelectionBase = -1
			UpdateSelectedRowList()
		End If

		ResumeSelectionUpdate(slSelUpdate, EResumeAtZeroPolicy.Allways)
		'Raise the shite!!!
		'------------------
		OnSelectionChanged(New CEventArgs_Selectable)
	End Sub

	Protected Overridable Sub OnCellValueChanged(ByVal e As CEventArgs_GridSelectionDrag)
		RaiseEvent CellValueChanged(Me, e)
	End Sub
	Friend Overridable Sub OnVallidatingCellEdit(ByVal e As CEventArgs_GridSelectionDrag)
		RaiseEvent VallidatingCellEdit(Me, e)
	End Sub

	''' <summary>
	''' p_pointTargetedCell keeps the row in X and the column in Y.
	''' </summary>
	Friend Function IsTargetedCell(ByVal iCol As Integer, ByVal iRow As Integer) As Boolean
		Dim p As Point
		p = p_pointTargetedCell

		Return (p.X = iRow And p.Y = iCol)
	End Function

	Friend Function IsTargetedCell(ByVal sCol As String, ByVal iRow As Integer) As Boolean
		Dim col As CColumn
		col = p_Col(sCol)
		' When the column id is unknown, the function falls through to its default value, False.
		If Not col Is Nothing Then Return IsTargetedCell(col.m_ind, iRow)
	End Function

	''' <summary>
	''' Does nothing for an invalid coordinate or for the cell that is already targeted. Otherwise
	''' it clears all selections and selects the cell's row header and column header, so the
	''' targeted cell is their crossing.
	''' </summary>
	Public Sub SetTargetedCell(ByVal iCol As Integer, ByVal iRow As Integer)
		Dim dispUpdate As Integer

		If IsValidCellCoord(iCol, iRow) Then
			If Not IsTargetedCell(iCol, iRow) Then
				dispUpdate = SuspendDisplayUpdates()
				ClearSelections()
				If iRow >= 0 Then
					c_pnlRowHeaders.SetSelectedRow(iRow, ERowSelectionAction.DoSelect)
					c_pnlColHeaders.SetSelectedCol(iCol)
					UpdateSelectedRowList()
					UpdateSelectedColumnList()
				End If
				OnSelectionChanged(New CEventArgs_Selectable)
				ResumeDisplayUpdates(dispUpdate, EResumeAtZeroPolicy.IfMissed)
			End If
		End If
	End Sub

	Friend Sub SetSelectedBlock(ByVal rect As Rectangle)
		' Rectangle Left and Top are read as column and row, and Width and Height as counts of
		' cells.
		SetSelectedBlock(rect.Left, rect.Top, rect.Width, rect.Height)
	End Sub

	'-- selects a rectangular block of cells which all belong to the data grid interior --'
	Friend Sub SetSelectedBlock(ByVal iColLeft As Integer, ByVal iRowTop As Integer, ByVal iWidth As Integer, ByVal iHeight As Integer)
		Dim dispUpdate As Integer

		' Nothing is cleared or raised when the same block is already selected.
		If Not c_pnlGrid.IsSelectedBlock(iColLeft, iRowTop, iWidth, iHeight) Then
			dispUpdate = SuspendDisplayUpdates()
			ClearSelections()
			c_pnlGrid.SetSelectedBlock(iColLeft, iRowTop, iWidth, iHeight)
			UpdateSelectedRowList()
			OnSelectionChanged(New CEventArgs_Selectable)
			ResumeDisplayUpdates(dispUpdate, EResumeAtZeroPolicy.IfMissed)
		End If
	End Sub

#End Region

#Region "Selections - Getters"

	''' <summary>
	''' Returns the cached list, which reflects the last rebuild and can be stale while updates are
	''' suspended.
	''' </summary>
	Friend Function GetSelectedRows() As Collection
		Return m_zSelectedRows
	End Function

	Friend Function GetSelectedCols() As Collection
		Return m_zSelectedColumns
	End Function

#End Region
#End Region
	Friend ReadOnly Property p_iNumSelectedCols() As Integer
		Get
			Return m_zSelectedColumns.Count
		End Get
	End Property
	Overridable Function p_bIsVallid() As Boolean
		Return True
	End Function

	''' <summary>
	''' Removes the filter row and then reapplies the filters with no arguments, so the data is
	''' refiltered without the filter row.
	''' </summary>
	Friend Sub Cmd_DissableColFilters_Validator(ByVal env As IXTETO.calc.IEnv)
		ColFiltersEnabling(env, False)
		ReaplyFilters_try(Nothing)
	End Sub
	Protected Sub Cmd_EnableColFilters_Validator(ByVal env As calc.IEnv)
		Dim slDisUpdate As Integer

		slDisUpdate = SuspendDisplayUpdates()
		ColFiltersEnabling(env, True)
		ReaplyFilters_try(Nothing)

		ResumeDisplayUpdates(slDisUpdate, EResumeAtZeroPolicy.IfMissed)
	End Sub

	''' <summary>
	''' The base class hands out token 0; the matching resume and abort assert that they get 0 back.
	''' </summary>
	Protected Overridable Function SuspendRecalculation() As Integer
		Return 0
	End Function

	Protected Overridable Function ResumeRecalculation_try(ByVal isl As Integer) As IXTETO.General.ETryOpenResult
		gAssert(isl = 0, "CDatagrid.ResumeRecalculation >> only I am allowed to give you a token.")
	End Function

	Protected Overridable Sub AbortRecalculationSuspension(ByVal isl As Integer)
		gAssert(isl = 0, "CDataGrid.AbortRecalculationSuspension >> invallid token.")
	End Sub
#Region "Quick Filters"
	'------------------------------------------------------
	Public ReadOnly Property p_bQuickFiltersDeployed() As Boolean
		Get
			Return Not c_ColFilters Is Nothing
		End Get
	End Property

#Region "Quick Filter Events"
	Public Event Event_FilterConditionsMightHaveChanged As EventType_NoArgs

	Friend Overridable Sub OnFilterConditionsMightHaveChanged()
		' Listeners are not notified while m_suspenderFilterEvent is suspended.
		If Not m_suspenderFilterEvent.p_bSuspended Then
			RaiseEvent Event_FilterConditionsMightHaveChanged(Me, New EventArgs)
		End If
	End Sub

#End Region

	'------------------------------------------------------
	Friend Sub ColFiltersEnabling(ByVal env As calc.IEnv, ByVal bState As Boolean)
		' Any existing filter row is torn down first, so enabling twice builds a fresh row and
		' disabling leaves none.
		If Not c_ColFilters Is Nothing Then
			Controls.Remove(c_ColFilters)
			c_ColFilters.ClearWinName()
			TearDownAndDispose_ControlTree(c_ColFilters)
			c_ColFilters = Nothing
		End If

		Dim i As Integer
		Dim zidPermanent As Collection
		Dim idPermanent As Integer

		'------------------------------------------------
		If bState Then
			c_ColFilters = New WColFilterRow(env, c_pnlGrid, Me)
			Controls.Add(c_ColFilters)
			c_ColFilters.Font = Me.Font
			c_ColFilters.Height = c_ColFilters.p_iPreferedHeight
			c_ColFilters.BackColor = Me.p_colorFurniature
			c_ColFilters.p_colorBorder = Me.p_colorGrid
			' The filter row is named only when the grid itself already has a window name.
			If Not CType(Me, CMargined).p_sWinName Is Nothing Then SetColFilterName()

			'When colFilters are enabled maximized suspended columns
			'--------------------------------------------------------
			zidPermanent = New Collection
			For i = 0 To Me.p_iNumColumns - 1
				If IsQuickFiltered(i) And Me.p_bIsColMinimized(i) Then
					zidPermanent.Add(Me.p_Col(i).p_idPermanent)
				End If
			Next
			For Each idPermanent In zidPermanent
				MaximizeColumn(idPermanent)
			Next
		End If

		' Layout and repaint happen for both states, and then listeners are told the filter
		' conditions may have changed.
		RefactorDisplay()
		Invalidate()

		'Notify listeners about the change
		OnFilterConditionsMightHaveChanged()
	End Sub

#End Region

#Region "Delete"

	Friend Sub DeleteSelectedRows()
		Dim zRowIndexes As Collection
		zRowIndexes = GetSelectedRows()
		' A Nothing list, meaning no rebuild has happened yet, is skipped.
		If Not zRowIndexes Is Nothing Then DeleteRows(zRowIndexes)
	End Sub

	Friend Sub DeleteSelectedColumns()
		Dim zColIndexes As Collection
		zColIndexes = GetSelectedCols()
		If Not zColIndexes Is Nothing Then DeleteColumns(zColIndexes)
	End Sub

#End Region

#Region "Freez Panes"
	'---------------
	Public ReadOnly Property p_bHasFrozenArea() As Boolean
		Get
			' Returns False when the body panel does not exist, because that is the property's
			' default value.
			If Not c_pnlGrid Is Nothing Then Return c_pnlGrid.p_bHasFrozenArea
		End Get
	End Property
	Public ReadOnly Property p_iNumFrozenColumns() As Integer
		Get
			If Not c_pnlGrid Is Nothing Then Return c_pnlGrid.p_iNumFrozenColumns
		End Get
	End Property

#End Region

#Region "Move"

	Friend Sub MoveColumnRel(ByVal indexFrom As Integer, ByVal d As EMoveColumnDirection)
		Dim bAllow As Boolean
		Dim index2 As Integer
		Dim index1 As Integer
		Dim col As CColumn
		Dim indexTo As Integer

		' index1 and index2 bound where the column may move. A frozen column stays within 0 to the
		' frozen count minus 1, and any other column stays between the frozen count and the last
		' leading non-minimized column. With 2 frozen columns, the one at index 1 may move left
		' but not right, and the column at index 2 cannot move left.
		If Not IsValidColIndex(indexFrom) Then Exit Sub

		index1 = 0
		index2 = Me.p_iNumColumns(EIncludeMinimzed.No) - 1
		col = p_Col(indexFrom)
		If p_bHasFrozenArea Then
			If col.m_bFrozen Then
				index2 = p_iNumFrozenColumns - 1
			Else
				index1 = p_iNumFrozenColumns
			End If
		End If

		bAllow = False
		Select Case d
			Case EMoveColumnDirection.Left : bAllow = indexFrom > index1
			Case EMoveColumnDirection.Right : bAllow = indexFrom < index2
			' ToEnd and ToStart are not bounded here.
			Case EMoveColumnDirection.ToEnd : bAllow = True
			Case EMoveColumnDirection.ToStart : bAllow = True

			Case Else
				gStop()
		End Select

		If bAllow Then
			c_pnlColHeaders.MoveColumnRel(indexFrom, d)  ' "d" is redundant ...
			' The body returns the column's new index. Only a valid index moves the filter row too
			' and scrolls the column into view.
			indexTo = c_pnlGrid.MoveColumnRel(indexFrom, d)
			If IsValidColIndex(indexTo) Then
				'---------------------------------------------------
				If Me.p_bQuickFiltersDeployed AndAlso Not c_ColFilters Is Nothing Then c_ColFilters.MoveColumnRel(col.p_sidPermanent, d)
				RefactorDisplay()
				EnsureColInView(indexTo)
			End If
		End If
	End Sub

	Friend Function MoveSelectedColumn(ByVal d As EMoveColumnDirection) As IXTETO.General.ETryOpenResult
		Dim col As CColumn
		Dim indexFrom As Integer
		Dim indexTo As Integer
		Dim States As Boolean
		Dim selectedRows As Collection
		Dim selectedCols As Collection

		'----------------------------
		selectedRows = Me.GetSelectedRows
		selectedCols = Me.GetSelectedCols
		' Acts only when exactly one column and no rows are selected. Right is refused for the
		' last non-minimized column; if that column is at index 4, indexTo becomes 5 and 4 < 4 is
		' false. Event_ViewChanged is raised even when nothing moves.
		If selectedRows.Count = 0 AndAlso selectedCols.Count = 1 Then
			indexTo = Me.GetLastNonMinimizedColumnIndex + 1
			col = selectedCols.Item(1)

			indexFrom = col.m_ind
			'----------------------------
			States = False
			Select Case d
				Case EMoveColumnDirection.Left
					States = True
				Case EMoveColumnDirection.Right
					States = (indexFrom < indexTo - 1)
				Case Else
					gStop()
			End Select

			If States Then
				OnSavableViewChange()
				MoveColumnRel(indexFrom, d)
				InvalidateWholeDisplay()
			End If 'States
		End If
		Me.Event_ViewChanged()
	End Function

	''' <summary>
	''' By default a view change is reported as a change that can be saved.
	''' </summary>
	Overridable Sub Event_ViewChanged()
		OnSavableViewChange()
	End Sub

	Friend Sub Cmd_MoveColumn(ByVal d As EMoveColumnDirection)
		MoveSelectedColumn(d)
	End Sub

	''' <summary>
	''' The base grid stops here; subclasses that support moving rows override this method.
	''' </summary>
	Friend Overridable Function TryMoveRow(ByVal indexFrom As Integer, ByVal indexTo As Integer) As IXTETO.General.ETryOpenResult
		gStop()
	End Function

	Friend Function TryMoveRow(ByVal direction As EMoveRowDirection) As IXTETO.General.ETryOpenResult
		Dim tryresult As IXTETO.General.ETryOpenResult
		Dim row As CRow
		Dim indexFrom As Integer
		Dim indexTo As Integer
		Dim selectedRows As Collection
		Dim selectedCols As Collection

		'---------------------------------
		selectedRows = Me.GetSelectedRows
		selectedCols = Me.GetSelectedCols
		' Acts only when exactly one row and no columns are selected. Moving row 0 up, or the last
		' row down, does nothing. After a move the selection is cleared and then set on the row's
		' new index when the move reports OK.
		If selectedCols.Count = 0 AndAlso selectedRows.Count = 1 Then
			row = selectedRows.Item(1)

			indexFrom = row.p_index
			indexTo = -1
			If direction = EMoveRowDirection.Up Then
				If indexFrom > 0 Then
					tryresult = TryMoveRow(indexFrom, indexFrom - 1)
					ClearSelections()
					indexTo = indexFrom - 1
				End If

			ElseIf direction = EMoveRowDirection.Down Then
				If indexFrom < p_iNumRows - 1 Then
					tryresult = TryMoveRow(indexFrom, indexFrom + 1)
					ClearSelections()
					indexTo = indexFrom + 1
				End If

			Else
				gStop()
			End If
			If tryresult = ETryOpenResult.OK And indexTo <> -1 Then SetSelectedRows(indexTo, indexTo, ERowSelectionAction.DoSelect, ERedoSelectedRowList.Yes)
		End If
		Return tryresult
	End Function

#End Region

End Class
End Namespace
