' Routes the data grid's arrow, page, Home/End, Tab and Return keys into one Navigate routine,
' which moves the cell editor, extends or moves a column or row selection, or scrolls, depending
' on what is selected. Also records each navigation for macro replay and replays it through DoAct,
' and initialises the three panels (column headers, row headers, main grid) that the grid spreads
' its colours, grid lines, sort levels, riders and repaints across. Shared selection state is
' m_iSelectionBase (anchor, -1 for none) and m_iSelectionCursor. The constructor must create the
' panels before the colour setters run, since those setters write to every panel.
Namespace Datagrid
    Partial Friend MustInherit Class CDataGrid
        Inherits CSelectable
        Implements IXTETO.UI_Commands.ICmdHandler
        Implements IXTETO.UI_General.IMyControl
        Implements IXTETO.general.IPrintable

        ''' <summary>
        ''' Bit set of EMyControlFlags, changed only through SetFlags.
        ''' </summary>
        Protected m_MyControlFlags As Int32 = 0
        ''' <summary>
        ''' Direction of a Navigate call; Home and End arrive as Left and Right with
        ''' ENavAmount.WholeRange.
        ''' </summary>
        Private Enum ENavDirection
            Left
            Right
            Up
            Down
        End Enum
        ''' <summary>
        ''' How far Navigate moves: one cell or line, one page, or to the first or last index.
        ''' </summary>
        Private Enum ENavAmount
            Cell
            Page
            WholeRange
        End Enum
        ''' <summary>
        ''' Picks exactly one mode, in priority order: a single blocked cell moves the editor, a
        ''' column selection changes columns, a row selection changes rows, and with no multi-cell
        ''' block the view only scrolls; a multi-cell block makes the call do nothing. Shift extends
        ''' from the anchor m_iSelectionBase; without Shift the selection collapses to one item.
        ''' </summary>
        Private Sub Navigate(ByVal NavDirection As ENavDirection, ByVal NavAmount As ENavAmount, ByVal Qualifiers As IXTETO.UI_General.EQualifiers)
            'selection adjustment
            Dim RowStart As Int32
            Dim RowCursor As Int32
            ' Count of columns up to the last non-minimized one, so WholeRange Right targets that
            ' column rather than any minimized columns after it.
            Dim ColCount As Int32 = GetLastNonMinimizedColumnIndex() + 1
            ' On success RowStart holds the cell's column and RowCursor its row, as the
            ' StartCellEdit(0, RowCursor) call below shows; editing drops any selection anchor.
            If GetBlockedSingleCell(RowStart, RowCursor) Then
                m_iSelectionBase = -1
                If NavAmount = ENavAmount.Cell Then
                    Select Case (NavDirection)
                        Case ENavDirection.Down : c_pnlGrid.StartEditBelow(RowStart, RowCursor)
                        Case ENavDirection.Left : c_pnlGrid.StartEditToTheLeft(RowStart, RowCursor)
                        Case ENavDirection.Right : c_pnlGrid.StartEditToTheRight(RowStart, RowCursor)
                        Case ENavDirection.Up : c_pnlGrid.StartEditAbove(RowStart, RowCursor)
                    End Select
                Else
                    ' Page Up/Down move the editor a page up or down, while Home/End jump to
                    ' column 0 or the last non-minimized column in the same row.
                    Select Case (NavDirection)
                        Case ENavDirection.Down
                            c_pnlGrid.StartEditPageRel(RowStart, RowCursor, 1)
                        Case ENavDirection.Up
                            c_pnlGrid.StartEditPageRel(RowStart, RowCursor, -1)
                        Case ENavDirection.Left
                            StartCellEdit(0, RowCursor)
                        Case ENavDirection.Right
                            StartCellEdit(ColCount - 1, RowCursor)
                    End Select
                End If

            ElseIf GetSelectedCols.Count > 0 Then 'column selection on changing column selection
                ' In this branch RowStart holds a column index, the point the move starts from; -1
                ' here means no move.
                Dim NewColCursor As Int32 = -1
                ' Shift with a live anchor continues from the current cursor; otherwise the anchor
                ' and start are taken from the ends of the selected columns, chosen by direction.
                If Qualifiers = IXTETO.UI_General.EQualifiers.Shift And m_iSelectionBase >= 0 Then
                    RowStart = m_iSelectionCursor
                Else
                    Dim zCols As Collection = GetSelectedCols
                    If NavDirection = ENavDirection.Right Then
                        ' Moving right anchors at the first selected column and starts from the
                        ' last: with columns 2..4 selected, Right gives base 2 and starts at 4.
                        m_iSelectionBase = DirectCast(zCols.Item(1), CColumn).m_ind
                        RowStart = DirectCast(zCols.Item(zCols.Count), CColumn).m_ind
                    ElseIf NavDirection = ENavDirection.Left Then
                        ' Moving left is the mirror: anchor at the last selected column, start at
                        ' the first.
                        m_iSelectionBase = DirectCast(zCols.Item(zCols.Count), CColumn).m_ind
                        RowStart = DirectCast(zCols.Item(1), CColumn).m_ind
                    End If
                End If

                If ColCount > 0 Then
                    Select Case (NavAmount)
                        Case ENavAmount.Cell
                            Select Case (NavDirection)
                                Case ENavDirection.Left : NewColCursor = GetColOneRel(RowStart, -1)
                                Case ENavDirection.Right : NewColCursor = GetColOneRel(RowStart, 1)
                            End Select
                        ' NewColCursor stays -1, so Page keys only reset the anchor below.
                        Case ENavAmount.Page 'no page concept in column selection...yet
                        Case ENavAmount.WholeRange
                            Select Case (NavDirection)
                                Case ENavDirection.Left : NewColCursor = 0
                                ' With a ColCount of 5, End selects column 4.
                                Case ENavDirection.Right : NewColCursor = ColCount - 1
                            End Select
                    End Select
                Else
                    ' No visible columns, so nothing moves and the anchor is reset.
                    NewColCursor = -1
                End If

                'cursor adjustment
                If NewColCursor <> -1 Then
                    If Qualifiers = IXTETO.UI_General.EQualifiers.Shift Then
                        ' No anchor yet, so the start column becomes one; continuing the 2..4
                        ' example, Shift+Right re-selects 2 through the column after 4.
                        If m_iSelectionBase < 0 Then
                            m_iSelectionBase = RowStart
                            m_iSelectionCursor = NewColCursor
                        Else
                            m_iSelectionCursor = NewColCursor
                        End If

                        ' Display updates are suspended around clear-and-reselect so the grid
                        ' repaints once, not for the cleared and the new state separately.
                        Dim n As Int32 = SuspendDisplayUpdates()
                        ClearSelections()
                        SetSelectedCols(m_iSelectionBase, m_iSelectionCursor)
                        ResumeDisplayUpdates(n)
                    Else
                        ' Without Shift, anchor and cursor both collapse onto the new column, so a
                        ' later Shift press extends from there.
                        MoveSingleColSelection(NewColCursor)
                        m_iSelectionBase = NewColCursor
                        m_iSelectionCursor = NewColCursor
                    End If

                    EnsureColInView(NewColCursor)
                Else
                    m_iSelectionBase = -1
                End If

            ElseIf GetSelectedRows.Count > 0 Then 'row selection on changing row selection
                ' Same pattern as the column branch, with rows and RowCursor holding the row
                ' index; -1 means no move.
                Dim NewRowCursor As Int32 = -1
                'initialization of selcted cursor in a navigation type context
                If Qualifiers = IXTETO.UI_General.EQualifiers.Shift And m_iSelectionBase >= 0 Then
                    RowCursor = m_iSelectionCursor
                Else
                    Dim zRows As Collection = GetSelectedRows()
                    If NavDirection = ENavDirection.Down Then
                        ' Moving down anchors at the first selected row and starts from the last;
                        ' Up does the reverse.
                        m_iSelectionBase = DirectCast(zRows.Item(1), CRow).p_index
                        RowCursor = DirectCast(zRows.Item(zRows.Count), CRow).p_index
                    ElseIf NavDirection = ENavDirection.Up Then
                        m_iSelectionBase = DirectCast(zRows.Item(zRows.Count), CRow).p_index
                        RowCursor = DirectCast(zRows.Item(1), CRow).p_index
                    End If
                End If

                ' Only Up and Down are handled for Cell and Page; Left and Right reach here only
                ' as Home/End with WholeRange.
                Select Case (NavAmount)
                    Case ENavAmount.Cell
                        Select Case (NavDirection)
                            Case ENavDirection.Up
                                NewRowCursor = GetRowOneRel(RowCursor, -1)
                            Case ENavDirection.Down
                                NewRowCursor = (GetRowOneRel(RowCursor, 1))
                        End Select
                    Case ENavAmount.Page
                        Select Case (NavDirection)
                            Case ENavDirection.Up
                                NewRowCursor = GetRowPageRel(RowCursor, -1)
                            Case ENavDirection.Down
                                NewRowCursor = GetRowPageRel(RowCursor, 1)
                        End Select
                    Case ENavAmount.WholeRange
                        Select Case (NavDirection)
                            Case ENavDirection.Left
                                NewRowCursor = 0
                            Case ENavDirection.Right
                                ' End goes to the last row; with no rows NewRowCursor stays -1, so
                                ' nothing moves and the anchor is reset below.
                                If p_iNumRows > 0 Then
                                    NewRowCursor = p_iNumRows - 1
                                Else
                                    RowCursor = 0
                                End If
                        End Select
                End Select

                'cursor adjustment
                If NewRowCursor <> -1 Then
                    If Qualifiers = IXTETO.UI_General.EQualifiers.Shift Then
                        If m_iSelectionBase < 0 Then
                            m_iSelectionBase = RowCursor
                            m_iSelectionCursor = NewRowCursor
                        Else
                            m_iSelectionCursor = NewRowCursor
                        End If

                        ' Suspending display updates makes the clear and range select appear as
                        ' one repaint.
                        Dim n As Int32 = SuspendDisplayUpdates()
                        ClearSelections()
                        ' The range runs from anchor to cursor in either order, e.g. anchor 7 and
                        ' cursor 3 re-select rows 3 to 7.
                        SetSelectedRows(m_iSelectionBase, m_iSelectionCursor, ERowSelectionAction.DoSelect, CDataGrid.ERedoSelectedRowList.Yes)
                        ResumeDisplayUpdates(n)
                    Else
                        MoveSingleRowSelection(NewRowCursor)
                        m_iSelectionBase = NewRowCursor
                        m_iSelectionCursor = NewRowCursor
                    End If

                    ' Brings the new row into view, using column 0 for the horizontal position.
                    EnsureCellInView(0, NewRowCursor)
                Else
                    m_iSelectionBase = -1
                End If

            ElseIf Not p_bMultiCellBlockSelected Then
                'Scroll navigation
                'adjustment of selection behaviors of keys based on selection type
                m_iSelectionBase = -1
                ' Plain scrolling; the sign passed is the reverse of the key direction (Down gives
                ' LineScroll(-1), Right gives ColScroll(-1)).
                If NavAmount = ENavAmount.Cell Then
                    Select Case (NavDirection)
                        Case ENavDirection.Down
                            LineScroll(-1)
                        Case ENavDirection.Left
                            ColScroll(1)
                        Case ENavDirection.Right
                            ColScroll(-1)
                        Case ENavDirection.Up
                            LineScroll(1)
                    End Select
                Else
                    ' Page keys scroll a page; Home and End scroll to the start and end.
                    Select Case (NavDirection)
                        Case ENavDirection.Down
                            PageScroll(-1)
                        Case ENavDirection.Up
                            PageScroll(1)
                        Case ENavDirection.Left
                            HomeScroll()
                        Case ENavDirection.Right
                            endScroll()
                    End Select
                End If
            End If
        End Sub
        ''' <summary>
        ''' Records the navigation as a macro act before doing it, so a recorded macro replays the
        ''' same step through DoAct. Tab acts as Right and Return as Down; any type not mapped to a
        ''' direction is passed on as Event_Navigate for the owner.
        ''' </summary>
        Private Sub Act_Navigate(ByVal e As IXTETO.UI_General.CEventArgs_Navigate)
            IXTETO.Macro.Macro.g_MacroManager.AddActorAct(p_sWinName, "Navigate", New IXTETO.Macro.CActArg_Navigate(e))
            Select Case (e.m_NavType)
                Case IXTETO.UI_General.ENavType.Left
                    Me.Navigate(ENavDirection.Left, ENavAmount.Cell, e.m_Navigation.m_Qualifiers)
                Case IXTETO.UI_General.ENavType.Right, IXTETO.UI_General.ENavType.Tab
                    Me.Navigate(ENavDirection.Right, ENavAmount.Cell, e.m_Navigation.m_Qualifiers)
                Case IXTETO.UI_General.ENavType.Up
                    Me.Navigate(ENavDirection.Up, ENavAmount.Cell, e.m_Navigation.m_Qualifiers)
                Case IXTETO.UI_General.ENavType.Down, IXTETO.UI_General.ENavType.Ret
                    Me.Navigate(ENavDirection.Down, ENavAmount.Cell, e.m_Navigation.m_Qualifiers)
                Case IXTETO.UI_General.ENavType.PgUp
                    Me.Navigate(ENavDirection.Up, ENavAmount.Page, e.m_Navigation.m_Qualifiers)
                Case IXTETO.UI_General.ENavType.PgDown
                    Me.Navigate(ENavDirection.Down, ENavAmount.Page, e.m_Navigation.m_Qualifiers)
                Case IXTETO.UI_General.ENavType.Home
                    Me.Navigate(ENavDirection.Left, ENavAmount.WholeRange, e.m_Navigation.m_Qualifiers)
                Case IXTETO.UI_General.ENavType.Nd
                    Me.Navigate(ENavDirection.Right, ENavAmount.WholeRange, e.m_Navigation.m_Qualifiers)
                Case Else
                    Me.OnNavigate(e)
            End Select
        End Sub
        ''' <summary>
        ''' Returns True only when the key was consumed by the base class or by navigation;
        ''' otherwise returns False so normal key handling continues.
        ''' </summary>
        Protected Overrides Function ProcessCmdKey(ByRef msg As System.Windows.Forms.Message, ByVal keyData As System.Windows.Forms.Keys) As Boolean
            ' The base class gets the key first. Navigation runs only if it declines, the key maps
            ' to a navigation type and the grid has focus. A cell editor, which also reaches here
            ' first, navigates itself.
            If Not MyBase.ProcessCmdKey(msg, keyData) Then
                Dim nav As IXTETO.UI_General.Navigation = IXTETO.UI_General.Navigation.Make(keyData)
                If nav.m_NavType <> IXTETO.UI_General.ENavType.None AndAlso p_bIsFocused AndAlso Not p_bIsEditInProgress AndAlso IXTETO.UI_General.modUI_General.StandardCmdKeyNavigation(nav, AddressOf Act_Navigate) Then
                    Return True
                End If
            Else
                Return True
            End If
            ' Nothing converts to False for a Boolean return.
            Return Nothing
        End Function
        ''' <summary>
        ''' Replays a recorded "Navigate" act by rebuilding the event arguments and running
        ''' Act_Navigate, which records the act again; returns an empty string for it. Any other act
        ''' id goes to the base class.
        ''' </summary>
        Friend Overrides Function DoAct(ByVal idAct As String, ByVal arg As TestScript.CActArg, ByRef bufferAck() As Byte) As String
            DoAct = ""
            Select Case idAct
                Case "Navigate" : With DirectCast(arg, IXTETO.Macro.CActArg_Navigate) : Me.Act_Navigate(New IXTETO.UI_General.CEventArgs_Navigate(.m_Nav, .m_NavSource)) : End With
                Case Else : DoAct = MyBase.DoAct(idAct, arg, bufferAck)
            End Select
        End Function
        ''' <summary>
        ''' Hands a navigation type the grid does not handle itself to Event_Navigate listeners.
        ''' </summary>
        Protected Sub OnNavigate(ByVal e As IXTETO.UI_General.CEventArgs_Navigate)
            RaiseEvent Event_Navigate(Me, e)
        End Sub
        Public Event Event_Navigate As IXTETO.UI_General.EventType_Navigate Implements IXTETO.UI_General.IMyControl.Event_Navigate
        ''' <summary>
        ''' Set by SignalDisplayNeedsUpdating and consumed by EnsureDisplayUptodate, so several
        ''' signals cost one full invalidation.
        ''' </summary>
        Private m_bDisplayNeedsUpdating As Boolean = False
        Friend Sub SignalDisplayNeedsUpdating()
            m_bDisplayNeedsUpdating = True
        End Sub
        ''' <summary>
        ''' Clears the flag only after invalidating, so a second call before the next signal does
        ''' nothing.
        ''' </summary>
        Protected Sub EnsureDisplayUptodate()
            If m_bDisplayNeedsUpdating Then
                InvalidateWholeDisplay()
                m_bDisplayNeedsUpdating = False
            End If
        End Sub
        ''' <summary>
        ''' Column headers, main grid and row headers each keep their own invalid region, so all
        ''' three are flushed together.
        ''' </summary>
        Protected Sub FlushInvalidatedRegion()
            c_pnlColHeaders.FlushInvalidatedRegion()
            c_pnlGrid.FlushInvalidatedRegion()
            c_pnlRowHeaders.FlushInvalidatedRegion()
        End Sub
        Protected Sub InvalidateWholeDisplay()
            c_pnlColHeaders.InvalidateWholeDisplay()
            c_pnlGrid.InvalidateWholeDisplay()
            c_pnlRowHeaders.InvalidateWholeDisplay()
        End Sub

#Region "sorting"
        ''' <summary>
        ''' Goes through SetSortLevels so the column headers also drop their sort markers.
        ''' </summary>
        Friend Sub ClearSorts_val()
            SetSortLevels(New Collection)
        End Sub

        ''' <summary>
        ''' Ordered sort levels used by ReaplySorts; replaced as a whole, never edited in place
        ''' here.
        ''' </summary>
        Private m_zSortLevels As New Collection
        Friend ReadOnly Property p_zSortLevels() As Collection
            Get
                ' Returns the same collection instance the grid sorts by, so changes to it affect
                ' the next ReaplySorts without updating the column headers.
                Return m_zSortLevels
            End Get
        End Property
        ''' <summary>
        ''' Stores the new levels and pushes them to the column headers; it does not re-sort rows,
        ''' which needs ReaplySorts.
        ''' </summary>
        Protected Sub SetSortLevels(ByVal zSortLevels As Collection)
            m_zSortLevels = zSortLevels
            c_pnlColHeaders.ApplySortLevelsToColumns(zSortLevels)
        End Sub
        ''' <summary>
        ''' Gate for ReaplySorts; this class always allows sorting, subclasses may say no.
        ''' </summary>
        Public Overridable ReadOnly Property p_bReadyToSort() As Boolean
            Get
                Return True
            End Get
        End Property
        ''' <summary>
        ''' Hook called by ReaplySorts after rows are reordered and before the display resumes.
        ''' </summary>
        Public Overridable Sub Event_SortFinished()
        End Sub
        ''' <summary>
        ''' Sorts the main grid by the stored levels and copies row properties to the row headers so
        ''' both panels list rows in the same order. Row index updates resume before
        ''' Event_SortFinished so the handler sees settled indexes; the display resumes last, so the
        ''' result repaints once.
        ''' </summary>
        Protected Sub ReaplySorts()

            Dim eRes As IXTETO.general.ETryOpenResult = IXTETO.general.ETryOpenResult.OK

            If p_bReadyToSort() Then

                'reordering data
                Dim iDisplay As Integer = SuspendDisplayUpdates()
                Dim iRowIndex As Integer = SuspendRowIndexUpdates()
                c_pnlGrid.Sort(m_zSortLevels)
                c_pnlRowHeaders.CopyRowProperties(c_pnlGrid.p_Rows)
                ResumeRowIndexUpdates(iRowIndex)

                'event handler that handles the sorting product 
                Event_SortFinished()

                'generating grid objects that mirrors data
                ResumeDisplayUpdates(iDisplay)
            End If
        End Sub

#End Region '#sorting

        ''' <summary>
        ''' Next id handed to a new column; starts at 1 unless the constructor passes another value.
        ''' </summary>
        Private m_iNextPermanentColumnId As Int32 = 1
        ''' <summary>
        ''' Returns the current id and then advances it, so two calls from a start of 1 give 1 and
        ''' 2.
        ''' </summary>
        Friend Function GetNextPermanentColumnId() As Int32
            GetNextPermanentColumnId = m_iNextPermanentColumnId
            m_iNextPermanentColumnId += 1
        End Function
        Public Property p_iNextPermanentColumnId() As Int32
            Get
                Return m_iNextPermanentColumnId
            End Get
            Set(ByVal iNextPermanentColumnId As Int32)
                ' Values of zero or below become 1, so an id of 0 or less is never issued after
                ' this setter.
                If iNextPermanentColumnId <= 0 Then
                    iNextPermanentColumnId = 1
                End If
                m_iNextPermanentColumnId = iNextPermanentColumnId
            End Set
        End Property

        'property activity
        Protected Overridable Sub OnNavigate(ByVal NavType As IXTETO.UI_General.ENavType)
            ' Builds navigation arguments with a NonSpecific source for callers that have only a
            ' navigation type.
            RaiseEvent Event_Navigate(Me, New IXTETO.UI_General.CEventArgs_Navigate(NavType, IXTETO.UI_General.ENavSource.NonSpecific))
        End Sub
        Private m_bActive As Boolean = False
        Public ReadOnly Property p_bIsActive() As Boolean
            Get
                Return m_bActive
            End Get
        End Property
        ''' <summary>
        ''' Returns Nothing when p_Row yields no row; otherwise the row's item for the column.
        ''' </summary>
        Public ReadOnly Property p_Item(ByVal iCol As Integer, ByVal iRow As Integer) As CItem
            Get
                Dim r As CRow = p_Row(iRow)
                If r Is Nothing Then
                    Return Nothing
                Else
                    Return r.p_Item(iCol)
                End If
            End Get
        End Property

        'miscellaneous
        Protected Function GetCornerRect() As System.Drawing.Rectangle
            ' Corner cell above the row headers and left of the column headers, measured from the
            ' display rectangle's top-left corner.
            GetCornerRect.X = Me.DisplayRectangle.Left
            GetCornerRect.Y = Me.DisplayRectangle.Top
            GetCornerRect.Width = Me.c_pnlColHeaders.Left - GetCornerRect.Left
            GetCornerRect.Height = Me.c_pnlRowHeaders.Top - GetCornerRect.Top
        End Function

        Friend Function SetItemValue_try(ByVal r As CRow, ByVal col As CColumn, ByVal value As Object) As IXTETO.general.ETryOpenResult
            ' Always asks the grid to update rendered data after setting the value.
            SetItemValue_try = c_pnlGrid.SetItemValue_try(r, col, value, ERenderDataUpdatePolicy.Allways)
        End Function

        ''' <summary>
        ''' Resumes both panels with the same count and policy so their row indexes stay in step.
        ''' </summary>
        Friend Sub ResumeRowIndexUpdates(ByVal iriu As Int32, Optional ByVal ResumeAtZeroPolicy As IXTETO.general.EResumeAtZeroPolicy = IXTETO.general.EResumeAtZeroPolicy.IfMissed)
            c_pnlRowHeaders.ResumeRowIndexUpdates(iriu, ResumeAtZeroPolicy)
            c_pnlGrid.ResumeRowIndexUpdates(iriu, ResumeAtZeroPolicy)
        End Sub
        ''' <summary>
        ''' Suspends row headers and main grid together; the assert checks both report the same
        ''' nesting count, and the main grid's count is returned for ResumeRowIndexUpdates.
        ''' </summary>
        Friend Function SuspendRowIndexUpdates() As Int32
            Dim iOn As Int32 = Me.c_pnlRowHeaders.SuspendRowIndexUpdates
            SuspendRowIndexUpdates = Me.c_pnlGrid.SuspendRowIndexUpdates
            IXTETO.general.modGeneral.gAssert(iOn = SuspendRowIndexUpdates, "")
        End Function

        ''' <summary>
        ''' Setting ORs the bits in; clearing ANDs with the inverse of the bits, e.g. flags 1010
        ''' cleared of 0010 become 1000.
        ''' </summary>
        Friend Overridable Sub SetFlags(ByVal MyControlFlags As IXTETO.UI_General.EMyControlFlags, ByVal bState As Boolean) Implements IXTETO.UI_General.IEditable.SetFlags
            If bState Then
                m_MyControlFlags = m_MyControlFlags Or MyControlFlags
            Else
                m_MyControlFlags = m_MyControlFlags And (MyControlFlags Xor Int32.MaxValue)
            End If
        End Sub

        ''' <summary>
        ''' Passes toolbar actions on as Event_ToolBarChanging.
        ''' </summary>
        Protected Overridable Sub onToolBarAction(ByVal e As IXTETO.UI_Commands.CEventArgs_ToolBar)
            RaiseEvent Event_ToolBarChanging(Me, e)
        End Sub

        ''' <summary>
        ''' A Nothing menu is ignored, leaving the current menus; otherwise the same menu is set on
        ''' the grid and on all three panels so a right-click anywhere shows it.
        ''' </summary>
        Friend Sub SetContextMenu(ByVal cm As IXTETO.UI_Commands.CContextMenuStrip)
            If cm IsNot Nothing Then
                IXTETO.UI_Commands.CContextMenuStrip.SetGeneralRef(Me.c_contextmenu, cm)
                Me.p_ContextMenuStrip = cm
                DirectCast(Me.c_pnlGrid, WGrid).p_ContextMenuStrip = cm
                DirectCast(Me.c_pnlRowHeaders, WGrid).p_ContextMenuStrip = cm
                Me.c_pnlColHeaders.p_ContextMenuStrip = cm
            End If
        End Sub

        ''' <summary>
        ''' Grid line colour, shared by all panels and the column filter border.
        ''' </summary>
        Private m_colorGrid As Color = Color.Gray
        Public Property p_colorGrid() As Color
            Get
                Return m_colorGrid
            End Get
            Set(ByVal c As Color)
                ' Pushes the colour to each panel and the filter row if it exists, then repaints.
                m_colorGrid = c
                c_pnlColHeaders.p_colorGird = c
                c_pnlRowHeaders.p_colorGird = c
                c_pnlGrid.p_colorGird = c
                Me.Invalidate()
                If c_ColFilters IsNot Nothing Then
                    c_ColFilters.p_colorBorder = c
                End If
            End Set
        End Property
        ''' <summary>
        ''' Colour of the header and surrounding areas.
        ''' </summary>
        Private m_colorFurniature As Color = Color.LightGray
        Public Property p_colorFurniature() As Color
            Get
                Return m_colorFurniature
            End Get
            Set(ByVal c As Color)
                ' Row headers get the colour both as column 0's colour and as their default, since
                ' that column was created before this setter ran.
                m_colorFurniature = c
                c_pnlColHeaders.p_DefaultColBkColor = c
                c_pnlRowHeaders.p_ColColor(0) = c
                c_pnlRowHeaders.p_DefaultColBkColor = c
                Me.BackColor = c
                If c_ColFilters IsNot Nothing Then
                    c_ColFilters.BackColor = c
                End If
                Me.Invalidate()
            End Set
        End Property
        ''' <summary>
        ''' No field of its own; the main grid's default column background is the stored value.
        ''' </summary>
        Public Property p_colorCells() As Color
            Get
                Return c_pnlGrid.p_DefaultColBkColor
            End Get
            Set(ByVal c As Color)
                c_pnlGrid.p_DefaultColBkColor = c
                c_pnlGrid.BackColor = c
            End Set
        End Property

        Private Sub InitializeComponent()
            Me.c_hscrl = New IXTETO.UI_General.CHScrollBar
            Me.c_vscrl = New IXTETO.UI_General.CVScrollBar
            Me.SuspendLayout()
            '
            'c_hscrl
            '
            Me.c_hscrl.Location = New System.Drawing.Point(40, 360)
            Me.c_hscrl.Name = "c_hscrl"
            Me.c_hscrl.Size = New System.Drawing.Size(312, 16)
            Me.c_hscrl.TabIndex = 5
            Me.c_hscrl.Value = 50
            '
            'c_vscrl
            '
            Me.c_vscrl.Location = New System.Drawing.Point(360, 64)
            Me.c_vscrl.Name = "c_vscrl"
            Me.c_vscrl.Size = New System.Drawing.Size(16, 288)
            Me.c_vscrl.TabIndex = 4
            '
            'CDataGrid
            '
            Me.Controls.Add(Me.c_hscrl)
            Me.Controls.Add(Me.c_vscrl)
            Me.Name = "WDataGrid"
            Me.Size = New System.Drawing.Size(416, 440)
            Me.ResumeLayout(False)

        End Sub

        ''' <summary>
        ''' Removes the main grid's cell edit control.
        ''' </summary>
        Friend Sub ClearEditControl()
            c_pnlGrid.ClearEditControl()
        End Sub

        ''' <summary>
        ''' Attaches a control to a row of the main grid, changing the row height only if needed,
        ''' then adds the matching closure rider on the row header.
        ''' </summary>
        Friend Sub AddRider(ByVal iRow As Integer, ByVal rider As Control, ByVal colParent As CColumn)
            c_pnlGrid.AddRider(iRow, rider, colParent, ESetHeight.ifchanged)
            EnsuureRiderCloser(iRow, True)
        End Sub
        ''' <summary>
        ''' True adds the closure rider to the row header; False removes the row header's rider.
        ''' </summary>
        Friend Sub EnsuureRiderCloser(ByVal iRow As Integer, ByVal bEnabled As Boolean)
            If bEnabled Then : c_pnlRowHeaders.AddClosureRider(iRow) : Else : EnsureRowHeaderIsRiderless(iRow) : End If
        End Sub
        ''' <summary>
        ''' Hook for a request to close a row's rider; does nothing here.
        ''' </summary>
        Friend Overridable Sub Event_RiderClosureRequest(ByVal iRow As Integer)
        End Sub
        Public ReadOnly Property p_zCarrierRows() As Collection
            Get
                Return c_pnlGrid.p_zCarrierRows
            End Get
        End Property
        ''' <summary>
        ''' Removes the rider from both the main grid row and its row header.
        ''' </summary>
        Friend Sub RemoveRider(ByVal iRow As Integer)
            c_pnlGrid.EnsureRowIsRiderless(iRow)
            EnsureRowHeaderIsRiderless(iRow)
        End Sub
        Friend Sub EnsureRowHeaderIsRiderless(ByVal iRow As Integer)
            c_pnlRowHeaders.EnsureRowIsRiderless(iRow)
        End Sub

        Private m_bIsRowTextShown As Boolean = False
        Public Property p_bIsRowTextShown() As Boolean
            Get
                Return m_bIsRowTextShown
            End Get
            Set(ByVal value As Boolean)
                m_bIsRowTextShown = value
            End Set
        End Property

        ''' <summary>
        ''' Walks columns in order and, from the first frozen column that comes after at least one
        ''' unfrozen column, unfreezes every later column. Example: F,U,F,F,U becomes F,U,F,U,U and
        ''' returns True; F,F,U is left alone and returns False. Only when True are the column
        ''' headers matched to the main grid's frozen columns.
        ''' </summary>
        Public Function RationalizeFrozenColumns() As Boolean
            'Returns true if the columns were frozen by the time the fn. exits
            Dim bFroze As Boolean = False
            Dim bCouldFreeze As Boolean = False
            For Each col As CColumn In p_zColumns
                If bFroze Then
                    col.m_bFrozen = False
                ElseIf col.m_bFrozen Then
                    If bCouldFreeze Then
                        bFroze = True
                    End If
                Else
                    bCouldFreeze = True
                End If
            Next col
            If bFroze Then
                c_pnlColHeaders.MatchFrozenColumns(c_pnlGrid)
            End If
            Return bFroze
        End Function

        ''' <summary>
        ''' Order matters: panels are created before the colour setters at the end, which write to
        ''' every panel. The constructor writes the next column id field directly rather than
        ''' through the clamping property.
        ''' </summary>
        Public Sub New(ByVal SessionManager As IXTETO.general.ISessionManager, ByVal iNextPermanentColumnId As Integer, ByVal DisplayStyle As IXTETO.UI_General.EDisplayStyle)
            Me.p_DisplayStyle = DisplayStyle

#Region "init"
            m_SessionManager = SessionManager
            Me.m_iNextPermanentColumnId = iNextPermanentColumnId

            SetFontReleatedHeights()
            SetAllMargins(0)
            Me.p_iBottomMargin = 30

            ' Screen display gets a light border and scroll overheads; any other style gets a
            ' black border and no overheads.
            If DisplayStyle = IXTETO.UI_General.EDisplayStyle.Screen Then
                Me.SetBorder(1, Color.LightGray)
                p_iVScrollOverhead = 50
                m_iHScrollOverhead = 10
            Else
                Me.SetBorder(1, Color.Black)
                p_iVScrollOverhead = 0
                m_iHScrollOverhead = 0
            End If
            Me.Cursor = Cursors.Arrow
            Me.InitializeComponent()

            c_pnlGrid = New WGrid_Main(Me, WGrid.EGridFlags.ResizeableColumns, m_SessionManager)
            Me.Controls.Add(c_pnlGrid)
            c_pnlRowHeaders = New WGrid_RowHeader(Me, WGrid.EGridFlags.ResizeableColumns, m_SessionManager)
            Me.Controls.Add(c_pnlRowHeaders)
            ' Row headers hold one read-only single-line text column, 79 wide.
            c_pnlRowHeaders.AddColumn("Only", "", -100, New CColDesc(EEditOptions.OnlyRead, New IXTETO.general.CFormatter_str(IXTETO.general.ETextControlSize.SingleLine, , 64)), 0)
            c_pnlRowHeaders.SetColumnWidth(0, 79)

            c_pnlRowHeaders.SetFlags(g_flagDragSelectRows)
            c_pnlRowHeaders.p_DefaultColBkColor = Color.LightGray
            c_pnlRowHeaders.Width = k_iDefaultRowHeaderWidth
            c_pnlColHeaders = New WGrid(Me, WGrid.EGridFlags.ResizeableColumns, m_SessionManager)
            Me.Controls.Add(c_pnlColHeaders)
            ' Called before the header row exists; it acts only if p_Row(0) returns a row.
            ResetColHeaderHeight()
            ' The column headers panel holds a single row, which ResetColHeaderHeight sizes.
            c_pnlColHeaders.AddRow(-1, 0)
            c_pnlColHeaders.SetFlags(g_flagDragSelecCols)
            c_pnlColHeaders.m_bAutoSizeRows = True
            c_pnlGrid.p_DisplayStyle = DisplayStyle
            c_pnlColHeaders.p_DisplayStyle = DisplayStyle
            c_pnlRowHeaders.p_DisplayStyle = DisplayStyle
            ' The control paints everything itself in WM_PAINT.
            SetStyle(System.Windows.Forms.ControlStyles.AllPaintingInWmPaint Or System.Windows.Forms.ControlStyles.UserPaint, True)
            Me.Enabled = True
            Me.p_colorFurniature = Color.FromArgb(240, 240, 240)
            If p_DisplayStyle = IXTETO.UI_General.EDisplayStyle.Screen Then
                p_colorGrid = Color.FromArgb(255, 180, 180, 180)
            Else
                p_colorGrid = Color.Black
            End If
            SetMouseActionRecordingState(True)
#End Region
        End Sub

        ''' <summary>
        ''' Header height is the larger of content height and the panel's auto row height: content
        ''' 14 with preferred 20 gives 20.
        ''' </summary>
        Protected Sub ResetColHeaderHeight()
            Dim r As CRow = c_pnlColHeaders.p_Row(0)
            If r IsNot Nothing Then
                ' Recomputes the content height without letting the row set its own height, so the
                ' max below decides.
                r.RedoContentsHeight(ESetHeight.never)
                Dim iPreferred As Integer = c_pnlColHeaders.p_iAutoRowHeight
                Dim iContent As Integer = r.m_iContentHeight
                If iContent < iPreferred Then
                    iContent = iPreferred
                End If
                c_pnlColHeaders.SetRowVisibleHeight(0, iContent, EForceHeightRedo.No)
            End If
        End Sub

        Private m_bVGridLnes As Boolean = True
        ''' <summary>
        ''' Vertical lines affect only the column headers and main grid; row headers are left
        ''' unchanged.
        ''' </summary>
        Friend Property p_bVGridLines() As Boolean
            Get
                Return m_bVGridLnes
            End Get
            Set(ByVal bVGridLnes As Boolean)
                c_pnlColHeaders.p_bVGridLines = bVGridLnes
                c_pnlGrid.p_bVGridLines = bVGridLnes
                m_bVGridLnes = bVGridLnes
            End Set
        End Property
        ''' <summary>
        ''' Factory for new rows; subclasses can override it to supply their own row type.
        ''' </summary>
        Protected Overridable Function MakeRow() As CRow
            Return New CRow
        End Function

        Private m_bHGridLnes As Boolean = True
        ''' <summary>
        ''' Horizontal lines affect only the row headers and main grid.
        ''' </summary>
        Friend Property p_bHGridLines() As Boolean
            Get
                Return m_bHGridLnes
            End Get
            Set(ByVal bHGridLnes As Boolean)
                c_pnlRowHeaders.p_bHGridLines = bHGridLnes
                c_pnlGrid.p_bHGridLines = bHGridLnes
                m_bHGridLnes = bHGridLnes
            End Set
        End Property

        Private m_bColHeaders As Boolean = True
        Friend Property p_bColHeaders() As Boolean
            Get
                Return m_bColHeaders
            End Get
            Set(ByVal bColHeaders As Boolean)
                ' Visibility change and relayout are done under suspended updates, so the grid
                ' repaints once.
                Dim iUpdateCount As Integer = SuspendDisplayUpdates()
                m_bColHeaders = bColHeaders
                c_pnlColHeaders.Visible = bColHeaders
                RefactorDisplay()
                ResumeDisplayUpdates(iUpdateCount)
            End Set
        End Property
        Private m_bRowHeaders As Boolean = True
        Friend Property p_bRowHeaders() As Boolean
            Get
                Return m_bRowHeaders
            End Get
            Set(ByVal bRowHeaders As Boolean)
                Dim iUpdateCount As Integer = SuspendDisplayUpdates()
                m_bRowHeaders = bRowHeaders
                c_pnlRowHeaders.Visible = bRowHeaders
                RefactorDisplay()
                ResumeDisplayUpdates(iUpdateCount)
            End Set
        End Property

        Private m_bVScroll As Boolean = True
        Friend Property p_VScroll() As Boolean
            Get
                Return m_bVScroll
            End Get
            Set(ByVal bVScroll As Boolean)
                ' Relayout runs immediately, without suspending display updates.
                m_bVScroll = bVScroll
                RefactorDisplay()
            End Set
        End Property
        Private m_bHScroll As Boolean = True
        Friend Property p_HScroll() As Boolean
            Get
                Return m_bHScroll
            End Get
            Set(ByVal bHScroll As Boolean)
                m_bHScroll = bHScroll
                RefactorDisplay()
            End Set
        End Property

        Private Sub OnPreferredHeightChanged(ByVal e As EventArgs)
            RaiseEvent Event_PreferredHeightChanged(Me, e)
        End Sub

        ''' <summary>
        ''' Hook called after a new command repository is stored.
        ''' </summary>
        Protected Overridable Sub OnCmdManagerReposatoryChanged()
        End Sub
#Region "ICmdHandler"
        ''' <summary>
        ''' Command repository set through SetCmdManamgerReposotory.
        ''' </summary>
        Friend m_CmdManager_Reposatory As IXTETO.UI_Commands.CCmdManager_Repository
        Public Overridable Sub SetCmdManamgerReposotory(ByVal cmr As IXTETO.UI_Commands.CCmdManager_Repository) Implements IXTETO.UI_General.ICmdRepositor.SetCmdManamgerReposotory
            m_CmdManager_Reposatory = cmr
            Me.OnCmdManagerReposatoryChanged()
        End Sub
#End Region

        Public Overridable Function Event_Try_Opening() As IXTETO.general.ETryOpenResult
            Return IXTETO.general.ETryOpenResult.OK
        End Function
        ''' <summary>
        ''' Reads the cell straight from the main grid.
        ''' </summary>
        Public ReadOnly Property p_Cell(ByVal icol As Integer, ByVal iRow As Integer) As CItem
            Get
                Return c_pnlGrid.p_Cell(icol, iRow)
            End Get
        End Property
        ''' <summary>
        ''' Asserts the cell exists; if it does not, nothing is set and the function returns the
        ''' default value of its result type.
        ''' </summary>
        Friend Function TrySetCellValue(ByVal icol As Integer, ByVal iRow As Integer, ByVal value As Object) As IXTETO.general.ETryOpenResult
            Dim i As CItem = Me.p_Cell(icol, iRow)
            IXTETO.general.modGeneral.gAssert((i IsNot Nothing))
            If i IsNot Nothing Then
                TrySetCellValue = c_pnlGrid.SetItemValue_try(iRow, p_Col(icol), i, value)
            End If
        End Function
        Public Overridable Function Event_Closing(ByVal ReasonForClosure As IXTETO.UI_General.EReasonForClosure) As Boolean
            Return True
        End Function

        Protected Overridable Sub OnSortChanged(ByVal e As CEventArgs_ColEvents)
            RaiseEvent Event_SortChanged(Me, e)
        End Sub
        Public Event Event_SortChanged As EventType_ColEvents
        ''' <summary>
        ''' Forwards an update to the active cell editor. Invallid aborts the edit but still returns
        ''' OK; NoReadableSession is passed back; other results are ignored, and with no editor the
        ''' result is OK.
        ''' </summary>
        Public Function Update_try(ByVal ua As IXTETO.calc.CUpdateArgs) As IXTETO.general.ETryOpenResult Implements IXTETO.general.IUpdateBubbleConsumer.Update_try
            Update_try = IXTETO.general.ETryOpenResult.OK
            If c_pnlGrid.p_ctrlEdit IsNot Nothing Then
                Select Case c_pnlGrid.p_ctrlEdit.Update_try(ua)
                    Case IXTETO.general.ETryOpenResult.Invallid
                        c_pnlGrid.AbortEdit()
                    Case IXTETO.general.ETryOpenResult.NoReadableSession
                        Update_try = IXTETO.general.ETryOpenResult.NoReadableSession
                    Case Else
                End Select
            End If
        End Function

        ''' <summary>
        ''' Raises Event_UnableToContinue; the arguments passed in are not forwarded.
        ''' </summary>
        Protected Overridable Sub OnUnableToContinue(ByVal e As EventArgs)
            RaiseEvent Event_UnableToContinue(Me)
        End Sub

        Public ReadOnly Property GetControl() As System.Windows.Forms.Control
            Get
                Return Me
            End Get
        End Property

        ''' <summary>
        ''' Index is 0-based while the Collection is 1-based, so index 0 reads item 1; Nothing is
        ''' returned when there are no columns or the index fails IsValidColIndex.
        ''' </summary>
        Friend ReadOnly Property p_Col(ByVal index As Integer) As CColumn
            Get
                If c_pnlGrid.m_zColumns.Count > 0 And IsValidColIndex(index) Then
                    Return DirectCast(c_pnlGrid.m_zColumns(index + 1), CColumn)
                End If
                Return Nothing
            End Get
        End Property
    End Class

End Namespace
