' Keeps a data grid's three panels, the body c_pnlGrid, the column headers c_pnlColHeaders and the
' row headers c_pnlRowHeaders, in step. Column widths, row heights, divider cursors and repaints
' pass from whichever panel raised an event to the others. Layout work is batched through a
' nesting counter, so each SuspendDisplayUpdates must be matched by a ResumeDisplayUpdates given
' the level it returned, innermost first. Row filtering runs a per-row pass between
' PrepairForMassRowVisibilityChange and ConcludeMassRowVisibilityChange. Drag resizing runs
' through Start, Move and Finish phases that end in a width or height applied to every selected
' column or row.
Imports ObjectTextBase
Imports IXTETO.UI_General
Imports IXTETO.UI_Commands
Imports IXTETO.general
Imports IXTETO.calc

Namespace Datagrid
    Partial Friend MustInherit Class CDataGrid
        Inherits CSelectable

        Implements ICmdHandler
        Implements IMyControl
        Implements IPrintable

        ''' <summary>
        ''' Returns True only when an edit was actually started. Invalid coordinates return False
        ''' with nothing changed, and a read-only column just selects the single cell.
        ''' </summary>
        Friend Overloads Function StartCellEdit(ByVal iCol As Integer, ByVal iRow As Integer) As Boolean
            StartCellEdit = False ' Presume failure
            If Not IsValidCellCoord(iCol, iRow) Then
                Exit Function
            End If
            Dim col As CColumn = p_Col(iCol)
            With col
                If .m_columndesc.m_eEditOptions <> EEditOptions.OnlyRead Then
                    ' Targeting uses the column's own m_ind rather than the caller's iCol, and is
                    ' set before the panel opens its editor on that column and row.
                    SetTargetedCell(.m_ind, iRow)
                    c_pnlGrid.StartEdit(col, iRow)
                    StartCellEdit = True
                Else
                    SetSelectedBlock(iCol, iRow, 1, 1)
                End If
                ' Runs in both the edit and the read-only branch, so the cell is scrolled into
                ' view either way.
                EnsureCellInView(iCol, iRow)
            End With
        End Function

#Region "GridFurniture"

        ''' <summary>
        ''' A width dragged in the body is copied to the matching header column, and the layout is
        ''' then recomputed so the panels line up again.
        ''' </summary>
        Private Sub c_pnlGrid_ColumnResized(ByVal sender As Object, ByVal e As datagrid.CEventArgs_ColumnResized) Handles c_pnlGrid.Event_ColumnResized
            c_pnlColHeaders.SetColumnWidth(e.m_sCol, c_pnlGrid.p_col(e.m_sCol)(CColumn.EWidthType.Actual))
            RefactorDisplay()
        End Sub

        ''' <summary>
        ''' Each call raises the nesting level by one and returns the new level, which the caller
        ''' must hand back unchanged to ResumeDisplayUpdates. Its assertion checks that suspensions
        ''' end in reverse order. Example: two nested calls return 1 then 2, so the inner resume
        ''' passes 2 and the outer one passes 1.
        ''' </summary>
        Public Function SuspendDisplayUpdates() As Integer
            c_pnlGrid.SuspendDisplayUpdates()
            c_pnlColHeaders.SuspendDisplayUpdates()
            c_pnlRowHeaders.SuspendDisplayUpdates()
            m_DisplaySuspensionLevel += 1
            SuspendDisplayUpdates = m_DisplaySuspensionLevel
        End Function

        ''' <summary>
        ''' Records that a layout pass was skipped, so that a later ResumeDisplayUpdates using the
        ''' IfMissed policy runs RefactorDisplay when the level drops to zero.
        ''' </summary>
        Public Sub MissedDisplayRefactor()
            m_bMissedDisplayRefactor = True
        End Sub

        ''' <summary>
        ''' True whenever at least one suspension is outstanding.
        ''' </summary>
        Friend ReadOnly Property p_bIsDisplayUpdateSuspended() As Boolean
            Get
                p_bIsDisplayUpdateSuspended = (m_DisplaySuspensionLevel > 0)
            End Get
        End Property

        ''' <summary>
        ''' Same effect as MissedDisplayRefactor, but reachable only from this class and derived
        ''' classes.
        ''' </summary>
        Protected Sub MarkAsMissedDisplayUpdate()
            m_bMissedDisplayRefactor = True
        End Sub

        ''' <summary>
        ''' Pushes out each panel's pending invalidated region now, without touching the suspension
        ''' level.
        ''' </summary>
        Public Sub FlushDisplayUpdates()
            c_pnlGrid.FlushInvalidatedRegion()
            c_pnlColHeaders.FlushInvalidatedRegion()
            c_pnlRowHeaders.FlushInvalidatedRegion()
        End Sub

        ''' <summary>
        ''' Each panel resumes with the same policy, then the control's own level drops by one. Only
        ''' the resume that reaches level zero may run RefactorDisplay: Allways runs it
        ''' unconditionally, IfMissed only when a skipped pass was recorded, and Never not at all.
        ''' </summary>
        Public Sub ResumeDisplayUpdates( _
            ByVal DisplaySuspensionLevel As Integer, _
            Optional ByVal RZP As EResumeAtZeroPolicy = EResumeAtZeroPolicy.IfMissed _
            )
            gAssert(m_DisplaySuspensionLevel = DisplaySuspensionLevel, "")
            c_pnlGrid.ResumeDisplayUpdates(RZP)
            c_pnlColHeaders.ResumeDisplayUpdates(RZP)
            c_pnlRowHeaders.ResumeDisplayUpdates(RZP)
            m_DisplaySuspensionLevel -= 1
            If m_DisplaySuspensionLevel = 0 Then
                Select Case RZP
                    Case EResumeAtZeroPolicy.Allways
                        RefactorDisplay()
                    Case EResumeAtZeroPolicy.IfMissed
                        If m_bMissedDisplayRefactor Then RefactorDisplay()
                    Case EResumeAtZeroPolicy.Never
                    Case Else
                End Select
            ElseIf RZP = EResumeAtZeroPolicy.Allways Then
                m_bMissedDisplayRefactor = True
            End If
        End Sub

        ''' <summary>
        ''' The body panel's rows in display order. ReaplyFilters_try walks this list and pairs each
        ''' entry with p_Row by its position.
        ''' </summary>
        Friend ReadOnly Property p_Rows() As System.Collections.IList
            Get
                p_Rows = c_pnlGrid.p_Rows
            End Get
        End Property

        ''' <summary>
        ''' Header-side width changes go only to the body. Unlike the body handler, this one does
        ''' not recompute the layout.
        ''' </summary>
        Private Sub c_pnlColHeaders_ColumnResized(ByVal sender As Object, ByVal e As datagrid.CEventArgs_ColumnResized) Handles c_pnlColHeaders.Event_ColumnResized
            c_pnlGrid.SetColumnWidth(e.m_sCol, c_pnlColHeaders.p_col(e.m_sCol)(CColumn.EWidthType.Actual))
        End Sub

        ''' <summary>
        ''' Any change to the body's data rectangle triggers a fresh layout.
        ''' </summary>
        Private Sub c_pnlGrid_DataRectChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_pnlGrid.Event_DataRectChanged
            RefactorDisplay()
        End Sub

        ''' <summary>
        ''' The minimum row height is the font height plus 5 pixels, so a font 13 pixels high gives
        ''' 18. The render info is rebuilt from the current font and colours.
        ''' </summary>
        Public Sub SetFontReleatedHeights()
            m_iMinimumRowHeight = Font.Height + 2 + 2 + 1
            m_renderInfo = New general.CRenderInfo(Font, ForeColor, BackColor)
        End Sub

        ''' <summary>
        ''' Row heights and render info are refreshed first, then the column header height, and only
        ''' then does the layout pass run.
        ''' </summary>
        Protected Overrides Sub OnFontChanged(ByVal e As System.EventArgs)
            MyBase.OnFontChanged(e)
            SetFontReleatedHeights()
            ResetColHeaderHeight()
            RefactorDisplay()
        End Sub

        ' 
        ' Minimum Renderable Rowheight
        ' 
        Public Overridable ReadOnly Property p_iMinimumRowHeight() As Integer
            Get
                If m_iMinimumRowHeight = 0 Then
                End If
                p_iMinimumRowHeight = m_iMinimumRowHeight
            End Get
        End Property

        ' 
        ' Synchronised Row Height changing
        ' 
        Private Sub SetRowHeight(ByVal iRow As Integer, ByVal iHeight As Integer)
            ' Row headers and body get the same height, so a row's header stays level with its
            ' cells.
            c_pnlRowHeaders.SetRowVisibleHeight(iRow, iHeight, EForceHeightRedo.No)
            c_pnlGrid.SetRowVisibleHeight(iRow, iHeight, EForceHeightRedo.No)
        End Sub

        ''' <summary>
        ''' Uses the larger of two heights, the row's stored content height in the panel that raised
        ''' the event and the height that panel now reports, and applies it to both panels. Example:
        ''' stored 16 and reported 20 gives 20; stored 24 and reported 20 keeps 24.
        ''' </summary>
        Private Sub EqualizeRowHeights(ByVal gridSource As WGrid, ByVal e As CEventArgs_RowContentsHeightChanged)
            Dim iRowHeight As Integer
            With gridSource.p_Row(e.m_irow)
                iRowHeight = .m_iContentHeight
                If iRowHeight < e.m_iContentsHeight Then iRowHeight = e.m_iContentsHeight
            End With
            SetRowHeight(e.m_irow, iRowHeight)
        End Sub

        ' 
        ' Column Header Height handling
        ' 
        Public Sub ReviewColHeaderHeight()
            ' Row 0 of the column header panel is the header row. When the panel has no row,
            ' nothing happens.
            Dim row As CRow = c_pnlColHeaders.p_Row(0)
            If (row IsNot Nothing) Then
                row.RedoContentsHeight(ESetHeight.ifchanged)
            End If
        End Sub

        ''' <summary>
        ''' The header row is forced to the reported height. The layout is redone and the whole
        ''' control repainted only when that changes the panel's data height, so a re-measure with
        ''' the same result costs nothing further.
        ''' </summary>
        Private Sub c_pnlColHeaders_Event_RowContentsHeightChanged(ByVal sender As Object, ByVal e As CEventArgs_RowContentsHeightChanged) Handles c_pnlColHeaders.Event_RowContentsHeightChanged
            Dim wid As Integer
            wid = c_pnlColHeaders.p_iDataHeight
            c_pnlColHeaders.SetRowVisibleHeight(0, e.m_iContentsHeight, EForceHeightRedo.Yes)
            If (wid <> c_pnlColHeaders.p_iDataHeight) Then
                RefactorDisplay()
                Invalidate()
            End If
        End Sub

        ''' <summary>
        ''' Body and row-header rows are kept level by the same routine, each passing itself as the
        ''' source.
        ''' </summary>
        Private Sub c_pnlGrid_Event_RowContentsHeightChanged(ByVal sender As Object, ByVal e As CEventArgs_RowContentsHeightChanged) Handles c_pnlGrid.Event_RowContentsHeightChanged
            EqualizeRowHeights(c_pnlGrid, e)
        End Sub

        Private Sub c_pnlRowHeaders_Event_RowContentsHeightChanged(ByVal sender As Object, ByVal e As CEventArgs_RowContentsHeightChanged) Handles c_pnlRowHeaders.Event_RowContentsHeightChanged
            EqualizeRowHeights(c_pnlRowHeaders, e)
        End Sub

        ''' <summary>
        ''' Cell value changes and edit validation from the body are forwarded unchanged to the
        ''' overridable hooks.
        ''' </summary>
        Private Sub c_pnlGrid_CellValueChanged(ByVal sender As Object, ByVal e As CEventArgs_GridSelectionDrag) Handles c_pnlGrid.CellValueChanged
            OnCellValueChanged(e)
        End Sub

        Private Sub c_pnlGrid_VallidatingCellEdit(ByVal sender As Object, ByVal e As CEventArgs_GridSelectionDrag) Handles c_pnlGrid.VallidatingCellEdit
            OnVallidatingCellEdit(e)
        End Sub

        Private Sub c_pnlGrid_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles c_pnlGrid.MouseDown
        End Sub

        Private Sub c_pnlColHeaders_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles c_pnlColHeaders.MouseDown
        End Sub

        Private Sub c_pnlRowHeaders_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles c_pnlRowHeaders.MouseDown
        End Sub

        ''' <summary>
        ''' Clicking anywhere on the control takes focus, which is skipped once m_bDisposed is set.
        ''' </summary>
        Protected Overrides Sub OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs)
            MyBase.OnMouseDown(e)
            If Not m_bDisposed Then
                FocusOn(Me)
            End If
        End Sub

#End Region

        ''' <summary>
        ''' Tab and Enter characters are turned into grid navigation after the base handling; other
        ''' characters are left alone.
        ''' </summary>
        Protected Overrides Sub OnKeyPress(ByVal e As KeyPressEventArgs)
            MyBase.OnKeyPress(e)
            Select Case e.KeyChar
                Case ControlChars.Tab
                    OnNavigate(ENavType.Tab)
                Case ControlChars.Cr
                    OnNavigate(ENavType.Ret)
            End Select
        End Sub

        ''' <summary>
        ''' Asserts that focusing the control on mouse release succeeds.
        ''' </summary>
        Private Sub WDataGrid_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp
            gAssert(FocusOn(Me), "")
        End Sub

        ''' <summary>
        ''' Default secondary filter: every row is shown and the result is OK. Overrides decide bRet
        ''' per row and report row-specific problems in sError. Returning a non-OK result abandons
        ''' the rest of the filtering pass.
        ''' </summary>
        Friend Overridable Function DoSecondaryFilter_try _
                    (ByVal ua As calc.CUpdateArgs _
                    , ByVal row As CRow _
                    , ByRef sError As String _
                    , ByRef bRet As Boolean _
                    ) As ETryOpenResult
            bRet = True
            Return ETryOpenResult.OK
        End Function

        ''' <summary>
        ''' Overridable hook; by default the cycle id comes straight from GetResolveCycleId.
        ''' </summary>
        Protected Overridable Function MakeResolveCycleId() As Integer
            Return GetResolveCycleId()
        End Function

        ''' <summary>
        ''' Returns the suspension level for ConcludeMassRowVisibilityChange. Selections are cleared
        ''' before rows start disappearing. Both row-carrying panels stay flagged as changing
        ''' visibility until the conclusion clears the flags.
        ''' </summary>
        Private Function PrepairForMassRowVisibilityChange() As Integer
            PrepairForMassRowVisibilityChange = SuspendDisplayUpdates()
            ClearSelections()
            c_pnlGrid.m_bChangingRowVisibility = True
            c_pnlRowHeaders.m_bChangingRowVisibility = True
        End Function

        Private Sub ConcludeMassRowVisibilityChange _
                (ByVal isl As Integer _
                , Optional ByVal RaiseRecalc As ERaiseRecalc = ERaiseRecalc.No _
                , Optional ByVal ua As calc.CUpdateArgs = Nothing _
                , Optional ByVal tor As ETryOpenResult = ETryOpenResult.OK _
                )
            ' Row header visibility is resynchronised from the body rows only on success;
            ' otherwise the headers keep their old properties.
            If tor = ETryOpenResult.OK Then
                ' Resycn visisbilitie of c_pnlGrid/  c_pnlRowHeaders rows
                c_pnlRowHeaders.CopyRowProperties(c_pnlGrid.p_Rows)
                c_pnlGrid.Event_RowsDisturbed()
            End If
            ' The flags are cleared whatever the outcome, before any recalculation or resume.
            c_pnlGrid.m_bChangingRowVisibility = False
            c_pnlRowHeaders.m_bChangingRowVisibility = False
            ' A recalculation runs only when the pass succeeded and the caller asked for one, and
            ' it uses a fresh update cycle with recalculation.
            If tor = ETryOpenResult.OK And _
                    RaiseRecalc = ERaiseRecalc.Yes Then
                tor = Event_CalculationInvallid_try( _
                            New calc.CUpdateArgs _
                                (m_SessionManager.GetUpdateCycleId(EWithRecalculation.Yes) _
                                , EUpdateFlags.Calculate _
                                ) _
                            )
            End If
            ' Resumes with the default IfMissed policy, using the level returned by
            ' PrepairForMassRowVisibilityChange.
            ResumeDisplayUpdates(isl)
        End Sub

        ''' <summary>
        ''' Gate for ReaplyFilters_try: returning False skips the whole pass and leaves row
        ''' visibility untouched.
        ''' </summary>
        Public Overridable Function VallidateSecondaryFilter() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Decides each body row's visibility in one pass. The secondary filter from
        ''' DoSecondaryFilter_try runs first, then each active column filter, and the first false
        ''' filter hides the row. A row whose filtering leaves error text stays visible. When ua is
        ''' Nothing, a fresh update-cycle argument is created and, being ByRef, handed back to the
        ''' caller.
        ''' </summary>
        Friend Function ReaplyFilters_try( _
                Optional ByRef ua As calc.CUpdateArgs = Nothing _
                ) As ETryOpenResult
            Dim bShow As Boolean
            Dim bVisible As Boolean
            Dim toFilter As Object
            Dim tor As ETryOpenResult
            Dim avsource As Object
            Dim bChanged As Boolean
            tor = ETryOpenResult.OK
            bChanged = False
            If VallidateSecondaryFilter() Then
                Dim colSort As CColumn
                Dim irowview As Integer
                Dim colFilter As CDataGrid.CFilterCol
                Dim isl As Integer
                Dim allSortedColumns As Microsoft.VisualBasic.Collection
                Dim sError As String
                Dim rowsource As CRow
                Dim resass As calc.CResAssist
                isl = PrepairForMassRowVisibilityChange()
                '
                ' Prepair columns
                '
                allSortedColumns = New Microsoft.VisualBasic.Collection
                ' A column takes part only when column filters are deployed, it has a filter term
                ' and it is not minimised; p_bIsFiltered uses the same test.
                If p_IsColumnFiltersDeployed Then
                    For Each colSort In c_pnlGrid.m_zColumns
                        If Not colSort.p_termFilter Is Nothing _
                                And Not colSort.p_bIsMinized Then
                            allSortedColumns.Add _
                                (New CDataGrid.CFilterCol(colSort, colSort.p_bMakeComparisonUnitFromTextVersionOfValue))
                        End If
                    Next colSort
                End If
                If ua Is Nothing Then
                    ua = New calc.CUpdateArgs _
                            (m_SessionManager.GetUpdateCycleId(EWithRecalculation.Yes) _
                            , EUpdateFlags.Calculate _
                            )
                End If
                sError = ""
                irowview = 0
                ' One resolve helper is shared by all rows and columns of this pass.
                resass = New calc.CResAssist(Nothing)
                ' irowview counts positions in p_Rows, so the row at the same position can be
                ' updated through p_Row.
                For Each rowsource In c_pnlGrid.p_Rows
                    sError = ""
                    tor = DoSecondaryFilter_try _
                            (ua _
                            , rowsource _
                            , sError _
                            , bShow _
                            )
                    ' This Exit For leaves the row loop entirely. Rows not yet reached keep their
                    ' current visibility, and this result is the one returned.
                    If tor <> ETryOpenResult.OK Then
                        ' Bomb out, ignore erors and stop looking for secondary filter
                        Exit For
                    End If
                    ' Column filters are checked only for rows the secondary filter showed without
                    ' error.
                    If bShow And sError = "" Then
                        For Each colFilter In allSortedColumns
                            ' m_bUseText, fixed when the filter list was built, chooses whether
                            ' the filter gets the cell's text form or its raw value.
                            If colFilter.m_bUseText Then
                                toFilter = rowsource.p_Item(colFilter.m_col.m_ind).p_TextValue
                            Else
                                toFilter = rowsource.p_Item(colFilter.m_col.m_ind).p_value
                            End If
                            tor = colFilter.m_col.p_termFilter.Resolve_try _
                                (toFilter _
                                , resass _
                                , ua _
                                , sError _
                                , avsource _
                                )
                            Select Case tor
                                ' These outcomes stop the checks of further column filters for
                                ' this row and leave bShow as it was. The row loop still
                                ' continues, and the next row's secondary filter overwrites tor.
                                Case ETryOpenResult.NoReadableSession, ETryOpenResult.Disconnected _
                                        , ETryOpenResult.CancelledByUser
                                    ' Bomb out, ignore erors and stop looking for secondary filter
                                    Exit For
                                Case ETryOpenResult.OK
                                    ' The resolved value goes through CBool, so a non-zero number
                                    ' keeps the row and zero hides it.
                                    bVisible = CBool(avsource)
                                Case ETryOpenResult.GeneralFailure, ETryOpenResult.Invallid
                                    ' A failed or invalid filter evaluation hides the row instead
                                    ' of reporting an error, and the result is reset to OK.
                                    sError = ""
                                    bVisible = False
                                    tor = ETryOpenResult.OK
                                Case Else
                                    gStop()
                            End Select
                            ' A resolve that returns OK but leaves error text becomes
                            ' GeneralFailure and ends the column checks. A false result hides the
                            ' row and also ends them.
                            If sError <> "" Then
                                tor = ETryOpenResult.GeneralFailure
                                Exit For
                            ElseIf Not bVisible Then
                                bShow = False
                                Exit For
                            End If
                        Next colFilter
                    End If
                    If sError <> "" Then
                        ' Error in secondary filter occured, this is a very live error
                        ' Be pessimistic and deem that row visible so user should be able to see error value.
                        bShow = True
                    End If
                    ' Only rows whose visibility actually differs are written, by position in the
                    ' body panel.
                    If rowsource.p_bIsVisible <> bShow Then
                        bChanged = True
                        If bShow Then
                            c_pnlGrid.p_Row(irowview).p_bIsVisible = True
                        Else
                            c_pnlGrid.p_Row(irowview).p_bIsVisible = False
                        End If
                    End If
                    irowview += 1
                Next rowsource
                ' Called with default arguments, so the headers are resynced and no recalculation
                ' is raised, whatever tor holds.
                ConcludeMassRowVisibilityChange(isl)
            End If
            ' Runs even when VallidateSecondaryFilter refused, so the control, including the
            ' corner filter icon, is repainted.
            InvallidateTopLeft()
            Return tor
        End Function

        ''' <summary>
        ''' Hook for derived classes; ConcludeMassRowVisibilityChange calls it when a recalculation
        ''' is requested.
        ''' </summary>
        Protected Overridable Function Event_CalculationInvallid_try(ByVal ua As calc.CUpdateArgs) As ETryOpenResult
        End Function

        ''' <summary>
        ''' A click on a column header makes that column the newest sort level. An unsorted column
        ''' (level -1) starts Down. The primary column (level 0) toggles between Down and Up, with
        ''' None becoming Down. A column at any other level keeps its current direction.
        ''' </summary>
        Private Sub c_pnlColHeaders_Event_SortChanged(ByVal sender As Object, ByVal e As datagrid.CEventArgs_ColEvents) Handles c_pnlColHeaders.Event_SortChanged
            Dim isl As Integer
            Dim sidPerm As String
            Dim SortDirection As ESortDirection
            Dim zNewSort As CSortLevel

            isl = SuspendDisplayUpdates()
            ClearSelections()
            SetFeedBackFlag(FBrabeVikFeatureFlags.SortGrid)
            zNewSort = Nothing
            sidPerm = e.m_col.p_idPermanent.ToString
            SortDirection = e.m_col.p_SortDirection
            If e.m_col.p_iSortLevel = -1 Then
                SortDirection = ESortDirection.Down
            ElseIf e.m_col.p_iSortLevel = 0 Then
                Select Case e.m_col.p_SortDirection
                    Case ESortDirection.Down
                        SortDirection = ESortDirection.Up
                    Case ESortDirection.Up
                        SortDirection = ESortDirection.Down
                    Case ESortDirection.None
                        SortDirection = ESortDirection.Down
                    Case Else
                End Select
            End If
            ' An existing level for this column is taken out, updated and re-added at the end, so
            ' the collection holds one entry per permanent id.
            If m_zSortLevels.Contains(sidPerm) Then
                zNewSort = m_zSortLevels.Item(sidPerm)
                zNewSort.m_SortDirection = SortDirection
                m_zSortLevels.Remove(sidPerm)
            Else
                zNewSort = New CSortLevel(sidPerm, SortDirection)
            End If
            ' Say new sort to deal-with first
            m_zSortLevels.Add(zNewSort, sidPerm, , )
            ' Get rid of any wonky crap
            Do While m_zSortLevels.Count > 3
                ' Entries are dropped from the front, position 1, until three remain. Example:
                ' with A, B, C, clicking D gives A, B, C, D and then removes A to leave B, C, D;
                ' clicking B instead gives A, C, B.
                m_zSortLevels.Remove(1)
            Loop
            ' Save into Columns
            c_pnlColHeaders.ApplySortLevelsToColumns(m_zSortLevels)
            ' Columns receive the new levels before the rows are re-sorted, then derived classes
            ' are told, all inside one suspension.
            ReaplySorts()
            OnSortChanged(e)
            ResumeDisplayUpdates(isl)
        End Sub

        '
        ' Command Handling
        '
        Public Overridable Sub DoCommand_Val(ByVal sID As String, ByVal CmdId As Int32, ByVal context As Object) Implements ICmdHandler.DoCommand_Val

        End Sub

        '
        ' Printing
        '
        Public Function MakeDocumentForPrinting(ByVal pd As System.Drawing.Printing.PrintDocument, ByVal iWidth As Integer) As Object
            Return Nothing
        End Function

        ''' <summary>
        ''' Repaints the whole control, which includes the top-left corner drawn by DrawGrid.
        ''' </summary>
        Protected Sub InvallidateTopLeft()
            Invalidate()
        End Sub

        ''' <summary>
        ''' True as soon as one column passes the same deployment, filter-term and not-minimised
        ''' test that ReaplyFilters_try uses; otherwise False.
        ''' </summary>
        Public Overridable ReadOnly Property p_bIsFiltered() As Boolean
            Get
                If p_IsColumnFiltersDeployed Then
                    For Each col As CColumn In c_pnlGrid.m_zColumns
                        If Not col.p_termFilter Is Nothing And Not col.p_bIsMinized Then
                            p_bIsFiltered = True
                            Exit Property
                        End If
                    Next col
                End If
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Paints the top-left corner between the row and column headers, with divider lines on its
        ''' right and bottom edges and a centred filter icon while filtering is active. It also
        ''' fills the p_HGap-wide strip below the body panel.
        ''' </summary>
        Private Sub DrawGrid(ByVal g As Graphics)
            ' Static locals in an instance method live per instance, so the brush and pen are made
            ' once and recoloured on every paint from the current furniture and grid colours.
            Static gridborder_br As New SolidBrush(Color.White)
            Static gridborder_br2 As New Pen(Color.Black)
            gridborder_br2.Color = m_colorGrid
            gridborder_br.Color = m_colorFurniature

            ' Nothing is drawn until both header panels exist.
            If c_pnlColHeaders IsNot Nothing And c_pnlRowHeaders IsNot Nothing Then
                ' Draw furniture
                Dim right As Integer
                Dim left As Integer
                Dim top As Integer
                Dim bottom As Integer
                Dim width As Integer
                Dim height As Integer
                Dim rcHGap As Rectangle

                left = Me.p_LeftEdge
                top = Me.p_TopEdge
                right = Me.c_pnlColHeaders.Left
                bottom = Me.c_pnlRowHeaders.Top
                ' The corner ends where the column headers begin horizontally and where the row
                ' headers begin vertically.
                width = right - left
                height = bottom - top
                g.FillRectangle(gridborder_br, left, top, width, height)
                g.DrawLine(gridborder_br2, right - 1, top, right - 1, bottom)
                g.DrawLine(gridborder_br2, left, bottom - 1, right, bottom - 1)
                If p_bIsFiltered Then
                    Dim imagFilter As Image
                    Dim size As Size

                    size = modDataGrid.g_imagelist_elementgrid.ImageSize
                    imagFilter = g_imagelist_elementgrid.Images(modDataGrid.g_imgind_elementgrid_filter)
                    ' Centring with CInt rounds halves to even: a 41 by 24 corner and a 16 by 16
                    ' icon give offsets 12 and 4.
                    g.DrawImage(imagFilter, left + CInt((width - size.Width) / 2), top + CInt((height - size.Height) / 2))
                End If
                ' The gap strip runs from the body's bottom edge down to p_BottomEdge.
                rcHGap = New Rectangle(Me.p_LeftEdge, c_pnlGrid.Bottom, Me.p_HGap, Me.p_BottomEdge - c_pnlGrid.Bottom)
                g.FillRectangle(gridborder_br, rcHGap)
            End If
        End Sub

        ''' <summary>
        ''' Base painting runs first, so the corner and gap are drawn on top.
        ''' </summary>
        Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
            MyBase.OnPaint(e)
            DrawGrid(e.Graphics)
        End Sub

        ' 
        ' COLUMN HEADER APPERENCE
        ' 
        Friend Function GetColFromPermanentIdString(ByVal sidPermanent As String) As CColumn
            Return c_pnlGrid.GetColFromPermanentIdString(sidPermanent)
        End Function

        ''' <summary>
        ''' Supplies the editor for a cell; without an override the function returns Nothing.
        ''' </summary>
        Protected Overridable Function GetEditControl_Val(ByVal iRow As Integer, ByVal sCol As String) As IEditable
        End Function

        Private Sub c_pnlGrid_Event_EditRequested_Val(ByVal sender As Object, ByVal e As datagrid.CEventArgs_EditRequested) Handles c_pnlGrid.Event_EditRequested
            ' The edit request is answered by writing the editor into the event args for the body
            ' panel to use.
            e.m_MyEditControl = GetEditControl_Val(e.m_iRow, e.m_sKey)
        End Sub

        Public ReadOnly Property p_bIsResizeAvailable() As Boolean Implements IMyControl.p_bIsResizeAvailable
            Get
                p_bIsResizeAvailable = True
            End Get
        End Property

        Public ReadOnly Property p_iPreferredHeight() As Integer Implements IMyControl.p_iPreferredHeight
            Get
                p_iPreferredHeight = m_iPreferedHeight
            End Get
        End Property

        Public Sub SetValue(ByVal value As Object) Implements IMyControl.SetValue
            gStop()
        End Sub

        Public ReadOnly Property p_Value() As Object Implements IMyControl.p_Value
            Get
                gStop()
            End Get
        End Property

        ''' <summary>
        ''' The control itself serves both as the hosted control and as the focus target.
        ''' </summary>
        Public ReadOnly Property p_control() As System.Windows.Forms.Control Implements IMyControl.p_control
            Get
                p_control = Me
            End Get
        End Property

        ''' <summary>
        ''' Overridable; by default the requested link text is raised through OnLink.
        ''' </summary>
        Protected Overridable Sub Event_LinkRequested(ByVal e As datagrid.CEventArgs_LinkRequested)
            OnLink(New general.CEventArgs_Link(e.m_sLink))
        End Sub

        Protected Sub c_pnlGrid_Event_LinkRequested(ByVal sender As Object, ByVal e As datagrid.CEventArgs_LinkRequested) Handles c_pnlGrid.Event_LinkRequested
            Event_LinkRequested(e)
        End Sub

        Public ReadOnly Property p_FieldSize() As EFormatterSize Implements IMyControl.p_FieldSize
            Get
                p_FieldSize = EFormatterSize.MultiLine
            End Get
        End Property

        ''' <summary>
        ''' Repaints all headers and the body, and recolours the filter row's selection from
        ''' m_bActive, so callers set that flag first.
        ''' </summary>
        Friend Sub RedoPaintwork()
            c_pnlColHeaders.RedoPaintwork()
            c_pnlColHeaders.RedoPaintwork()
            c_pnlRowHeaders.RedoPaintwork()
            c_pnlGrid.Invalidate()
            If Not c_ColFilters Is Nothing Then
                If m_bActive Then
                    c_ColFilters.SetSelectedColor(Color.FromKnownColor(KnownColor.ActiveCaption))
                Else
                    c_ColFilters.SetSelectedColor(k_colorInactiveSelectionBackground)
                End If
            End If
            Invalidate()
        End Sub

        Protected Overrides Sub OnEnter(ByVal e As System.EventArgs)
            ' m_bActive is set before RedoPaintwork because that method picks the filter selection
            ' colour from it. The border is black while the control is entered.
            m_bActive = True
            SetBorder(1, System.Drawing.Color.Black)
            RedoPaintwork()
            MyBase.OnEnter(e)
        End Sub

        Protected Overrides Sub OnLeave(ByVal e As System.EventArgs)
            ' Mirror of OnEnter, with the inactive flag and a light grey border.
            m_bActive = False
            SetBorder(1, System.Drawing.Color.LightGray)
            RedoPaintwork()
            MyBase.OnLeave(e)
        End Sub

        ' 
        ' Set Column Color
        ' 
        Friend Sub SetColColors(ByVal iCol As Integer, ByVal color As System.Drawing.Color)
            ' Header cells get the column colour darkened by factor 0.9; invalid indexes are
            ' ignored.
            If IsValidColIndex(iCol) Then
                c_pnlGrid.p_col(iCol).p_colorBk = color
                c_pnlColHeaders.p_col(iCol).p_colorBk = Darken(color, 0.9)
            End If
        End Sub

        Friend ReadOnly Property p_Col(ByVal Grid As EGrid, ByVal icol As Integer) As CColumn
            Get
                ' Only the body and row-header panels are addressable; any other value hits gStop
                ' and yields Nothing.
                Select Case Grid
                    Case EGrid.Grid
                        Return c_pnlGrid.p_col(icol)
                    Case EGrid.RowHeader
                        Return c_pnlRowHeaders.p_col(icol)
                    Case Else
                        gStop()
                        Return Nothing
                End Select
            End Get
        End Property


        ' 
        ' Synchronised Column Header L/R
        ' 
        Friend Sub SetColumnWidth( _
                            ByVal iCol As Integer _
                            , ByVal iWidth As Integer _
                            , ByVal PartColResizing As EGrid _
                            )
            ' Applies a finished width drag. The three panels are suspended directly, outside the
            ' control's own counter, and resumed with Allways. In the body, a selected column
            ' carries every selected column to the new width inside a nested control-level
            ' suspension, after which the header row height is reviewed. For the row headers,
            ' column 0 takes the width, the panel becomes the column's apparent width plus one
            ' pixel, and a layout pass follows.
            Dim col As CColumn
            Dim iSuspenseLevel As Integer
            Dim colx As CColumn
            c_pnlRowHeaders.SuspendDisplayUpdates()
            c_pnlColHeaders.SuspendDisplayUpdates()
            c_pnlGrid.SuspendDisplayUpdates()
            If PartColResizing = EGrid.Grid Then
                col = p_Col(iCol)
                If Not col Is Nothing Then
                    If col.p_bSelected Then
                        iSuspenseLevel = SuspendDisplayUpdates()
                        For Each colx In GetSelectedCols()
                            c_pnlGrid.SetColumnWidth(colx.m_ind, iWidth)
                        Next colx
                        ResumeDisplayUpdates(iSuspenseLevel)
                    Else
                        c_pnlGrid.SetColumnWidth(iCol, iWidth)
                    End If
                    ReviewColHeaderHeight()
                End If
            ElseIf PartColResizing = EGrid.RowHeader Then
                col = p_Col(PartColResizing, iCol)
                If col IsNot Nothing Then
                    c_pnlRowHeaders.SetColumnWidth(0, iWidth)
                    c_pnlRowHeaders.Width = col(CColumn.EWidthType.Aparrant) + 1
                    RefactorDisplay()
                End If
            Else
                gStop()
            End If
            InvalidateWholeDisplay()
            c_pnlGrid.ResumeDisplayUpdates(EResumeAtZeroPolicy.Allways)
            c_pnlColHeaders.ResumeDisplayUpdates(EResumeAtZeroPolicy.Allways)
            c_pnlRowHeaders.ResumeDisplayUpdates(EResumeAtZeroPolicy.Allways)
        End Sub

        Private Sub c_pnlGrid_Event_ColumnWidthResize(ByVal sender As Object, ByVal e As CEventArgs_ColumnWidthResize) Handles c_pnlGrid.Event_ColumnWidthResize
            ' Drags on the body and on the column headers both resize body columns.
            ColumnResizing(e, EGrid.Grid)
        End Sub

        Private Sub c_pnlColHeaders_Event_ColumnWidthResize(ByVal sender As Object, ByVal e As CEventArgs_ColumnWidthResize) Handles c_pnlColHeaders.Event_ColumnWidthResize
            ColumnResizing(e, EGrid.Grid)
        End Sub

        Private Sub c_pnlRowHeaders_Event_ColumnWidthResize(ByVal sender As Object, ByVal e As CEventArgs_ColumnWidthResize) Handles c_pnlRowHeaders.Event_ColumnWidthResize
            ' Row-header drags resize the header column; finishing the drag also notifies derived
            ' classes, and the control is repainted.
            ColumnResizing(e, EGrid.RowHeader)
            If e.m_ColumnWidthResizePhase = EDragResizePhase.Finish Then
                Event_RowHeaderResizeFinished()
            End If
            Invalidate()
        End Sub

        Private Sub c_pnlRowHeaders_Event_RowHeightResize(ByVal sender As Object, ByVal e As CEventArgs_RowHeightResize) Handles c_pnlRowHeaders.Event_RowHeightResize
            RowResizing(e)
        End Sub

        Public ReadOnly Property p_iNumColumns(ByVal Grid As EGrid) As Integer
            Get
                ' Other grid values hit gStop and return the default 0.
                Select Case Grid
                    Case EGrid.Grid
                        Return c_pnlGrid.p_iNumColumns
                    Case EGrid.RowHeader
                        Return c_pnlRowHeaders.p_iNumColumns
                    Case Else
                        gStop()
                End Select
            End Get
        End Property

        ''' <summary>
        ''' Drag-resizes a row from the row headers. The pointer position is clamped to at least 6
        ''' pixels below the row's top, so a finished height is never below 6. Start records the
        ''' position, and Move shows the divider only after more than one pixel of travel. Finish
        ''' applies the height only when the pointer moved more than one pixel, but always signals
        ''' completion and hides the divider.
        ''' </summary>
        Private Sub RowResizing(ByVal e As CEventArgs_RowHeightResize)
            Dim row As CRow
            Dim irowPixelTop As Integer
            Dim iAtY As Integer
            Dim iNewHeight As Integer
            row = Nothing
            irowPixelTop = 0
            ' With no rows there is no row to size, and every phase does nothing.
            If p_iNumRows > 0 Then
                row = p_Row(e.m_iRow)
                irowPixelTop = row.p_iTop
            End If
            iAtY = e.m_iAtY
            If iAtY < irowPixelTop + 6 Then iAtY = irowPixelTop + 6
            If Not row Is Nothing Then
                Select Case e.m_DragResizePhase
                    Case EDragResizePhase.Start
                        m_iRowHeightDragDownAt = iAtY
                    Case EDragResizePhase.Move
                        If Math.Abs(m_iRowHeightDragDownAt - iAtY) > 1 Then
                            SetHorizontalDeviderCursor(iAtY)
                        End If
                    Case EDragResizePhase.Finish
                        If Math.Abs(m_iRowHeightDragDownAt - iAtY) > 1 Then
                            ' Example: with the row top at 100, pressing at 120 and releasing at
                            ' 150 gives height 50; a release at 103 is clamped to 106, giving 6.
                            iNewHeight = iAtY - irowPixelTop
                            If iNewHeight >= 6 Then
                                Dim iSuspension As Integer
                                iSuspension = SuspendDisplayUpdates
                                SetRowHeight(e.m_iRow, iNewHeight)
                                ' A selected row spreads the new height to every selected row, all
                                ' inside one suspension.
                                If row.m_bSelected Then
                                    Dim selrows As Microsoft.VisualBasic.Collection
                                    Dim bNeverMind As Boolean
                                    selrows = GetSelectedRows()
                                    bNeverMind = False
                                    For Each row In selrows
                                        SetRowHeight(row.p_index, iNewHeight)
                                    Next row
                                End If
                                ResumeDisplayUpdates(iSuspension)
                            End If
                        End If
                        Event_RowResizeFinished()
                        SetHorizontalDeviderCursor(-1)
                End Select
            End If
        End Sub

        ''' <summary>
        ''' Column counterpart of RowResizing, with a 20-pixel minimum measured from the column's
        ''' rendered left edge. There is no travel threshold: Start and Move just move the divider,
        ''' and Finish always resizes. Example: a left edge at 50 and a release at 130 give width
        ''' 80; a release at 60 is clamped to 70, giving 20.
        ''' </summary>
        Private Sub ColumnResizing(ByVal e As CEventArgs_ColumnWidthResize, ByVal PartColResizing As EGrid)
            Dim col As CColumn
            Dim irowPixelTop As Integer
            Dim iAtX As Integer
            Dim iNewWidth As Integer
            col = Nothing
            irowPixelTop = 0
            If Me.p_iNumColumns(PartColResizing) > 0 Then
                Select Case PartColResizing
                    Case EGrid.Grid
                        col = Me.p_col(e.m_iCol)
                    Case EGrid.RowHeader
                        col = c_pnlRowHeaders.p_col(e.m_iCol)
                End Select
                irowPixelTop = col.m_iRenderedLeft
            End If
            iAtX = e.m_iAtX
            If iAtX < irowPixelTop + 20 Then iAtX = irowPixelTop + 20
            If Not col Is Nothing Then
                Select Case e.m_ColumnWidthResizePhase
                    Case EDragResizePhase.Start
                        SetVerticalDeviderCursor(iAtX, PartColResizing)
                    Case EDragResizePhase.Move
                        SetVerticalDeviderCursor(iAtX, PartColResizing)
                    Case EDragResizePhase.Finish
                        iNewWidth = iAtX - irowPixelTop
                        If iNewWidth >= 20 Then
                            SetColumnWidth(e.m_iCol, iNewWidth, PartColResizing)
                        End If
                        SetVerticalDeviderCursor(-1, PartColResizing)
                        Event_ColumnResizeFinished()
                End Select
            End If
        End Sub

        Private Sub SetHorizontalDeviderCursor(ByVal iAtY As Integer)
            ' Row dividers are shown at the same y in the row headers and in the body.
            c_pnlRowHeaders.SetHorizontalDeviderCursor(iAtY)
            c_pnlGrid.SetHorizontalDeviderCursor(iAtY)
        End Sub

        ''' <summary>
        ''' -1 hides the divider. For body columns, the headers and the body show it at the same x.
        ''' For the row-header column, the divider appears in the row-header panel while x lies
        ''' inside it, otherwise in the body shifted left by the panel's width: with an 80-pixel
        ''' panel, x 95 becomes 15 in the body.
        ''' </summary>
        Private Sub SetVerticalDeviderCursor(ByVal iAtX As Integer, ByVal PartColResizing As EGrid)
            If PartColResizing = EGrid.Grid Then
                c_pnlColHeaders.SetVerticalDeviderCursor(iAtX)
                c_pnlGrid.SetVerticalDeviderCursor(iAtX)
            ElseIf PartColResizing = EGrid.RowHeader Then
                If iAtX = -1 Then
                    c_pnlRowHeaders.SetVerticalDeviderCursor(-1)
                    c_pnlGrid.SetVerticalDeviderCursor(-1)
                ElseIf iAtX < c_pnlRowHeaders.Width Then
                    c_pnlRowHeaders.SetVerticalDeviderCursor(iAtX)
                    c_pnlGrid.SetVerticalDeviderCursor(-1)
                Else
                    c_pnlRowHeaders.SetVerticalDeviderCursor(-1)
                    c_pnlGrid.SetVerticalDeviderCursor(iAtX - c_pnlRowHeaders.Width)
                End If
            Else
                gStop()
            End If
        End Sub

        '
        ' M Y   C o n t r o l
        ' 
        Public Sub ProtectCurrentValue() Implements IMyControl.ProtectCurrentValue
        End Sub

        Public Sub ReinstateProtectedValue() Implements IMyControl.ReinstateProtectedValue
        End Sub

        Public Overridable Overloads Sub Event_GotOverallFocus()
        End Sub

        Public Overridable Overloads Sub Event_LostOverallFocus()
        End Sub

        ''' <summary>
        ''' Counts nested focus entries. Only the step from 0 to 1 raises Event_GotOverallFocus, and
        ''' each increment must be matched by DecOverallFocusCount.
        ''' </summary>
        Friend Sub IncOverallFocusCount()
            m_iOverallFocusCount += 1
            If m_iOverallFocusCount = 1 Then
                Event_GotOverallFocus()
            End If
        End Sub

        ''' <summary>
        ''' Only the step back to 0 raises Event_LostOverallFocus; a decrement from 0 goes to -1 and
        ''' raises nothing.
        ''' </summary>
        Friend Sub DecOverallFocusCount()
            m_iOverallFocusCount -= 1
            If m_iOverallFocusCount = 0 Then
                Event_LostOverallFocus()
            End If
        End Sub

        Friend ReadOnly Property p_bOverallFocus() As Boolean
            Get
                ' True while at least one focus entry is outstanding.
                p_bOverallFocus = m_iOverallFocusCount > 0
            End Get
        End Property

        Protected Overrides Sub OnGotFocus(ByVal e As System.EventArgs)
            MyBase.OnGotFocus(e)
        End Sub

        Protected Overrides Sub OnLostFocus(ByVal e As System.EventArgs)
            MyBase.OnLostFocus(e)
        End Sub

        Public ReadOnly Property p_controlFocusTarget() As System.Windows.Forms.Control Implements IMyControl.p_controlFocusTarget
            Get
                p_controlFocusTarget = Me
            End Get
        End Property

    End Class

End Namespace
