Option Strict On
Option Explicit On

Namespace UI_Table
	Partial Friend Class WElementGrid
        Inherits IXTETO.UI_General.WEGrid
        Implements IXTETO.general.IKeyboard

        Public Event Event_GridItemChanging As IXTETO.GenericUI.GridItemChangingHandler

        Private WithEvents c_HelpButton As IXTETO.UI_Help.CHelpBtn
        Private WithEvents c_cbSummary As CLabelAndDropdown_Summary

#Region "Printing - pre print overriding methods - ! case handlers would be better"
        Friend Overrides Sub PrePrint( _
            ByVal PrePrintCmd As IXTETO.general.EPrePrintCmd, _
            ByVal PrePrintDetail As IXTETO.general.CPrePrintDetail)

            '-----------------------------------------------------------------------------
            'Reason: print
            'Date: 3/2006
            'Description:
            '   overrides normal grids so that only the filtered in columns are
            '   displayed and output
            '-----------------------------------------------------------------------------
            Select Case PrePrintCmd
                ' GetDetail snapshots only visible rows, keyed by the grid name. Collection.Add
                ' raises an error if that name is already present, so grid names must be unique
                ' within one PrePrintDetail.
                Case IXTETO.general.EPrePrintCmd.GetDetail
                    Dim zDetail As New Collection
                    For Each row As CRow_Element In p_Rows
                        If row.p_bIsVisible Then
                            zDetail.Add(New CPrintRowDetail(row))
                        End If
                    Next
                    PrePrintDetail.m_zDetail.Add(zDetail, p_sName)
                Case IXTETO.general.EPrePrintCmd.SetDetail
                    'If the grid was minimized, then we won't have renderers from EnsureRenderers
                    EnsureRenderers()
                    RefactorDisplay()
                    ' Printable rows are rebuilt from scratch on every SetDetail.
                    m_zPrintableRows = New Collection
                    If PrePrintDetail.m_zDetail.Contains(p_sName) Then
                        Dim zDetail As Collection = DirectCast(PrePrintDetail.m_zDetail(p_sName), Collection)
                        Dim row As CRow_Element
                        Dim lastLocalInstKey As String = ""
                        For Each print_row_detail As CPrintRowDetail In zDetail
                            lastLocalInstKey = print_row_detail.m_sLocalInstKey
                            ' Rows whose key no longer resolves are left out of the printout.
                            row = GetRow_FromEiidLocalInstKey(lastLocalInstKey)
                            If row IsNot Nothing Then
                                If print_row_detail.m_sidColumnRider <> "" Then
                                    Dim colRider As CColumn_Element = p_colElement(print_row_detail.m_sidColumnRider)
                                    If colRider IsNot Nothing Then
                                        ' The rider is opened without selecting and given its own
                                        ' nested detail before the carrier row's height is read
                                        ' for its printable entry.
                                        Dim tor As IXTETO.general.ETryOpenResult = OpenSub_try(colRider, row, WElementGrid.ESelectAfterOpening.No)
                                        If tor = IXTETO.general.ETryOpenResult.OK Then
                                            Dim egRider As WElementGrid = row.p_egRider
                                            If egRider IsNot Nothing Then
                                                egRider.PrePrint(IXTETO.general.EPrePrintCmd.SetDetail, print_row_detail.m_ppdRider)
                                            End If
                                        End If
                                    End If
                                End If
                                m_zPrintableRows.Add(New IXTETO.Datagrid.CDataGrid.CPrintableRow(row, row.m_iHeight))
                            End If
                        Next
                    Else
                        'rows that are created during the printing procedure will pass through this
                        MyBase.PrePrint(PrePrintCmd, PrePrintDetail)
                    End If
            End Select

        End Sub
#End Region
#Region "Freeze-Unfreeze Updating"
        Public Sub MarkColInNeedOfUpdate(ByVal col As IXTETO.Datagrid.CColumn)
            '-------------------------------------------------------------------------
            'Reason: seems to mimic row version
            'Description:
            '    Purpose is to track what columns need to be updated
            '-------------------------------------------------------------------------
            If m_zColsInNeedOfUpdate Is Nothing Then m_zColsInNeedOfUpdate = New Collection
            ' No key is used, so marking the same column twice adds it twice.
            m_zColsInNeedOfUpdate.Add(col)
        End Sub
#End Region
#Region "Event Handlers"

        Public Overrides Sub Event_AddColClicked()
            '-----------------------------------------------------------------------------
            'Reason: base quantum and void notifications
            'Description:
            '   Supplied to notify base that an add column command was initiated.
            '-----------------------------------------------------------------------------
            Cmd_AddNewColumn()
        End Sub
#End Region
#Region "Spot selection"
        ''' <summary>
        ''' Overridable so a derived grid can map a ghost eiid to a row in its own way. SetRowSpotAt
        ''' goes through this method.
        ''' </summary>
        Public Overridable Function GetRowFromGhostEiid(ByVal eiidGhost As IXTETO.Element.CEIID) As IXTETO.Datagrid.CRow
            '------------------------------------------------------------------------------
            'Reason: enhance communitation with link info dialog
            'Date: 5/2006
            'Description:
            '   The link info dialog created for show what files the reference
            '   and its host are in. When a reference column or a referenced column
            '   is selected in the elementView, the link dialog will suggest a criteria
            '   for which row is selected.
            '
            '   This function called by that process
            '
            '   Note this dependant on what criteria was suggested in InitInfo
            '------------------------------------------------------------------------------
            Return Me.GetRow_FromEiid(eiidGhost)
        End Function

        Public Function SetRowSpotAt(ByVal eiid As IXTETO.Element.CEIID) As Boolean
            '------------------------------------------------------------------------------
            'Reason: enhance communitation with link info dialog
            'Date: 5/2006
            'Description:
            '   Set the rowHerderSpot to be at the row defined by the eiid.
            '   The row may be in the carrier grid or rider grid.
            '------------------------------------------------------------------------------
            Dim haveSetAt As Boolean = True
            Dim row As IXTETO.Datagrid.CRow = Me.GetRowFromGhostEiid(eiid)
            If row IsNot Nothing Then
                ' The spot is positioned in this grid, or cleared when the row is not here.
                Me.PostionRowHeaderSpot(0, row.p_index)
            Else
                haveSetAt = False
                Me.ClearRowHeaderSpot()

            End If
            ' Each carrier row must have a rider grid here. Every rider is searched even after a
            ' hit, and the result is True if any grid in the tree holds the row.
            For Each crow As CRow_Element In p_zCarrierRows
                If crow.p_egRider.SetRowSpotAt(eiid) Then haveSetAt = True
            Next
            Return haveSetAt

        End Function
#End Region
        Public Overrides Sub SetEditMode(ByVal EditMode As IXTETO.UI_General.EEditMode)
            '-------------------------------------------------------------------------------
            'Reason: show and hide button and riders
            'Description:
            '   This depends on the editmode and status.
            'Note: this should work (as should all others) off a update variable.
            '-------------------------------------------------------------------------------
            MyBase.SetEditMode(EditMode)

            ' Riders get the same mode, so the whole tree changes together. Button review and the
            ' layout refactor then run once for this grid.
            For Each crow As CRow_Element In p_zCarrierRows
                crow.p_egRider.SetEditMode(EditMode)
            Next

            'set the enabling of bindings
            ReviewButtonEnabling()

            'could cause hig grids to refactor a lot, but deal
            RefactorDisplay()

        End Sub
#Region "Button Logic"
        ''' <summary>
        ''' Returns True when the new-row, new-column or manage-binding visibility differs from its
        ''' value on entry. The help button always follows the add-column button.
        ''' </summary>
        Public Function ReviewButtonEnabling() As Boolean
            '----------------------------------------------------------------------------
            'Purpose: Set the visibility rule
            'Reason: some buttons should be disable depending in weigth and context.
            'Date: 1.1.06
            'Assumptions:
            '   -when weight is Storage, manage binding not used
            '   -when edit mode is not Design, then manage binding not used
            '---------------------------------------------------------------------
            Dim wasVisible_Addrow As Boolean = m_bBtnVisible_NewRow
            Dim wasVisible_AddCol As Boolean = m_bBtnVisible_NewColumn
            Dim wasVisible_ManageBind As Boolean = m_bBtnVisible_ManageBinding
            Dim DoViewButtons As Boolean = False


            'New Rows and columns is for storage control and when we enter design mode
            If m_weight = IXTETO.UI_General.EWeight.Storage Then
                ' EEditMode is tested as bit flags. A Storage-weight grid shows its buttons in any
                ' mode carrying the Storage bit; other grids use the View bit.
                DoViewButtons = (m_EditMode And IXTETO.UI_General.EEditMode.Storage) <> 0
            Else
                DoViewButtons = (m_EditMode And IXTETO.UI_General.EEditMode.View) <> 0
            End If
            m_bBtnVisible_NewColumn = DoViewButtons
            c_btnAddNewColumn.Visible = DoViewButtons
            c_HelpButton.Visible = DoViewButtons
            m_bBtnVisible_NewRow = DoViewButtons

            'turn the add row block on and off
            m_bBtnVisible_NewRow = Me.p_bCanAddRows
            Me.c_btnAddNewRow.Visible = m_bBtnVisible_NewRow

            ' Applies only when the manage-bindings button exists; otherwise its visibility flag
            ' keeps its earlier value.
            If c_btnManageBindings IsNot Nothing Then
                If m_weight = IXTETO.UI_General.EWeight.Storage Then
                    'Bindings are exclusive to design grids
                    c_btnManageBindings.Visible = False
                    m_bBtnVisible_ManageBinding = False
                Else
                    'StartGame and data states
                    m_bBtnVisible_ManageBinding = (m_EditMode And IXTETO.UI_General.EEditMode.View) <> 0
                    c_btnManageBindings.Visible = m_bBtnVisible_ManageBinding
                End If
            End If

            ' Runs after all visibility changes, so positions are computed from the final set of
            ' visible buttons.
            Me.EnsureButtonPositions()

            'report if anything changed
            Return (wasVisible_Addrow <> m_bBtnVisible_NewRow) Or (wasVisible_AddCol <> m_bBtnVisible_NewColumn) Or (wasVisible_ManageBind <> m_bBtnVisible_ManageBinding)

        End Function
#End Region

#Region "Event EiiD Double Click"
        Friend Event Event_EiidDblClicked As EventType_EiidDblClicked
        Public Overridable Sub OnEiidDblClicked(ByVal eiid As IXTETO.Element.CEIID)
            '--------------------------------------------------------------------------
            'Reason: to create a page
            'Date: 1.1.06
            'Description:
            '   Event is routed to the manipulator. It is necessary to
            'know the freeze situation before creating the eiid. In OnEiidDblClicked
            'the creation will collides when manipulator does the spot selection
            'Assumptions:
            '   -NA
            '---------------------------------------------------------------------------

            RaiseEvent Event_EiidDblClicked(Me, New CEventArgs_EiidDblClicked(eiid))

        End Sub

#End Region
        Public Overrides Sub Depopulate()
            '------------------------------------------------------------------------------
            'Reason:
            'By: verify
            'Date: 1.1.07
            '------------------------------------------------------------------------------
            MyBase.Depopulate()

            ClearRows()
            ' Resetting the cycle ids to -1 means no earlier bind or recalc cycle counts for the
            ' emptied grid.
            m_idcycleLastBind = -1
            m_idcycleLastRecalc = -1
        End Sub
        'adds supports to create the active binding
        Public Overridable ReadOnly Property p_fieldRealHost() As IXTETO.Element.CField
            Get
                ' This grid has no real host field; derived grids may override this.
                Return Nothing
            End Get
        End Property
#Region "Set Branch Records"
        ''' <summary>
        ''' Recursive snapshot of opened riders. There is one record per carrier row whose rider
        ''' column still exists, holding the row eiid, the column's base property def id, the rider
        ''' height and the rider's own records. ApplyBranchRecords_try reads the same fields back.
        ''' </summary>
        Friend Function MakeListOfBranchRecs() As Collection
            '----------------------------------------------------------------------
            'make a collection of branch records for saving to disk
            'currently just looking at column
            '------------------------------------------------------------------------
            Dim zBranchRecords As New Collection

            For Each rowRider As CRow_Element In p_zCarrierRows
                Dim col As CColumn_Element = DirectCast(Me.p_Col(rowRider.p_rider.m_sidColumn), CColumn_Element)

                If col IsNot Nothing Then

                    zBranchRecords.Add(New CBranchRec(rowRider.p_eiidIndex, col.p_ViewItem_EV.m_idBasePropDef, rowRider.p_VeritcalResizer.Height, rowRider.p_egRider.MakeListOfBranchRecs()))

                End If
            Next

            Return zBranchRecords

        End Function
#End Region
        Protected Overrides Function Event_ToolTipRequest_Main(ByVal iCol As Integer, ByVal iRow As Integer) As IXTETO.general.CToolTipDesc
            Return Nothing

        End Function
        Protected Overrides Function Event_ToolTipRequest_ColHeader(ByVal iCol As Integer, ByVal iRow As Integer) As IXTETO.general.CToolTipDesc
            Dim tooltip As IXTETO.general.CToolTipDesc = Nothing
            ''- find needed column pages for tooltip by col index
            Dim columnElement As CColumn_Element = Me.p_colElement(iCol)
            If columnElement IsNot Nothing Then
                'Adapt the tooltip to match the 'Mode'
                Dim HelpMessageForHotSpot As String = ""
                HelpMessageForHotSpot += "       Click to select the column" + vbCrLf
                HelpMessageForHotSpot += "       Double click to edit the column properties."
                tooltip = New IXTETO.general.CToolTipDesc(columnElement.p_ViewItem_EV.p_sToolTipDescription + " Column - '" + columnElement.p_sPropertyName + "'", HelpMessageForHotSpot)

            End If

            Return tooltip
        End Function
        Protected Overrides Function Event_ToolTipRequest_RowHeader(ByVal iCol As Integer, ByVal iRow As Integer) As IXTETO.general.CToolTipDesc
            Dim tooltip As IXTETO.general.CToolTipDesc = Nothing
            'objects for populating tooltip
            'designed to be referenced pages which will host tooltip data
            Dim rowElement As CRow_Element = Me.p_RowEllement(iRow)
            If rowElement IsNot Nothing Then

                'Adapt the tooltip to match the 'Mode'
                Dim HelpMessageForHotSpot As String = ""
                HelpMessageForHotSpot += "       Click to select the row." + vbCrLf
                HelpMessageForHotSpot += "       Double click to browse to the row as a page."
                ' Rows without a host eiid get no tooltip.
                If rowElement.p_eiidRowHost IsNot Nothing Then
                    tooltip = New IXTETO.general.CToolTipDesc("Row - '" + rowElement.p_eiidRowHost.p_sReference + "'", HelpMessageForHotSpot)
                End If
            End If

            Return tooltip
        End Function
        Friend Function ApplyBranchRecords_try(ByVal zBranchRecords As Collection) As IXTETO.general.ETryOpenResult
            '--------------------------------------------------------------------------
            'Reason: set branch records after adding rows ane columns
            'by: verify
            'Date: 1.1.07
            'Assumptions:
            '   branchreocrds were created correctly
            '--------------------------------------------------------------------------
            Dim tor As IXTETO.general.ETryOpenResult = IXTETO.general.ETryOpenResult.OK
            Dim tempbranch As CBranchRec
            Dim col As CColumn_Element
            Dim idcolprop As IXTETO.calc.IPropDef
            Dim row As CRow_Element
            ' Display updates stay suspended for the whole replay. They are resumed even when a
            ' record fails, because Exit For only leaves the loop.
            Dim suspendId As Integer = Me.SuspendDisplayUpdates() 'prevent shortdelay events from forcing contrrol resizing
            'For the root grid we'll have a simple list of what column has what row
            For Each tempbranch In zBranchRecords
                Dim eiidRow As IXTETO.Element.CEIID = tempbranch.m_eiidRow 'grab the first pair in the list
                row = Me.GetRow_FromEiid(eiidRow)
                ' Records whose row, column or bound property cannot be found are skipped without
                ' changing the result.
                If row IsNot Nothing Then
                    col = Me.GetColFromBaseIdPropDef(tempbranch.m_pidCol)
                    If col IsNot Nothing Then
                        idcolprop = col.p_ViewItem_EV.p_pdBound
                        If idcolprop IsNot Nothing Then
                            ' A rider that is already open is reused; only missing ones are
                            ' opened.
                            If row.p_egRider Is Nothing Then
                                tor = Me.OpenSub_try(row, tempbranch.m_eiidRow, idcolprop, col, IXTETO.UI_Table.WElementGrid.ESelectAfterOpening.No)
                                ' The first failure stops the remaining records and is returned.
                                If tor <> IXTETO.general.ETryOpenResult.OK Then Exit For
                            End If

                            If row.p_egRider IsNot Nothing Then
                                ' The height is set before the nested records are applied.
                                row.p_controlRider.Height = tempbranch.m_iRiderHeight
                                tor = row.p_egRider.ApplyBranchRecords_try(tempbranch.m_zSubBranchRecs)
                                If tor <> IXTETO.general.ETryOpenResult.OK Then Exit For
                            End If

                        End If
                    End If
                End If
            Next tempbranch
            Me.ResumeDisplayUpdates(suspendId, IXTETO.general.EResumeAtZeroPolicy.Never)
            'do a brute force mark as missed here
            'doing this to stop riders not sizing to there own content
            Me.MarkAsMissedDisplayUpdate()
            Return tor
        End Function

        Friend Function SelectRowByEiid(ByVal eiidRow As IXTETO.Element.CEIID, ByVal RedoSelectedRowList As IXTETO.Datagrid.CDataGrid.ERedoSelectedRowList) As Integer
            '----------------------------------------------------------------------------------
            'Purpose: Selects row that match eiid
            'Reason:
            'By: ixteto dialogs
            'Dae: ?.?.05
            '
            'Assumptions:
            ' if the row does not match the eiid, then we do a clear select
            '---------------------------------------------------------------------------------
            Dim iRowIndex As Integer = -1
            ' Nothing leaves the selection as it is and returns -1. Any other eiid clears the
            ' selection first, so a missing row leaves nothing selected and also returns -1.
            If eiidRow IsNot Nothing Then
                Dim row As IXTETO.Datagrid.CRow

                Me.ClearSelections()

                row = Me.GetRow_FromEiid(eiidRow)
                If row IsNot Nothing Then
                    Me.SetSelectedRows(row.p_index, row.p_index, IXTETO.Datagrid.ERowSelectionAction.DoSelect, RedoSelectedRowList)

                    iRowIndex = row.p_index
                End If
            End If

            Return iRowIndex
        End Function
        Public Function GetFilteredListOfRows_try(ByVal ua As IXTETO.calc.CUpdateArgs, ByRef zobjRet As IXTETO.calc.ZObj) As IXTETO.general.ETryOpenResult
            '------------------------------------------------------------------------------
            'Resaon: dialog list of new rows
            'Date: 1.1.06
            'Description:
            '   The list of new rows is a semantic filterd list of rows. The root context
            'type defines what type is the row. The predicate filters the non-wanted
            'roes. This method includes  support for buiding semantic lists.
            'Assumptions:
            '   -Rows is using matching context
            '------------------------------------------------------------------------------
            Dim tor As IXTETO.general.ETryOpenResult = IXTETO.general.ETryOpenResult.OK

            ' The cache is rebuilt only when ua asks for a recalc against the cache's cycle id. If
            ' the update fails, the cache keeps its earlier contents and zobjRet is left
            ' unchanged.
            If ua.RequiresRecalc(Me.m_idCycleFilteredRowCache) Then
                tor = Me.UpdateValues_try(ua)
                If tor = IXTETO.general.ETryOpenResult.OK Then

                    Me.m_zobjFilteredRowsCache = New IXTETO.calc.ZObj(Me.m_ObjDef_RowContext.p_id)
                    For Each row As CRow_Element In Me.p_Rows
                        ' Only visible rows go into the cache.
                        If row.p_bIsVisible Then Me.m_zobjFilteredRowsCache.Add(row)
                    Next
                End If
            End If
            If tor = IXTETO.general.ETryOpenResult.OK Then
                zobjRet = Me.m_zobjFilteredRowsCache
            End If
            Return tor
        End Function


        Public ReadOnly Property p_ObjDefRow() As IXTETO.calc.IObjDef
            '------------------------------------------------------------------------------
            'Reason: access the row context object def
            'by: somebody
            'date: 1.1.06
            '------------------------------------------------------------------------------
            Get
                Return m_ObjDef_RowContext
            End Get
        End Property

        Private Function IsVallidRowInd(ByVal iRow As Integer) As Boolean
            '------------------------------------------------------------------------------
            'Reason: optimization and verification 
            'by: somebody
            'date: 1.1.06
            'description: returns true if index is between bounds
            '------------------------------------------------------------------------------

            Return (iRow >= 0 And iRow < Me.p_iNumRows)

        End Function

        Private Function IsVallidColInd(ByVal iCol As Integer) As Boolean
            '------------------------------------------------------------------------------
            'Reason: optimization and verification 
            'by: somebody
            'date: 1.1.06
            'description: returns true if index is between bounds
            '------------------------------------------------------------------------------
            Return (iCol >= 0 And iCol < Me.p_iNumColumns(IXTETO.Datagrid.CDataGrid.EIncludeMinimzed.Yes))
        End Function

        Private Function IsVallidItemLocation(ByVal iCol As Integer, ByVal iRow As Integer) As Boolean

            ' And evaluates both checks, not just the first.
            Return (IsVallidColInd(iCol) And IsVallidRowInd(iRow))
        End Function

        Default Public ReadOnly Property p_Item_Element(ByVal iCol As Integer, ByVal iRow As Integer) As CItem_Element
            Get
                ' DirectCast raises InvalidCastException if the item at that location is not a
                ' CItem_Element.
                Return DirectCast(Me.p_Item(iCol, iRow), CItem_Element)
            End Get
        End Property

        ''' <summary>
        ''' Last find position, used for cycling. -1 in both means there is no current find. A
        ''' row-level hit from an expression search stores -1 as the column and the row index as Y.
        ''' </summary>
        Private m_iLastFind_X As Integer
        Private m_iLastFind_Y As Integer
        Private m_caseSensitveFind As IXTETO.general.EComparisonRules

#Region "Search and Replace"
#Region "Search By Text"

        '--------------------------------------------------------
        'This codes allows user to search through grid for a string.
        'uses items grouped in rows of table for searching.

        Friend Function FindText(ByVal sTarget As String, ByRef iColStart As Integer, _
            ByRef iRowStart As Integer, ByVal iColEnd As Integer, _
            ByVal iRowEnd As Integer, ByVal aColIncluded() As Boolean, _
            ByVal CaseSensitve As IXTETO.general.EComparisonRules, _
            ByVal IgnoreHitOnFirst As EIgnoreHitOnFirst) As Boolean
            '-----------------------------------------------------------------------------------
            'purpose: find specific cell
            'reason: find method
            'date: 3.05
            '-----------------------------------------------------------------------------------
            Dim bFound As Boolean = False
            'test for end case conditions
            'and test included col array has matching dimension
            If (Me.p_iNumRows > 0) And (Me.p_iNumColumns(IXTETO.Datagrid.CDataGrid.EIncludeMinimzed.Yes) > 0) And IsVallidItemLocation(iColStart, iRowStart) And _
                IsVallidItemLocation(iColEnd, iRowEnd) And _
                aColIncluded.Length = Me.p_iNumColumns(IXTETO.Datagrid.CDataGrid.EIncludeMinimzed.Yes) Then
                'assumptions
                '1) center cell supplied is in iColStart, iRowStart
                '2) no empty collections for col or rows

                'find the number of rows between the rowStart and rowEnd  
                Dim iRowsTotal As Integer = 0
                ' Searching happens only when the grid has rows and columns, both cell locations
                ' are in range, and aColIncluded has one entry per column, minimized ones
                ' included. Otherwise FindText returns False without searching. The pass count
                ' wraps past the last row when the end comes before the start. With 10 rows, start
                ' row 7 and end row 2 give 10 - 7 + 1 + 2 = 6 passes, over rows 7, 8, 9, 0, 1, 2.
                ' Start 2 and end 5 give 4 passes.
                If iRowEnd > iRowStart Then
                    iRowsTotal = iRowEnd - iRowStart + 1
                ElseIf iRowEnd = iRowStart Then
                    If iColEnd >= iColStart Then
                        iRowsTotal = 1
                    Else
                        ' Same row with the end column left of the start column means a full lap.
                        ' With 10 rows this is 11 passes. The start row is searched first from
                        ' iColStart to its last column, then again at the end from column 0 to
                        ' iColEnd.
                        iRowsTotal = Me.p_iNumRows + 1
                    End If
                Else
                    iRowsTotal = Me.p_iNumRows - iRowStart + 1 + iRowEnd
                End If

                'now set the controls for checking the last row
                Dim iColsStart As Integer
                Dim iColsEnd As Integer

                Dim iRowIt As Integer = iRowStart
                Dim bIsStartOfFirstRow As Boolean = True
                Dim bIsFirstFind As Boolean = True
                While iRowsTotal > 0

                    'determine if first row, if so find visible cell after
                    'column for chosen cell
                    'if not first row set the columns iterator vars to max
                    'and min

                    'NOTE: we have to do this while testing evey row because
                    'the col inc and min may change depending on what row
                    'we pass through

                    iColsStart = 0
                    iColsEnd = Me.p_iNumColumns(IXTETO.Datagrid.CDataGrid.EIncludeMinimzed.Yes) - 1
                    ' Only the first pass begins at iColStart and only the last pass stops at
                    ' iColEnd. When there is a single pass, both limits apply to the same row.
                    If bIsStartOfFirstRow Then iColsStart = iColStart
                    If iRowsTotal = 1 Then iColsEnd = iColEnd

                    Dim col As IXTETO.Datagrid.CColumn

                    'test visibility of row, if not visible the, no point
                    'in searching the items
                    If Me.p_Row(iRowIt).p_bIsVisible Then
                        'loop through the visible ccells first to last
                        For iCol As Integer = iColsStart To iColsEnd
                            'tests if column is selected
                            'NOTE: selection should probably be optional
                            If aColIncluded(iCol) Then
                                col = Me.p_Col(iCol)
                                'test for a self hit in the  first cell
                                'if so set first find flag false and contine
                                If col IsNot Nothing AndAlso col.p_bIsMinized = False AndAlso Me.p_Item_Element(iCol, iRowIt).IsTextInside(sTarget, CaseSensitve) _
                                    AndAlso (bIsFirstFind = False Or IgnoreHitOnFirst <> IXTETO.UI_Table.WElementGrid.EIgnoreHitOnFirst.Yes) Then
                                    ' On a hit the ByRef start coordinates are overwritten with
                                    ' the found cell, which is how the caller learns where it is.
                                    iColStart = iCol
                                    iRowStart = iRowIt

                                    'used for cycling
                                    Me.m_iLastFind_X = iCol
                                    Me.m_iLastFind_Y = iRowIt
                                    bFound = True
                                    'stop looking it found
                                    GoTo getout
                                End If
                                ' Cleared after the first included column is examined, whether or
                                ' not it matched. Hidden rows are skipped before this point, so
                                ' they never clear it.
                                bIsFirstFind = False
                            End If
                        Next

                    End If
                    'increment through rows linearally from first to last then
                    'from top to bottom
                    iRowIt += 1
                    If iRowIt >= Me.p_iNumRows Then iRowIt = 0

                    'dec number of total rows for looping
                    iRowsTotal -= 1
                    bIsStartOfFirstRow = False
                End While
getout:
                ' -1, -1 is written only when a valid search ran and missed. When the
                ' preconditions fail, the previous last-find position is left as it was.
                If Not bFound Then
                    Me.m_iLastFind_X = -1
                    Me.m_iLastFind_Y = -1
                End If
            End If
            Return bFound
        End Function

        ''' <summary>
        ''' Steps one cell right, wrapping to column 0 of the next row, and from the last cell to
        ''' (0, 0). With 3 columns and 4 rows, (2, 1) becomes (0, 2) and (2, 3) becomes (0, 0).
        ''' Invalid locations and empty grids are left unchanged.
        ''' </summary>
        Friend Sub IncItemCoordinates(ByRef icol As Integer, ByRef irow As Integer)
            If Me.p_iNumRows > 0 And Me.p_iNumColumns(IXTETO.Datagrid.CDataGrid.EIncludeMinimzed.Yes) > 0 _
                And IsVallidItemLocation(icol, irow) Then
                If icol < Me.p_iNumColumns(IXTETO.Datagrid.CDataGrid.EIncludeMinimzed.Yes) - 1 Then
                    icol += 1
                Else
                    If irow < (Me.p_iNumRows - 1) Then
                        irow += 1
                    Else
                        irow = 0
                    End If
                    icol = 0
                End If
            End If

        End Sub
        Private Sub DoFind(ByVal sTarget As String, ByVal iColStart As Integer, _
            ByVal iRowStart As Integer, ByVal iColEnd As Integer, ByVal iRowEnd As Integer, _
            ByVal aColIncluded() As Boolean, ByVal CaseSensitve As IXTETO.general.EComparisonRules, ByVal IgnoreHitOnFirst As EIgnoreHitOnFirst)
            '-------------------------------------------------------------------------------
            'purpose: determine if sTarget cell exists and set its coined col
            'reason: search and replace
            'date: 2.17.05
            'description: called from search and replace box
            '-------------------------------------------------------------------------------
            'get the last find case policy
            Me.m_caseSensitveFind = CaseSensitve

            If FindText(sTarget, iColStart, iRowStart, iColEnd, iRowEnd, _
                aColIncluded, CaseSensitve, IgnoreHitOnFirst) Then

                'set this position as the one selected
                Me.ClearSelections()
                Me.SetSelectedBlock(iColStart, iRowStart, 1, 1)
                Me.EnsureCellInView(iColStart, iRowStart)
                Me.IncItemCoordinates(iColStart, iRowStart)
            Else
                'not found; report to user

                IXTETO.UI_General.modUI_General.MyMsgBox("Text not found - '" + sTarget + "'", MsgBoxStyle.OkOnly, "", Nothing)
            End If
        End Sub
        Private Sub DoFindRows(ByVal sTarget As String, _
            ByVal iRowStart As Integer, ByVal iRowEnd As Integer, _
            ByVal aColIncluded() As Boolean, ByVal CaseSensitve As IXTETO.general.EComparisonRules, _
            ByVal IgnoreHitOnFirst As EIgnoreHitOnFirst, ByVal ResultsType As IXTETO.UI_General.EResultsType)
            '-------------------------------------------------------------------------------
            'purpose: determine if sTarget cell exists and set its coined col
            'reason: search and replace
            'date: 2.17.05
            'description: called from search and replace box
            '-------------------------------------------------------------------------------
            Dim zSearchRows As New Collection
            Dim col As IXTETO.Datagrid.CColumn
            'see if a col continas the text and set its row
            For iRow As Integer = iRowStart To iRowEnd
                If Me.p_Row(iRow).p_bIsVisible Then
                    For iCol As Integer = 0 To Me.p_iNumColumns(IXTETO.Datagrid.CDataGrid.EIncludeMinimzed.Yes) - 1
                        If aColIncluded(iCol) Then
                            col = Me.p_Col(iCol)
                            If col IsNot Nothing AndAlso col.p_bIsMinized = False AndAlso Me.p_Item_Element(iCol, iRow).IsTextInside(sTarget, CaseSensitve) Then
                                'hit, go to next row
                                zSearchRows.Add(Me.p_Row(iRow))
                                ' Jumping to NextRow adds each row at most once, at its first
                                ' matching column.
                                GoTo NextRow
                            End If
                        End If
                    Next
                End If
NextRow:
            Next
            'if no rows were found then report not found otherwise set new state
            If zSearchRows.Count = 0 Then
                IXTETO.UI_General.modUI_General.MyMsgBox("No rows were found that matched the search criteria.", MsgBoxStyle.OkOnly, "", Nothing)
                Me.m_iLastFind_X = -1
                Me.m_iLastFind_Y = -1
            Else
                Me.DisplaySearchResultList(zSearchRows, sTarget, ResultsType)
            End If


        End Sub
#End Region

#Region "Find functions using val"
        Private Function DoFind_val(ByVal termTarget As IXTETO.calc.CTerm, ByVal iRowStart As Integer, ByVal iRowEnd As Integer, _
            ByVal IgnoreHitOnFirst As EIgnoreHitOnFirst) As IXTETO.general.EOpenResult
            '----------------------------------------------------------------------------------
            'Purpose: Find the first row and selects it
            'Reason: cycling
            'Date: 1/13/05
            'Assumptions: 
            '   -find next, which cycles from the previous selection
            '   -find first, finds and selects the first row
            '---------------------------------------------------------------------------------

            Dim tor As IXTETO.general.EOpenResult = IXTETO.general.EOpenResult.OK


            'test is search term is not empty
            If termTarget IsNot Nothing Then
                Dim zSearchRows As Collection = Nothing

                'Never seem to have a failrue on this
                tor = Me.GetMatchingRows_val(termTarget, iRowStart, iRowEnd, zSearchRows, EHowMany.FirstOnly)

                'test for falture of UI
                If Me.p_bIsVallid Then
                    ' FirstOnly yields at most one row, so Count = 1 means a hit. Validity is
                    ' checked after the search. If the grid is no longer valid, the result is
                    ' GeneralFailure and the selection is left alone.
                    If tor = IXTETO.general.EOpenResult.OK And zSearchRows.Count = 1 Then

                        Dim zRowSelection As New Collection
                        For Each row As IXTETO.Datagrid.CRow In zSearchRows
                            zRowSelection.Add(row.p_index)
                        Next
                        Me.ClearSelections()
                        Me.SetSelectedRows(zRowSelection, IXTETO.Datagrid.ERowSelectionAction.DoSelect, IXTETO.Datagrid.CDataGrid.ERedoSelectedRowList.Yes)

                    ElseIf tor = IXTETO.general.EOpenResult.OK Then
                        IXTETO.UI_General.modUI_General.MyMsgBox("No rows matched the search term.", MsgBoxStyle.OkOnly, "", Nothing)
                        Me.m_iLastFind_X = -1
                        Me.m_iLastFind_Y = -1
                    End If
                Else
                    tor = IXTETO.general.EOpenResult.GeneralFailure
                End If

            End If

            Return tor
        End Function
        Private Function DoFindRows_val(ByVal termTarget As IXTETO.calc.CTerm, ByVal iRowStart As Integer, ByVal iRowEnd As Integer, _
            ByVal IgnoreHitOnFirst As EIgnoreHitOnFirst, ByVal ResultsType As IXTETO.UI_General.EResultsType) As IXTETO.general.EOpenResult
            Dim tor As IXTETO.general.EOpenResult = IXTETO.general.EOpenResult.OK

            If termTarget IsNot Nothing Then
                Dim zSearchRows As Collection = Nothing
                tor = Me.GetMatchingRows_val(termTarget, iRowStart, iRowEnd, zSearchRows, EHowMany.All)
                If tor = IXTETO.general.EOpenResult.OK And Me.p_bIsVallid Then
                    Me.DisplaySearchResultList(zSearchRows, termTarget.p_syntax, ResultsType)
                End If

            End If

            Return tor
        End Function
        Private Function GetMatchingRows_val(ByVal termTarget As IXTETO.calc.CTerm, ByVal iRowStart As Integer, ByVal iRowEnd As Integer, _
            ByRef zMatchingRows As Collection, ByVal HowMany As EHowMany) As IXTETO.general.EOpenResult

            Dim tor As IXTETO.general.ETryOpenResult = IXTETO.general.ETryOpenResult.OK
            zMatchingRows = New Collection
            If termTarget IsNot Nothing Then
                Dim ua As New IXTETO.calc.CUpdateArgs(p_db.GetUpdateCycleId(IXTETO.general.EWithRecalculation.Yes), _
                    Me.m_store.p_UpdateFlagsRecalc_PolicyAndSuspension, Nothing)
                tor = GetMatchingRows_try(ua, termTarget, iRowStart, iRowEnd, zMatchingRows, HowMany)
                ' When no read session is open, one is started and the search runs again. Results
                ' and update args are rebuilt with a fresh cycle id, so partial results from the
                ' first attempt are not mixed in.
                If tor = IXTETO.general.ETryOpenResult.NoReadableSession Then
                    Dim iSession As Integer = Me.p_db.StartReadSessionNow
                    tor = IXTETO.general.modSession.idSessionToTor(iSession)
                    If tor = IXTETO.general.ETryOpenResult.OK Then
                        ' The retry runs only while the grid is still valid. Otherwise the
                        ' collection from the first attempt is kept as it stands.
                        If Me.p_bIsVallid Then
                            zMatchingRows = New Collection
                            ua = New IXTETO.calc.CUpdateArgs(p_db.GetUpdateCycleId(IXTETO.general.EWithRecalculation.Yes), _
                                 Me.m_store.p_UpdateFlagsRecalc_PolicyAndSuspension, Nothing)
                            tor = GetMatchingRows_try(ua, termTarget, iRowStart, iRowEnd, zMatchingRows, HowMany)
                        End If
                        ' The session is ended whenever one was started. If ending it fails, the
                        ' result becomes Disconnected even when the search itself succeeded.
                        If Not p_db.EndReadSession_att(iSession) Then tor = IXTETO.general.ETryOpenResult.Disconnected
                    End If
                End If

            End If

            ' Converts the try-style result into the EOpenResult used by the find callers.
            Return IXTETO.general.modGeneral.TorToEor(tor)
        End Function
        Private Enum EHowMany
            AllBut1 = 0
            FirstOnly = 1
            All = 2
        End Enum
        ''' <summary>
        ''' zMatchingRows is passed ByVal but refers to a Collection, so rows added here reach the
        ''' caller's collection.
        ''' </summary>
        Private Function GetMatchingRows_try(ByVal ua As IXTETO.calc.CUpdateArgs, ByVal termTarget As IXTETO.calc.CTerm, ByVal iRowStart As Integer, ByVal iRowEnd As Integer, _
            ByVal zMatchingRows As Collection, ByVal HowMany As EHowMany) As IXTETO.general.ETryOpenResult
            '----------------------------------------------------------------------------------
            'Purpose: Finds matching rows in the search range
            'Reason:
            'Date: 6/20/05
            'Assumptions: 
            '   -find next, which cycles from the previous selection
            '   -find first, finds and selects the first row
            '---------------------------------------------------------------------------------

            Dim tor As IXTETO.general.ETryOpenResult = IXTETO.general.ETryOpenResult.OK
            Dim bFoundMatch As Boolean = False
            If termTarget IsNot Nothing Then

                'dont search beyond the end of the search
                If iRowEnd >= Me.p_iNumRows Then iRowEnd = Me.p_iNumRows - 1

                Dim bDoneReview As Boolean = False
                ' iRowStart must lie between 0 and p_iNumRows - 1, because the walk only wraps
                ' when the index reaches exactly p_iNumRows.
                Dim iRowReview As Integer = iRowStart
                While Not bDoneReview
                    ' bDoneReview is set before the row is processed, so the end row itself is
                    ' still reviewed. With 10 rows, start 8 and end 2 review rows 8, 9, 0, 1, 2.
                    ' Start equal to end reviews one row.
                    bDoneReview = (iRowReview = iRowEnd)
                    If Me.p_Row(iRowReview).p_bIsVisible Then
                        Dim zResult As Object
                        tor = termTarget.Resolve_try(Me.p_Row(iRowReview), New IXTETO.calc.CResAssist(Me.p_Row(iRowReview)), ua, "", zResult)
                        ' A GeneralFailure while resolving one row counts as no match and the walk
                        ' continues. Any other non-OK result stops the walk and is returned along
                        ' with the matches gathered so far.
                        If tor = IXTETO.general.ETryOpenResult.GeneralFailure Then
                            tor = IXTETO.general.ETryOpenResult.OK
                        ElseIf tor <> IXTETO.general.ETryOpenResult.OK Then
                            Exit While
                        Else

                            'NOTE: create findNextRow, cycle through all rows
                            '   -there is no CQ for this; but we need to change to write to the cell
                            '   to display. Then it should also rewrite the value.

                            'write the value to the cell if it exists
                            If (zResult IsNot Nothing) AndAlso CBool(zResult) Then
                                ' The resolved value goes through CBool, so it must be something
                                ' CBool accepts. Nothing is treated as no match.
                                bFoundMatch = True
                                Me.m_iLastFind_X = -1
                                Me.m_iLastFind_Y = iRowReview
                                zMatchingRows.Add(Me.p_Row(iRowReview))
                                ' FirstOnly stops at the first match, so callers using it get a
                                ' collection of zero or one rows.
                                If HowMany = EHowMany.FirstOnly Then
                                    Exit While
                                End If
                            End If
                        End If
                    End If
                    iRowReview += 1
                    If iRowReview = Me.p_iNumRows Then iRowReview = 0
                End While
            End If
            ' Reset when nothing matched or the last match was the end row, so a later find does
            ' not continue from the end of the range.
            If (Not bFoundMatch) Or Me.m_iLastFind_Y = iRowEnd Then
                Me.m_iLastFind_X = -1
                Me.m_iLastFind_Y = -1
            End If
            Return tor
        End Function
        Private Sub DisplaySearchResultList(ByVal zRows As Collection, ByVal sSearch As String, _
            ByVal ResultType As IXTETO.UI_General.EResultsType)
            '----------------------------------------------------------------------------------
            'Purpose: either display or add matching rows to result table
            'Reason:
            'Date: 6/20/05
            'Assumptions: 
            '   -find next, which cycles from the previous selection
            '   -find first, finds and selects the first row
            '---------------------------------------------------------------------------------
            Select Case ResultType
                ' ListResults passes the host eiids to the store under the search text.
                ' SelectResults replaces the current selection with the row indexes.
                Case IXTETO.UI_General.EResultsType.ListResults
                    Dim zResults As New Collection
                    For Each row As CRow_Element In zRows
                        zResults.Add(row.p_eiidRowHost)
                    Next
                    Me.m_store.AddSearchResults(sSearch, zResults)
                Case IXTETO.UI_General.EResultsType.SelectResults
                    Dim zResults As New Collection
                    For Each row As CRow_Element In zRows
                        zResults.Add(row.p_index)
                    Next
                    Me.ClearSelections()
                    Me.SetSelectedRows(zResults, IXTETO.Datagrid.ERowSelectionAction.DoSelect, IXTETO.Datagrid.CDataGrid.ERedoSelectedRowList.Yes)
            End Select

        End Sub

#End Region

        Friend Sub IncRowIndex(ByRef iRow As Integer)

            ' The last row wraps to 0.
            If iRow < Me.p_iNumRows - 1 Then
                iRow = iRow + 1
            Else
                iRow = 0
            End If
        End Sub

        ''' <summary>
        ''' Same left-to-right stepping without bounds checks, so the coordinates passed in must
        ''' already be valid.
        ''' </summary>
        Friend Function IncCellIndexes(ByRef iCol As Integer, ByRef iRow As Integer) As System.Drawing.Point
            'inc linearly through items left to right and then top to bottom
            If iCol < Me.p_iNumColumns(IXTETO.Datagrid.CDataGrid.EIncludeMinimzed.Yes) - 1 Then
                iCol = iCol + 1
            Else
                iCol = 0
                Me.IncRowIndex(iRow)
            End If

        End Function

        ''' <summary>
        ''' Steps one cell left. With 3 columns and 4 rows, (0, 2) becomes (2, 1) and (0, 0) becomes
        ''' (2, 3). Invalid locations and empty grids are left unchanged.
        ''' </summary>
        Friend Sub DecItemCoordinates(ByRef icol As Integer, ByRef irow As Integer)

            If Me.p_iNumRows > 0 And Me.p_iNumColumns(IXTETO.Datagrid.CDataGrid.EIncludeMinimzed.Yes) > 0 _
                And IsVallidItemLocation(icol, irow) Then
                If icol > 0 Then
                    icol -= 1
                Else
                    If irow > 0 Then
                        irow -= 1
                    Else
                        irow = Me.p_iNumRows - 1
                    End If
                    icol = Me.p_iNumColumns(IXTETO.Datagrid.CDataGrid.EIncludeMinimzed.Yes) - 1
                End If
            End If

        End Sub
#End Region
        ''' <summary>
        ''' An edit in progress takes precedence. Otherwise a single selected row gives column 0 and
        ''' its index, a 1x1 block gives its corner, and anything else gives (-1, -1).
        ''' </summary>
        Private Function GetSoleSelectedCell() As Point
            'when there is only one row or bock selected, then the point rep that
            'can be used. Returns point -1,-1 if cant determine
            Dim row As IXTETO.Datagrid.CRow
            Dim scheck As New Point(0, 0)
            If Me.p_bIsEditInProgress Then Return Me.p_pointEditLocation

            If Me.GetSelectedRows.Count = 1 Then
                'row takes precidence
                row = DirectCast(Me.GetSelectedRows.Item(1), IXTETO.Datagrid.CRow)
                scheck = New Point(0, row.p_index)
                Return scheck
            Else
                'single item selected block
                If Me.p_rectSelectedBlock.Width = 1 And Me.p_rectSelectedBlock.Height = 1 Then
                    Return New Point(Me.p_rectSelectedBlock.X, Me.p_rectSelectedBlock.Y)
                End If
            End If

            Return New Point(-1, -1)
        End Function


    End Class
End Namespace
