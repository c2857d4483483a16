Option Strict On
Option Explicit On

Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports TestScript
Imports System.Windows.Forms
Imports IXTETO.UI_General
Imports IXTETO.general
Imports IXTETO.UI_Page
Imports IXTETO.UI_Commands
Imports IXTETO.Datagrid

Namespace Datagrid

    Friend MustInherit Partial Class CDataGrid
        Inherits CSelectable
        Implements ICmdHandler, IMyControl, IPrintable

#Region "Non Print Processing"

#Region "Index accessors: Row indexed by RowName (get only)"

        '*******************************************
        '* Row indexed by RowName
        '*******************************************
        Default Public ReadOnly Property p_RowHeader(ByVal iRow As Integer) As CRow
            Get
                Return c_pnlRowHeaders.p_Row(iRow)
            End Get
        End Property
#End Region

#Region "FUNCTIONS: State setters"

#Region "Change dimness"
        Friend Sub SetGridFloaterButtonDimnes(ByVal bDim As Boolean)
            c_pnlGrid.SetFloaterButtonDimnes(bDim)
        End Sub
        Friend Overridable Sub SetBottomButtonDimnes(ByVal bDim As Boolean)
            c_pnlGrid.SetBottomButtonDimnes(bDim)
        End Sub
        Friend Overridable Sub SetColButtonDimnes(ByVal bDim As Boolean)
            c_pnlColHeaders.SetColButtonDimnes(bDim)
        End Sub
        Friend Sub SetRowButtonDimnes(ByVal bDim As Boolean)
            If c_AddRowBtn IsNot Nothing Then c_AddRowBtn.p_bDim = bDim
        End Sub
#End Region

#End Region


#Region "FUNCTIONS: Drag and drop"

        Public Overridable Sub Event_RowResizeFinished()

        End Sub

        Public Overridable Sub Event_ColumnResizeFinished()
            ' A finished column resize counts as a view change; the row resize hook above does
            ' nothing by default.
            Event_ViewChanged()
        End Sub

#End Region

#End Region

#Region "FUNCTIONS: State getters"

        '*********************************************************
        ' Properties that effect the shape of the grid
        '*********************************************************


#Region "COL header"

        ''' <summary>
        ''' Adds a new column without a feeder.  Should be used for buttons only.
        ''' </summary>
        ''' <param name="sText">Text to be inserted into column header.</param>
        ''' <param name="colorFace">Color of the labels face</param>
        ''' <param name="iWidth">Width to be used for the column.</param>
        ''' <returns>Returns a reference to the created column.</returns>
        ''' <remarks></remarks>
        Friend Function AddColumnButton(ByVal sText As String, _
                                        ByVal colorFace As Color, _
                                        ByVal iWidth As Integer, _
                                        Optional ByVal sToolTip As String = "") _
                                        As CFlatButton
            Dim tmp As CFlatButton
            tmp = c_pnlColHeaders.AddColumnButton(sText, colorFace, iWidth, sToolTip)
            ' The header height is recalculated after adding, so the new button is taken into
            ' account.
            ResetColHeaderHeight()
            Return tmp
        End Function
#End Region

#Region "HINTS (begin)"
        ''' <summary>
        ''' Sets ID that will be used in activating the appropreate hint
        ''' </summary>
        ''' <remarks></remarks>
        Public Property p_sHintId() As String
            Get
                Return c_pnlGrid.p_sHintId
            End Get
            Set(ByVal value As String)
                c_pnlGrid.p_sHintId = value
            End Set
        End Property
#End Region

#Region "ROW: header"

        ''' <summary>
        ''' Gets/sets the width of the RowHeader.  If the width takes an integer number
        ''' of columns then the set will round down to include more columns.
        ''' </summary>
        ''' <remarks>
        ''' If grid is scrolled all the way to the left columns are shown as 
        '''     against the right edge since any left clipping reduces the width
        '''     of the grid but not the width of the column header.  
        ''' </remarks>
        Public Property p_iRowHeaderWidth() As Integer
            Get
                Return c_pnlRowHeaders.Width
            End Get

            Set(ByVal value As Integer)
                ' The header column is set one pixel narrower than asked, and the panel is then
                ' sized one pixel wider than that column's apparent width. Example: a value of 100
                ' gives a column width of 99 and, if the apparent width stays 99, a panel width of
                ' 100.
                c_pnlRowHeaders.SetColumnWidth(0, value - 1)
                Dim RowHeaderCol As CColumn = c_pnlRowHeaders.p_col(0)
                If RowHeaderCol IsNot Nothing Then

                    'This calculation reduces the width to an integer number of columns
                    c_pnlRowHeaders.Width = RowHeaderCol(CColumn.EWidthType.Aparrant) + 1
                Else
                    c_pnlRowHeaders.Width = value
                End If
                RefactorDisplay()
            End Set
        End Property

#End Region

#Region "Icon Policy Options"
        Public Property p_imagelistRow() As ImageList
            Get
                Return c_pnlRowHeaders.p_imagelistRow
            End Get
            Set(ByVal value As ImageList)
                c_pnlRowHeaders.p_imagelistRow = value
            End Set
        End Property

        Public Sub SetRowIconIndexes(ByVal iiDefault As Integer, ByVal iiAlternate As Integer)
            c_pnlRowHeaders.SetRowIconIndexes(iiDefault, iiAlternate)
        End Sub

        Public Sub ResetRowIcon(ByVal indexRow As Integer)
            If IsValidRowIndex(indexRow) Then
                ' The same index addresses the row header and the grid row, so both panels must
                ' keep the same row order.
                Dim RowToUpdate As CRow = c_pnlRowHeaders.p_Row(indexRow)
                RowToUpdate.m_bAlternateIcon = c_pnlGrid.p_Row(indexRow).ShouldUseAlternateIcon()
            End If
        End Sub
#End Region

#End Region

#Region "ROW Name (begin)"


        '********************************************************************
        '* Row header name methods
        '********************************************************************

        ''' <summary>
        ''' Sets/get the value if the row header name field.  By default it is empty.
        ''' </summary>
        ''' <param name="index">Row index</param>
        ''' <value>Name to set the row header to.</value>
        ''' <returns>Text in the row header name field</returns>
        Friend Property p_sRowName(ByVal index As Integer) As String
            Get
                Return CStr(c_pnlRowHeaders.p_Value(0, index))
            End Get
            Set(ByVal value As String)
                ' The value is written only when it differs from the current one.
                c_pnlRowHeaders.SetItemValue_try(0, index, value, ERenderDataUpdatePolicy.IfValueDifferent)
            End Set
        End Property
#End Region


#Region "FLOATER (begin)"

        Friend Property p_iFloaterBtnRow() As Integer
            Get
                Return c_pnlGrid.p_iFloaterBtnRow
            End Get
            Set(ByVal Value As Integer)
                c_pnlGrid.p_iFloaterBtnRow = Value
            End Set
        End Property
        Friend Function AddFloaterButton( _
           ByVal sText As String, _
            ByVal colorFace As Color, _
            ByVal iWidth As Integer, _
            Optional ByVal sToolTip As String = "") _
        As CFlatButton
            Return c_pnlGrid.AddFloaterButton(sText, colorFace, iWidth, sToolTip)
        End Function

        Public Sub AddLine(ByVal sHelp As String)
            c_pnlGrid.AddLine(sHelp)
        End Sub

#End Region

#Region "GRID buttons"
        Friend Function AddButton( _
  ByVal sButton As String, _
   ByVal iWidth As Integer, _
   ByVal colorBtn As Color, _
   ByVal ButtonSide As EButtonSide, _
   Optional ByVal sToolTip As String = "") _
        As CFlatButton

            Dim btn As CFlatButton
            btn = c_pnlGrid.AddButton(sButton, iWidth, colorBtn, ButtonSide, sToolTip)
            Return btn
        End Function
#End Region

#Region "QUICK FILTERING"

        ''' <summary>
        ''' Returns true is field is showing a QuickFilter
        ''' </summary>
        ''' <param name="iCol">Column index in the grid</param>
        ''' <returns>Returns true if a filter is set</returns>
        ''' <remarks></remarks>
        Protected Function IsQuickFiltered(ByVal iCol As Integer) As Boolean
            Dim bFiltered As Boolean = False
            If c_ColFilters IsNot Nothing Then
                ' Filter boxes are indexed one higher than grid columns, so column 0 uses box 1.
                ' An empty box text counts as not filtered.
                Dim cbo As CComboBox = c_ColFilters(iCol + 1)
                If cbo IsNot Nothing Then
                    bFiltered = Not (cbo.Text = "")
                End If
            End If
            Return bFiltered
        End Function

#End Region

#Region "EDITER (begin)"
        '********************************************************************
        '* Editer 
        '********************************************************************

        ''' <summary>
        ''' True if edit box is open
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Protected ReadOnly Property p_bIsEditInProgress() As Boolean
            Get
                Return c_pnlGrid.p_bIsEditInProgress
            End Get
        End Property
        Protected ReadOnly Property p_pointEditLocation() As Point
            Get
                Return c_pnlGrid.p_pointEditLocation
            End Get
        End Property
#End Region

#Region "Size/Location Functions: Maximize/Minimize column"

#Region "Get column state"

        ''' <summary>
        ''' Returns the minimized state of a column.
        ''' </summary>
        ''' <param name="iCol">Column index</param>
        ''' <value>Minimized state of the column.</value>
        ''' <returns>Returns the minimized state of a column.</returns>
        Public ReadOnly Property p_bIsColMinimized(ByVal iCol As Integer) As Boolean
            Get
                Return c_pnlColHeaders.p_bIsColMinimized(iCol)
            End Get
        End Property

#End Region

#Region "Minimize column"
        Public Sub MinimizeColumn(ByVal idPermanent As Integer)

            ' An id that matches no column does nothing.
            Dim col As CColumn = Me.GetColFromPermanentIdString(CStr(idPermanent))

            If col IsNot Nothing Then
                ' i must be handed back to ResumeDisplayUpdates below; an exit between the two
                ' calls would leave updates suspended.
                Dim i As Integer = SuspendDisplayUpdates()
                ClearSelections()
                ' Let contained components know that a column size has changed. This notice
                ' can occur before the changes have been made because the magnitude
                ' of the changes can be deduced from the original values and the containing
                ' component will simply change its size to encloses.  Within
                ' a subcomponent, the method MakeColSizeCorrections can
                ' be overridden to make column related changes at this same time.
                c_pnlColHeaders.MinimizeColumn(idPermanent)
                c_pnlGrid.MinimizeColumn(idPermanent)

                ' Minimized columns are moved to the end. GetLastNonMinimizedColumnIndex and
                ' GetColOneRel rely on every minimized column sitting after the shown ones.
                ' col.m_ind is read only after both panels have minimized the column.
                Me.MoveColumnRel(col.m_ind, EMoveColumnDirection.ToEnd)
                ResumeDisplayUpdates(i, EResumeAtZeroPolicy.Allways)
                ' This is raised after updates resume, so handlers see the finished layout.
                Event_ViewChanged()
            End If


        End Sub
#End Region

#Region "Enlarge column"

        Public Sub MaximizeColumn(ByVal idPermanent As Integer)
            Dim col As CColumn = Me.GetColFromPermanentIdString(CStr(idPermanent))

            If col IsNot Nothing Then
                Dim i As Integer = SuspendDisplayUpdates()
                ClearSelections()
                ' Let contained components know that a column size has changed. This notice
                ' can occur before the changes have been made because the magnitude
                ' of the changes can be deduced from the original values and the containing
                ' component will simply change its size to encloses.  Within
                ' a subcomponent, the method MakeColSizeCorrections can
                ' be overridden to make column related changes at this same time.
                c_pnlColHeaders.MaximizeCol(idPermanent)
                c_pnlGrid.MaximizeCol(idPermanent)

                ' A restored column moves to the start, ahead of the other shown columns.
                Me.MoveColumnRel(col.m_ind, EMoveColumnDirection.ToStart)
                ResumeDisplayUpdates(i, EResumeAtZeroPolicy.Allways)
            End If


        End Sub

        Public Overridable Sub Event_ColumnAboutToBeMaximixed(ByVal col As CColumn)

        End Sub
#End Region

#Region "Maximize All Columns"

        ''' <summary>
        ''' Maximized all minimized columns
        ''' </summary>
        ''' <remarks></remarks>
        Friend Sub MaximizeAllColumns()
            Dim i As Integer = SuspendDisplayUpdates()
            ' Let contained components know that a column size has changed. 
            Me.ClearSelections()

            ' Handlers are told before anything changes, while p_bIsMinized still marks the
            ' columns concerned.
            For Each col As CColumn In Me.p_zColumns
                If col.p_bIsMinized Then
                    Me.Event_ColumnAboutToBeMaximixed(col)
                End If
            Next
            Me.c_pnlColHeaders.MaximizeAllCols()
            Me.c_pnlGrid.MaximizeAllCols()
            ' Header widths are copied from the grid's actual widths, matched by permanent id, so
            ' both panels agree after the restore.
            For Each col As CColumn In Me.p_zColumns
                ' We do not move the columns all the way back because 
                ' the column has to move so far to get around the
                ' "good" columns to the left to get back into visibility.
                c_pnlColHeaders.SetColumnWidth(col.p_sidPermanent, c_pnlGrid.p_col(col.p_sidPermanent)(CColumn.EWidthType.Actual))
            Next
            ' This is a nasty kludge because of the ripple affect of a width change.
            ' If you change one column width you must change all the column widths
            ' that are to the right of the changed column.  This was the fastest
            ' way to code up some dead simple logic.
            c_pnlColHeaders.Reformat()
            c_pnlGrid.Reformat()

            Me.ResumeDisplayUpdates(i, EResumeAtZeroPolicy.Allways)

            ' Description of changes in doing maximize all:
            ' must invalidate whole display because the unminimized col got
            ' restored to its location
            ' minWidth changed in recalculating all column widths
            InvalidateWholeDisplay()
            Event_ViewChanged()
        End Sub

#End Region

#End Region

#Region "Responding to scroll bar events (begin)"

#Region "VERTICAL"
        Private Sub SetScrollValue(ByVal sb As ScrollBar, ByVal iValue As Integer)
            If sb IsNot Nothing Then
                ' Setting ScrollBar.Value outside Minimum..Maximum throws
                ' ArgumentOutOfRangeException, so the value is clamped first. A missing scroll bar
                ' is ignored.
                If iValue < sb.Minimum Then
                    iValue = sb.Minimum
                End If
                If iValue > sb.Maximum Then
                    iValue = sb.Maximum
                End If
                sb.Value = iValue
            End If
        End Sub

        Private Sub SetVScroll(ByVal iValue As Integer)
            SetScrollValue(c_vscrl, iValue)
        End Sub
        Private Sub LineScroll(ByVal iNumLines As Integer)

            If c_vscrl IsNot Nothing Then
                ' A positive iNumLines moves toward Minimum (up) and a negative one moves down.
                SetVScroll(c_vscrl.Value - c_vscrl.SmallChange * iNumLines)
            End If
        End Sub
        Friend Sub PageScroll(ByVal iNumPages As Integer)
            If c_vscrl IsNot Nothing Then
                SetVScroll(c_vscrl.Value - c_vscrl.LargeChange * iNumPages)
            End If
        End Sub
        Private Sub HomeScroll()
            If c_vscrl IsNot Nothing Then
                SetVScroll(c_vscrl.Minimum)
            End If
        End Sub

        Private Sub endScroll()
            If c_vscrl IsNot Nothing Then
                ' Value can be set to Maximum, which lies past the last position a user can drag
                ' to (Maximum - LargeChange + 1).
                SetVScroll(c_vscrl.Maximum)
            End If
        End Sub
#End Region

#Region "HORIZ"
        Private Sub SetHScroll(ByVal iValue As Integer)
            SetScrollValue(c_hscrl, iValue)
        End Sub

        Private Sub ColScroll(ByVal iNumCols As Integer)
            If c_hscrl IsNot Nothing Then
                ' A positive iNumCols moves toward Minimum (left).
                SetHScroll(c_hscrl.Value - c_hscrl.SmallChange * iNumCols)
            End If
        End Sub

#End Region

#End Region

#Region "KEY: Mouse Wheel"

        ''' <summary>
        ''' Handles the special case of mouse wheel.  When the control has focus
        ''' the wheel scrolls the grid one page per wheel notch.
        ''' </summary>
        ''' <param name="e">Event args that describe the situation</param>
        ''' <remarks></remarks>
        Protected Overrides Sub OnMouseWheel(ByVal e As System.Windows.Forms.MouseEventArgs)
            If p_bIsFocused Then
                ' One wheel notch is a Delta of 120, so each notch moves one page. Since
                ' PageScroll subtracts, a positive Delta scrolls up. CInt rounds half to even, so
                ' a Delta of 60 moves nothing and a Delta of 180 moves two pages.
                PageScroll(CInt(e.Delta / 120))
            End If
            MyBase.OnMouseWheel(e)
        End Sub


#End Region

#Region "Print Processing"

#Region "Check Config Support (Testing Support)"

        Friend Function MakeSelectedStateCheck() As CCheckState
            Dim Sel As CCheckState
            'STATECHECK SYNTAX

            Sel = New CCheckState("Datagrid_Selected")
            Dim SelBlock As CCheckState
            Dim Selected As CCheckState = Sel.AddSubState("Selected")
            Dim Cols As CCheckState = Selected.AddSubState("Columns")
            Dim Rows As CCheckState = Selected.AddSubState("Rows")
            SelBlock = Selected.AddSubState("Block")

            Dim col As CColumn

            For Each col In GetSelectedCols()
                ' Columns are recorded by label, rows by index and a block by top-left and size.
                ' Example: "TL=(2,3)" and "size=(4,1)".
                Cols.AddSubState(col.m_sLabel)
            Next

            Dim row As CRow
            For Each row In GetSelectedRows()
                Rows.AddSubState(row.p_index.ToString)
            Next
            If p_bIsBlockSelected Then
                SelBlock.AddSubState("TL=(" & p_rectSelectedBlock.Left.ToString & "," & _
                    p_rectSelectedBlock.Top.ToString & ")")
                SelBlock.AddSubState("size=(" & p_rectSelectedBlock.Width.ToString & "," & _
                    p_rectSelectedBlock.Height.ToString & ")")
            End If
            ' The full grid state is appended after the selection.
            Sel.AddSubState(MakeCheckState())
            Return Sel
        End Function

        Friend Overridable Function MakeCheckState() As CCheckState
            ' Do everything here EXCEPT section names.  Section names are
            ' handled in CDataTable which calls this method.
            Dim MainState As CCheckState
            MainState = New CCheckState("Datagrid")
            MainState.AddSubState("ColHeader", c_pnlColHeaders.MakeCheckState(WGrid.EShowAltIcon.No))
            If Me.c_ColFilters IsNot Nothing Then
                Call MainState.AddSubState("QuickColumnFilters")
            End If
            If Me.m_zSortLevels.Count > 0 Then
                Dim DirState As CCheckState = MainState.AddSubState("QuickSort")
                Dim sDirColumn As String
                Dim col As CColumn
                For Each sl As CSortLevel In Me.m_zSortLevels
                    ' Each entry reads like "Up 'Name'". A sort level whose column id is no longer
                    ' found is left out.
                    sDirColumn = ""
                    Select Case sl.m_SortDirection
                        Case ESortDirection.Down
                            sDirColumn &= "Down "
                        Case ESortDirection.None
                            sDirColumn &= "None "
                        Case ESortDirection.Up
                            sDirColumn &= "Up "
                    End Select
                    col = Me.GetColFromPermanentIdString(sl.m_spermanentidCol)
                    If col IsNot Nothing Then
                        sDirColumn &= "'" & col.m_sLabel & "'"
                        DirState.AddSubState(sDirColumn)
                    End If
                Next
            End If
            MainState.AddSubState("Grid", c_pnlGrid.MakeCheckState(WGrid.EShowAltIcon.Yes))
            Dim col1 As CColumn = Me.GetRightMostFrozenColumn()
            If col1 IsNot Nothing Then
                ' Only the rightmost frozen column is recorded, by its header text.
                MainState.AddSubState("Frozen col: " & col1.p_sHeader)
            End If

            Return MainState
        End Function

#End Region

#Region "Printabilty"
        Public ReadOnly Property p_bIsPrintable() As Boolean
            Get
                Return True
            End Get
        End Property

        Public ReadOnly Property p_iMinimumPrintHeightOverhead() As Integer
            Get
                ' Example: a top edge of 2, a header of 20 and a bottom gap of 3 give 25. Any page
                ' showing part of the grid pays this amount.
                Dim i As Integer

                ' No matter what, if you print any subtable you print the overhead of the datagrid
                i = p_TopEdge + c_pnlColHeaders.Height + p_BottomGap

                Return i
            End Get
        End Property

#Region "Reproting Helper IPrintable: Redo to printability"
        '*************************************************************************************************************
        '* iHeightRemaining Height left on page (self inclusive from TL of self to bottom of page
        '*************************************************************************************************************

        ''' <summary>
        ''' Determines which rows fit on the page, makes only those rows visible and returns the print result.
        ''' </summary>
        Friend Function RedoToPrintability(ByVal PageTop As EPageTop, _
                                                ByVal pra As CPrintRedoArgs, _
                                                ByVal iHeightRemaining As Integer, _
                                                ByVal SubTable As ESubTable, _
                                                ByRef iDesiredHeight As Integer _
                                                ) _
        As CPrintRes
            Dim rownewdet As CPrintableRow
            Dim iHeightRemainingInitial As Integer
            Dim prres As New CPrintRes(ERowPrintRes.NeverFoundStart, EPrintComponentInclusion.No)
            Dim iHeight As Integer
            Dim iDesiredRowHeight As Integer
            Dim rowcurnew As CRow
            Dim iRowFooterheight As Integer
            Dim iCurRow As Integer = 1
            Dim znewrowsVisible As New Collection
            Dim iPrepairForMassRowVisibilityChange As Integer

            '**
            ' printable rows only, not all rows within the table
            '
            ' note that phantom rows are not treated here and must be incorportated by set print orders
            ' note rows can be inserted after the set print orders are set so this should not be relied on
            ' heavily


            '*** initializations

            iHeightRemainingInitial = iHeightRemaining

            ' The grid's own overhead is taken off first, so every later height comparison is
            ' against the room left for rows only.
            iHeightRemaining = iHeightRemaining - Me.p_iMinimumPrintHeightOverhead
            iDesiredHeight = 0

            If m_zPrintableRows.Count > 0 Then

                ' Rows are tried against a copy of the arguments. pra is overwritten from that
                ' copy only once a start row is accepted, so a rejected attempt leaves the
                ' caller's arguments unchanged.
                Dim prraPr As New CPrintRedoArgs(pra)
                'continue while no start row has been found
                Dim prresLastRedo As New CPrintRes(ERowPrintRes.NeverFoundStart, EPrintComponentInclusion.No)
                ' The Collection is 1-based, so iCurRow runs from 1 to Count. Rows are asked in
                ' order until one reports something other than NeverFoundStart, and iCurRow ends
                ' one past that row.
                While prresLastRedo.m_RowPrintRes = ERowPrintRes.NeverFoundStart And iCurRow <= m_zPrintableRows.Count
                    rownewdet = CType(m_zPrintableRows.Item(iCurRow), CPrintableRow)

                    prresLastRedo = rownewdet.RedoToPrintability(PageTop, prraPr, iHeightRemaining)
                    iCurRow += 1

                End While
                prres.m_RowPrintRes = prresLastRedo.m_RowPrintRes
                ' A start row that reports No inclusion is handled the same as finding no start at
                ' all.
                If prresLastRedo.m_RowPrintRes <> ERowPrintRes.NeverFoundStart And _
                    prresLastRedo.m_PrintComponentInclusion <> EPrintComponentInclusion.No Then
                    gAssert(rownewdet IsNot Nothing, "")
                    prres = prresLastRedo
                    iHeight = rownewdet.m_iHeight

                    iHeightRemaining -= iHeight

                    ' The first row alone is taller than the room left on the page.
                    If iHeightRemaining < 0 Then
                        ' Below the top of a page, nothing of the grid is printed here, so the
                        ' whole grid and its rows move to the next page.
                        If PageTop = EPageTop.No Then
                            'tell them the whole thing needs to go on the next page
                            prres.m_RowPrintRes = ERowPrintRes.MoreTogo
                            prres.m_PrintComponentInclusion = EPrintComponentInclusion.No
                        Else
                            ' at the top of a page the first row is printed even though it is cut off
                            pra.Copy(prraPr)
                            pra.p_bPageFinished = True

                            znewrowsVisible.Add(rownewdet)
                            prres.m_PrintComponentInclusion = EPrintComponentInclusion.YesCutoff

                        End If


                    Else
                        pra.Copy(prraPr)
                        'add the first row no matter what
                        znewrowsVisible.Add(rownewdet)
                        'add subsequent rows while they fit on the page
                        Do While iCurRow <= m_zPrintableRows.Count And Not pra.p_bPageFinished
                            rownewdet = CType(m_zPrintableRows.Item(iCurRow), CPrintableRow)
                            ' Later rows are never at the page top, so a row that does not fit is
                            ' left out rather than cut off.
                            prres = rownewdet.RedoToPrintability(EPageTop.No, pra, iHeightRemaining)

                            If prres.m_PrintComponentInclusion <> EPrintComponentInclusion.No Then
                                'print this row, and since no new page push, we will still be on the same page

                                znewrowsVisible.Add(rownewdet)

                                iCurRow += 1
                                iHeightRemaining = iHeightRemaining - rownewdet.m_iHeight

                            Else
                                ' The row that did not fit is not counted and iCurRow stays on it,
                                ' so it starts the next page.
                                pra.p_bPageFinished = True

                            End If

                        Loop
                        ' This is YesFull even when rows remain; whether more is left is carried
                        ' by m_RowPrintRes.
                        prres.m_PrintComponentInclusion = EPrintComponentInclusion.YesFull


                    End If
                Else

                    ' no row could be started on this page
                    prres.m_PrintComponentInclusion = EPrintComponentInclusion.No
                    pra.Copy(prraPr)
                End If

            Else
                '*********** HANDLE ZERO ROW GRID
                'handles the special case where there are NO rows including any phantom
                'rows (the add a row button)

                If pra.p_bAtPrintableRow Then
                    ' With no rows at all, the empty grid is included only when the arguments say
                    ' the print position has reached it; otherwise nothing is included.
                    prres.m_PrintComponentInclusion = EPrintComponentInclusion.YesFull
                    prres.m_RowPrintRes = ERowPrintRes.NoneTogo
                Else
                    ' otherwise the result stays as NeverFoundStart
                End If
            End If


            ' make only the rows that fit on the page visible
            iPrepairForMassRowVisibilityChange = Me.PrepairForMassRowVisibilityChange()

            iDesiredRowHeight = 0

            Dim bFound As Boolean
            ' Every grid row is hidden unless it was picked for this page, so rendering shows
            ' exactly those rows, and iDesiredRowHeight sums their printable heights. The inner
            ' search costs grid rows times picked rows.
            For Each rowcurnew In c_pnlGrid.p_Rows
                bFound = False
                For Each rownew As CPrintableRow In znewrowsVisible
                    If rowcurnew Is rownew.m_row Then
                        iDesiredRowHeight += rownew.m_iHeight
                        bFound = True
                        Exit For
                    End If
                Next
                rowcurnew.p_bIsVisible = bFound
            Next
            ' This must pair with the prepare call above it, so that the visibility loop sits
            ' between the two calls.
            ConcludeMassRowVisibilityChange(iPrepairForMassRowVisibilityChange, ERaiseRecalc.No, Nothing, ETryOpenResult.OK)
            ' The fixed 6 is added only when there are no printable rows at all.
            iRowFooterheight = 6
            If prres.m_PrintComponentInclusion <> EPrintComponentInclusion.No Then
                iDesiredHeight = Me.p_iMinimumPrintHeightOverhead + iDesiredRowHeight
                If Me.m_zPrintableRows.Count = 0 Then
                    iDesiredHeight += iRowFooterheight
                End If
                ' Example: an overhead of 40 and two rows of 20 give a desired height of 79.
                iDesiredHeight -= 1

            Else
                ' A grid not included on this page asks for no height.
                iDesiredHeight = 0
            End If


            ' The last row asked may have reported NoneTogo while rows from iCurRow on were never
            ' placed, so the caller is told more remains. Example: with 10 printable rows and 6
            ' placed, iCurRow is 7; when all rows fit, it is 11.
            If prres.m_RowPrintRes = ERowPrintRes.NoneTogo And iCurRow <= m_zPrintableRows.Count Then
                prres.m_RowPrintRes = ERowPrintRes.MoreTogo
            End If

            Return prres

        End Function

#End Region

#Region "Reporting Helper IPrintable: Print"
        '*************************************************************************************************************
        '* Print(xsection print type)
        '*************************************************************************************************************
        Public Function Print(ByVal PageContext As CPageContext, ByVal PrintPos As CPrintPos) As EPrintPrepState _
          Implements IPrintable.Print

            ' Drawing is shifted by the grid's X location for this call only. The matching
            ' negative shift at the end must run on every path, so no early return may go between
            ' them.
            PageContext.m_graphics.TranslateTransform(Me.Location.X, 0, MatrixOrder.Prepend)

            Dim iHeightRemaining As Integer
            Dim PrintPrepprintToState As EPrintPrepState
            PrintPrepprintToState = EPrintPrepState.OffPage


            Dim iTestHeight As Integer
            iTestHeight = p_iMinimumPrintHeightOverhead

            ' The test is strictly less than: if the overhead exactly fills what is left, the grid
            ' is not started and stays OffPage.
            If iTestHeight < PageContext.p_iPageHeightRemaining Then
                Dim praReturn As CPrintRedoArgs
                Dim iHeight As Integer
                Dim res As CPrintRes
                ' The +1 here and the -1 when m_iSubPara is stored back convert between PrintPos
                ' and the redo arguments, so they must stay paired.
                praReturn = New CPrintRedoArgs(CPrintRedoArgs.EInitType.SetCritera, PrintPos.m_iSubPara + 1)
                iHeight = 0
                res = RedoToPrintability(PageContext.m_PageTop, praReturn, PageContext.p_iPageHeightRemaining, ESubTable.No, iHeight)
                ' The control is resized to the rows picked for this page before it is rendered.
                Me.Height = iHeight
                Select Case res.m_RowPrintRes
                    Case ERowPrintRes.MoreTogo
                        PrintPrepprintToState = EPrintPrepState.LastVisible
                    ' NeverFoundStart is treated as Visible, the same as NoneTogo.
                    Case ERowPrintRes.NoneTogo, ERowPrintRes.NeverFoundStart
                        PrintPrepprintToState = EPrintPrepState.Visible

                End Select

                iHeightRemaining = PageContext.p_iPageHeightRemaining - iHeight
                ' On overflow, only a grid below the page top is pushed off the page; at the top
                ' it stays with its cut-off row.
                If iHeightRemaining < 0 Then
                    iHeightRemaining = 0
                    If PageContext.m_PageTop = EPageTop.No Then
                        PrintPrepprintToState = EPrintPrepState.OffPage
                    End If
                End If
                Me.Rennder(PageContext.m_graphics, EOffset.None)
                If PrintPrepprintToState <> EPrintPrepState.OffPage Then
                    ' Progress is saved and the page position moved only when the grid stays on
                    ' this page. An OffPage result leaves PrintPos untouched, so the next attempt
                    ' starts from the same row.
                    PrintPos.m_iSubPara = praReturn.m_iPrintRow - 1
                    ' Advances by the height used, which the clamp above keeps from exceeding the
                    ' height left on the page.
                    PageContext.MoveNextPrintY(PageContext.p_iPageHeightRemaining - iHeightRemaining)
                End If
            End If
            PageContext.m_graphics.TranslateTransform(-Me.Location.X, 0, MatrixOrder.Prepend)

            Return PrintPrepprintToState
        End Function
#End Region

#Region "Reporting Helper IPrintable: PrePrint"

        '*************************************************************************************************************
        '* SetDetail: collects every row together with its height as the list of printable rows
        '*************************************************************************************************************
        Friend Overridable Sub PrePrint(ByVal PrePrintCmd As EPrePrintCmd, ByVal PrePrintDetail As CPrePrintDetail)
            Dim newrow As CRow
            Select Case PrePrintCmd
                Case EPrePrintCmd.SetDetail
                    ' The list is rebuilt on each SetDetail, capturing each row with its height at
                    ' this moment. Rows added later are not printed until the next SetDetail, and
                    ' other commands leave the list as it is.
                    m_zPrintableRows = New Collection
                    For Each newrow In p_Rows
                        m_zPrintableRows.Add(New CPrintableRow(newrow, newrow.m_iHeight))
                    Next
            End Select
        End Sub


#End Region

#End Region


#Region "Drag and Drop"

#Region "Border Style"
        ''' <summary>
        ''' Sets and gets the border style of the datagrid.  
        ''' The default is CALayout.p_BorderStyleDefault.
        ''' </summary>
        ''' <remarks></remarks>
        Public Property p_BorderStyle() As System.Windows.Forms.BorderStyle Implements IXTETO.UI_General.IMyControl.p_BorderStyle
            Get
                Return MyBase.p_BorderStyle
            End Get
            Set(ByVal Value As System.Windows.Forms.BorderStyle)
                MyBase.p_BorderStyle = Value
            End Set
        End Property
#End Region

#End Region
#End Region
#Region "Child to parent: Set window name"
        Public Overrides Sub SetWinName(ByVal sWinName As String)

            MyBase.SetWinName(sWinName)

            ' Each part is named from this grid's name plus a fixed suffix.
            Me.c_pnlColHeaders.SetWinName(sWinName + ".ColHeader")
            Me.c_pnlRowHeaders.SetWinName(sWinName + ".RowHeader")
            Me.c_pnlGrid.SetWinName(sWinName + ".Grid")

            ' The scroll bars are not checked for Nothing here, so they must exist before a name
            ' is set.
            Me.c_hscrl.SetWinName(sWinName + ".c_hscrl")
            Me.c_vscrl.SetWinName(sWinName + ".c_vscrl")

            ' SetColFilterName reads p_sWinName, so it must follow the base call.
            Me.SetColFilterName()
        End Sub
        Public Overrides Sub ClearWinName()
            MyBase.ClearWinName()

            Me.c_pnlColHeaders.ClearWinName()
            Me.c_pnlRowHeaders.ClearWinName()
            Me.c_pnlGrid.ClearWinName()

            Me.c_hscrl.ClearWinName()
            Me.c_vscrl.ClearWinName()

            If Me.c_ColFilters IsNot Nothing Then
                Me.c_ColFilters.ClearWinName()
            End If

            If c_AddRowBtn IsNot Nothing Then
                c_AddRowBtn.ClearWinName()
            End If
        End Sub
#End Region


#Region "FXS to redraw on size change"

        Protected Overrides Sub OnSizeChanged(ByVal e As System.EventArgs)

            MyBase.OnSizeChanged(e)
            ' The whole control is repainted after any resize, not only the newly exposed area.
            Me.Invalidate()

        End Sub
        Private Sub SetColFilterName()
            If Me.c_ColFilters IsNot Nothing Then
                Me.c_ColFilters.SetWinName(Me.p_sWinName + ".c_ColFilters")
            End If
        End Sub

#End Region


#Region "Paint all diplays which show mouse status cursor em the colroe"

        Protected Sub ClearMouseActivityStatusIndicators()
            Me.c_pnlColHeaders.ClearMouseActivityStatusIndicators()
            Me.c_pnlRowHeaders.ClearMouseActivityStatusIndicators()
            Me.c_pnlGrid.ClearMouseActivityStatusIndicators()
        End Sub
#End Region
        Private Function GetBlockedSingleCell(ByRef iCol As Integer, ByRef iRow As Integer) As Boolean
            ' iCol and iRow are written only when True is returned; on False the caller's values
            ' are left as they were.
            If p_bIsBlockSelected Then
                If Me.p_rectSelectedBlock.Width = 1 And Me.p_rectSelectedBlock.Height = 1 Then
                    iCol = p_rectSelectedBlock.Left
                    iRow = p_rectSelectedBlock.Top
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        End Function
#Region "COL: SELECTION EXTENDERS (begin)"

#Region "FXS TO DO PAGE UP/DOWN MOVEMENT OF SCREEN AND SELECTION CHANGING"


#Region "UTILITY FUNCTIONS: Number of visible rows"
        Friend Function GetNumberOfVisibleRows() As Integer
            Dim Row As CRow
            Dim iCount As Integer

            iCount = 0
            For Each Row In p_Rows
                If Row.p_bIsVisible Then
                    iCount = iCount + 1
                End If
            Next
            Return iCount
        End Function
        ''' <summary>
        ''' Gets upper left of everything in the grid that is visible, NOT DATA
        ''' (note data includes rowheaders and maybe other stuff)
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend ReadOnly Property p_ptMoveableDataTL() As Point
            Get
                Return c_pnlGrid.p_ptMoveableDataTL
            End Get
        End Property
        Public ReadOnly Property p_iTopVisibleRow() As Integer
            Get
                ' Returns -1 when no row is visible, as does p_iBottomVisibleRow.
                For i As Integer = 0 To p_iNumRows - 1
                    If p_Row(i).p_bIsVisible Then
                        Return i
                    End If
                Next
                Return -1
            End Get
        End Property

        Public ReadOnly Property p_iBottomVisibleRow() As Integer
            Get
                For i As Integer = p_iNumRows - 1 To 0 Step -1
                    If p_Row(i).p_bIsVisible Then
                        Return i
                    End If
                Next
                Return -1

            End Get
        End Property
#End Region

#Region "FXS: Scroll one page"
        Private Function GetRowPageRel( _
        ByVal iRow As Integer, _
        ByVal iDelta As Integer) _
        As Integer
            If GetNumberOfVisibleRows() > 0 Then
                'iDelta should be -1 or 1 to indicate up or down
                iRow = c_pnlGrid.GetRowPageRel(iRow, iDelta)
                If iRow < 0 Then
                    If iDelta < 0 Then
                        iRow = p_iTopVisibleRow
                    Else
                        iRow = Me.p_iBottomVisibleRow
                    End If
                End If
            End If
            ' With no visible rows, iRow is returned unchanged.
            Return iRow
        End Function
        Private Sub SelectRowPageRel(ByVal iRow As Integer, _
       ByVal iDelta As Integer)
            iRow = GetRowPageRel(iRow, iDelta)
            ' A result of -1 means no row is visible, so nothing is selected.
            If iRow >= 0 Then
                MoveSingleRowSelection(iRow)
            End If

        End Sub
        Private Sub MoveSingleColSelection(ByVal iCol As Integer)
            If Me.IsValidColIndex(iCol) Then
                Dim i As Integer = SuspendDisplayUpdates()
                ClearSelections()
                SetSelectedCols(iCol, iCol)
                ResumeDisplayUpdates(i, EResumeAtZeroPolicy.IfMissed)
            End If
        End Sub


        Private Sub MoveSingleRowSelection(ByVal iRow As Integer)
            If Me.IsValidRowIndex(iRow) Then
                Dim i As Integer = SuspendDisplayUpdates()
                ClearSelections()
                SetSelectedRows(iRow, iRow, _
                    ERowSelectionAction.DoSelect, _
                    ERedoSelectedRowList.Yes)
                ' The row is scrolled into view before updates resume.
                EnsureCellInView(0, iRow)
                ResumeDisplayUpdates(i, EResumeAtZeroPolicy.IfMissed)
            End If
        End Sub
#End Region

#Region "FXS: JUMP TO NEXT: Column, Row" 
        ''' <summary>
        ''' Returns the index of the last column before the first minimized
        ''' column.  Minimized columns are moved to the end, so this is the
        ''' last column that is not minimized.  Returns -1 if the first
        ''' column is minimized.
        ''' </summary>
        ''' <returns>Index of the last non-minimized column.</returns>
        ''' <remarks></remarks>
        Public Function GetLastNonMinimizedColumnIndex() As Integer
            Dim iColSeeking As Integer = -1
            Dim iColSeekingNext As Integer
            ' Example: with five columns and columns 3 and 4 minimized, this returns 2; with none
            ' minimized it returns 4, and with no columns it returns -1. A shown column placed
            ' after a minimized one is never reached.
            Do While iColSeeking < Me.p_iNumColumns(EIncludeMinimzed.Yes) - 1
                iColSeekingNext = iColSeeking + 1

                If Me.p_bIsColMinimized(iColSeekingNext) Then
                    ' Stop at the first minimized column
                    Exit Do
                End If
                iColSeeking = iColSeekingNext
            Loop
            Return iColSeeking
        End Function
        '*************************************************************************************************************
        '* Moves one column left or right, staying within the non-minimized columns
        '*************************************************************************************************************
        Private Function GetColOneRel( _
         ByVal iCol As Integer, _
         ByVal iDelta As Integer) _
        As Integer
            If Me.p_iNumColumns(EIncludeMinimzed.Yes) > 0 Then
                ' Any positive delta moves one column right, and zero or a negative delta moves
                ' one column left; larger steps are not taken.
                If iDelta > 0 Then
                    iDelta = 1
                Else
                    iDelta = -1
                End If
                Dim iStartCol As Integer = Me.GetLastNonMinimizedColumnIndex()
                ' When every column is minimized, iStartCol is -1 and iCol comes back unchanged.
                If iStartCol >= 0 Then
                    iCol = iCol + iDelta
                    If iCol < 0 Then
                        iCol = 0
                    ElseIf iCol > iStartCol Then
                        iCol = iStartCol
                    End If
                End If
            End If
            Return iCol
        End Function


        Private Function GetRowOneRel(ByVal iRow As Integer, ByVal iDelta As Integer) As Integer
            ' The loop below stops only on a visible row, so without this check it would never
            ' end.
            If GetNumberOfVisibleRows() > 0 Then
                'iDelta should be -1 or 1 to indicate up or down
                If iDelta > 0 Then
                    iDelta = 1
                Else
                    iDelta = -1
                End If
                Dim bFound As Boolean = False
                ' Wraps at both ends and skips hidden rows; a zero delta moves up. Example: with
                ' five rows and row 0 hidden, moving down from row 4 wraps to 0 and lands on 1.
                Do
                    iRow += iDelta
                    If iRow >= p_iNumRows Then
                        iRow = 0
                    ElseIf iRow < 0 Then
                        iRow = p_iNumRows - 1
                    End If
                Loop Until Me.p_Row(iRow).p_bIsVisible
            End If
            ' With no visible rows, iRow is returned unchanged, and MoveSingleRowSelection ignores
            ' it if it is not a valid index.
            Return iRow
        End Function


        Private Sub SelectRowOneRel(ByVal iRow As Integer, _
       ByVal iDelta As Integer)
            MoveSingleRowSelection(GetRowOneRel(iRow, iDelta))
        End Sub
#End Region

#End Region

#End Region


        Public ReadOnly Property p_bMultiCellBlockSelected() As Boolean
            Get
                ' True only for a block that is wider or taller than one cell. Example: 2x1 gives
                ' True, while 1x1 and 0x3 give False.
                If Me.p_rectSelectedBlock.Width > 0 And Me.p_rectSelectedBlock.Height > 0 Then
                    Return (p_rectSelectedBlock.Width > 1 Or p_rectSelectedBlock.Height > 1)
                Else
                    Return False
                End If
            End Get
        End Property


    End Class
End Namespace
