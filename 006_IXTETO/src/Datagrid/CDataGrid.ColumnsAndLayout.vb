' Hosts a grid made of a data panel, a column-header panel, a row-header panel, optional column
' filters and two scroll bars, and keeps their contents and layout in step. Editing calls (adding,
' deleting, clearing, relabelling columns and rows) change each panel in turn. They are wrapped in
' SuspendDisplayUpdates/ResumeDisplayUpdates so that the layout pass in Do_RefactorDisplay runs
' once at the end instead of after every change. Do_RefactorDisplay decides which scroll bars
' show, sizes and places every panel, and turns the scroll values into the offset of the movable
' data. Scroll-bar, resize, drag-drop and selection-drag events feed back into that layout or into
' the selection state, and overridable Event_ hooks let subclasses react.
Option Explicit On


Imports IXTETO.GenericUI
Namespace Datagrid
Partial Friend MustInherit Class CDataGrid
    Inherits CSelectable
    Implements UI_Commands.ICmdHandler
    Implements UI_General.IMyControl
    Implements general.IPrintable

    ''' <summary>
    ''' Tries the move once. If there is no readable session, it opens a read session, re-checks
    ''' validity and retries inside it, then closes the session. A failure to close turns any result
    ''' into GeneralFailure. The try-result is converted to an open-result only at the end.
    ''' </summary>
    Friend Function Cmd_MoveRow_Validator(ByVal direction As EMoveRowDirection) As general.EOpenResult
        Dim tor As general.ETryOpenResult = Me.TryMoveRow(direction)
        If tor = general.ETryOpenResult.NoReadableSession Then
            Dim id As Integer = Me.m_SessionManager.StartReadSession_att
            ' The session id is mapped to a try-result, so a failed session start falls through
            ' unchanged and the session is neither used nor ended.
            tor = general.modSession.idSessionToTor(id)
            If tor = general.ETryOpenResult.OK Then
                If Me.p_bIsVallid() Then
                    tor = Me.TryMoveRow(direction)
                Else
                    tor = general.ETryOpenResult.GeneralFailure
                End If
                If Not Me.m_SessionManager.EndReadSession_att(id) Then
                    tor = IXTETO.general.ETryOpenResult.GeneralFailure
                End If
            End If
        End If
        Return general.modGeneral.TorToEor(tor)
    End Function

    ''' <summary>
    ''' Copies the four grid-line and header flags from a saved view into this grid.
    ''' PopulateGenericGridView is the exact inverse, so a view written by one can be restored by
    ''' the other.
    ''' </summary>
    Friend Sub SetGenericGridView(ByVal v As CView_Grid)
        With v
            Me.p_bVGridLines = .m_bVGridLines
            Me.p_bHGridLines = .m_bHGridLines
            Me.p_bColHeaders = .m_bColHeaders
            Me.p_bRowHeaders = .m_bRowHeaders
        End With
    End Sub
    Friend Sub PopulateGenericGridView(ByVal v As CView_Grid)
        With v
            .m_bVGridLines = Me.p_bVGridLines
            .m_bHGridLines = Me.p_bHGridLines
            .m_bColHeaders = Me.p_bColHeaders
            .m_bRowHeaders = Me.p_bRowHeaders
        End With
    End Sub
    ''' <summary>
    ''' Display updates are suspended around the loop, so removing many rows causes one deferred
    ''' layout pass instead of one per row.
    ''' </summary>
    Friend Sub DeleteRows(ByVal zRows As Collection)
        Dim row As CRow
        Dim nSup As Integer
        ' nSup is the token returned by the suspend call and must be handed back to
        ' ResumeDisplayUpdates to balance it.
        nSup = Me.SuspendDisplayUpdates()
        For Each row In zRows
            DeleteRow(row.p_index)
        Next
        Me.ResumeDisplayUpdates(nSup, IXTETO.general.EResumeAtZeroPolicy.IfMissed)
    End Sub
    Friend Sub DeleteColumns(ByVal zCols As Collection)
        Dim col As CColumn
        Dim nSup As Integer
        nSup = Me.SuspendDisplayUpdates()
        For Each col In zCols
            DeleteColumn(col.m_ind)
        Next
        Me.ResumeDisplayUpdates(nSup, IXTETO.general.EResumeAtZeroPolicy.IfMissed)
    End Sub
    ''' <summary>
    ''' Removes the column identified by its permanent id from the filters, the header panel and the
    ''' data panel. An unknown id does nothing apart from the suspend/resume pair.
    ''' </summary>
    Friend Sub DeleteColumn(ByVal sidPermanent As String)
        Dim col As CColumn
        Dim nSup As Integer
        nSup = Me.SuspendDisplayUpdates()
        col = Me.p_Col(sidPermanent)
        If Not col Is Nothing Then
            ' Selections are cleared first, so no selection can refer to the column being removed.
            ClearSelections()
            If Not Me.c_ColFilters Is Nothing Then Me.c_ColFilters.RemoveColumn(sidPermanent)
            Me.c_pnlColHeaders.DeleteColumn(sidPermanent)
            Me.c_pnlGrid.DeleteColumn(sidPermanent)
        End If
        Me.ResumeDisplayUpdates(nSup, IXTETO.general.EResumeAtZeroPolicy.IfMissed)
    End Sub
    ''' <summary>
    ''' Resolves the position to the column's permanent id and delegates, so both overloads go
    ''' through the same removal path. An out-of-range index is ignored.
    ''' </summary>
    Friend Sub DeleteColumn(ByVal iCol As Integer)
        Dim col As CColumn = Me.p_Col(iCol)
        If Not col Is Nothing Then Me.DeleteColumn(col.p_sidPermanent)
    End Sub
    ''' <summary>
    ''' Row labels live in column 0 of the row-header panel. An invalid row index is silently
    ''' skipped.
    ''' </summary>
    Friend Sub SetRowLabel_Ignores(ByVal iRow As Integer, ByVal sLabel As String)
        If Me.IsValidRowIndex(iRow) Then
            Me.c_pnlRowHeaders.SetCellValue_Try(iRow, 0, sLabel)
        End If
    End Sub
    ''' <summary>
    ''' The header cell's text and the m_sLabel of both the header column and the data column are
    ''' all set, so the three copies of the label stay equal. Invalid indexes are skipped.
    ''' </summary>
    Friend Sub SetColumnLabel_Ignores(ByVal iCol As Integer, ByVal sLabel As String)
        If Me.IsValidColIndex(iCol) Then
            Dim tor As general.ETryOpenResult = Me.c_pnlColHeaders.SetCellValue_Try(0, iCol, sLabel)
            Me.c_pnlColHeaders.p_col(iCol).m_sLabel = sLabel
            Me.c_pnlGrid.p_col(iCol).m_sLabel = sLabel
            IXTETO.general.gAssert(tor = general.ETryOpenResult.OK, "")
        End If
    End Sub
    ''' <summary>
    ''' Reads row 0 of the header panel for the column. It returns "" for an invalid index or an
    ''' empty cell value.
    ''' </summary>
    Friend Function GetColumnHeaderText(ByVal iCol As Integer) As String
        If Me.IsValidColIndex(iCol) Then
            Dim ov As Object = Me.c_pnlColHeaders.p_Cell(iCol, 0).p_value
            If Not ov Is Nothing Then Return ov.ToString
        End If
        Return ""
    End Function
    ''' <summary>
    ''' Writes into the same header cell as SetColumnLabel_Ignores, replacing the visible header
    ''' text, but leaves both columns' m_sLabel unchanged.
    ''' </summary>
    Friend Sub SetColumnMarker(ByVal iCol As Integer, ByVal sMarker As String)
        If Me.IsValidColIndex(iCol) Then
            Dim tor As general.ETryOpenResult = Me.c_pnlColHeaders.SetCellValue_Try(0, iCol, sMarker)
            general.gAssert(tor = general.ETryOpenResult.OK, "")
        End If
    End Sub

    ''' <summary>
    ''' -1 in both drag bounds marks that no mouse drag range is recorded. Every clear operation
    ''' resets them, so stale bounds cannot point at removed rows or columns.
    ''' </summary>
    Private Sub ClearMouseMovementIndicators()
        Me.m_iDragTop = -1
        Me.m_iDragBot = -1
    End Sub
    ''' <summary>
    ''' Empties the data panel, the column headers, the row headers and the filters, after closing
    ''' any open cell editor.
    ''' </summary>
    Public Sub ClearAll()
        Dim nSup As Integer = Me.SuspendDisplayUpdates
        Me.ClearEditControl()
        Me.c_pnlGrid.ClearAll()
        Me.c_pnlColHeaders.ClearColumns()
        Me.c_pnlRowHeaders.ClearRows()
        If Not Me.c_ColFilters Is Nothing Then Me.c_ColFilters.ClearColumns()
        Me.ClearMouseMovementIndicators()
        Me.ResumeDisplayUpdates(nSup, IXTETO.general.EResumeAtZeroPolicy.IfMissed)
    End Sub

    ''' <summary>
    ''' The hook runs before display updates are suspended and before anything is removed, so
    ''' overrides still see the old columns. Rows and row headers are kept.
    ''' </summary>
    Public Sub ClearColumns()
        Me.Event_ColumnsAboutTobCleared()
        Dim n As Integer = Me.SuspendDisplayUpdates()
        If Not Me.c_ColFilters Is Nothing Then Me.c_ColFilters.ClearColumns()
        Me.c_pnlGrid.ClearColumns()
        Me.c_pnlColHeaders.ClearColumns()
        Me.ClearMouseMovementIndicators()
        Me.ResumeDisplayUpdates(n, IXTETO.general.EResumeAtZeroPolicy.IfMissed)
    End Sub
    Public Overridable Sub Event_ColumnsAboutTobCleared()
    End Sub
    ''' <summary>
    ''' Removes rows from the data panel and the row headers only. Columns and filters are kept.
    ''' </summary>
    Public Overridable Sub ClearRows()
        Dim nSup As Integer = Me.SuspendDisplayUpdates()
        Me.c_pnlGrid.ClearRows()
        Me.c_pnlRowHeaders.ClearRows()
        Me.ClearMouseMovementIndicators()
        Me.ResumeDisplayUpdates(nSup, IXTETO.general.EResumeAtZeroPolicy.IfMissed)
    End Sub
    ''' <summary>
    ''' Factory used by the label-based AddColumn_Ignores. Subclasses override it to build their own
    ''' column type. The context argument is not used by this base version.
    ''' </summary>
    Friend Overridable Function MakeNewColumn(ByVal skey As String, ByVal idPermanent As Integer, ByVal coldesc As CColDesc, ByVal context As Object) As CColumn
        Return New CColumn(skey, coldesc, idPermanent)
    End Function
    Public Overridable ReadOnly Property p_bIsSortable() As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Index -2 appends after the last non-minimized column. Index -1, or any index at or past the
    ''' column count, appends at the end. For example, with 5 columns an index of 9 becomes 5. Any
    ''' other index is used as given.
    ''' </summary>
    Friend Function AddColumn_Ignores(ByVal col As CColumn, ByVal index As Integer) As CColumn

        Dim skey As String = col.p_sidPermanent

        If index = -2 Then
            index = Me.GetLastNonMinimizedColumnIndex() + 1
        ElseIf index = -1 Or index >= Me.c_pnlColHeaders.m_zColumns.Count Then
            index = Me.c_pnlColHeaders.m_zColumns.Count
        End If
        ' The header column is always read-only with a multi-line text formatter. It gets a sort
        ' button only when p_bIsSortable is true.
        Dim flags As EColDescFlags = EColDescFlags.None
        If Me.p_bIsSortable Then flags = flags Or EColDescFlags.SortButton
        Dim colHdr As CColumn = c_pnlColHeaders.AddColumn(col.m_sLabel, col.p_sHeader, col.p_idPermanent, New CColDesc(EEditOptions.OnlyRead, New general.CFormatter_str(general.ETextControlSize.MultiLine, "", 64), flags), index)
        ' The header panel is expected to hold exactly one row, which is the row that all
        ' header-text reads and writes address as row 0.
        IXTETO.general.gAssert(Me.c_pnlColHeaders.m_iNumRows = 1, "")
        ' Width and minimized state are copied so the header column lines up with the data column
        ' added below at the same index.
        colHdr(CColumn.EWidthType.Aparrant) = col(CColumn.EWidthType.Aparrant)
        colHdr.p_bIsMinized = col.p_bIsMinized
        ' Renderers must exist before the header text is set on the new column.
        c_pnlColHeaders.EnsureRenderers()
        Dim tor As general.ETryOpenResult = Me.c_pnlColHeaders.SetCellValue_Try(0, colHdr.m_ind, col.p_sHeader)
        general.gAssert(tor = general.ETryOpenResult.OK, "")
        Me.c_pnlColHeaders.Reformat()
        ' The data panel receives the caller's column object itself, while the header panel holds
        ' its own separate column object.
        Me.c_pnlGrid.AddColumn(col, index)

        If Not Me.c_ColFilters Is Nothing Then Me.c_ColFilters.InsertColumn(col)
        ' Relayout is deferred to the next resume when the caller has suspended display updates.
        Me.RefactorDisplay()
        Me.Event_ColumnAdded(col)
        Return col
    End Function
    Public Overridable Sub Event_ColumnAdded(ByVal col As CColumn)
    End Sub

    ''' <summary>
    ''' Builds a column through MakeNewColumn, marks it minimized when requested, and inserts it
    ''' through the overload above. Index defaults to -1, which appends at the end.
    ''' </summary>
    Friend Function AddColumn_Ignores(ByVal sLabel As String, _
        ByVal context As Object, _
        ByVal idPermanent As Integer, _
        ByVal cdesc As datagrid.CColDesc, _
        ByVal Minimized As UI_Page.EMinimizedState, Optional ByVal index As Integer = -1) As CColumn
        Dim res = Me.MakeNewColumn(sLabel, idPermanent, cdesc, context)
        res.p_bIsMinized = (Minimized = UI_Page.EMinimizedState.Minimized)
        Me.AddColumn_Ignores(res, index)
        Return res
    End Function
    Friend Sub SetReadonly(ByVal bReadonly As Boolean)
        Me.c_pnlGrid.p_bReadonly = bReadonly
    End Sub
    ''' <summary>
    ''' Row headers are deleted at the same index as the data row so that the two panels keep
    ''' matching row positions. The selected-row list is then rebuilt.
    ''' </summary>
    Friend Overridable Sub DeleteRow(ByVal index As Integer)
        Me.c_pnlGrid.DeleteRow(index)
        Me.c_pnlRowHeaders.DeleteRow(index)
        Me.UpdateSelectedRowList()
    End Sub
    ''' <returns>
    ''' if the position of the grid changed
    ''' </returns>
    ''' <remarks>
    ''' if the display is currently suspended:  we will mark us as missed
    ''' </remarks>
    Protected Function RefactorDisplay() As Boolean
        ' Stays False when the layout is deferred, because no position has changed yet.
        Dim tor As Boolean = False
        If Not Me.p_bIsDisplayUpdateSuspended Then
            tor = Me.Do_RefactorDisplay()
        Else
            m_bMissedDisplayRefactor = True
        End If
        Return tor
    End Function

    Public ReadOnly Property p_iMovableDataWidth() As Integer
        Get
            Return Me.c_pnlGrid.m_iMoveableDataWidth
        End Get
    End Property
    Public ReadOnly Property p_iFrozenDataWidth() As Integer
        Get
            Return Me.c_pnlGrid.m_iFrozenRight
        End Get
    End Property
    Public Property p_iVScrollOverhead() As Integer
        Get
            Return Me.m_iVScrollOverhead
        End Get
        Set(ByVal Value As Integer)
            Me.m_iVScrollOverhead = Value
        End Set
    End Property
    ''' <summary>
    ''' Filters take part in layout only when they exist and the grid is drawn on screen. In print
    ''' style the filter strip gets no space.
    ''' </summary>
    Private ReadOnly Property p_bColFiltersFactorable() As Boolean
        Get
            Return Not Me.c_ColFilters Is Nothing _
                And Me.p_DisplayStyle = UI_General.EDisplayStyle.Screen
        End Get
    End Property

    ''' <summary>
    ''' Each of these two methods forwards to all three panels. The null check on the data panel
    ''' guards calls made before the panels exist.
    ''' </summary>
    Public Sub RedoColumnPositions()
        If Not Me.c_pnlGrid Is Nothing Then
            Me.c_pnlColHeaders.RedoColumnPositions()
            Me.c_pnlRowHeaders.RedoColumnPositions()
            Me.c_pnlGrid.RedoColumnPositions()
        End If
    End Sub
    Public Sub RedoPartialGridWidths()
        If Not Me.c_pnlGrid Is Nothing Then
            Me.c_pnlColHeaders.RedoPartialGridWidths()
            Me.c_pnlRowHeaders.RedoPartialGridWidths()
            Me.c_pnlGrid.RedoPartialGridWidths()
        End If
    End Sub
    ''' <summary>
    ''' Hook that lets subclasses lay out their own controls before the grid. The starting value of
    ''' 4 is passed by reference.
    ''' </summary>
    Protected Overridable Sub DoPreRefactoring(ByRef iRight As Integer)
    End Sub

    ''' <summary>
    ''' Setting either scroll property also shows or hides the scroll-bar control itself. The stored
    ''' flag and the control's visibility therefore always change together.
    ''' </summary>
    Public Property p_bScrollVisible_V() As Boolean
        Get
            Return Me.m_bScrollVisible_V
        End Get
        Set(ByVal Value As Boolean)
            Me.m_bScrollVisible_V = Value
            Me.c_vscrl.Visible = Value
        End Set
    End Property
    Public Property p_bScrollVisible_H() As Boolean
        Get
            Return Me.m_bScrollVisible_H
        End Get
        Set(ByVal Value As Boolean)
            Me.m_bScrollVisible_H = Value
            Me.c_hscrl.Visible = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns True when the top-left of the movable data moved, or True when the data panel does
    ''' not exist yet.
    ''' </summary>
    Protected Function Do_RefactorDisplay() As Boolean
        'If you have redone the whole display, then return 
        '  false:  means you may not have to redo things 
        Dim bDiff As Boolean = True

        If Not Me.c_pnlGrid Is Nothing Then
            Dim nRight As Integer = 4
            Me.DoPreRefactoring(nRight) 'this chews up the height of other controls, leaving
            '  room for the grid

            'We get a recursion unless we
            'lift the status of the scroll control now.  Otherwise, 
            'layout the grid and frozen area will cause the recursion

            Dim bVScrollVisible As Boolean = Me.p_bScrollVisible_V
            Dim bHScrollVisible As Boolean = Me.p_bScrollVisible_H

            ' Frozen columns are settled and partial widths recomputed first, because the widths
            ' read below depend on them.
            Me.RationalizeFrozenColumns()


            Me.RedoPartialGridWidths()

            Dim iRawDataHeight As Integer 'height of data, w/o scrolling 
            Dim iPreferedDataHeight As Integer 'height of data, w/o scrolling 

            ' Height that all rows need, plus the configured vertical-scroll overhead.
            iRawDataHeight = Me.c_pnlGrid.p_iDataHeight + p_iVScrollOverhead

            ' Cleared here because this pass does the refactor that a suspended RefactorDisplay
            ' call had recorded as missed.
            Me.m_bMissedDisplayRefactor = False

            iPreferedDataHeight = iRawDataHeight

            Dim iOptionalDataWidth As Integer
            Dim iPreferedOptionalDataWidth As Integer

            iOptionalDataWidth = Me.p_iMovableDataWidth
            ' The horizontal overhead is counted in the width the movable data wants, so the
            ' scroll range and the scroll-needed tests include it.
            iPreferedOptionalDataWidth = Me.p_iMovableDataWidth + Me.m_iHScrollOverhead

            Dim iHColHeight As Integer = (Me.c_pnlColHeaders.p_iDataHeight)
            ' If the header panel has no height, one automatic row height is used instead, so the
            ' space still reserved for headers is never zero.
            If iHColHeight = 0 Then iHColHeight = Me.c_pnlColHeaders.p_iAutoRowHeight 'if the ColHeaders are not showing, 
            '  pretend we have a row height for sizing purposes
            Dim iVGap As Integer = Me.p_VGap
            ' iVGap becomes the height left for the data once headers and filters are taken off.
            ' iHGap and iData_HGap become the widths left for all columns and for the movable
            ' columns.
            If Me.m_bColHeaders Then iVGap -= iHColHeight
            If Me.p_bColFiltersFactorable Then iVGap -= Me.c_ColFilters.p_iPreferedHeight

            Dim iHGap As Integer = Me.p_HGap
            If Me.m_bRowHeaders Then iHGap -= Me.c_pnlRowHeaders.Width
            Dim iData_HGap As Integer = iHGap - Me.p_iFrozenDataWidth

            ' Judged before any vertical bar width is subtracted. It is used only for the
            ' preferred-height sum at the end.
            Dim bHScrollNeeded As Boolean = (iData_HGap < iPreferedOptionalDataWidth)
            ' The vertical bar is decided first, and its width is taken from both horizontal gaps.
            ' The horizontal bar is then judged against the narrower space.
            If Me.m_bVScroll Then
                If iPreferedDataHeight > iVGap And Me.p_DisplayStyle = UI_General.EDisplayStyle.Screen Then
                    Me.p_bScrollVisible_V = True
                    iHGap -= Me.c_vscrl.Size.Width
                    iData_HGap -= Me.c_vscrl.Size.Width
                Else
                    Me.p_bScrollVisible_V = False
                End If
            Else
                Me.p_bScrollVisible_V = False
            End If
            If Me.m_bHScroll Then
                ' The horizontal bar needs a positive data gap. When it shows, its height is taken
                ' from the vertical gap.
                If iPreferedOptionalDataWidth > iData_HGap And Me.p_DisplayStyle = UI_General.EDisplayStyle.Screen And iData_HGap > 0 Then
                    Me.p_bScrollVisible_H = True
                    iVGap -= Me.c_hscrl.Size.Height
                Else
                    Me.p_bScrollVisible_H = False
                End If
            End If

            ' Second vertical check: a newly shown horizontal bar can make rows that fitted stop
            ' fitting. Example: gap 200 and data 190 shows no vertical bar; a 17-pixel horizontal
            ' bar leaves 183, so the vertical bar appears now.
            If Me.m_bVScroll AndAlso Not Me.p_bScrollVisible_V Then
                If iPreferedDataHeight > iVGap And Me.p_DisplayStyle = UI_General.EDisplayStyle.Screen Then
                    Me.p_bScrollVisible_V = True
                    iHGap -= Me.c_vscrl.Size.Width
                    iData_HGap -= Me.c_vscrl.Size.Width
                Else
                    Me.p_bScrollVisible_V = False
                End If
            End If

            ' From here on, iLeft and iTop act as running cursors. Each block is placed at the
            ' cursor, and then the cursor moves past it.
            Dim iLeft As Integer = Me.p_LeftEdge
            Dim ptColHeadersTLLocation As New Point
            Dim ptColFiltersTLLocation As New Point
            Dim ptGridTLLocation As New Point
            Dim ptPseudoRowhdrsTLLocation As New Point
            Dim ptGridMoveData As New Point
            Dim ptVScrollTLLocation As New Point
            Dim ptHScrollTLLocation As New Point


            ptPseudoRowhdrsTLLocation.X = iLeft
            ptHScrollTLLocation.X = iLeft


            Dim ptDataSize As New Size
            Dim ptPseudoRowhdrsSize As New Size
            Dim ptColHeadersSize As New Size 'of data beyond what is visible (when scroll shows)
            Dim ptColFiltersSize As New Size
            Dim ptHScrollSize As New Size
            Dim ptVScrollSize As New Size

            ptPseudoRowhdrsSize.Width = Me.c_pnlRowHeaders.Width
            If Me.m_bRowHeaders Then iLeft += Me.c_pnlRowHeaders.Width

            ptColFiltersTLLocation.X = iLeft
            ptColHeadersTLLocation.X = iLeft

            ptGridTLLocation.X = iLeft
            ptColFiltersSize.Width = iHGap
            ptColHeadersSize.Width = iHGap
            ptDataSize.Width = iHGap

            iLeft += iHGap
            ptVScrollTLLocation.X = iLeft 'needed below for setting vscroll location 
            ' The horizontal bar runs from the left edge to the start of the vertical bar, under
            ' the row headers as well.
            ptHScrollSize.Width = iLeft 'needed below for setting hscroll size 
            ptVScrollSize.Width = Me.c_vscrl.Width

            Dim iTop As Integer = Me.p_TopEdge
            ptColHeadersTLLocation.Y = iTop
            ptVScrollTLLocation.Y = iTop

            ptColHeadersSize.Height = iHColHeight
            If Me.m_bColHeaders Then iTop += iHColHeight

            If Me.p_bColFiltersFactorable Then
                ptColFiltersTLLocation.Y = iTop
                ptColFiltersSize.Height = Me.c_ColFilters.p_iPreferedHeight
                iTop += ptColFiltersSize.Height
            End If

            ptGridTLLocation.Y = iTop
            ptPseudoRowhdrsTLLocation.Y = iTop

            ptDataSize.Height = iVGap
            ptPseudoRowhdrsSize.Height = iVGap
            iTop += iVGap

            ' The vertical bar runs from the top edge to the bottom of the data area, beside the
            ' headers and filters as well.
            ptVScrollSize.Height = iTop 'for setting vscroll location below

            ptHScrollTLLocation.Y = iTop 'used in setting hscroll location below

            ptHScrollSize.Height = Me.c_hscrl.Height

            Me.c_hscrl.Location = ptHScrollTLLocation
            Me.c_hscrl.Size = ptHScrollSize


            Me.c_vscrl.Location = ptVScrollTLLocation
            Me.c_vscrl.Size = ptVScrollSize
            ' A bar that has just appeared or disappeared starts again from 0, so no scroll
            ' position is kept from the old layout.
            If bHScrollVisible <> Me.p_bScrollVisible_H Then
                Me.c_hscrl.Value = 0
            End If
            ' When all columns fit, or when printing, the movable data starts right after the
            ' frozen columns. Otherwise it is shifted left by the scroll offset. Example: frozen
            ' right edge 120 and scroll value 50 give X = 70.
            If iPreferedOptionalDataWidth <= iData_HGap Or Me.p_DisplayStyle = UI_General.EDisplayStyle.Print Then
                ptGridMoveData.X = Me.c_pnlGrid.m_iFrozenRight
            Else
                ptGridMoveData.X = Me.c_pnlGrid.m_iFrozenRight - CInt((Me.c_hscrl.Value - Me.c_hscrl.Minimum) / 1)
            End If
            Me.m_iLastHVal = c_hscrl.Value


            If bVScrollVisible <> Me.p_bScrollVisible_V Then
                Me.c_vscrl.Value = 0
            End If

            ' Data that fits stays at the top. Otherwise the vertical scroll value moves it up by
            ' that many pixels.
            If iPreferedDataHeight <= ptDataSize.Height Then
                ptGridMoveData.Y = 0
            Else
                ptGridMoveData.Y = -Me.c_vscrl.Value
            End If

            ' Location, size and data offset are set while the panel's own updates are suspended,
            ' so it redraws once with all three.
            Me.c_pnlGrid.SuspendDisplayUpdates()
            Me.c_pnlGrid.Location = ptGridTLLocation
            Me.c_pnlGrid.Size = ptDataSize
            Me.c_pnlGrid.p_ptMoveableDataTL = ptGridMoveData
            Me.c_pnlGrid.ResumeDisplayUpdates(IXTETO.general.EResumeAtZeroPolicy.IfMissed)
            ' The result compares the new data offset with the offset stored by the previous pass.
            bDiff = (Me.m_ptTLLast.X <> ptGridMoveData.X) Or (Me.m_ptTLLast.Y <> ptGridMoveData.Y)
            Me.m_ptTLLast.X = ptGridMoveData.X
            Me.m_ptTLLast.Y = ptGridMoveData.Y

            Me.c_pnlRowHeaders.SuspendDisplayUpdates()
            Me.c_pnlRowHeaders.Location = ptPseudoRowhdrsTLLocation
            Me.c_pnlRowHeaders.Size = ptPseudoRowhdrsSize
            ' Row headers follow the data vertically only. Column headers and filters, set up
            ' next, follow it horizontally only.
            Me.c_pnlRowHeaders.p_ptMoveableDataTL = New Point(0, ptGridMoveData.Y)
            Me.c_pnlRowHeaders.ResumeDisplayUpdates(IXTETO.general.EResumeAtZeroPolicy.IfMissed)

            ' Y is zeroed so the column headers and filters keep the horizontal offset but never
            ' scroll vertically.
            ptGridMoveData.Y = 0

            Me.c_pnlColHeaders.SuspendDisplayUpdates()
            Me.c_pnlColHeaders.Location = ptColHeadersTLLocation
            Me.c_pnlColHeaders.Size = ptColHeadersSize
            Me.c_pnlColHeaders.p_ptMoveableDataTL = ptGridMoveData
            Me.c_pnlColHeaders.ResumeDisplayUpdates(IXTETO.general.EResumeAtZeroPolicy.IfMissed)

            If Not Me.c_ColFilters Is Nothing Then
                Me.c_ColFilters.Location = ptColFiltersTLLocation
                Me.c_ColFilters.Size = ptColFiltersSize
                Me.c_ColFilters.SetDataPositions(Me.c_pnlGrid.m_zColumns, Me.p_iFrozenDataWidth, ptGridMoveData.X)
            End If
            
            ' The preferred height is the full data height, plus the headers, plus whatever this
            ' control has outside the gap, plus the horizontal bar and filters when they apply.
            ' Listeners are notified only when the value changes.
            Dim iprevPrefH As Integer = Me.m_iPreferedHeight
            Me.m_iPreferedHeight = iPreferedDataHeight
            If Me.m_bColHeaders Then m_iPreferedHeight += Me.c_pnlColHeaders.Height
            Me.m_iPreferedHeight += Me.Height - Me.p_VGap
            If bHScrollNeeded And Me.p_DisplayStyle = UI_General.EDisplayStyle.Screen Then
                Me.m_iPreferedHeight += Me.c_hscrl.Height
            End If
            If Me.p_bColFiltersFactorable Then Me.m_iPreferedHeight += Me.c_ColFilters.Height
            If Not (iprevPrefH = Me.m_iPreferedHeight) Then Me.OnPreferredHeightChanged(New EventArgs)
            ' The scroll range is the preferred width and one page is the visible movable width.
            ' SmallChange is a fifth of the range and is converted to a whole number.
            If iPreferedOptionalDataWidth > iData_HGap And iData_HGap > 0 AndAlso Me.c_pnlGrid.Width > 0 Then
                Me.c_hscrl.Minimum = 0
                Me.c_hscrl.LargeChange = iData_HGap
                Me.c_hscrl.Maximum = iPreferedOptionalDataWidth
                Me.c_hscrl.SmallChange = iPreferedOptionalDataWidth / 5
            End If
            ' Clamping keeps the last page flush with the end of the data after the range shrinks.
            ' The vertical bar is clamped the same way below.
            If Me.c_hscrl.Value > Me.c_hscrl.Maximum - Me.c_hscrl.LargeChange Then Me.c_hscrl.Value = Me.c_hscrl.Maximum - Me.c_hscrl.LargeChange
            ' The vertical page is the data panel's height, and one step is the header panel's
            ' automatic row height.
            If iPreferedDataHeight > Me.c_pnlGrid.Height AndAlso Me.c_pnlGrid.Height > 0 Then
                Me.c_vscrl.Minimum = 0
                Me.c_vscrl.Maximum = iPreferedDataHeight
                Me.c_vscrl.LargeChange = Me.c_pnlGrid.Height
                Me.c_vscrl.SmallChange = c_pnlColHeaders.p_iAutoRowHeight
            End If
            If Me.c_vscrl.Value > Me.c_vscrl.Maximum - Me.c_vscrl.LargeChange Then Me.c_vscrl.Value = Me.c_vscrl.Maximum - Me.c_vscrl.LargeChange

            Me.RedoColumnPositions()
            Me.c_pnlGrid.Event_DisplayRefactored()
            Me.Reformat()
        End If


        Return bDiff

    End Function

    Public Sub ReformatFloatingControls()
        Me.c_pnlGrid.ReformatFloatingControls()
    End Sub
    Public ReadOnly Property p_iUnfrozenDisplayWidth() As Integer
        Get
            Return Me.c_pnlGrid.p_iUnfrozenDisplayWidth
        End Get
    End Property
    ''' <summary>
    ''' Acts only when the movable data is wider than its display and the column is not frozen,
    ''' since frozen columns never scroll. A column cut off on the left is scrolled to its left
    ''' edge, and one cut off on the right is scrolled so its right edge shows.
    ''' </summary>
    Friend Sub EnsureColInView(ByVal iCol As Integer)
        Dim col As CColumn = Me.p_Col(iCol)
        If Not col Is Nothing Then
            If (Me.p_iMovableDataWidth + Me.m_iHScrollOverhead > Me.c_pnlGrid.p_iUnfrozenDisplayWidth) _
                And Not col.m_bFrozen Then
                Dim iNewX As Integer = Me.c_hscrl.Value
                Dim iColLeft As Integer = col.GetLeftSlowly
                If iColLeft < Me.c_pnlGrid.m_iFrozenRight Then
                    iNewX = -Me.c_pnlGrid.p_iMDataLeft + iColLeft
                ElseIf iColLeft + col(CColumn.EWidthType.Aparrant) > Me.c_pnlGrid.Width Then
                    ' The scroll value is measured relative to the panel's current movable-data
                    ' left and then clamped to the bar's range.
                    iNewX = -Me.c_pnlGrid.p_iMDataLeft + iColLeft + col(CColumn.EWidthType.Aparrant) - Me.c_pnlGrid.p_iMovableWidth
                End If
                If iNewX < 0 Then iNewX = 0
                If iNewX > Me.c_hscrl.Maximum Then iNewX = Me.c_hscrl.Maximum
                If iNewX <> Me.c_hscrl.Value Then
                    ' Setting the value raises ValueChanged, which lays the grid out again at the
                    ' new offset.
                    Me.c_hscrl.Value = iNewX
                End If
            End If
        End If
    End Sub

    Friend Overridable Sub Event_EditStarted()
    End Sub
    Friend Overridable Sub Event_EditFinished()
    End Sub
    Friend Sub EnsureRowInView(ByVal iRow As Integer)
        Dim row As CRow = Me.p_Row(iRow)
        If Not row Is Nothing Then Me.EnsureRowInView(row)
    End Sub
    ''' <summary>
    ''' Acts only when the rows are taller than the panel. A row above the view is scrolled to its
    ''' data top. A row below it is scrolled so its bottom meets the panel bottom. Example: panel
    ''' height 300 and row data bottom 820 give 520.
    ''' </summary>
    Friend Sub EnsureRowInView(ByVal row As CRow)
        If Not row Is Nothing _
            AndAlso (Me.c_pnlGrid.p_iDataHeight > Me.c_pnlGrid.Height) Then
            If row.p_iTop < 0 Then
                Me.c_vscrl.Value = row.p_idatayTop
            ElseIf row.p_iBottom > Me.c_pnlGrid.Height Then
                Me.c_vscrl.Value = row.p_idatayBottom - Me.c_pnlGrid.Height
            End If
        End If
    End Sub
    ''' <summary>
    ''' Does nothing unless the item, the column and the row all exist. The row is brought into view
    ''' first, then the column.
    ''' </summary>
    Friend Sub EnsureCellInView(ByVal iCol As Integer, ByVal iRow As Integer)
        Dim Item As CItem = Me.p_Item(iCol, iRow)
        Dim col As CColumn = Me.p_Col(iCol)
        Dim row As CRow = Me.p_Row(iRow)
        If Not Item Is Nothing And Not col Is Nothing And Not row Is Nothing Then
            Me.EnsureRowInView(row)
            Me.EnsureColInView(iCol)
        End If
    End Sub

    ''' <summary>
    ''' Relayout on resize, then Update paints at once instead of waiting for the next paint
    ''' message.
    ''' </summary>
    Private Sub WDataGrid_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        Me.RefactorDisplay()
        Me.Update()
    End Sub


    ''' <summary>
    ''' Scrolling changes only offsets, so a full refactor recomputes the panel positions. Pending
    ''' drawing is then flushed so the scroll shows at once.
    ''' </summary>
    Private Sub c_vscrl_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_vscrl.ValueChanged
        If Not Me.c_pnlGrid Is Nothing Then
            Me.RefactorDisplay()
            Me.FlushDisplayUpdates()
        End If
    End Sub
    Private Sub c_hscrl_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_hscrl.ValueChanged
        If Not Me.c_pnlGrid Is Nothing Then
            Me.RefactorDisplay()
            Me.FlushDisplayUpdates()
        End If
    End Sub
    Protected Overridable Sub Event_DoubleClick(ByVal GridPanel As EGridPanel, ByVal e As CEventArgs_Item)
    End Sub
    Private Sub c_pnlColHeaders_Event_DoubleClickOnItem(ByVal sender As Object, ByVal e As CEventArgs_Item) Handles c_pnlColHeaders.Event_DoubleClickOnItem
        Me.Event_DoubleClick(EGridPanel.ColHeader, e)
    End Sub
    ''' <summary>
    ''' A drag across the column headers selects those columns and resets the selection base to -1.
    ''' </summary>
    Private Sub c_pnlColHeaders_SelectionDragged(ByVal sender As Object, ByVal e As CEventArgs_GridSelectionDrag) Handles c_pnlColHeaders.Event_SelectionDragged
        Me.SetSelectedCols(e.m_zColsSelected)
        Me.m_iSelectionBase = -1
    End Sub
    ''' <summary>
    ''' Restores recorded selection states in both the row headers and the data panel over the same
    ''' row range, so the two panels stay in step.
    ''' </summary>
    Private Sub ReinstateRecordedRowSelectionStates(ByVal iRowTop As Integer, ByVal iRowBot As Integer)
        Me.c_pnlRowHeaders.RecoverRecordedSelectionStates(iRowTop, iRowBot)
        Me.c_pnlGrid.RecoverRecordedSelectionStates(iRowTop, iRowBot)
    End Sub
    Friend Function IsValidRow(ByVal row As CRow) As Boolean
        Return Me.c_pnlGrid.IsValidRow(row)
    End Function
    Friend Function IsValidRowIndex(ByVal iRow As Integer) As Boolean
        Return iRow >= 0 And iRow < Me.p_iNumRows
    End Function
    ''' <summary>
    ''' Minimized columns count as valid indexes here.
    ''' </summary>
    Friend Function IsValidColIndex(ByVal iCol As Integer) As Boolean
        Return iCol >= 0 And iCol < Me.p_iNumColumns(EIncludeMinimzed.Yes)
    End Function
    Friend Function IsValidCellCoord(ByVal iCol As Integer, ByVal iRow As Integer) As Boolean
        Return Me.IsValidRowIndex(iRow) And Me.IsValidColIndex(iCol)
    End Function
    Friend ReadOnly Property p_bIsBlockSelected() As Boolean
        Get
            Return Me.c_pnlGrid.p_bIsBlockSelected
        End Get
    End Property
    ''' <summary>
    ''' True only when GetPseudoSelectedBlock gives a non-empty rectangle. With zero rows the height
    ''' is 0, so this is False.
    ''' </summary>
    Friend ReadOnly Property p_bIsPseudoBlockSelected() As Boolean
        Get
            Dim rect As Rectangle = Me.GetPseudoSelectedBlock
            Return rect.Width > 0 And rect.Height > 0
        End Get
    End Property
    Friend ReadOnly Property p_rectSelectedBlock() As Rectangle
        Get
            Return Me.c_pnlGrid.p_rectSelectedBlock
        End Get
    End Property
    Friend Function GetPseudoSelectedBlock() As Rectangle
        'if block selection does not exists, then if all rows are selected and if the columns selected are contiguous, then
        'return a block for displays//functionalilty
        If Me.p_bIsBlockSelected Then Return Me.p_rectSelectedBlock
        ' Counts here are read straight from the returned collections, so both calls must return a
        ' collection even when nothing is selected.
        Dim zcols As Collection = Me.GetSelectedCols 'zcols exists if and only if some cols are selected
        Dim zrows As Collection = Me.GetSelectedRows
        Dim rectPsuedoBlock As New Rectangle(0, 0, 0, 0)
        If zcols.Count > 0 And zrows.Count = 0 Then
            'we know if zcols.Count >0 and zrows.count=0 means zero pseudo means block not selected. 
            '   we return rect Empty, to insure it is not used as a pseudo rect
            Dim iColIndexMin As Integer = -1
            Dim iColIndexMax As Integer = -1
            ' The first column sets the range start at its index and the range end at that index
            ' plus the count. Every later column must fall inside that range. Example: indexes 3,
            ' 4, 5 give the range 3 to 6 and the block X=3, Width=3; indexes 4, 3 fail because 3
            ' lies below the start.
            For Each col As CColumn In zcols
                If col.p_bIsMinized Then
                    iColIndexMin = -1
                    Exit For
                End If 'one minized column means no pseudo-block is derivable
                If iColIndexMin = -1 Then
                    iColIndexMin = col.m_ind
                    iColIndexMax = iColIndexMin + zcols.Count
                ElseIf col.m_ind < iColIndexMin Or col.m_ind >= iColIndexMax Then
                    iColIndexMin = -1 'not contiguous
                    Exit For
                End If 'can only get from the last to break
            Next
            If iColIndexMin > -1 Then 'then cols are contiguous and rows are not selected 
                rectPsuedoBlock.X = iColIndexMin
                rectPsuedoBlock.Width = zcols.Count
                ' Y stays 0, so the block spans every row from the top.
                rectPsuedoBlock.Height = Me.p_iNumRows
            End If
        End If
        Return rectPsuedoBlock
    End Function

    ''' <summary>
    ''' Counts columns from the start and stops at the first minimized one. Visible columns placed
    ''' after a minimized one are not counted.
    ''' </summary>
    Public ReadOnly Property p_iNumVisibleCols() As Integer
        Get
            Dim res As Integer = 0
            For Each col As CColumn In Me.p_zColumns
                If col.p_bIsMinized Then Exit For
                res += 1
            Next
            Return res
        End Get
    End Property
    ''' <summary>
    ''' True when exactly one column and one row are selected; any other case returns the Boolean
    ''' default of False.
    ''' </summary>
    Private ReadOnly Property p_bIsTargetedCell() As Boolean
        Get
            '???I wonder if this property is better its opposite: p_IAmPseudoRowSelected, 
            '  which could mean that there is a selected row or that we are in the situation
            '  of implicitly selected rows when there are no selected anything (meaning, that
            '  since TargetedCell and no rows are selected, implicit row selection naturally entails
            '  Row selection)

            Dim zcols As Collection = Me.GetSelectedCols
            Dim zrows As Collection = Me.GetSelectedRows
            If zcols.Count = 1 And zrows.Count = 1 Then
                Return True
            End If
        End Get
    End Property
    ''' <summary>
    ''' Gives the index pair of the single selected column and row, or (-1, -1) when the selection
    ''' is not exactly one cell.
    ''' </summary>
    Private ReadOnly Property p_pointTargetedCell() As Point
        Get
            Dim res As New Point
            Dim zcols As Collection = Me.GetSelectedCols
            Dim zrows As Collection = Me.GetSelectedRows
            If zcols.Count = 1 And zrows.Count = 1 Then
                res.X = CType(zcols.Item(1), CColumn).m_ind
                res.Y = CType(zrows.Item(1), CRow).p_index
            Else
                res.X = -1
                res.Y = -1
            End If
            Return res

        End Get
    End Property
    ''' <summary>
    ''' The setting is copied to the data panel and the row headers only when it actually changes.
    ''' The column headers are not made drop targets.
    ''' </summary>
    Public Overrides Property AllowDrop() As Boolean
        Get
            Return Me.m_bAllowDrop
        End Get
        Set(ByVal Value As Boolean)
            If Not Me.m_bAllowDrop = Value Then
                Me.m_bAllowDrop = Value
                Me.c_pnlGrid.AllowDrop = Value
                Me.c_pnlRowHeaders.AllowDrop = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' The drop point comes in screen coordinates. It is converted to panel coordinates and mapped
    ''' to a cell, and only the row index reaches the hook.
    ''' </summary>
    Private Sub c_pnlGrid_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles c_pnlGrid.DragDrop
        Dim ptClient As Point = Me.c_pnlGrid.PointToClient(New Point(e.X, e.Y))
        Dim cell As datagrid.CCellAddress = Me.c_pnlGrid.DataCellFromLocalPoint(ptClient.X, ptClient.Y)
        Me.Event_DragDrop(cell.m_iRow, e)
    End Sub
    Private Sub c_pnlRowHeaders_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles c_pnlRowHeaders.DragDrop
        Dim ptClient As Point = Me.c_pnlRowHeaders.PointToClient(New Point(e.X, e.Y))
        Dim cell As datagrid.CCellAddress = Me.c_pnlRowHeaders.DataCellFromLocalPoint(ptClient.X, ptClient.Y)
        Me.Event_DragDrop(cell.m_iRow, e)
    End Sub
    Protected Overridable Sub Event_DragDrop(ByVal iRow As Integer, ByVal e As System.Windows.Forms.DragEventArgs)
    End Sub
    Private Sub c_pnlRowHeaders_DragOver(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles c_pnlRowHeaders.DragOver
        Dim ptClient As Point = Me.c_pnlRowHeaders.PointToClient(New Point(e.X, e.Y))
        Dim cell As datagrid.CCellAddress = Me.c_pnlRowHeaders.DataCellFromLocalPoint(ptClient.X, ptClient.Y)
        Me.Event_DragOver(cell.m_iRow, e)
    End Sub
    Private Sub c_pnlGrid_DragOver(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles c_pnlGrid.DragOver
        Dim ptClient As Point = Me.c_pnlGrid.PointToClient(New Point(e.X, e.Y))
        Dim cell As datagrid.CCellAddress = Me.c_pnlGrid.DataCellFromLocalPoint(ptClient.X, ptClient.Y)
        Me.Event_DragOver(cell.m_iRow, e)
    End Sub
    Protected Overridable Sub Event_DragOver(ByVal iRow As Integer, ByVal e As System.Windows.Forms.DragEventArgs)
    End Sub

    Private Sub c_pnlGrid_Event_DoubleClickOnItem(ByVal sender As Object, ByVal e As CEventArgs_Item) Handles c_pnlGrid.Event_DoubleClickOnItem
        Me.Event_DoubleClick(EGridPanel.Main, e)
    End Sub
    ''' <summary>
    ''' The base versions of this pair do nothing. Overrides can hold back command review across the
    ''' selection handling below, with the returned value given back on resume.
    ''' </summary>
    Public Overridable Function SuspendCmdReview() As Integer
        Return 0
    End Function
    Public Overridable Sub ResumeCmdReview(ByVal isl As Integer)
    End Sub
    Private Sub c_pnlGrid_SelectionDragged(ByVal sender As Object, ByVal e As CEventArgs_GridSelectionDrag) Handles c_pnlGrid.Event_SelectionDragged
        Dim nSup As Integer = Me.SuspendCmdReview
        ' Ctrl marks a toggle selection and Shift a block selection. A plain left-button press
        ' clears and sets nothing in the step below.
        Dim bToggleSelection As Boolean = (System.Windows.Forms.Control.ModifierKeys And System.Windows.Forms.Keys.Control) <> 0
        Dim bBlockSelection As Boolean = (System.Windows.Forms.Control.ModifierKeys And System.Windows.Forms.Keys.Shift) <> 0
        Dim bDontClearAnything As Boolean = e.m_DragPart = EDragPart.Down _
            And e.m_button = Windows.Forms.MouseButtons.Left _
            And Not bToggleSelection _
            And Not bBlockSelection
        ' On mouse-down with Shift, the anchor block is the existing block, or else the single
        ' targeted cell as a 1x1 block. Without either, no block is extended.
        If e.m_DragPart = EDragPart.Down Then
            If bBlockSelection Then
                If Me.p_bIsBlockSelected Then
                    Me.m_rectIncludedInBlockDrag.Location = Me.p_rectSelectedBlock.Location
                    Me.m_rectIncludedInBlockDrag.Size = Me.p_rectSelectedBlock.Size
                    Me.m_bExtendingBlockDrag = True
                ElseIf Me.p_bIsTargetedCell Then
                    'if the possiblility exists to extend block selection, we set up for that after this switch
                    Me.m_rectIncludedInBlockDrag.X = Me.p_pointTargetedCell.X
                    Me.m_rectIncludedInBlockDrag.Y = Me.p_pointTargetedCell.Y
                    Me.m_rectIncludedInBlockDrag.Width = 1
                    Me.m_rectIncludedInBlockDrag.Height = 1
                    Me.m_bExtendingBlockDrag = True
                Else
                    Me.m_bExtendingBlockDrag = False
                End If
            Else
                Me.m_bExtendingBlockDrag = False
            End If
        End If
        Dim iColLeftAnch As Integer = -1
        Dim iColRightAnch As Integer = -1
        Dim iRowTopAnch As Integer = -1
        Dim iRowBotAnch As Integer = -1

        ' Anchors are turned into inclusive last indexes. A pointer row or column of -1 means the
        ' last index and -2 means 0. The block then grows to include the pointer. Example: anchor
        ' (2,3) and pointer column 5, row 1 give columns 2 to 5 and rows 1 to 3.
        If Me.m_bExtendingBlockDrag And bBlockSelection Then
            iColLeftAnch = Me.m_rectIncludedInBlockDrag.Left
            iColRightAnch = Me.m_rectIncludedInBlockDrag.Right - 1 '??0-based use
            iRowTopAnch = Me.m_rectIncludedInBlockDrag.Top
            iRowBotAnch = Me.m_rectIncludedInBlockDrag.Bottom - 1 '??0-based use 
            Dim iRowAt As Integer
            Dim iColAt As Integer
            iRowAt = e.m_iRowAt
            Select Case iRowAt
                Case -1 : iRowAt = Me.p_iNumRows - 1
                Case -2 : iRowAt = 0
            End Select
            iColAt = e.m_iColAt
            Select Case iColAt
                Case -1 : iColAt = Me.p_iNumColumns(EIncludeMinimzed.Yes) - 1
                Case -2 : iColAt = 0
            End Select
            If iRowTopAnch > iRowAt Then iRowTopAnch = iRowAt
            If iRowBotAnch < iRowAt Then iRowBotAnch = iRowAt
            If iColLeftAnch > iColAt Then iColLeftAnch = iColAt
            If iColRightAnch < iColAt Then iColRightAnch = iColAt
        ElseIf e.p_bBlockDragged Or e.p_bIsAtCell Then
            iColLeftAnch = e.m_icolSelectedLeft
            iColRightAnch = e.m_icolSelectedRight
            iRowTopAnch = e.m_irowSelectedTop
            iRowBotAnch = e.m_irowSelectedBottom
        End If
        If Not bDontClearAnything Then

            ' No valid anchor clears the selection. A block is set only after real movement, a
            ' Shift extension or a right-click.
            If iColLeftAnch < 0 Or iRowTopAnch < 0 Then
                Me.ClearSelections()
            ElseIf e.m_bDraggedABit Or Me.m_bExtendingBlockDrag Or e.m_button = Windows.Forms.MouseButtons.Right Then
                Me.SetSelectedBlock(iColLeftAnch, iRowTopAnch, iColRightAnch - iColLeftAnch + 1, iRowBotAnch - iRowTopAnch + 1)
            End If
        End If
        'don't overwrite a previous block, if any, if the arbitrary reference if part of a drag-selection done in the
        '   the context of having (i) an existing block and (ii) shift-key
        If e.m_DragPart = EDragPart.Up _
            AndAlso e.p_bIsAtCell _
            AndAlso (Not Me.m_bExtendingBlockDrag Or (iColRightAnch = iColLeftAnch And iRowBotAnch = iRowTopAnch)) _
            AndAlso e.m_mea.button = Windows.Forms.MouseButtons.Left Then
            ' On left-button release over one cell, editing starts unless the column is minimized.
            ' If editing cannot start, that cell is selected as a 1x1 block.
            If Not Me.p_Col(iColLeftAnch).p_bIsMinized Then
                If Not Me.StartCellEdit(iColLeftAnch, iRowTopAnch) Then
                    Me.SetSelectedBlock(iColLeftAnch, iRowTopAnch, iColRightAnch - iColLeftAnch + 1, iRowBotAnch - iRowTopAnch + 1)
                End If
            End If
        End If
        ' Selection-changed is raised for every drag part, even when nothing changed, before
        ' command review resumes.
        Me.OnSelectionChanged(New CEventArgs_Selectable)
        Me.ResumeCmdReview(nSup)
    End Sub


End Class
End Namespace
