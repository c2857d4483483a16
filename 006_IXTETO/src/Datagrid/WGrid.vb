' Draws and manages a grid of rows (CRow), columns (CColumn) and cells (CItem) inside a WinForms
' control: frozen columns are painted from the left edge and the other columns are offset by
' m_ptMoveableDataTL. Rows live in m_aRows in visual order and get cumulative data-Y tops from
' RedoRowHeights. Columns live in a keyed Collection whose order sets each m_ind through
' RedoColumnIndexes. Painting walks a subset of on-screen rows that EnsureSubList finds with the
' binary search in GetRowFromDataY. Mouse down, move and up drive column resize, row resize and
' drag-select through the shared g_ColResize, g_RowResize and g_DragSelect objects. Display work
' is batched by a suspension counter, and any layout or invalidation skipped while suspended is
' replayed when the counter returns to zero.
Imports System.Windows.Forms
Imports System.Drawing
Imports IXTETO.UI_Page

Namespace Datagrid

Partial Friend Class WGrid
    Inherits IXTETO.UI_Page.CMargined
    'Coordinate systems;
    ' GrP = Grid point. point in coordinat system of the whole datagridcontaining header, columns(some frozen, some scrolling)
    ' ColL = Column local. piont WGrid client coordinat system
    ' MDP = MoveableDataPoint. points in Moveable columns area.
    ' FDP = Frozen data point. point in Frozen colum area, in WGrid client coorinate system
    ' Rel = Relative or point based. used for X. Logical coordinate system but based on the columns and row being visible and heights.
    ' Abs = Absolute (Actual) coordinate system. used for Y. Contains coordinates of non-visibile lines/rows, and odd hights.
    'NB points are defined by (X,Y)


    'NOTE: All edit controls (in the datagrid) are parented by the WGrid.
    'Thats why some very important methods are here.
    Friend Event Event_ExternalScrollTick As EventType_ExternalScrollTick
    ''' <summary>
    ''' Each event here is raised from a single On... method further down, which is the one place to
    ''' hook in before handlers see the arguments.
    ''' </summary>
    Friend Event Event_ToolTipRequest As EventType_ToolTipRequest
    Friend Event Event_DoubleClickOnItem As EventType_Item
    Friend Event Event_ColumnWidthResize As EventType_ColumnWidthResize
    Friend Event Event_RowHeightResize As EventType_RowHeightResize
    Friend Event Event_EditRequested As EventType_EditRequested
    Friend Event Event_SortChanged As EventType_ColEvents
    Public Event Event_SelectionDragged As SelectionChangedHandler
    Public Event Event_ColumnResized As ColumnResizedHandler
    Public Event Event_DataRectChanged As IXTETO.general.EventType_NoArgs
    Friend Event Event_RowContentsHeightChanged As EventType_RowContentsHeightChanged
    Public Event CellValueChanged As CellValueChangedHandler
    Public Event VallidatingCellEdit As VallidatingCellEditHandler
    Friend Event Event_LinkRequested As EventType_LinkRequested
    ''' <summary>
    ''' Kept WithEvents so the Opening handler at the end of the class sees menus assigned through
    ''' p_ContextMenuStrip.
    ''' </summary>
    Private WithEvents c_contextmenu As IXTETO.UI_Commands.CContextMenuStrip
    ''' <summary>
    ''' The active edit is held twice: as the raw WinForms control (m_ctrlEdit), which is parented,
    ''' positioned and disposed, and as its IEditable wrapper (m_mycontrolEdit), which carries
    ''' naming and values. SetEditControl sets both together.
    ''' </summary>
    Private WithEvents m_ctrlEdit As System.Windows.Forms.Control
    Private WithEvents m_mycontrolEdit As IXTETO.UI_General.IEditable

    ''' <summary>
    ''' Set when RedoRowIndexes is skipped because index updates are suspended.
    ''' ResumeRowIndexUpdates replays the renumbering, and GetRowIndex asserts that no renumbering
    ''' is still pending.
    ''' </summary>
    Private m_bRowIndexUpdateMissed As Boolean = False
    ''' <summary>
    ''' Nesting depth of SuspendRowIndexUpdates calls. RedoRowIndexes does nothing while this is
    ''' above zero.
    ''' </summary>
    Private m_iRowIndexUpdateSupensionCounter As Integer = 0
    Private g_iGrabHandle As Integer = 3
    Private m_bReadonly As Boolean = False
    ''' <summary>
    ''' Rows in display order. After RedoRowIndexes, each row's p_index equals its position in this
    ''' list.
    ''' </summary>
    Friend m_aRows As New List(Of CRow)
    ''' <summary>
    ''' Nesting depth of SuspendDisplayUpdates. Above zero, invalidation and row layout only set the
    ''' "missed" flags below.
    ''' </summary>
    Private m_iDisplayUpdateSupensionCounter As Integer = 0
    ''' <summary>
    ''' Recorded by InvalidateWholeDisplay and InvallidateDisplay while suspended, and replayed by
    ''' ResumeDisplayUpdates at depth zero.
    ''' </summary>
    Private m_bWholeScreenInvalidationMissed As Boolean = False
    ''' <summary>
    ''' Keyed by each column's p_sidPermanent, and 1-based, as VB Collections are. After
    ''' RedoColumnIndexes, a column's m_ind is its position minus one. Layout loops stop at the
    ''' first minimized column, so minimized columns are expected after all visible ones.
    ''' </summary>
    Friend m_zColumns As New Collection
    Private m_DefaultColBkColor As Color = Color.White
    ''' <summary>
    ''' Bits accumulate through SetFlags and are tested in OnMouseDown for the drag-select-rows and
    ''' drag-select-columns flags. The separate m_i32Flags from the constructor holds the
    ''' column-resize flag.
    ''' </summary>
    Private m_flags As Integer = 0
    Friend m_iCellLeftMargin As Integer = 1
    Friend m_iCellRightMargin As Integer = 1
    ''' <summary>
    ''' Row of the active edit, or -1. Set in SetEditControl and compared in DeleteRow and
    ''' EnsureEditContorPosition.
    ''' </summary>
    Private m_iRowEdit As Integer = -1
    Private m_colorGrid As Color = Color.Black
    Private m_SortButtonBackColor As Color = BackColor
    Private m_bVGridLines As Boolean = True
    Private m_bHGridLines As Boolean = True
    ''' <summary>
    ''' Set when RedoRowHeights runs while display updates are suspended, so ResumeDisplayUpdates
    ''' recomputes heights at depth zero.
    ''' </summary>
    Private m_bRedoRowHeightsMissed As Boolean = False
    ''' <summary>
    ''' Held in cell units, not pixels: X is a column index, Y a row index, and Width and Height are
    ''' counts of cells. It is treated as empty when either size is zero.
    ''' </summary>
    Private m_rectSelectCellBlock As Rectangle = New Rectangle
    Private m_bFocussed As Boolean = False
    ''' <summary>
    ''' X of a vertical divider line drawn across the whole control by Rennder. Values below zero or
    ''' past Width hide it. The next field is the horizontal counterpart.
    ''' </summary>
    Private m_iVerticalDeviderCursor As Integer = -1
    Private m_iHorizontalDeviderCursor As Integer = -1
    ''' <summary>
    ''' Client coordinates of the last button press, reused by OnDoubleClick to find the clicked
    ''' cell.
    ''' </summary>
    Private m_pointMouseLastDownAt As Point = New Point
    ''' <summary>
    ''' Last mouse point converted by MakeDataRelativePoint. DoMouseMove compares against it so
    ''' selection-drag events fire only on real movement.
    ''' </summary>
    Private m_pointMouseLastAt As Point = New Point
    Private m_RowButtonPosition As ERowButtonPosition = ERowButtonPosition.CentreBottom
    ''' <summary>
    ''' Row beside which the floater button is shown. Any index that fails IsValidRow, such as -1,
    ''' hides the button.
    ''' </summary>
    Private m_iFloaterBtnRow As Integer = -1
    ''' <summary>
    ''' Image-list indexes for the default and alternate row icon drawn in column 0. Negative means
    ''' no icon.
    ''' </summary>
    Private m_iiRow As Integer = -1
    Private m_iiRowAlternate As Integer = -1
    Friend m_bAutoSizeRows As Boolean = False
    Friend m_bRowHeightsDraggable As Boolean = True
    ''' <summary>
    ''' Total apparent width of frozen columns, and the client X where the moveable area starts.
    ''' Recomputed with m_iMoveableDataWidth by RedoPartialGridWidths.
    ''' </summary>
    Friend m_iFrozenRight As Integer = 0
    Friend m_iMoveableDataWidth As Integer = 0
    ''' <summary>
    ''' Right edge of the last painted column and bottom of the last painted row, recorded by
    ''' Rennder. ReformatFloatingControls uses them to hide the help panel when it would cover data.
    ''' </summary>
    Private m_iRightMostRender As Integer = 0
    Private m_iLowestRender As Integer = 0
    ''' <summary>
    ''' Spot marker position. The row is held as an object, not an index, so the marker follows its
    ''' row after sorting or insertion.
    ''' </summary>
    Private m_icolSpot As Integer = -1
    Private m_rowSpot As CRow = Nothing
    Private m_sHintId As String = ""
    Friend m_bChangingRowVisibility As Boolean = False
    ''' <summary>
    ''' Rows that carry a rider control, keyed by the string key that AddRider gives each rider.
    ''' </summary>
    Private m_zCarrierRows As New Collection
    Private m_bToolTipVisible As Boolean = False
    ''' <summary>
    ''' Set when FlushInvalidatedRegion is called during suspension, so the forced Update happens on
    ''' resume.
    ''' </summary>
    Private m_bScreenUpdateMissed As Boolean = False

    'One might wonder why we use controls and not controls. Whats so special about a datagrid?
    'The reasons that it cant be based on current controls are inclusive;
    'if you have alot of strings as values,
    '  then no item can be a control. Imagine a list of 5000 textboxes.
    'If you have a control as a value you'ld think you can easyly add it and associate it with an 
    '  inclusive CItem that is role as a cell item. But here are the problems; *****
    '/*******
    ' - Their are a large number of properties of a control that would need to be delegated
    '    to the scaled down cell values.
    ' - You probley would want to supress most of the events and have your very own control 
    '    messaging.
    ' - This would result in having to fullfill all the virtual methods of a control.
    'Also, because of the sparcity in existing controls designed with direct control message
    '  interface, because the fact that integrating the MS message interface would have meant
    '  creating a new window in the display hierarchy, Hence I decided on having the cell values
    '  be represented by the same controls as you would for a non datagrid situations. 
    'This in turn means that all the cell control must be imbedded in a CItem/CColumn. However,
    '  this is possible since all the value controls (textbox, m_colorbox, listbox, etc) derrive 
    '  from IXTETO.General.CMyControl, which gives them mouse and focus handling into the associated
    '  CItem. This infact makes all controls normally fuctions in most situations. 
    '  What we need to do with these is to surpress their mouse and key down events so they dont
    '  catch key down events.
    'Now, when we say "wrap" by subclassing the value controls from the IXTETO wrap classes, this subclasses
    '  should override the constructor and the KeyPressHandler method. The constructor is required
    '  to initialize the base class (well, one call that) and to set any desired properties. The
    '  KeyPressHandler need only handle the suppression of mouse and key down events. (if this is
    '  desired. Ofcourse you could delay their surpression in the override by forwarding unique
    '  occurances of these ocurances to the grid.)
    '********/
    Public Sub EnsureRenderers()
        'If we kept our value controls alive then we wouldnt have to do this.
        'Since each column has its own renderer, when we how the value of a row but dont change it,
        ' we still need the renderer, SO
        Dim itm As CItem
        ' Walks every item of every row, visible or not, so each has a renderer and a render value
        ' matching its current value before painting.
        For Each row As CRow In m_aRows
            For Each itm In row.p_aItems
                itm.EnsureRenderer()
                itm.EnsureRenderValueUptoDate()
            Next
        Next
    End Sub

    ''' <summary>
    ''' Clears both halves of the spot so the paint test (column index and row identity) can no
    ''' longer match.
    ''' </summary>
    Public Sub ClearSpot()
        m_icolSpot = -1
        m_rowSpot = Nothing
        Invalidate()
    End Sub
    ''' <summary>
    ''' p_Row returns Nothing for an out-of-range index, so a bad row index leaves no spot drawn,
    ''' although the column is stored.
    ''' </summary>
    Public Sub PostionSpot(ByVal icolSpot As Integer, ByVal irowSpot As Integer)
        m_icolSpot = icolSpot
        m_rowSpot = p_Row(irowSpot)
        Invalidate()
    End Sub
    Public Property p_imgSpot() As Image
        Get
            Return m_imgSpot
        End Get
        Set(ByVal Value As Image)
            m_imgSpot = Value
        End Set
    End Property
    ''' <summary>
    ''' Any previous panel is detached first. The new one is centred by ReformatFloatingControls,
    ''' which also hides it when it overlaps the rendered data.
    ''' </summary>
    Public Sub SetHelpPanel(ByVal cHlpPanel As Control)
        If (m_cHlpPanel IsNot Nothing) Then
            Me.Controls.Remove(m_cHlpPanel)
            m_cHlpPanel = Nothing
        End If
        m_cHlpPanel = cHlpPanel
        If (cHlpPanel IsNot Nothing) Then
            Me.Controls.Add(cHlpPanel)
            ReformatFloatingControls()
        End If
    End Sub


    ''' <summary>
    ''' Delegates to the parent grid. Without a parent, the getter falls through and returns 0.
    ''' </summary>
    Public ReadOnly Property p_iMinimumRowHeight() As Integer
        Get
            If m_datagridParent IsNot Nothing Then
                Return m_datagridParent.p_iMinimumRowHeight
            End If
        End Get
    End Property
    Public Overridable ReadOnly Property p_bAllowColumnResize() As Boolean
        Get
            Return True
        End Get
    End Property
    Public ReadOnly Property p_bHasFrozenArea() As Boolean
        Get
            Return m_iFrozenRight > 0
        End Get
    End Property
    ''' <summary>
    ''' Counts only the unbroken run of frozen columns from the left. For frozen, frozen, unfrozen,
    ''' frozen the result is 2.
    ''' </summary>
    Public ReadOnly Property p_iNumFrozenColumns() As Integer
        Get
            'cols must all be contuguous from the left,
            Dim iRetVal As Integer = 0
            For Each col As CColumn In m_zColumns
                If Not col.m_bFrozen Then
                    Exit For
                Else
                    iRetVal += 1
                End If
            Next
            Return iRetVal
        End Get
    End Property
    ''' <summary>
    ''' Re-places the edit control after the parent reports a display re-layout, since cell
    ''' positions may have moved.
    ''' </summary>
    Public Sub Event_DisplayRefactored()
        If p_bIsEditInProgress Then
            EnsureEditContorPosition()
        End If
    End Sub
    ''' <summary>
    ''' Width right of the frozen area up to the right edge, i.e. the room left for scrolling
    ''' columns.
    ''' </summary>
    Friend ReadOnly Property p_iMovableWidth() As Integer
        Get
            Return p_RightEdge - m_iFrozenRight
        End Get
    End Property
    ''' <summary>
    ''' Pairs the columns of both grids by collection order and copies each frozen flag. It does
    ''' nothing unless both grids have the same, non-zero column count. Widths and positions are not
    ''' recomputed here.
    ''' </summary>
    Public Sub MatchFrozenColumns(ByVal grid As WGrid)

        If m_zColumns.Count = grid.m_zColumns.Count And m_zColumns.Count > 0 Then
            Dim colThisGrid As CColumn
            Dim colOtherGrid As CColumn
            Dim iEnumeratorThisGrid As System.Collections.IEnumerator
            iEnumeratorThisGrid = m_zColumns.GetEnumerator()
            For Each colOtherGrid In grid.m_zColumns
                iEnumeratorThisGrid.MoveNext()
                colThisGrid = CType(iEnumeratorThisGrid.Current, CColumn)
                colThisGrid.m_bFrozen = colOtherGrid.m_bFrozen
            Next

        End If
    End Sub
    ''' <summary>
    ''' Display width between the margins minus the frozen width. ReformatFloatingControls compares
    ''' it with p_iMovableDataWidth to place the column button.
    ''' </summary>
    Public ReadOnly Property p_iUnfrozenDisplayWidth() As Integer
        Get
            Return p_HGap - m_iFrozenRight
        End Get
    End Property
    Public ReadOnly Property p_bIsRowTextShown() As Boolean
        Get
            Return m_datagridParent IsNot Nothing AndAlso m_datagridParent.p_bIsRowTextShown
        End Get
    End Property
    ''' <summary>
    ''' Sums each row's tallest preferred cell height, including rows that are not visible.
    ''' RecalcNow is passed on so rows can re-measure first.
    ''' </summary>
    Public Function GetPreferredHeight(ByVal RecalcNow As ERecalcNow) As Integer
        Dim iRetVal As Integer = 0
        For Each row As CRow In m_aRows
            iRetVal += row.GetTallestPreferredCellHeight(RecalcNow)
        Next
        Return iRetVal
    End Function
    Public ReadOnly Property p_RenderInfo() As IXTETO.general.CRenderInfo
        Get
            Return m_datagridParent.p_RenderInfo
        End Get
    End Property

    ''' <summary>
    ''' Releases the context-menu link before tearing down rows, then replaces the list so no
    ''' torn-down row stays reachable.
    ''' </summary>
    Public Overrides Sub DoTearDown()

        MyBase.DoTearDown()
        IXTETO.UI_Commands.CContextMenuStrip.SetGeneralRef(c_contextmenu, Nothing)
        For Each row As CRow In Me.p_Rows
            row.TearDown()
        Next
        m_aRows = New List(Of CRow)
    End Sub
    Friend Overridable Sub SetColButtonDimnes(ByVal bDim As Boolean)
        If (c_btnColumn IsNot Nothing) Then
            c_btnColumn.p_bDim = bDim
        End If
    End Sub
    ''' <summary>
    ''' Handlers fill m_ToolTip on the shared argument object. Whatever it holds after the event is
    ''' returned.
    ''' </summary>
    Protected Overridable Function OnToolTipRequest(ByVal icol As Integer, ByVal iRow As Integer) As IXTETO.general.CToolTipDesc
        Dim ttr As New CEventArgs_ToolTipRequest(icol, iRow)
        RaiseEvent Event_ToolTipRequest(Me, ttr)
        Return ttr.m_ToolTip
    End Function
    ''' <summary>
    ''' Setting a new image list re-derives the left margin of column 0 so text clears the row icon.
    ''' </summary>
    Public Property p_imagelistRow() As ImageList
        Get
            Return m_imagelistRow
        End Get
        Set(ByVal Value As ImageList)
            m_imagelistRow = Value
            ReviewRowHeaderIconMargin()
        End Set
    End Property
    ''' <summary>
    ''' Indexes are stored as given. The margin is recomputed from whatever image the default index
    ''' now selects.
    ''' </summary>
    Public Sub SetRowIconIndexes(ByVal iiDefault As Integer, ByVal iiAlternate As Integer)
        m_iiRow = iiDefault
        m_iiRowAlternate = iiAlternate
        ReviewRowHeaderIconMargin()
    End Sub
    Public ReadOnly Property p_imageRow() As Image
        Get
            If (Not m_imagelistRow Is Nothing) And (m_iiRow >= 0) Then
                Return m_imagelistRow.Images(m_iiRow)
            Else
                Return Nothing
            End If
        End Get
    End Property
    ''' <summary>
    ''' Reserves the icon width plus 2 px in column 0's left margin, e.g. a 16 px wide icon gives
    ''' 18. Without an icon the margin falls back to 2. Column 0 is found by m_ind, not collection
    ''' position.
    ''' </summary>
    Public Sub ReviewRowHeaderIconMargin()
        If Not (Me.p_col(0) Is Nothing) Then
            If p_imageRow IsNot Nothing Then
                Me.p_col(0).p_iCellLeftMargin = 2 + p_imageRow.Width
            Else
                Me.p_col(0).p_iCellLeftMargin = 2
            End If
        End If
    End Sub

    'NEW ITEM INTERFACE
    Friend Function IsValidItem(ByVal iCol As Integer, ByVal iRow As Integer) As Boolean
        Return IsVallidCol(iCol) And IsValidRow(iRow)
    End Function
    ''' <summary>
    ''' Returns Nothing when the row index is out of range. Column range handling is left to
    ''' CRow.p_Item.
    ''' </summary>
    Default Friend ReadOnly Property p_item(ByVal iCol As Integer, ByVal iRow As Integer) As CItem
        Get
            Dim row As CRow = Me.p_Row(iRow)
            If Not row Is Nothing Then
                Return row.p_Item(iCol)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing when no item exists at that position.
    ''' </summary>
    Friend ReadOnly Property p_Value(ByVal iCol As Integer, ByVal iRow As Integer) As Object
        Get
            Dim itm As CItem = Me.p_item(iCol, iRow)
            If Not itm Is Nothing Then
                Return itm.p_value()
            End If
        End Get
    End Property

    'EDITS
    ' * Anything to do with the edit control, the actual interface is optained
    ' from CGRid, CDatagrid, CDataLens
    ' * Dont get me worng, I love edits. But edit interaction is in two bits;
    ' - control by the a cell parallel entity (typically the grid),
    ' - control by wrapped by the underlying edit control.
    ' * This is cool and all that. But if you want to move teh edit control
    ' by the mouse, as in scroll (typycally) and have the acive edit movre with it
    ' you must have a CItem that is the EditControl.
    ' AND if we want the specialized CEdit type controls we can add differferent plug-ins
    ' so that in the case of an existing native control we can plug into the controls
    ' existing interface to insert custom validation and the role of the wrap.

#Region "AddXXX"
    ''' <summary>
    ''' Floating buttons are children of the grid and are placed by ReformatFloatingControls, not by
    ''' layout containers.
    ''' </summary>
    Friend ReadOnly Property p_btnFloater() As CFlatButton
        Get
            Return c_btnFloater
        End Get
    End Property
    ''' <summary>
    ''' Setting the row moves the floater at once. A row that fails IsValidRow hides it.
    ''' </summary>
    Friend Property p_iFloaterBtnRow() As Integer
        Get
            Return m_iFloaterBtnRow
        End Get
        Set(ByVal Value As Integer)
            m_iFloaterBtnRow = Value
            ReformatFloatingControls()
        End Set
    End Property
    ''' <summary>
    ''' The created button is kept as c_btnColumn, is pinned to the top of the grid, and its height
    ''' also feeds p_iAutoRowHeight.
    ''' </summary>
    Friend Function AddColumnButton(ByVal sText As String, ByVal colorFace As Drawing.Color, ByVal iWidth As Integer, Optional ByVal sToolTip As String = "") As CFlatButton
        c_btnColumn = New IXTETO.UI_Page.CFlatButton(sText, colorFace, iWidth, sToolTip)
        Me.Controls.Add(c_btnColumn)
        Return c_btnColumn
    End Function
    ''' <summary>
    ''' Adopts a button owned by another parent. If the button already belongs to this grid, neither
    ''' its stored position nor its layout changes.
    ''' </summary>
    Friend Sub EnsureRowButton(ByVal btnAddRow As CFlatButton, ByVal RowButtonPosition As ERowButtonPosition)
        If (Not btnAddRow.Parent Is Nothing) AndAlso (Not btnAddRow.Parent Is Me) Then
            btnAddRow.Parent.Controls.Remove(btnAddRow)
        End If
        If btnAddRow.Parent Is Nothing Then
            SetAddRowBtn(btnAddRow, RowButtonPosition)
        End If
    End Sub
    ''' <summary>
    ''' Records the button and its placement, then lays it out immediately.
    ''' </summary>
    Private Sub SetAddRowBtn(ByVal btnRow As CFlatButton, ByVal RowButtonPosition As ERowButtonPosition)
        c_btnRow = btnRow
        m_RowButtonPosition = RowButtonPosition
        Me.Controls.Add(btnRow)
        ReformatFloatingControls()
    End Sub
    ''' <summary>
    ''' Builds a fresh button and places it at the requested bottom position.
    ''' </summary>
    Friend Function AddRowButton(ByVal sText As String, ByVal colorFace As Drawing.Color, ByVal iWidth As Integer, ByVal RowButtonPosition As ERowButtonPosition, Optional ByVal sToolTip As String = "") As CFlatButton
        Dim btn As New CFlatButton(sText, colorFace, iWidth, sToolTip)
        SetAddRowBtn(btn, RowButtonPosition)
        Return btn
    End Function

    ''' <summary>
    ''' Removes the button from Controls only if this grid is its parent, then forgets it either
    ''' way.
    ''' </summary>
    Friend Sub ClearRowButton()
        If Not c_btnRow Is Nothing Then
            If c_btnRow.Parent Is Me Then
                Me.Controls.Remove(c_btnRow)
            End If
            c_btnRow = Nothing
        End If
    End Sub

    ''' <summary>
    ''' The floater is positioned next to the row in m_iFloaterBtnRow, so it stays hidden until that
    ''' row index is valid.
    ''' </summary>
    Friend Function AddFloaterButton(ByVal sText As String, ByVal colorFace As Drawing.Color, ByVal iWidth As Integer, Optional ByVal sToolTip As String = "") As CFlatButton
        c_btnFloater = New IXTETO.UI_Page.CFlatButton(sText, colorFace, iWidth, sToolTip)
        Me.Controls.Add(c_btnFloater)
        Return c_btnFloater
    End Function
    ''' <summary>
    ''' Help text lines drawn under the last row in screen style. ClearLines also invalidates so
    ''' removed text disappears.
    ''' </summary>
    Private m_zLines As New Collection
    Friend Sub ClearLines()
        m_zLines = New Collection
        Invalidate()
    End Sub
    Friend Sub AddLine(ByVal sHelp As String)
        m_zLines.Add(sHelp)
    End Sub

    Private m_zButtons_Left As New Collection
    Private m_zButtons_Right As New Collection
    ''' <summary>
    ''' Left-side buttons are stacked left to right from the left edge, and right-side ones right to
    ''' left from the right edge, both just below the data.
    ''' </summary>
    Friend Function AddButton(ByVal sButton As String, ByVal iWidth As Integer, ByVal colorBtn As Color, ByVal ButtonSide As EButtonSide, Optional ByVal sToolTip As String = "") As CFlatButton
        Dim bt As New CFlatButton(sButton, colorBtn, iWidth, sToolTip)
        Me.Controls.Add(bt)
        If ButtonSide = EButtonSide.Left Then
            m_zButtons_Left.Add(bt)
        Else
            m_zButtons_Right.Add(bt)
        End If
        Return bt
    End Function
#End Region

#Region "Columns"
    ''' <summary>
    ''' False for an invalid index, so callers can test any column number.
    ''' </summary>
    Public ReadOnly Property p_bIsColMinimized(ByVal iCol As Integer) As Boolean
        Get
            Return IsVallidCol(iCol) AndAlso Me.p_col(iCol).p_bIsMinized
        End Get

    End Property
    ''' <summary>
    ''' Looks the column up by permanent id, not index, so the call keeps working after columns are
    ''' moved.
    ''' </summary>
    Public Sub MaximizeCol(ByVal idPermanent As Integer)
        Dim col As CColumn = GetColFromPermanentId(idPermanent)
        If Not col Is Nothing Then
            If col.p_bIsMinized Then
                col.p_bIsMinized = False
            End If
        End If
    End Sub
    ''' <summary>
    ''' Clears the minimized state of every column, including ones already normal.
    ''' </summary>
    Public Sub MaximizeAllCols()
        Dim col As CColumn
        For Each col In m_zColumns
            col.p_bIsMinized = False
        Next
    End Sub
    ''' <summary>
    ''' Minimizing also unfreezes, because the layout loops stop at the first minimized column and a
    ''' frozen minimized column would cut the frozen run short.
    ''' </summary>
    Public Sub MinimizeColumn(ByVal idPermanent As Integer)
        Dim col As CColumn = GetColFromPermanentId(idPermanent)
        If Not col Is Nothing Then
            If Not col.p_bIsMinized Then
                col.p_bIsMinized = True
                col.m_bFrozen = False
            End If
        End If

    End Sub
#End Region

    ''' <summary>
    ''' Takes the middle of the row, shifts it by iDelta control heights, and looks up the row
    ''' there. For example, with m_ptMoveableDataTL.Y = -40, p_iTop = 100, height 20, Height 300 and
    ''' iDelta 1, the lookup Y is 40 + 100 + 10 + 300 = 450. It returns -1 unless the point lands on
    ''' a row, and returns the argument unchanged if iRow is not a row.
    ''' </summary>
    Friend Function GetRowPageRel(ByVal iRow As Integer, ByVal iDelta As Integer) As Integer
        Dim row As CRow = Me.p_Row(iRow)
        If Not row Is Nothing Then
            Dim iDataY As Integer = -m_ptMoveableDataTL.Y + row.p_iTop + CInt(row.m_iHeight / 2) + (iDelta * Height)
            Dim RowHitType As ERowHitType = ERowHitType.NoVisibileRows
            iRow = GetRowFromDataY(iDataY, RowHitType)
            If RowHitType <> ERowHitType.PointOnARow Then
                iRow = -1
            End If
        End If
        Return iRow
    End Function


    ''' <summary>
    ''' Test-script actions are passed to the base class, and its result string is returned
    ''' unchanged.
    ''' </summary>
    Friend Overloads Overrides Function DoAct(ByVal idAct As String, ByVal arg As TestScript.CActArg, ByRef bufferAck() As Byte) As String
        Dim sResults As String = ""
        Dim idMine As String = idAct
        sResults = MyBase.DoAct(idAct, arg, bufferAck)
        Return sResults
    End Function
    Friend Enum EShowAltIcon
        No
        Yes
    End Enum
    ''' <summary>
    ''' Builds a check-state tree for test scripts: row and column counts, minimized columns, the
    ''' active edit's text, then one node per visible row holding each cell's display string and any
    ''' rider's own state. "(AltIcon)" is appended only when asked and the parent marks that row for
    ''' the alternate icon.
    ''' </summary>
    Friend Function MakeCheckState(ByVal ShowAltIcon As WGrid.EShowAltIcon) As TestScript.CCheckState
        Dim csThis As TestScript.CCheckState
        Dim csTest As New TestScript.CCheckState("Grid")
        'Add contents info
        csTest.AddSubState("NumRows = " & p_iNumRows.ToString())
        csTest.AddSubState("NumCols = " & p_iNumColumns.ToString())
        Dim col As CColumn
        'Add min/maxized column info
        For Each col In m_zColumns
            If col.p_bIsMinized Then
                csTest.AddSubState(col.m_ind.ToString() & " - Minimized")
            End If
        Next
        If m_colEdit IsNot Nothing And m_mycontrolEdit IsNot Nothing Then
            Dim csMsg As TestScript.CCheckState = csTest.AddSubState("Edit")
            csMsg.AddSubState(m_mycontrolEdit.p_sCheckStateText)
        End If
        'Add data grid info (somangled)
        Dim csMsgMissed As TestScript.CCheckState = csTest.AddSubState("Rows")
        Dim item As CItem
        Dim row As CRow
        Dim s As String
        Dim iRowEnum As Integer = 0
        For Each row In p_Rows
            If row.p_bIsVisible Then
                s = "Row" & row.p_index.ToString()
                If ShowAltIcon = EShowAltIcon.Yes AndAlso m_datagridParent(row.p_index).m_bAlternateIcon Then
                    s &= " (AltIcon)"
                End If
                csThis = csMsgMissed.AddSubState(s)
                ' loop to num of columns
                For iRowEnum = 0 To p_iNumColumns - 1
                    item = row.p_Item(iRowEnum)
                    'add grid items to current sub state.
                    csThis.AddSubState(item.p_StringDisplayValue)
                Next
                If Not row.p_rider Is Nothing Then
                    csThis.AddSubState(row.p_rider.MakeCheckState)
                End If
            End If
        Next
        Return csTest
    End Function

    ''' <summary>
    ''' Each column is named from the grid name and its permanent id, so names survive column moves.
    ''' </summary>
    Public Overrides Sub SetWinName(ByVal sWinName As String)
        MyBase.SetWinName(sWinName)
        Dim col As CColumn
        For Each col In m_zColumns
            col.SetWinName(MakeColWinName(col))
        Next
    End Sub

    ''' <summary>
    ''' Rider controls are cleared too, but only when their type implements IWinName. The interface
    ''' is found by name with a case-insensitive reflection lookup.
    ''' </summary>
    Public Overrides Sub ClearWinName()
        MyBase.ClearWinName()
        Dim col As CColumn
        Dim ctrl As Control
        Dim row As CRow
        For Each col In m_zColumns
            col.ClearWinName()
        Next
        For Each row In p_zCarrierRows
            ctrl = row.p_controlRider
            If Not ctrl Is Nothing Then
                If Not (ctrl.GetType().GetInterface(GetType(IXTETO.UI_General.IWinName).Name, True) Is Nothing) Then
                    CType(ctrl, IXTETO.UI_General.IWinName).ClearWinName()
                End If
            End If
        Next
    End Sub
    Protected Overridable Sub OnDoubleClickOnItem(ByVal e As CEventArgs_Item)
        RaiseEvent Event_DoubleClickOnItem(Me, e)
    End Sub


    ''' <summary>
    ''' Y of the data origin. It holds the data top in client coordinates, used to turn data Y into
    ''' client Y.
    ''' </summary>
    Public ReadOnly Property p_iDataTop() As Integer
        Get
            Return m_ptMoveableDataTL.Y
        End Get
    End Property
    Public ReadOnly Property p_iMDataLeft() As Integer
        Get
            Return m_ptMoveableDataTL.X
        End Get
    End Property

    ''' <summary>
    ''' Measurement graphics are re-fetched before Reformat so text measuring during layout uses the
    ''' current surface. The graphics are not fetched for a disposed control.
    ''' </summary>
    Protected Overrides Sub OnSizeChanged(ByVal e As System.EventArgs)
        MyBase.OnSizeChanged(e)
        If (Not Me.IsDisposed) Then
            m_graphics = GetMeasurementGraphics()
        End If

        Reformat()
    End Sub

    ''' <summary>
    ''' A new parent can mean a new measurement surface, so graphics are re-fetched.
    ''' </summary>
    Protected Overrides Sub OnParentChanged(ByVal e As System.EventArgs)
        MyBase.OnParentChanged(e)
        m_graphics = GetMeasurementGraphics()
    End Sub
    ''' <summary>
    ''' Returns Nothing without a parent grid. SetItemValue_try refuses to set values while
    ''' m_graphics is Nothing.
    ''' </summary>
    Public Function GetMeasurementGraphics() As System.Drawing.Graphics
        If m_datagridParent IsNot Nothing Then
            Return m_datagridParent.GetMeasurementGraphics()
        End If
    End Function
    ''' <summary>
    ''' Returns the wrapper only while both halves of the edit are set, and Nothing otherwise.
    ''' </summary>
    Friend ReadOnly Property p_ctrlEdit() As IXTETO.UI_General.IEditable
        Get
            If (Not m_mycontrolEdit Is Nothing) And (Not m_ctrlEdit Is Nothing) Then
                Return m_mycontrolEdit
            End If
        End Get
    End Property
    ''' <summary>
    ''' Adds the apparent widths of all columns before col, starting at the moveable origin. Frozen
    ''' and minimized columns are counted too, unlike RedoColumnPositions. With X = -30 and widths
    ''' 50 and 60 before it, the third column starts at 80. A column not in the grid gets the sum of
    ''' all widths.
    ''' </summary>
    Friend Function GetColumnLeftEdge(ByVal col As CColumn) As Integer
        Dim iLeft As Integer
        iLeft = m_ptMoveableDataTL.X
        Dim colT As CColumn
        For Each colT In m_zColumns
            If (colT Is col) Then
                Exit For
            End If
            iLeft += colT(CColumn.EWidthType.Aparrant)
        Next
        Return iLeft
    End Function


    ''' <summary>
    ''' Stores the divider X and repaints the whole display so the old line is erased.
    ''' </summary>
    Friend Sub SetVerticalDeviderCursor(ByVal iAtX As Integer)
        m_iVerticalDeviderCursor = iAtX
        Me.InvalidateWholeDisplay()
    End Sub
    Friend Sub SetHorizontalDeviderCursor(ByVal iAtY As Integer)
        m_iHorizontalDeviderCursor = iAtY
        InvalidateWholeDisplay()
    End Sub

    ''' <summary>
    ''' m_bFocussed mirrors WinForms focus for this control only, not for child edit controls.
    ''' </summary>
    Protected Overrides Sub OnGotFocus(ByVal e As System.EventArgs)
        MyBase.OnGotFocus(e)
        m_bFocussed = True
    End Sub

    Protected Overrides Sub OnLostFocus(ByVal e As System.EventArgs)
        MyBase.OnLostFocus(e)
        m_bFocussed = False
    End Sub


    ''' <summary>
    ''' The first sort level gets the highest number (Count - 1) and each later one a lower number.
    ''' With 3 levels, a column found in the second entry gets 1. Unsorted columns get -1 and
    ''' direction None.
    ''' </summary>
    Private Shadows Function GetColSortLevel(ByVal zSortLevels As Collection, ByVal col As CColumn, ByRef SortDirection As ESortDirection) As Integer
        Dim iRetVal As Integer = zSortLevels.Count - 1
        Dim sl As CSortLevel
        SortDirection = ESortDirection.None
        For Each sl In zSortLevels
            If sl.m_spermanentidCol = col.p_idPermanent.ToString() Then
                SortDirection = sl.m_SortDirection
                Return iRetVal
            Else
                iRetVal -= 1
            End If
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Every column is updated, so columns dropped from the sort are reset to -1 / None.
    ''' </summary>
    Friend Shadows Sub ApplySortLevelsToColumns(ByVal zSortLevels As Collection)
        Dim col As CColumn
        Dim iSortLevel As Integer
        Dim sortDirection As ESortDirection
        For Each col In m_zColumns
            iSortLevel = GetColSortLevel(zSortLevels, col, sortDirection)
            col.SetSortLevelAndDirection(iSortLevel, sortDirection)
        Next
    End Sub

    ''' <summary>
    ''' Esc restores the value saved before editing and returns focus to the parent grid. Every
    ''' other key first moves focus to the parent and starts the next edit only if that focus change
    ''' succeeded, so a control that refuses to lose focus stays in edit. Home goes to column 0, End
    ''' to the last non-minimized column, and the wheel page-scrolls by Nav.m_iMeta.
    ''' </summary>
    Friend Sub EditControlNavigation(ByVal ed As IXTETO.UI_General.IEditable, ByVal iCol As Integer, ByVal iRow As Integer, ByVal Nav As IXTETO.UI_General.Navigation)
        Select Case Nav.m_NavType
            Case IXTETO.UI_General.ENavType.Esc
                ed.ReinstateProtectedValue()
                IXTETO.general.modGeneral.FocusOn(p_parent)
            Case IXTETO.UI_General.ENavType.Tab, IXTETO.UI_General.ENavType.Right
                If (IXTETO.general.modGeneral.FocusOn(p_parent)) Then
                    StartEditToTheRight(iCol, iRow)
                End If
            Case IXTETO.UI_General.ENavType.Ret, IXTETO.UI_General.ENavType.Down
                If (IXTETO.general.modGeneral.FocusOn(p_parent)) Then
                    StartEditBelow(iCol, iRow)
                End If
            Case IXTETO.UI_General.ENavType.Up
                If (IXTETO.general.modGeneral.FocusOn(p_parent)) Then
                    StartEditAbove(iCol, iRow)
                End If
            Case IXTETO.UI_General.ENavType.Left
                If (IXTETO.general.modGeneral.FocusOn(p_parent)) Then
                    StartEditToTheLeft(iCol, iRow)
                End If
            Case IXTETO.UI_General.ENavType.PgDown
                If (IXTETO.general.modGeneral.FocusOn(p_parent)) Then
                    StartEditPageBelow(iCol, iRow)
                End If
            Case IXTETO.UI_General.ENavType.PgUp
                If (IXTETO.general.modGeneral.FocusOn(p_parent)) Then
                    StartEditPageAbove(iCol, iRow)
                End If

            Case IXTETO.UI_General.ENavType.Home
                If (IXTETO.general.modGeneral.FocusOn(p_parent)) Then
                    p_parent.StartCellEdit(0, iRow)
                End If
            Case IXTETO.UI_General.ENavType.Nd
                If (IXTETO.general.modGeneral.FocusOn(p_parent)) Then
                    p_parent.StartCellEdit(p_parent.GetLastNonMinimizedColumnIndex(), iRow)
                End If
            Case IXTETO.UI_General.ENavType.MouseWheel
                If (IXTETO.general.modGeneral.FocusOn(p_parent)) Then
                    p_parent.PageScroll(Nav.m_iMeta)
                End If
        End Select

    End Sub
    ''' <summary>
    ''' Steps left through cells in row-major order: from column 0 it wraps to the last column of
    ''' the previous row, and from row 0 to the last row. With 3 columns, a start at (0,2) moves to
    ''' (2,1). Minimized columns and hidden rows are skipped, and the loop ends once it gets back to
    ''' the start cell.
    ''' </summary>
    Friend Sub StartEditToTheLeft(ByVal iCol As Integer, ByVal iRow As Integer)
        Dim id_iColT As Integer = iCol
        Dim id_iRowT As Integer = iRow
        Do
            If iCol > 0 Then
                iCol -= 1
            Else
                iCol = p_iNumColumns - 1
                If iRow > 0 Then
                    iRow -= 1
                Else
                    iRow = p_iNumRows - 1
                End If
            End If
            If Not Me.p_bIsColMinimized(iCol) And Me.p_Row(iRow).p_bIsVisible Then
                p_parent.StartCellEdit(iCol, iRow)
                Exit Do
            ElseIf (id_iColT = iCol And id_iRowT = iRow) Then
                Exit Do
            End If
        Loop
    End Sub
    ''' <summary>
    ''' Mirror of StartEditToTheLeft: after the last column it wraps to column 0 of the next row,
    ''' and after the last row back to row 0, so (last, last) moves to (0,0).
    ''' </summary>
    Friend Sub StartEditToTheRight(ByVal iCol As Integer, ByVal iRow As Integer)
        Dim id_iColT As Integer
        Dim id_iRowT As Integer
        id_iColT = iCol
        id_iRowT = iRow
        Do
            If iCol < p_iNumColumns - 1 Then
                iCol += 1
            Else
                iCol = 0
                If iRow < p_iNumRows - 1 Then
                    iRow += 1
                Else
                    iRow = 0
                End If
            End If
            If Not Me.p_bIsColMinimized(iCol) And Me.p_Row(iRow).p_bIsVisible Then
                p_parent.StartCellEdit(iCol, iRow)
                Exit Do
            ElseIf (id_iColT = iCol And id_iRowT = iRow) Then
                Exit Do
            End If
        Loop
    End Sub
    ''' <summary>
    ''' Column-major: moves up one row, and from row 0 jumps to the last row of the column to the
    ''' left, wrapping to the last column from column 0. The same skip and stop rules apply.
    ''' </summary>
    Friend Sub StartEditAbove(ByVal iCol As Integer, ByVal iRow As Integer)
        Dim id_iColT As Integer
        Dim id_iRowT As Integer
        id_iColT = iCol
        id_iRowT = iRow
        Do
            If iRow > 0 Then
                iRow -= 1
            Else
                iRow = p_iNumRows - 1
                If iCol > 0 Then
                    iCol -= 1
                Else
                    iCol = p_iNumColumns - 1
                End If
            End If
            If Not Me.p_bIsColMinimized(iCol) And Me.p_Row(iRow).p_bIsVisible Then
                p_parent.StartCellEdit(iCol, iRow)
                Exit Do
            ElseIf (id_iColT = iCol And id_iRowT = iRow) Then
                Exit Do
            End If
        Loop
    End Sub
    ''' <summary>
    ''' Column-major counterpart of StartEditAbove: below the last row it goes to row 0 of the next
    ''' column.
    ''' </summary>
    Friend Sub StartEditBelow(ByVal iCol As Integer, ByVal iRow As Integer)
        Dim id_iColT As Integer
        Dim id_iRowT As Integer
        id_iColT = iCol
        id_iRowT = iRow
        Do
            If iRow < p_iNumRows - 1 Then
                iRow += 1
            Else
                iRow = 0
                If iCol < p_iNumColumns - 1 Then
                    iCol += 1
                Else
                    iCol = 0
                End If
            End If
            If Not Me.p_bIsColMinimized(iCol) And Me.p_Row(iRow).p_bIsVisible Then
                p_parent.StartCellEdit(iCol, iRow)
                Exit Do
            ElseIf (id_iColT = iCol And id_iRowT = iRow) Then
                Exit Do
            End If
        Loop
    End Sub
    ''' <summary>
    ''' Shifts the row's middle by one control height per page and edits the row found there. Points
    ''' above or below all rows clamp to the first or last row. No edit starts when the lookup
    ''' reports no visible rows or no valid row.
    ''' </summary>
    Friend Sub StartEditPageRel(ByVal iCol As Integer, ByVal iRow As Integer, ByVal iPageDelta As Integer)
        Dim row As CRow = Me.p_Row(iRow)
        If (Not row Is Nothing) Then
            Dim iRowT As Integer
            Dim iDataY As Integer = row.p_iTop + CInt(row.m_iHeight / 2)
            Dim RowHitType As ERowHitType = ERowHitType.NoVisibileRows
            iRowT = GetRowFromDataY(-m_ptMoveableDataTL.Y + iDataY + (Height * iPageDelta), RowHitType)
            Select Case RowHitType
                Case ERowHitType.PointAboveRows
                    p_parent.StartCellEdit(iCol, 0)
                Case ERowHitType.PointBelowRows
                    p_parent.StartCellEdit(iCol, p_iNumRows - 1)
                Case ERowHitType.PointOnARow
                    p_parent.StartCellEdit(iCol, iRowT)
            End Select
        End If
    End Sub
    Private Sub StartEditPageBelow(ByVal iCol As Integer, ByVal iRow As Integer)
        StartEditPageRel(iCol, iRow, 1)
    End Sub
    Private Sub StartEditPageAbove(ByVal iCol As Integer, ByVal iRow As Integer)
        StartEditPageRel(iCol, iRow, -1)
    End Sub
    ''' <summary>
    ''' Both sizes must be positive. A zero-width block counts as no selection.
    ''' </summary>
    Friend ReadOnly Property p_bIsBlockSelected() As Boolean
        Get
            Return m_rectSelectCellBlock.Width > 0 And m_rectSelectCellBlock.Height > 0
        End Get
    End Property
    Friend ReadOnly Property p_rectSelectedBlock() As Rectangle
        Get
            Return m_rectSelectCellBlock
        End Get
    End Property
    Friend ReadOnly Property p_parent() As IXTETO.Datagrid.CDataGrid
        Get
            Return m_datagridParent
        End Get
    End Property
    ''' <summary>
    ''' Delegates to the parent grid, which must be set.
    ''' </summary>
    Friend Function p_bIsVallid() As Boolean
        Return m_datagridParent.p_bIsVallid()
    End Function
    Friend ReadOnly Property p_iNumColumns() As Integer
        Get
            Return m_zColumns.Count
        End Get
    End Property
    ''' <summary>
    ''' Lets every column rebuild its paint resources, then repaints once.
    ''' </summary>
    Friend Sub RedoPaintwork()
        Dim col As CColumn
        For Each col In m_zColumns
            col.RedoPaintwork()
        Next
        Invalidate()
    End Sub
    Friend Sub OnColumnWidthResize(ByVal e As CEventArgs_ColumnWidthResize)
        RaiseEvent Event_ColumnWidthResize(Me, e)
    End Sub
    Friend Sub OnRowHeightResize(ByVal e As CEventArgs_RowHeightResize)
        RaiseEvent Event_RowHeightResize(Me, e)
    End Sub
    ''' <summary>
    ''' Grid line toggles repaint the whole display, including floating controls.
    ''' </summary>
    Friend Property p_bVGridLines() As Boolean
        Get
            Return m_bVGridLines
        End Get
        Set(ByVal Value As Boolean)
            m_bVGridLines = Value
            Me.InvalidateWholeDisplay()
        End Set
    End Property
    Friend Property p_bHGridLines() As Boolean
        Get
            Return m_bHGridLines
        End Get
        Set(ByVal Value As Boolean)
            m_bHGridLines = Value
            InvalidateWholeDisplay()
        End Set
    End Property
    Friend Overridable Sub OnLink(ByVal e As CEventArgs_LinkRequested)
        RaiseEvent Event_LinkRequested(Me, e)
    End Sub

    ''' <summary>
    ''' Identity search over all rows, so it is linear in the row count.
    ''' </summary>
    Friend Function IsValidRow(ByVal row As CRow) As Boolean
        Dim rowT As CRow
        For Each rowT In p_Rows
            If (rowT Is row) Then
                Return True
            End If
        Next
        Return False
    End Function
    ''' <summary>
    ''' Range check only: valid indexes run from 0 to p_iNumRows - 1.
    ''' </summary>
    Friend Function IsValidRow(ByVal iRow As Integer) As Boolean
        Return iRow >= 0 And iRow < p_iNumRows
    End Function
    Friend ReadOnly Property p_iMDataTopLeftX() As Integer 'Note if a column is frozen, PLEASE use the ColL.p_MDP version of this as some
        Get
            Return m_ptMoveableDataTL.X
        End Get
    End Property
    ''' <summary>
    ''' Same value as p_iDataTop.
    ''' </summary>
    Friend ReadOnly Property p_iDataTopLeftY() As Integer
        Get
            Return m_ptMoveableDataTL.Y
        End Get
    End Property

    ''' <summary>
    ''' A negative row yields Nothing, so the -1 and -2 rows from DataCellFromLocalPoint end up with
    ''' no item.
    ''' </summary>
    Friend ReadOnly Property p_Cell(ByVal icol As Integer, ByVal iRow As Integer) As CItem
        Get
            If iRow >= 0 Then
                Return p_Row(iRow).p_Item(icol)
            End If
        End Get
    End Property

    Friend Overridable Sub OnEditRequested(ByVal e As CEventArgs_EditRequested)
        RaiseEvent Event_EditRequested(Me, e)
    End Sub

    ''' <summary>
    ''' Copies display state from a parallel list by position, so the two lists must match one to
    ''' one. The counts are asserted and the copy is skipped if they differ. Updates are suspended
    ''' and m_bChangingRowVisibility is raised while rows change, then Event_RowsDisturbed re-lays
    ''' out rows once.
    ''' </summary>
    Friend Sub CopyRowProperties(ByVal listRows As System.Collections.IList)

        IXTETO.general.modGeneral.gAssert(listRows.Count = m_aRows.Count, "")
        If listRows.Count = m_aRows.Count Then
            SuspendDisplayUpdates()
            m_bChangingRowVisibility = True
            Dim iRow As Integer = 0
            Dim rowT As CRow
            Dim row As CRow
            For Each rowT In listRows
                row = m_aRows(iRow)
                row.p_bIsVisible = rowT.p_bIsVisible
                row.m_iContentHeight = rowT.m_iContentHeight
                row.m_iVisibleHeight = rowT.m_iHeight
                row.m_iHeight = rowT.m_iHeight
                row.p_sName = rowT.MakeRowName()
                row.m_bAlternateIcon = rowT.ShouldUseAlternateIcon()
                iRow += 1

            Next
            m_bChangingRowVisibility = False
            Event_RowsDisturbed()
            ResumeDisplayUpdates()
        End If

    End Sub
    Friend Sub OnSortChanged(ByVal e As CEventArgs_ColEvents)
        RaiseEvent Event_SortChanged(Me, e)
    End Sub


    ''' <summary>
    ''' Gives each row a top equal to the running sum of earlier heights. Heights 20, 15 and 30 give
    ''' tops 0, 20 and 35 and a data height of 65. While display updates are suspended, the work is
    ''' skipped and flagged unless forced. The data-rect event fires only when the total height
    ''' changed.
    ''' </summary>
    Private Sub RedoRowHeights(Optional ByVal forced As EForceHeightRedo = EForceHeightRedo.No)
        'acumulate gradiant heights when setting individual
        'which ever is quicker. 

        'There are a bunch of assuptions i make here.
        '-> for invisible rows, my method to position them is by setting the top of the row
        '   to the same value as the top of the next visible row.
        '-> when this happens the rows will have the same height. so if wee have ome sort of 
        '   gradient going on, then when any of these rows are made visible again, then part
        '   of their gradient must be recalibrated.
        Dim iDataHeightOld As Integer = Me.p_iDataHeight
        Dim bBeginProtectedWithHigrheight As Boolean = False
        Dim rowBeginProtectedWithHigrheight As Integer = 0
        If Not p_bIsDisplayUpdateSuspended Or forced = EForceHeightRedo.Yes Then
            Dim ir As Integer = 0
            Dim idataYLast As Integer = 0
            Dim idataY As Integer = 0
            For Each row As CRow In m_aRows
                If row.p_idatayTop <> idataY Then
                    If Not bBeginProtectedWithHigrheight Then
                        rowBeginProtectedWithHigrheight = idataYLast
                        bBeginProtectedWithHigrheight = True
                    End If
                    row.p_idatayTop = idataY
                End If
                idataYLast = idataY
                idataY += row.m_iHeight
                ir = ir + 1
            Next
            m_iDataHeight = idataY
            m_bRedoRowHeightsMissed = False
        Else
            m_bRedoRowHeightsMissed = True
        End If
        If iDataHeightOld <> Me.p_iDataHeight Then
            OnDataRectChanged()
        End If
    End Sub

    ''' <summary>
    ''' Initialised from the IsReadonly flag in the constructor.
    ''' </summary>
    Friend Property p_bReadonly() As Boolean
        Get
            Return m_bReadonly
        End Get
        Set(ByVal Value As Boolean)
            m_bReadonly = Value
        End Set
    End Property
    Friend Sub SetReadonly(ByVal bReadonly As Boolean)
    End Sub

    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)

        MyBase.Dispose(disposing)

    End Sub
    Public ReadOnly Property p_zCarrierRows() As Collection
        Get
            Return m_zCarrierRows
        End Get
    End Property

    ''' <summary>
    ''' The static counter keeps rider keys unique across calls on this grid instance. The rider
    ''' starts hidden, since ReformatFloatingControls shows and sizes it once row heights are
    ''' redone. A row that already has a rider is left unchanged.
    ''' </summary>
    Friend Sub AddRider(ByVal iRow As Integer, ByVal rider As Control, ByVal colParent As CColumn, ByVal SetHeight As ESetHeight)
        Static iRiderKeyCounter As Integer = 0

        Dim row As CRow = Me.p_Row(iRow)
        If Not row Is Nothing AndAlso row.p_rider Is Nothing Then
            rider.Visible = False
            Me.Controls.Add(rider)

            Dim sKey As String = iRiderKeyCounter.ToString()
            iRiderKeyCounter = iRiderKeyCounter + 1
            row.SetRider(rider, sKey, colParent, SetHeight)
            m_zCarrierRows.Add(row, sKey)
            RedoRowHeights()
            Invalidate()
        End If
    End Sub

    ''' <summary>
    ''' Clears the rider's window name, removes and disposes its control tree, drops the row from
    ''' m_zCarrierRows, then re-lays out heights and floating controls. gStop is called if the
    ''' control is not a child of the grid or the key is missing.
    ''' </summary>
    Friend Sub EnsureRowIsRiderless(ByVal iRow As Integer)
        Dim row As CRow = Me.p_Row(iRow)

        If Not row Is Nothing Then
            If Not row.p_rider Is Nothing Then
                Dim riderCtrl As Control = row.p_controlRider
                If riderCtrl IsNot Nothing Then
                    If (Not (riderCtrl.GetType().GetInterface(GetType(IXTETO.UI_General.IWinName).Name, True)) Is Nothing) Then
                        CType(riderCtrl, IXTETO.UI_General.IWinName).ClearWinName()
                    End If

                    If Me.Controls.Contains(row.p_controlRider) Then
                        Me.Controls.Remove(row.p_controlRider)
                        IXTETO.general.modGenerlPublic.TearDownAndDispose_ControlTree(row.p_controlRider)
                    Else
                        IXTETO.general.modGeneral.gStop()
                    End If
                    If Me.m_zCarrierRows.Contains(row.p_sRiderKey) Then
                        Me.m_zCarrierRows.Remove(row.p_sRiderKey)
                    Else
                        IXTETO.general.modGeneral.gStop()
                    End If
                    row.ClearRider()
                    RedoRowHeights()
                    Invalidate()
                    Me.Reformat()
                Else
                    IXTETO.general.modGeneral.gStop()
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Walks columns until the first minimized one and returns the last column of the first frozen
    ''' run. For frozen, frozen, unfrozen it returns the second column. Unfrozen columns before any
    ''' frozen one are passed over.
    ''' </summary>
    Public Function GetRightMostFrozenColumn() As CColumn
        Dim colRightMostFrozen As CColumn = Nothing
        For Each col As CColumn In m_zColumns
            If col.p_bIsMinized Then
                Exit For
            ElseIf col.m_bFrozen Then
                colRightMostFrozen = col
            ElseIf Not colRightMostFrozen Is Nothing Then
                Exit For
            End If
        Next
        Return colRightMostFrozen
    End Function
    ''' <summary>
    ''' Splits apparent widths into frozen and moveable totals up to the first minimized column. For
    ''' frozen 50 plus unfrozen 80 and 70, the frozen right is 50 and the moveable width 150.
    ''' </summary>
    Public Sub RedoPartialGridWidths()
        Dim WidthFrozen As Integer = 0
        Dim WidhtMoveable As Integer = 0
        For Each col As CColumn In m_zColumns
            If col.p_bIsMinized Then
                Exit For
            ElseIf col.m_bFrozen Then
                WidthFrozen += col(CColumn.EWidthType.Aparrant)
            Else
                WidhtMoveable += col(CColumn.EWidthType.Aparrant)
            End If
        Next
        m_iFrozenRight = WidthFrozen
        m_iMoveableDataWidth = WidhtMoveable
    End Sub
    ''' <summary>
    ''' Frozen columns are packed from client X 0, and unfrozen ones from the moveable origin X, not
    ''' from the origin plus the frozen width. For frozen 50 and unfrozen 80 and 70 with X = 20, the
    ''' lefts are 0, 20 and 100. Columns after the first minimized one keep their old lefts.
    ''' </summary>
    Public Sub RedoColumnPositions()
        Dim iFrozenLeft As Integer = 0
        Dim iDataLeft As Integer
        Dim colT As CColumn
        iDataLeft = Me.p_ptMoveableDataTL.X
        For Each colT In m_zColumns
            If colT.p_bIsMinized Then
                Exit For
            ElseIf colT.m_bFrozen Then
                colT.m_iRenderedLeft = iFrozenLeft
                iFrozenLeft += colT(CColumn.EWidthType.Aparrant)
            Else
                colT.m_iRenderedLeft = iDataLeft
                iDataLeft += colT(CColumn.EWidthType.Aparrant)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Positions are redone first because ReformatFloatingControls formats each column from its
    ''' m_iRenderedLeft.
    ''' </summary>
    Friend Overrides Sub Reformat()
        Dim rectT As New Rectangle
        RedoColumnPositions()
        ReformatFloatingControls()

        MyBase.Reformat()
    End Sub
    ''' <summary>
    ''' The rider spans the full display width from the row's rider top, and its height is the row
    ''' height minus the content height. Row height 120 with content 20 gives 100, or 98 in print
    ''' style.
    ''' </summary>
    Public Overridable Function GetRiderRect(ByVal rowCarrier As CRow, ByVal rider As Control) As Rectangle
        Dim riderRect As New Rectangle
        riderRect.X = p_LeftEdge
        riderRect.Y = rowCarrier.p_iRiderTop
        riderRect.Width = p_HGap()
        riderRect.Height = rowCarrier.m_iHeight - rowCarrier.p_iQuallifiedContentHeight
        If p_DisplayStyle = IXTETO.UI_General.EDisplayStyle.Print And riderRect.Height > 0 Then
            riderRect.Height -= 2
        End If
        Return riderRect
    End Function
    ''' <summary>
    ''' Re-places every child that is not a cell: riders, bottom buttons, floater, column button,
    ''' row button and help panel. It then hands each column its rendered strip.
    ''' </summary>
    Friend Overloads Sub ReformatFloatingControls()
        Dim row As CRow
        'reformat riders
        Dim ctrlRider As Control
        Dim riderRect As Rectangle
        ' Riders of hidden rows are hidden rather than moved. A row that is no longer valid, or a
        ' carrier without a control, triggers gStop.
        For Each row In m_zCarrierRows
            If row.p_bIsValid Then
                ctrlRider = row.p_controlRider
                If Not ctrlRider Is Nothing Then

                    If row.p_bIsVisible Then
                        riderRect = GetRiderRect(row, ctrlRider)
                        ctrlRider.Location = riderRect.Location
                        ctrlRider.Size = riderRect.Size
                        ctrlRider.Visible = True
                    Else
                        ctrlRider.Visible = False
                    End If
                Else
                    IXTETO.general.modGeneral.gStop()
                End If
            Else
                IXTETO.general.modGeneral.gStop() 'jut if  someone forgets to inform the
                'grid where they drop a rider or transfer a controlled caarying row.
            End If
        Next

        Dim btn As CFlatButton

        Dim iTopButtons As Integer
        Dim iBottomButtons As Integer
        Dim iLeftBtnLeft As Integer
        Dim iRightBtnLeft As Integer
        ' Bottom buttons sit 4 px below the last row in client coordinates. Right-side buttons are
        ' placed leftward with 4 px gaps: with right edge 500 and widths 60 and 40, their lefts
        ' are 436 and 392.
        iBottomButtons = m_ptMoveableDataTL.Y + p_iDataHeight + 4
        iTopButtons = iBottomButtons
        iRightBtnLeft = p_BottomEdge - 4
        iRightBtnLeft = p_RightEdge - 4
        For Each btn In m_zButtons_Right
            btn.Top = iTopButtons
            btn.Left = iRightBtnLeft - btn.Width
            iRightBtnLeft = (iRightBtnLeft - btn.Width) - 4
            iBottomButtons = btn.Bottom + 4
        Next
        iLeftBtnLeft = p_LeftEdge + 4
        For Each btn In m_zButtons_Left
            btn.Top = iTopButtons
            btn.Left = iLeftBtnLeft
            iLeftBtnLeft = iLeftBtnLeft + btn.Width + 4
            iBottomButtons = btn.Bottom + 4
        Next
        ' The floater sits 2 px right of the moveable data's right end and 2 px below the row's
        ' p_iTop.
        If Not c_btnFloater Is Nothing Then
            If IsValidRow(m_iFloaterBtnRow) Then
                c_btnFloater.Visible = True
                c_btnFloater.Left = m_ptMoveableDataTL.X + (p_iMovableDataWidth) + 2
                Dim rowRel As CRow = Me.p_Row(m_iFloaterBtnRow)
                Dim iDataY As Integer = rowRel.p_iTop + CInt(rowRel.m_iHeight / 2)
                c_btnFloater.Top = (rowRel.p_iTop + 2)
            Else
                c_btnFloater.Visible = False
            End If
        End If

        ' When the moveable data is narrower than its display area, the button is pinned 2 px from
        ' the right edge. Otherwise it sits at the right end of the moveable data.
        If Not c_btnColumn Is Nothing Then
            If p_iMovableDataWidth < Me.p_iUnfrozenDisplayWidth Then
                c_btnColumn.Left = p_RightEdge - (c_btnColumn.Width + 2)
            Else
                c_btnColumn.Left = (m_ptMoveableDataTL.X + p_iMovableDataWidth + 1) - (c_btnColumn.Width + 2)
            End If
            c_btnColumn.Top = (p_TopEdge + 1)
        End If
        If c_btnRow IsNot Nothing Then
            Select Case m_RowButtonPosition
                Case ERowButtonPosition.CentreBottom
                    c_btnRow.Top = p_BottomEdge - (c_btnRow.Height + 2)
                    ' The division yields a Double that is rounded to the nearest even integer on
                    ' assignment. For a gap of 301 and width 60, 120.5 becomes 120.
                    c_btnRow.Left = (p_HGap - c_btnRow.Width) / 2
                Case ERowButtonPosition.RightBottom
                    c_btnRow.Top = p_BottomEdge - (c_btnRow.Height + 2)
                    c_btnRow.Left = p_RightEdge - (c_btnRow.Width + 2)
                Case ERowButtonPosition.LeftBottom
                    c_btnRow.Top = p_BottomEdge - (c_btnRow.Height + 2)
                    c_btnRow.Left = p_LeftEdge + 2
                Case Else
            End Select
        End If

        'tell column to reformat
        Dim rectT As New Rectangle
        rectT.Width = 0
        rectT.Height = Me.Height
        Dim rectInvalidateFlushDumpArea As New Rectangle(0, 0, Me.Width, Me.Height)
        ' Each column gets a full-height rectangle at its rendered left and apparent width, plus
        ' the whole control as the invalidation area.
        For Each col As CColumn In Me.m_zColumns
            rectT.X = col.m_iRenderedLeft
            rectT.Width = col(CColumn.EWidthType.Aparrant)
            col.Format(rectT, rectInvalidateFlushDumpArea)
        Next
        'reformat help
        If (Not m_cHlpPanel Is Nothing) Then
            ' The help panel is centred and hidden when its top-left corner falls inside the area
            ' covered by the last paint. The bounds come from the previous Rennder, not the
            ' current layout.
            Dim rectHelp As Rectangle
            rectHelp = New Rectangle((Me.Width / 2) - (m_cHlpPanel.Width / 2), (Me.Height / 2) - (m_cHlpPanel.Height / 2), m_cHlpPanel.Width, m_cHlpPanel.Height)
            If rectHelp.Left <= m_iRightMostRender And rectHelp.Top <= m_iLowestRender Then
                'Hide
                m_cHlpPanel.Visible = False
            Else
                'show
                m_cHlpPanel.Visible = True
                m_cHlpPanel.Location = rectHelp.Location
            End If
        End If
    End Sub
    Public ReadOnly Property p_iMovableDataWidth() As Integer
        Get
            Return m_iMoveableDataWidth
        End Get
    End Property
    ''' <summary>
    ''' Renumbers m_ind from collection order. This must run after any add, remove or move in
    ''' m_zColumns, since lookups such as p_col(Integer) compare m_ind.
    ''' </summary>
    Private Sub RedoColumnIndexes()
        Dim col As CColumn
        Dim icol As Integer = 0
        For Each col In m_zColumns
            col.m_ind = icol
            icol += 1
        Next
    End Sub
    ''' <summary>
    ''' Tied to m_colEdit alone. StartEdit and SetEditControl set it, while AbortEdit and
    ''' ClearEditControl clear it.
    ''' </summary>
    Friend ReadOnly Property p_bIsEditInProgress() As Boolean
        Get
            Return Not m_colEdit Is Nothing
        End Get
    End Property

    ''' <summary>
    ''' Returns (-1,-1) without an edit, otherwise column index and the column's own edit row.
    ''' </summary>
    Friend ReadOnly Property p_pointEditLocation() As Point
        Get
            Dim ptRetVal As New Point(-1, -1)
            If Not m_colEdit Is Nothing And p_bIsEditInProgress Then
                ptRetVal.X = m_colEdit.m_ind
                ptRetVal.Y = m_colEdit.m_irowEdit
            End If
            Return ptRetVal
        End Get
    End Property
    ''' <summary>
    ''' The column cancels its edit on a temporary Graphics that is disposed at once. The edit
    ''' control is then removed and its control tree disposed.
    ''' </summary>
    Friend Sub AbortEdit()
        If Not m_colEdit Is Nothing Then
            Using grAbort As Graphics = Me.CreateGraphics()
                m_colEdit.AbortEdit(grAbort)
            End Using
            m_colEdit = Nothing
        End If

        If Not m_ctrlEdit Is Nothing Then
            Me.Controls.Remove(m_ctrlEdit)
            IXTETO.general.modGenerlPublic.TearDownAndDispose_ControlTree(m_ctrlEdit)
            m_ctrlEdit = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Order matters: the column's items are removed from every row using its current m_ind before
    ''' the column leaves the collection and indexes are renumbered. An edit in that column is
    ''' aborted first so no control points at removed items.
    ''' </summary>
    Friend Sub DeleteColumn(ByVal sidPermanent As String)
        Me.SuspendDisplayUpdates()
        'get the col
        Dim col As CColumn = Me.p_col(sidPermanent)
        IXTETO.general.modGeneral.gAssert(col IsNot Nothing)
        If Not col Is Nothing Then
            col.ClearWinName()
            If Me.m_colEdit Is col Then
                AbortEdit()
            End If
            col.EnsureSortButtonRemoved()
            ' remove its items from every row
            Dim istop As Integer = m_zColumns.Count - 1
            For Each row As CRow In m_aRows
                row.p_aItems.RemoveAt(col.m_ind)
                IXTETO.general.modGeneral.gAssert(row.p_aItems.Count = istop)
            Next
            'remove the collumn      
            m_zColumns.Remove(col.p_sidPermanent)

            col.MarkAsDeleted()
        End If
        'redo indexes
        RedoColumnIndexes()
        Reformat()
        Me.InvalidateWholeDisplay()
        OnDataRectChanged()
        ResumeDisplayUpdates()
    End Sub
    ''' <summary>
    ''' Resolves the index to a permanent id and deletes by id.
    ''' </summary>
    Friend Sub DeleteColumn(ByVal iCol As Integer)
        Dim col As CColumn = Me.p_col(iCol)
        IXTETO.general.modGeneral.gAssert(col IsNot Nothing)
        If Not col Is Nothing Then
            DeleteColumn(col.p_sidPermanent)
        End If
    End Sub


    ''' <summary>
    ''' An edit on this row is aborted and its rider removed before the row is torn down. After
    ''' removal, rows from this index on are renumbered, heights redone and the visible subset
    ''' reset, so the next paint rebuilds it.
    ''' </summary>
    Friend Sub DeleteRow(ByVal index As Integer)
        SuspendDisplayUpdates()
        If Not Me.m_colEdit Is Nothing And index = m_iRowEdit Then
            AbortEdit()
        End If
        EnsureRowIsRiderless(index)
        Dim row As CRow = Me.p_Row(index)
        'delete the row andd its contents
        row.MakeInvalid()
        row.TearDown()
        EnsureRowIsRiderless(index)
        ClearSelections()
        m_aRows.RemoveAt(index)
        RedoRowIndexes(index)
        RedoRowHeights()
        ResetDisplayRowSubset()
        ResumeDisplayUpdates()
    End Sub
    ''' <summary>
    ''' Reads the cached p_index and asserts it is not stale from a suspended renumbering.
    ''' </summary>
    Friend Function GetRowIndex(ByVal r As CRow) As Integer
        IXTETO.general.modGeneral.gAssert(m_bRowIndexUpdateMissed = False)
        Return r.p_index
    End Function
    Public ReadOnly Property m_iNumRows() As Integer
        Get
            Return m_aRows.Count
        End Get
    End Property
    Public Property p_colorGird() As Color
        Get
            Return m_colorGrid
        End Get
        Set(ByVal Value As Color)
            m_colorGrid = Value
            Me.Invalidate()
        End Set
    End Property
    ''' <summary>
    ''' Flags are OR-ed in, so this can set bits but never clear them.
    ''' </summary>
    Public Sub SetFlags(ByVal flags As Integer)
        m_flags = m_flags Or flags
    End Sub
    ''' <summary>
    ''' Maps a client point to a cell plus in-cell offsets and resize-handle hints. Rows: -1 means
    ''' no rows, below the data or an invalid row, and -2 means above it. Within 2 px of a row's
    ''' top, the hit moves to the row above as its height handle (a point 1 px below row 3's top
    ''' reports row 2). Within 2 px of the bottom, it marks this row's handle.
    ''' </summary>
    Friend Function DataCellFromLocalPoint(ByVal xLocal As Integer, ByVal ylocal As Integer) As CCellAddress
        Dim ca As New CCellAddress
        Dim iRow As Integer, icol As Integer
        iRow = -1
        If p_iNumRows > 0 Then
            Dim y As Integer
            y = -m_ptMoveableDataTL.Y + ylocal
            Dim rht As ERowHitType
            iRow = GetRowFromDataY(y, rht)
            Select Case rht
                Case ERowHitType.NoVisibileRows, ERowHitType.PointBelowRows, ERowHitType.InvalidRows
                    iRow = -1
                Case ERowHitType.PointAboveRows
                    iRow = -2
                Case ERowHitType.PointOnARow
                Case Else
                    IXTETO.general.modGeneral.gStop()
            End Select
        End If
        If iRow >= 0 Then
            Dim iOffset As Integer
            iOffset = (-m_ptMoveableDataTL.Y + ylocal) - Me.p_Row(iRow).p_idatayTop
            Dim row As CRow = Me.p_Row(iRow)
            If iOffset < 2 Then
                If iRow > 0 Then
                    iRow -= 1
                    iOffset = (-m_ptMoveableDataTL.Y + ylocal) - Me.p_Row(iRow).p_idatayTop
                    ca.m_bHeightResizeHandle = True
                End If
            ElseIf iOffset > row.p_iVisibleHeight - 2 Then
                ca.m_bHeightResizeHandle = True
            End If
            ca.m_iOffsetY = iOffset
        End If
        ca.m_iRow = iRow
        icol = -2
        ' Columns: with resizing allowed, a point 1–2 px left of a column's right edge is a width
        ' handle, e.g. right edge 150 accepts 148 and 149 but not 147. Otherwise it is the first
        ' column whose right edge lies beyond x. Past all columns gives -1, and negative x stays
        ' -2.
        If xLocal >= 0 Then
            Dim bVonBound As Boolean
            Dim col As CColumn
            For Each col In m_zColumns
                If xLocal < col.p_iRight And Not col.p_bIsMinized Then
                    Exit For
                End If
            Next

            If (Not bVonBound) Then
                For Each col In m_zColumns
                    'check if on boundry x
                    bVonBound = xLocal > (col.p_iRight - 3) And xLocal < col.p_iRight

                    If (m_i32Flags And EGridFlags.ColWidthReszeable) > 0 And bVonBound And Not col.p_bIsMinized Then
                        ca.m_bWidthResizeHandle = True
                        icol = col.m_ind
                        ca.m_iOffsetX = xLocal - col.m_iRenderedLeft
                        Exit For
                    ElseIf xLocal < col.p_iRight Then
                        icol = col.m_ind
                        ca.m_iOffsetX = xLocal - col.m_iRenderedLeft
                        Exit For
                    End If
                Next
            End If
            If icol = -2 Then icol = -1
        End If
        ca.m_iCol = icol
        Return ca
    End Function
    ''' <summary>
    ''' Indexes m_aRows directly and then finds the cell by column key.
    ''' </summary>
    Private ReadOnly Property p_Cell(ByVal sCol As String, ByVal iRow As Integer) As CItem
        Get
            'Me.get_p_Row(iRow) - usless cause not vallid if grid now cares about diferent displayed rows
            Dim row As CRow = m_aRows(iRow)
            Return row.p_Cell(sCol)
        End Get
    End Property

    Friend Function IsRow(ByVal iRow As Integer) As Boolean
        If iRow < 0 Then Return False
        If iRow >= Me.p_iNumRows Then Return False
        Return True
    End Function
    Friend Function IsCol(ByVal icol As Integer) As Boolean
        If icol < 0 Then Return False
        If icol >= Me.p_iNumColumns Then Return False
        Return True
    End Function
    Friend Function IsCell(ByVal iCol As Integer, ByVal iRow As Integer) As Boolean
        Return IsCol(iCol) And IsRow(iRow)
    End Function


    ''' <summary>
    ''' A cell is selected through its column, its row, or the cell block. A block with X 1, Y 2,
    ''' Width 2 and Height 3 covers columns 1–2 and rows 2–4, since Rectangle.Contains excludes the
    ''' far edges.
    ''' </summary>
    Friend Function p_IsCellSelected(ByVal col As CColumn, ByVal iRow As Integer) As Boolean
        If col Is Nothing Or iRow < 0 Then Return False
        If col.p_bSelected Then
            Return True
        ElseIf IsRow(iRow) Then
            Dim row As CRow
            row = Me.p_Row(iRow)
            If Not row Is Nothing AndAlso row.m_bSelected Then
                Return True
            End If
        End If
        Return m_rectSelectCellBlock.Contains(col.m_ind, iRow)
    End Function

    Public Property p_sHintId() As String
        Get
            Return m_sHintId
        End Get
        Set(ByVal Value As String)
            m_sHintId = Value
        End Set
    End Property

    Public Overridable ReadOnly Property p_bIsResizableRows() As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Acts only if the control is not disposed, the parent grid took focus, and a button is down
    ''' or a macro is playing back. The priority is width handle, then height handle, then the
    ''' item's own handler, then drag-select. A right click inside an existing selection starts no
    ''' drag-select, so that selection stays intact.
    ''' </summary>
    Protected Overrides Sub OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs)
        ClearMouseActivityStatusIndicators()
        m_pointMouseLastDownAt.X = e.X
        m_pointMouseLastDownAt.Y = e.Y
        m_pointMouseLastAt = MakeDataRelativePoint(e.X, e.Y)
        MyBase.OnMouseDown(e)
        ' Parent updates are suspended here and resumed with the returned counter at the end of
        ' this block, so all repaint work happens once.
        If Not m_bDisposed AndAlso IXTETO.general.modGeneral.FocusOn(m_datagridParent) AndAlso (Not (Control.MouseButtons = MouseButtons.None) Or IXTETO.Macro.Macro.g_MacroManager.p_mode = IXTETO.Macro.CMacroManager.EMode.Playback) Then
            Dim ca As CCellAddress
            Dim iCallingdisplayUpdateSuspensionCounter As Integer = m_datagridParent.SuspendDisplayUpdates()
            ca = DataCellFromLocalPoint(e.X, e.Y)
            If ca.m_bWidthResizeHandle Then
                If e.Button = MouseButtons.Left And p_bAllowColumnResize Then
                    g_ColResize = New CColDragResizeDataObject
                    g_ColResize.m_col = Me.p_col(ca.m_iCol)
                    g_ColResize.m_xDown = e.X
                    g_ColResize.m_mpParent = Me
                    g_ColResize.m_iOriginalWidth = Me.p_col(ca.m_iCol)(CColumn.EWidthType.Aparrant)
                    g_ColResize.Start()
                End If
            ElseIf ca.m_bHeightResizeHandle And p_bIsResizableRows Then
                If e.Button = MouseButtons.Left Then
                    g_RowResize = New CRowDragResizeDataObject
                    g_RowResize.m_row = Me.p_Row(ca.m_iRow)
                    g_RowResize.m_yDown = e.Y
                    g_RowResize.m_mpParent = Me
                    g_RowResize.m_iOriginalHeight = Me.p_Row(ca.m_iRow).p_iVisibleHeight
                    g_RowResize.Start()
                End If
            Else
                Dim bHandled As Boolean = False
                If ca.m_iCol >= 0 AndAlso Not p_parent.p_bIsColMinimized(ca.m_iCol) Then
                    Dim itm As CItem = Me.p_Cell(ca.m_iCol, ca.m_iRow)
                    If itm IsNot Nothing Then
                        bHandled = itm.OnMouseDown(GetMouseArgs(itm, ca, e))
                    End If
                End If
                If Not bHandled Then
                    Dim bStartDragSelect As Boolean = False
                    If e.Button = MouseButtons.Left Then
                        bStartDragSelect = True
                    ElseIf e.Button = MouseButtons.Right AndAlso Not p_IsCellSelected(Me.p_col(ca.m_iCol), ca.m_iRow) Then
                        bStartDragSelect = True
                    End If
                    If bStartDragSelect Then
                        g_DragSelect = New CDragSelectData(e)
                        g_DragSelect.m_bCaptured = False
                        g_DragSelect.m_mpParent = Me
                        g_DragSelect.m_rowDown = ca.m_iRow
                        g_DragSelect.m_colDown = ca.m_iCol
                        If (m_flags And modDataGrid.g_flagDragSelectRows) <> 0 Then
                            g_DragSelect.m_bRowSelect = True
                        End If
                        If (m_flags And modDataGrid.g_flagDragSelecCols) <> 0 Then
                            g_DragSelect.m_bColSelect = True
                        End If
                        g_DragSelect.DoDragSelect(e.X, e.Y)
                        If g_DragSelect IsNot Nothing Then
                            OnSelectionDragged(New CEventArgs_GridSelectionDrag(g_DragSelect, EDragPart.Down, e))
                        End If
                    End If
                End If
            End If
            m_datagridParent.ResumeDisplayUpdates(iCallingdisplayUpdateSuspensionCounter)
        End If
    End Sub

    ''' <summary>
    ''' Points in the frozen strip keep their X, and the rest are moved into moveable-data X. Both
    ''' get the data Y offset. With frozen right 50 and origin (20,-40), client (30,y) maps to
    ''' (30,y-40) and (80,y) to (50,y-40).
    ''' </summary>
    Private Function MakeDataRelativePoint(ByVal x As Integer, ByVal y As Integer) As Point
        If x < m_iFrozenRight Then
            Return New Point(x, y + p_ptMoveableDataTL.Y)
        End If
        Return New Point(x - m_iFrozenRight + p_ptMoveableDataTL.X, y + p_ptMoveableDataTL.Y)
    End Function

    ''' <summary>
    ''' With no button down, any pending resize or drag is dropped and the cursor is left unchanged
    ''' for this move. With a button down, the first move captures the mouse if the button fits the
    ''' operation (left for resizes, left or right for drag-select). Otherwise it clears selections
    ''' and drops the operation. With no operation, the item under the pointer picks the cursor, and
    ''' split cursors override it over handles.
    ''' </summary>
    Friend Sub DoMouseMove(ByVal e As IXTETO.general.CMouseState)
        Dim bHandled As Boolean
        Dim bMoved As Boolean
        Dim iCallingdisplayUpdateSuspensionCounter As Integer
        Dim ptDataRelative As Point = MakeDataRelativePoint(e.x, e.y)
        bMoved = Not Object.Equals(m_pointMouseLastAt, ptDataRelative)
        m_pointMouseLastAt = ptDataRelative
        iCallingdisplayUpdateSuspensionCounter = m_datagridParent.SuspendDisplayUpdates()
        bHandled = False
        If e.button = MouseButtons.None Then
            If g_ColResize IsNot Nothing Then
                g_ColResize = Nothing
                bHandled = True
            ElseIf g_RowResize IsNot Nothing Then
                g_RowResize = Nothing
                bHandled = True
            ElseIf g_DragSelect IsNot Nothing Then
                g_DragSelect = Nothing
                bHandled = True
            End If
        Else
            bHandled = True
            If g_ColResize IsNot Nothing Then
                If Not g_ColResize.m_bCaptured Then
                    If e.button = MouseButtons.Left Then
                        Capture = True
                        g_ColResize.m_bCaptured = True
                    Else
                        ClearSelections()
                        g_ColResize = Nothing
                    End If
                End If
                If g_ColResize IsNot Nothing Then
                    g_ColResize.Move(e.x)
                    Cursor = Cursors.VSplit
                End If
            ElseIf g_RowResize IsNot Nothing Then
                If Not g_RowResize.m_bCaptured Then
                    If e.button = MouseButtons.Left Then
                        Capture = True
                        g_RowResize.m_bCaptured = True
                    Else
                        ClearSelections()
                        g_RowResize = Nothing
                    End If
                End If
                If g_RowResize IsNot Nothing Then
                    g_RowResize.Move(e.y)
                    Cursor = Cursors.HSplit
                End If
            ElseIf g_DragSelect IsNot Nothing Then
                If Not g_DragSelect.m_bCaptured Then
                    If e.button = MouseButtons.Left Or e.button = MouseButtons.Right Then
                        Capture = True
                        g_DragSelect.m_bCaptured = True
                    Else
                        ClearSelections()
                        g_DragSelect = Nothing
                    End If
                End If
                If g_DragSelect IsNot Nothing Then
                    g_DragSelect.DoDragSelect(e.x, e.y)
                End If
                If bMoved And Not g_DragSelect Is Nothing Then
                    OnSelectionDragged(New CEventArgs_GridSelectionDrag(g_DragSelect, EDragPart.Move, e))
                End If
            End If
        End If
        If Not bHandled Then
            Dim cursorNew As Cursor
            Dim ca As CCellAddress = DataCellFromLocalPoint(e.x, e.y)
            cursorNew = Cursors.Default
            If ca IsNot Nothing Then
                If ca.m_iCol >= 0 Then
                    Dim itm As CItem = Me.p_Cell(ca.m_iCol, ca.m_iRow)
                    If itm IsNot Nothing Then
                        Dim cursorItem As Cursor = itm.OnMouseMove(GetMouseArgs(itm, ca, e))
                        If cursorItem IsNot Nothing Then
                            cursorNew = cursorItem
                        End If
                    End If
                End If
                If ca.m_bWidthResizeHandle Then
                    If p_bAllowColumnResize Then
                        cursorNew = Cursors.VSplit
                    End If
                ElseIf ca.m_bHeightResizeHandle And m_bRowHeightsDraggable Then
                    cursorNew = Cursors.HSplit
                End If
            End If
            Cursor = cursorNew
            bHandled = True
        End If
        ' Pending invalidations are flushed inside the suspension, before the counter is resumed.
        m_datagridParent.FlushDisplayUpdates()
        m_datagridParent.ResumeDisplayUpdates(iCallingdisplayUpdateSuspensionCounter)
    End Sub

    ''' <summary>
    ''' Replays the stored mouse state so cursor and drag state follow content that moved under a
    ''' still mouse.
    ''' </summary>
    Friend Sub RepeatLastMouseMove()
        If Not m_mousestateLast Is Nothing Then
            Dim iCallingdisplayUpdateSuspensionCounter As Integer = m_datagridParent.SuspendDisplayUpdates()
            DoMouseMove(m_mousestateLast)
            m_datagridParent.ResumeDisplayUpdates(iCallingdisplayUpdateSuspensionCounter)
        End If
    End Sub

    Private Function IsPointOutsideWindow(ByVal x As Integer, ByVal y As Integer) As Boolean
        Return x < 0 Or y < 0 Or x >= Width Or y >= Height
    End Function

    ''' <summary>
    ''' Ticks while a drag is held outside the control. The interval is set to 120 ms in the
    ''' constructor.
    ''' </summary>
    Private WithEvents c_timerExternal As System.Windows.Forms.Timer
    ''' <summary>
    ''' Reports how far the last mouse position lies past each edge, zero when inside. With Width
    ''' 400, x = 430 gives 30 and x = -12 gives -12. Listeners use the deltas to auto-scroll.
    ''' </summary>
    Public Overridable Sub OnExternalScrollTick()
        Dim icx_Delta As Integer
        Dim icy_Delta As Integer
        Dim icx As Integer = m_mousestateLast.x
        Dim icy As Integer = m_mousestateLast.y
        icx_Delta = 0
        If icx < 0 Then
            icx_Delta = icx
        ElseIf icx > Width Then
            icx_Delta = icx - Width
        End If

        icy_Delta = 0
        If icy < 0 Then
            icy_Delta = icy
        ElseIf icy > Height Then
            icy_Delta = icy - Height
        End If
        RaiseEvent Event_ExternalScrollTick(Me, New CEventArgs_ExternalScrollTick(icx_Delta, icy_Delta))
    End Sub
    ''' <summary>
    ''' Scrolling stops once every mouse button is released. A pointer back inside the window keeps
    ''' the timer running.
    ''' </summary>
    Private Sub c_timerExternal_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_timerExternal.Tick
        Dim bShouldContinue As Boolean = True
        If Control.MouseButtons = MouseButtons.None Then
            bShouldContinue = False
        ElseIf Not IsPointOutsideWindow(m_mousestateLast.x, m_mousestateLast.y) Then
            'if mouse moved back into client window then assume a rollover and continue to scroll.
            'so far i dont want this feature.
            bShouldContinue = True
        End If
        If bShouldContinue Then
            OnExternalScrollTick()
        Else
            p_bExternalDragMode = False
        End If
    End Sub
    ''' <summary>
    ''' Backed directly by the timer's Enabled state. Start and Stop are called only on a real
    ''' change.
    ''' </summary>
    Private Property p_bExternalDragMode() As Boolean
        Get
            Return c_timerExternal.Enabled
        End Get
        Set(ByVal Value As Boolean)
            If Value <> c_timerExternal.Enabled Then
                If Value Then
                    c_timerExternal.Start()
                Else
                    c_timerExternal.Stop()
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' The state is stored before DoMouseMove so the scroll timer and RepeatLastMouseMove see the
    ''' newest position. Drag mode is toggled only when no macro is recording or playing, so replays
    ''' do not start the timer.
    ''' </summary>
    Protected Overrides Sub OnMouseMove(ByVal e As System.Windows.Forms.MouseEventArgs)
        Dim iCallingdisplayUpdateSuspensionCounter As Integer = m_datagridParent.SuspendDisplayUpdates()

        MyBase.OnMouseMove(e)
        m_mousestateLast = New IXTETO.general.CMouseState(e)
        DoMouseMove(m_mousestateLast)

        Dim bShould As Boolean = IsPointOutsideWindow(e.X, e.Y) And (Not e.Button = MouseButtons.None)
        Dim btest As Boolean = True
        btest = IXTETO.Macro.Macro.g_MacroManager.p_mode = IXTETO.Macro.CMacroManager.EMode.None

        If btest Then
            If p_bExternalDragMode Then
                If Not bShould Then
                    p_bExternalDragMode = False
                End If
            Else
                If bShould Then
                    p_bExternalDragMode = True
                End If
            End If
        End If

        m_datagridParent.ResumeDisplayUpdates(iCallingdisplayUpdateSuspensionCounter)
    End Sub
    Protected Overrides Sub OnMouseLeave(ByVal e As System.EventArgs)
        MyBase.OnMouseLeave(e)
    End Sub

    Protected Overrides Sub OnMouseEnter(ByVal e As System.EventArgs)
        MyBase.OnMouseEnter(e)
    End Sub
    ''' <summary>
    ''' Replaces the mouse coordinates with the offsets inside the hit cell, so items see positions
    ''' relative to their own top-left.
    ''' </summary>
    Private Function GetMouseArgs(ByVal it As CItem, ByVal ca As CCellAddress, ByVal e As System.Windows.Forms.MouseEventArgs) As System.Windows.Forms.MouseEventArgs
        Return New System.Windows.Forms.MouseEventArgs(e.Button, e.Clicks, ca.m_iOffsetX, ca.m_iOffsetY, e.Delta)
    End Function
    Private Function GetMouseArgs(ByVal it As CItem, ByVal ca As CCellAddress, ByVal e As IXTETO.general.CMouseState) As IXTETO.general.CMouseState
        Return New IXTETO.general.CMouseState(New System.Windows.Forms.MouseEventArgs(e.button, e.Clicks, ca.m_iOffsetX, ca.m_iOffsetY, e.Delta))
    End Function

    ''' <summary>
    ''' Uses the press position, not the current one, to find the cell, and passes on whether it was
    ''' a height handle. It then clears help lines, marks the hint as unwanted, drops drag state and
    ''' releases capture.
    ''' </summary>
    Protected Overrides Sub OnDoubleClick(ByVal e As System.EventArgs)
        MyBase.OnDoubleClick(e)
        Dim ca As CCellAddress
        ca = DataCellFromLocalPoint(m_pointMouseLastDownAt.X, m_pointMouseLastDownAt.Y)
        OnDoubleClickOnItem(New CEventArgs_Item(ca.m_iCol, ca.m_iRow, ca.m_bHeightResizeHandle))
        ClearLines()
        If m_sHintId <> "" Then
            IXTETO.UI_Help.modHelp.HintIsUnwantedMyUser(m_sHintId)
        End If
        ClearMouseActivityStatusIndicators()
        Me.Capture = False
    End Sub
    ''' <summary>
    ''' Finishes at most one operation, in the same priority order as the move handler, then
    ''' releases capture.
    ''' </summary>
    Protected Overrides Sub OnMouseUp(ByVal e As System.Windows.Forms.MouseEventArgs)

        Dim iCallingdisplayUpdateSuspensionCounter As Integer = m_datagridParent.SuspendDisplayUpdates()

        MyBase.OnMouseUp(e)
        If Not g_ColResize Is Nothing Then
            g_ColResize.Finish(e.X)
            Cursor = Cursors.Default
            g_ColResize = Nothing
        ElseIf Not g_RowResize Is Nothing Then
            g_RowResize.Finish(e.Y)
            Cursor = Cursors.Default
            g_RowResize = Nothing
        ElseIf Not g_DragSelect Is Nothing Then
            g_DragSelect.DoDragSelect(e.X, e.Y)
            OnSelectionDragged(New CEventArgs_GridSelectionDrag(g_DragSelect, EDragPart.Up, e))
            g_DragSelect = Nothing
        End If
        Capture = False
        m_datagridParent.ResumeDisplayUpdates(iCallingdisplayUpdateSuspensionCounter)
    End Sub
    ''' <summary>
    ''' Drops the column resize, row resize and drag-select objects without finishing them, so no
    ''' later mouse move continues any of them.
    ''' </summary>
    Friend Sub ClearMouseActivityStatusIndicators()
        g_ColResize = Nothing
        g_DragSelect = Nothing
        g_RowResize = Nothing

    End Sub

    ''' <summary>
    ''' X comes from the column's rendered client left, and Y from the data origin plus the row's
    ''' data top. With origin Y -40 and data top 100, the cell starts at client Y 60. The result is
    ''' written into r and also returned.
    ''' </summary>
    Public Function GetCellRect(ByVal col As CColumn, ByVal iRow As Integer, ByRef r As Rectangle) As Rectangle
        r.X = col.m_iRenderedLeft
        r.Width = col(CColumn.EWidthType.Aparrant)
        Dim row As CRow = m_aRows(iRow)
        r.Y = Me.p_ptMoveableDataTL.Y + row.p_idatayTop
        r.Height = row.m_iHeight
        Return r
    End Function
    Public Function GetCellRect(ByVal col As CColumn, ByVal iRow As Integer) As Rectangle
        Dim rect As New Rectangle
        GetCellRect(col, iRow, rect)
        Return rect
    End Function
    ''' <summary>
    ''' While the parent suspends updates, the parent is told a re-layout was missed instead.
    ''' Otherwise the control fills the cell minus margins, with height row height - 4. The edit is
    ''' aborted when an unfrozen column's control would start inside the frozen strip.
    ''' </summary>
    Public Sub EnsureEditContorPosition()

        If Not m_colEdit Is Nothing And Not (m_datagridParent Is Nothing) Then
            If Not m_datagridParent.p_bIsDisplayUpdateSuspended Then
                Dim rectCell As Rectangle = GetCellRect(m_colEdit, m_iRowEdit)
                Dim row As CRow = Me.p_Row(m_iRowEdit)
                rectCell.X = rectCell.X + m_iCellLeftMargin
                rectCell.Y += 2 'note: 2 = adjustment because of two panels
                m_ctrlEdit.Location = rectCell.Location

                m_ctrlEdit.Width = m_colEdit(CColumn.EWidthType.Aparrant) - (m_iCellLeftMargin + m_iCellRightMargin)

                Dim iReducedHeight As Integer = row.m_iHeight - 4
                m_ctrlEdit.Height = iReducedHeight
                If m_ctrlEdit.Height > iReducedHeight Then
                    Dim dHeight As Integer = m_ctrlEdit.Height - iReducedHeight
                    If dHeight > 2 Then
                        dHeight = 2
                    End If
                End If

                m_ctrlEdit.Visible = True
                If m_ctrlEdit.Left < m_iFrozenRight And (Not m_colEdit.m_bFrozen) Then
                    AbortEdit()
                End If
            Else
                m_datagridParent.MissedDisplayRefactor()
            End If
        End If
    End Sub
    ''' <summary>
    ''' The column is recorded as editing only when its StartEdit succeeded.
    ''' </summary>
    Public Sub StartEdit(ByVal col As CColumn, ByVal iRow As Integer)
        If col.StartEdit(iRow) Then
            m_colEdit = col
        End If
    End Sub


    ''' <summary>
    ''' Linear search by numeric id, returning Nothing when absent. The next function compares the
    ''' id's string form.
    ''' </summary>
    Friend Function GetColFromPermanentId(ByVal idPermanent As Integer) As CColumn
        Dim col As CColumn
        For Each col In m_zColumns
            If col.p_idPermanent = idPermanent Then
                Return col
            End If
        Next
        Return Nothing
    End Function
    Friend Function GetColFromPermanentIdString(ByVal sidPermanent As String) As CColumn
        Dim col As CColumn
        For Each col In m_zColumns
            If col.p_idPermanent.ToString() = sidPermanent Then
                Return col
            End If
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Per-level compare settings collected once before sorting so each comparison skips column
    ''' lookups.
    ''' </summary>
    Private Class CFastSort
        Public m_col As CColumn
        Public m_SortDirection As IXTETO.Datagrid.ESortDirection
        Public m_formatter As IXTETO.general.CFormatter
        Public m_bUseTextValue As Boolean
        Public Sub New(ByVal col As CColumn, ByVal SortDirection As ESortDirection, ByVal formatter As IXTETO.general.CFormatter, ByVal bUseTextValue As Boolean)
            m_col = col
            m_SortDirection = SortDirection
            m_formatter = formatter
            m_bUseTextValue = bUseTextValue
        End Sub
    End Class
    ''' <summary>
    ''' Compares level by level, and the first non-equal level decides. Descending levels swap
    ''' LessThan and GreaterThan. Text-mode levels compare cached text values, the rest the raw row
    ''' values.
    ''' </summary>
    Private Function CompositeCompare(ByVal r1 As CRow, ByVal r2 As CRow, ByVal zFastSorts As Collection) As IXTETO.general.ECompareResults
        Dim fs As WGrid.CFastSort
        Dim iCol As Integer
        For Each fs In zFastSorts
            Dim v1, v2 As Object
            iCol = fs.m_col.m_ind
            If fs.m_bUseTextValue Then
                'this will sense the type of information we have already moved over to text so 
                'doing this improved the speed.
                v2 = r2.p_Item(iCol).p_TextValue
                v1 = r1.p_Item(iCol).p_TextValue
            Else
                v2 = r2(iCol)
                v1 = r1(iCol)
            End If
            CompositeCompare = fs.m_formatter.CompareObjects(v1, v2)

            If fs.m_SortDirection = ESortDirection.Down Then
                Select Case CompositeCompare

                    Case IXTETO.general.ECompareResults.GreaterThan
                        CompositeCompare = IXTETO.general.ECompareResults.LessThan
                    Case IXTETO.general.ECompareResults.LessThan
                        CompositeCompare = IXTETO.general.ECompareResults.GreaterThan
                    Case Else

                End Select
            End If
            If CompositeCompare <> general.ECompareResults.EqualTo Then Exit For
        Next
    End Function
    ''' <summary>
    ''' Sort levels are collected from last to first, so the last entry of zSortLevels is compared
    ''' first and earlier entries break ties. Columns missing from the grid are skipped, and
    ''' text-mode columns get a plain string formatter.
    ''' </summary>
    Friend Sub Sort(ByVal zSortLevels As Collection)
        Dim zFastSorts As New Collection
        Dim iRow As Integer, col As CColumn, iCol As Integer
        Dim SortLevel As CSortLevel
        For iCol = zSortLevels.Count To 1 Step -1
            SortLevel = zSortLevels.Item(iCol)
            col = Me.GetColFromPermanentIdString(SortLevel.m_spermanentidCol)
            'construct fastsort, if there is column
            If Not (col Is Nothing) Then
                Dim formatter As IXTETO.general.CFormatter
                Dim bDoCompareOnTextValue As Boolean
                formatter = col.p_formatter
                bDoCompareOnTextValue = col.p_bMakeComparisonUnitFromTextVersionOfValue
                If bDoCompareOnTextValue Then
                    formatter = New IXTETO.general.CFormatter_str(IXTETO.general.ETextControlSize.SingleLine, "", 64)
                End If
                'add to collection
                zFastSorts.Add(New CFastSort(col, SortLevel.m_SortDirection, formatter, bDoCompareOnTextValue))
            End If
        Next

        'suspend updates
        Dim iRowIndexUpdateSupensionCounter As Integer = Me.SuspendRowIndexUpdates()

        'for each row
        Dim rowCurrent, rowCompareWith As CRow
        ' Insertion sort: each row is placed among rows 0..iRow-1, which are already sorted, by a
        ' binary search that narrows until the bounds are adjacent. An equal match mid-search
        ' inserts at that row. Otherwise the row goes before lo if not greater, before hi if less,
        ' or stays where it is.
        Dim iLo As Integer, iHi As Integer, iComparison As Integer
        Dim irowCompareTo As Integer, iByMethodOfSplit As Integer
        Dim cr As IXTETO.general.ECompareResults
        For iRow = 0 To m_iNumRows - 1
            rowCurrent = m_aRows(iRow)
            iLo = 0
            iHi = iRow - 1
            '*Compare with row at irowCompareTo
            '*Set we will insert before compare row or we will insert after it
            If iHi = iLo Then

                cr = CompositeCompare(rowCurrent, Me.p_Row(iLo), zFastSorts)
                Select Case cr
                    Case IXTETO.general.ECompareResults.LessThan
                        irowCompareTo = iLo
                    Case Else
                        irowCompareTo = iRow
                End Select
            ElseIf iLo < iHi Then
                irowCompareTo = -1
                Do While iHi - iLo > 1
                    iByMethodOfSplit = (iHi + iLo) / 2
                    cr = CompositeCompare(rowCurrent, Me.p_Row(iByMethodOfSplit), zFastSorts)
                    Select Case cr
                        Case IXTETO.general.ECompareResults.EqualTo
                            irowCompareTo = iByMethodOfSplit
                            Exit Do
                        Case IXTETO.general.ECompareResults.GreaterThan
                            iLo = iByMethodOfSplit
                        Case IXTETO.general.ECompareResults.LessThan
                            iHi = iByMethodOfSplit
                    End Select

                Loop
                If irowCompareTo < 0 Then
                    If CompositeCompare(rowCurrent, Me.p_Row(iLo), zFastSorts) <> general.ECompareResults.GreaterThan Then
                        irowCompareTo = iLo
                    ElseIf CompositeCompare(rowCurrent, Me.p_Row(iHi), zFastSorts) = general.ECompareResults.LessThan Then
                        irowCompareTo = iHi
                    Else
                        irowCompareTo = iRow
                    End If
                End If
            End If
            If (irowCompareTo <> iRow) Then
                'Move the row
                m_aRows.RemoveAt(iRow)
                m_aRows.Insert(irowCompareTo, rowCurrent)
            End If
        Next 'Next iRow
        ' Row indexes were frozen during the moves. The Allways policy renumbers every row, and
        ' Event_RowsDisturbed re-lays out heights and the visible subset.
        Me.ResumeRowIndexUpdates(iRowIndexUpdateSupensionCounter, IXTETO.general.EResumeAtZeroPolicy.Allways)
        Me.Event_RowsDisturbed()
        Me.InvalidateWholeDisplay()

    End Sub

    ''' <summary>
    ''' Floating controls are re-placed before listeners run, since bottom buttons track the data
    ''' height.
    ''' </summary>
    Protected Overridable Sub OnDataRectChanged()
        ReformatFloatingControls()
        RaiseEvent Event_DataRectChanged(Me, New EventArgs)
    End Sub
    Friend ReadOnly Property p_Rows() As IList 'to stop me from writing data to thegrid.
        'Note the test data generator samples through this information to give possible values
        Get
            ' The live list itself is returned, not a copy.
            Return m_aRows
        End Get
    End Property
    Protected Overridable Sub OnColumnResized(ByVal e As CEventArgs_ColumnResized)
        RaiseEvent Event_ColumnResized(Me, e)
    End Sub
    Protected Overridable Sub OnSelectionDragged(ByVal e As CEventArgs_GridSelectionDrag)
        RaiseEvent Event_SelectionDragged(Me, e)
    End Sub
    Friend Overridable Sub OnRowContentsHeightChanged(ByVal e As CEventArgs_RowContentsHeightChanged)
        RaiseEvent Event_RowContentsHeightChanged(Me, e)
    End Sub
    Protected Overridable Sub OnCellValueChanged(ByVal e As CEventArgs_GridSelectionDrag)
        RaiseEvent CellValueChanged(Me, e)
    End Sub
    Friend Overridable Sub OnVallidatingCellEdit(ByVal e As CEventArgs_GridSelectionDrag)
        RaiseEvent VallidatingCellEdit(Me, e)
    End Sub
    Friend Function IsSelectedBlock(ByVal iColLeft As Integer, ByVal iRowTop As Integer, ByVal iWidth As Integer, ByVal iHeight As Integer) As Boolean
        Return m_rectSelectCellBlock.Width = iWidth And m_rectSelectCellBlock.Height = iHeight And m_rectSelectCellBlock.X = iColLeft And m_rectSelectCellBlock.Y = iRowTop
    End Function

    ''' <summary>
    ''' Stores the block only when it differs, to avoid needless repaints. Row and column selections
    ''' are left as they are.
    ''' </summary>
    Public Sub SetSelectedBlock(ByVal iColLeft As Integer, ByVal iRowTop As Integer, ByVal iWidth As Integer, ByVal iHeight As Integer)
        If Not IsSelectedBlock(iColLeft, iRowTop, iWidth, iHeight) Then
            m_rectSelectCellBlock.Width = iWidth
            m_rectSelectCellBlock.Height = iHeight
            m_rectSelectCellBlock.X = iColLeft
            m_rectSelectCellBlock.Y = iRowTop
            Me.InvalidateWholeDisplay()
        End If
    End Sub
    Friend Function IsVallidCol(ByVal iCol As Integer) As Boolean
        Return iCol >= 0 And iCol < Me.p_iNumColumns
    End Function
    ''' <summary>
    ''' Routes through SetSelectedCols, which clears row and block selection first.
    ''' </summary>
    Public Sub SetSelectedCol(ByVal iCol As Integer)
        If IsVallidCol(iCol) Then
            Dim zsPids As New Collection
            zsPids.Add(Me.p_col(iCol).p_sidPermanent)
            SetSelectedCols(zsPids)
        End If

    End Sub

#Region "Screen Update Controls"

    Friend ReadOnly Property p_bIsDisplayUpdateSuspended() As Boolean
        Get
            ' True while any SuspendDisplayUpdates call is unmatched.
            Return m_iDisplayUpdateSupensionCounter > 0
        End Get
    End Property
    Friend Overloads Sub SuspendDisplayUpdates()
        IXTETO.general.modGeneral.gAssert(m_iDisplayUpdateSupensionCounter >= 0)
        m_iDisplayUpdateSupensionCounter += 1
    End Sub
    ''' <summary>
    ''' Each suspend must be matched by one resume. The Never policy skips replay. Otherwise, at
    ''' depth zero, missed row heights (plus a full repaint), missed whole-display invalidation and
    ''' a missed flush are replayed. Allways and IfMissed act the same here, replaying only what was
    ''' flagged.
    ''' </summary>
    Friend Overloads Sub ResumeDisplayUpdates(Optional ByVal rzp As IXTETO.general.EResumeAtZeroPolicy = general.EResumeAtZeroPolicy.IfMissed)
        IXTETO.general.modGeneral.gAssert(m_iDisplayUpdateSupensionCounter > 0)
        m_iDisplayUpdateSupensionCounter -= 1
        If rzp = general.EResumeAtZeroPolicy.Never Then
            Return
        End If
        If m_iDisplayUpdateSupensionCounter = 0 Then
            If m_bRedoRowHeightsMissed Then
                RedoRowHeights()
                InvalidateWholeDisplay()
            End If
            If m_bWholeScreenInvalidationMissed Then InvalidateWholeDisplay()
            If m_bScreenUpdateMissed Then FlushInvalidatedRegion()
        End If
    End Sub
    ''' <summary>
    ''' Invalidates at once, ignoring any suspension.
    ''' </summary>
    Friend Sub DelayedInvalidateRegion(ByVal rg As System.Drawing.Region)
        Invalidate(rg)

    End Sub
    ''' <summary>
    ''' Update paints pending invalid areas synchronously. Under suspension this only records that a
    ''' flush is owed.
    ''' </summary>
    Friend Sub FlushInvalidatedRegion()
        If Not p_bIsDisplayUpdateSuspended Then
            Update()
            m_bScreenUpdateMissed = False
        Else
            m_bScreenUpdateMissed = True
        End If
    End Sub
    ''' <summary>
    ''' Besides invalidating, it re-places floating controls. Under suspension both are deferred to
    ''' ResumeDisplayUpdates.
    ''' </summary>
    Friend Sub InvalidateWholeDisplay()
        If Not p_bIsDisplayUpdateSuspended Then
            InvallidateDisplay()
            ReformatFloatingControls() 'This also has the effect of invalidating the display
            m_bWholeScreenInvalidationMissed = False
        Else
            m_bWholeScreenInvalidationMissed = True
        End If
    End Sub
    Friend Sub InvallidateDisplay()   'Used for spot checks. But still the normal value
        If Not p_bIsDisplayUpdateSuspended Then
            Invalidate()
        Else
            m_bWholeScreenInvalidationMissed = True
        End If
    End Sub

#End Region
    ''' <summary>
    ''' The three clears share one suspension, so at most one repaint results.
    ''' </summary>
    Public Sub ClearSelections()
        SuspendDisplayUpdates()
        ClearColumnSelections()
        ClearRowSelections()
        ClearBlockSelections()
        ResumeDisplayUpdates(IXTETO.general.EResumeAtZeroPolicy.Allways)
    End Sub
    ''' <summary>
    ''' Repaints only when at least one row was selected.
    ''' </summary>
    Public Sub ClearRowSelections()
        Dim changed As Boolean = False
        If m_aRows IsNot Nothing Then
            Dim row As CRow
            For Each row In m_aRows
                changed = row.m_bSelected Or changed
                row.m_bSelected = False
            Next
        End If
        If changed Then
            Me.InvalidateWholeDisplay()
        End If
    End Sub
    ''' <summary>
    ''' Only the size is reset. The old X and Y stay, which is harmless because an empty block
    ''' contains no cell.
    ''' </summary>
    Friend Sub ClearBlockSelections()
        Dim changed As Boolean = m_rectSelectCellBlock.Width > 0
        changed = changed Or m_rectSelectCellBlock.Height > 0
        If changed Then
            m_rectSelectCellBlock.Width = 0
            m_rectSelectCellBlock.Height = 0
            Me.InvalidateWholeDisplay()
        End If
    End Sub
    Friend Sub ClearColumnSelections()
        Dim col As CColumn
        Dim changed As Boolean = False
        For Each col In m_zColumns
            changed = col.p_bSelected Or changed
            col.p_bSelected = False
        Next
        If changed Then
            InvalidateWholeDisplay()
        End If
    End Sub
    ''' <summary>
    ''' Row and block selection are cleared, but existing column selections are kept. Ids with no
    ''' column are ignored.
    ''' </summary>
    Public Sub SetSelectedCols(ByVal zsPids As Collection)
        SuspendDisplayUpdates()
        Dim col As CColumn
        ClearRowSelections()
        ClearBlockSelections()

        Dim sidPermanent As String
        For Each sidPermanent In zsPids
            col = Me.p_col(sidPermanent)
            If Not col Is Nothing Then
                Me.p_col(sidPermanent).p_bSelected = True
            End If
        Next
        Me.InvalidateWholeDisplay()
        ResumeDisplayUpdates()
    End Sub
    Public Sub SetSelectedRow(ByVal iRow As Integer, ByVal RowSelectionAction As ERowSelectionAction)
        SetSelectedRows(iRow, iRow, RowSelectionAction)

    End Sub
    ''' <summary>
    ''' Each row in the inclusive range restores its recorded selection. Ranges that fail the
    ''' asserts are skipped.
    ''' </summary>
    Public Sub RecoverRecordedSelectionStates(ByVal iRowTop As Integer, ByVal iRowBottom As Integer)
        IXTETO.general.modGeneral.gAssert(iRowTop <= iRowBottom)
        IXTETO.general.modGeneral.gAssert(iRowBottom < Me.p_iNumRows)
        Dim row As CRow
        If iRowTop <= iRowBottom And iRowBottom < Me.p_iNumRows Then
            SuspendDisplayUpdates()
            For iRow As Integer = iRowTop To iRowBottom
                row = Me.p_Row(iRow)
                row.RecoverRecordedSelectionState()
            Next
            Me.InvalidateWholeDisplay()
            ResumeDisplayUpdates()
        End If
    End Sub
    ''' <summary>
    ''' Expands an inclusive range into a list of indexes, e.g. 3..5 gives 3, 4 and 5.
    ''' </summary>
    Public Function SetSelectedRows(ByVal iRowTop As Integer, ByVal iRowBottom As Integer, ByVal RowSelectionAction As ERowSelectionAction) As Boolean
        Dim zRowNumbers As New Collection
        Dim iRow As Integer
        IXTETO.general.modGeneral.gAssert(iRowTop <= iRowBottom)
        IXTETO.general.modGeneral.gAssert(iRowBottom < Me.p_iNumRows)
        For iRow = iRowTop To iRowBottom
            zRowNumbers.Add(iRow)
        Next
        Return Me.SetSelectedRows(zRowNumbers, RowSelectionAction)
    End Function

    ''' <summary>
    ''' Column and block selections are cleared, but rows outside the list keep their state. Each
    ''' row applies the action itself and reports whether it changed. The return value tells the
    ''' caller if anything did.
    ''' </summary>
    Public Function SetSelectedRows(ByVal zRowIndexes As Collection, ByVal RowSelectionAction As ERowSelectionAction) As Boolean
        Dim bAnyChanged As Boolean = False
        SuspendDisplayUpdates()
        ClearColumnSelections()
        ClearBlockSelections()
        Dim iRow As Integer
        Dim row As CRow
        For Each iRow In zRowIndexes
            row = Me.p_Row(iRow)
            If row.SetSelectionState(RowSelectionAction) Then
                bAnyChanged = True
            End If
        Next
        If bAnyChanged Then
            InvalidateWholeDisplay()
        End If
        ResumeDisplayUpdates()
        Return bAnyChanged
    End Function

    ''' <summary>
    ''' Also becomes the control's BackColor and fills the space right of the last column and below
    ''' the last row in Rennder.
    ''' </summary>
    Public Property p_DefaultColBkColor() As Color
        Get
            Return m_DefaultColBkColor
        End Get
        Set(ByVal newVal As Color)
            Me.BackColor = newVal
            m_DefaultColBkColor = newVal
            Me.Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' Acts only on a real change: column positions first, then the edit control, floating controls
    ''' and a full repaint, all relying on the new origin.
    ''' </summary>
    Public Property p_ptMoveableDataTL() As Point
        Get
            Return m_ptMoveableDataTL
        End Get
        Set(ByVal Value As Point)
            If (Value.X <> m_ptMoveableDataTL.X Or Value.Y <> m_ptMoveableDataTL.Y) Then
                m_ptMoveableDataTL = Value
                RedoColumnPositions()
                EnsureEditContorPosition() 'should set displayed startig point, it there is an edit
                'control.
                Reformat()
                InvalidateWholeDisplay()
            End If
        End Set
    End Property

    ''' <summary>
    ''' The larger of the parent's minimum row height and the column button height plus 2. Minimum
    ''' 18 with a 22 px button gives 24.
    ''' </summary>
    Public ReadOnly Property p_iAutoRowHeight() As Integer
        Get
            Dim iAutoRowHeight As Integer = Me.p_iMinimumRowHeight
            If c_btnColumn IsNot Nothing Then
                Dim iAuto As Integer = c_btnColumn.Height + 2
                If (iAutoRowHeight < iAuto) Then
                    iAutoRowHeight = iAuto
                End If
            End If
            Return iAutoRowHeight
        End Get
    End Property

    Friend Sub SetFloaterButtonDimnes(ByVal bDim As Boolean)
        If c_btnFloater IsNot Nothing Then
            c_btnFloater.p_bDim = bDim
        End If
    End Sub
    Friend Sub SetBottomButtonDimnes(ByVal bDim As Boolean)
        Dim btn As CFlatButton
        For Each btn In m_zButtons_Left
            btn.p_bDim = bDim
        Next
        For Each btn In m_zButtons_Right
            btn.p_bDim = bDim
        Next
    End Sub
    ''' <summary>
    ''' The control paints itself fully, double-buffered and opaque, so no background erase flickers
    ''' under the grid. The read-only state comes from the IsReadonly flag, and the selection block
    ''' starts empty.
    ''' </summary>
    Friend Sub New(ByVal datagridParent As CDataGrid, ByVal i32Flags As EGridFlags, ByVal SessionManager As IXTETO.general.ISessionManager)
        MyBase.New()

        Dim txtDummy As TextBox = New TextBox
        SetAllMargins(0)

        c_timerExternal = New System.Windows.Forms.Timer
        c_timerExternal.Enabled = False
        c_timerExternal.Interval = 120
        m_SessionManager = SessionManager
        m_datagridParent = datagridParent
        SetStyle(ControlStyles.DoubleBuffer Or ControlStyles.Opaque Or ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.Selectable, True)
        m_i32Flags = i32Flags
        Me.CausesValidation = True
        'protected grid vars
        Me.p_bReadonly = Not ((i32Flags And EGridFlags.IsReadonly) = 0)
        m_rectSelectCellBlock.Y = 0
        m_rectSelectCellBlock.X = 0
        m_rectSelectCellBlock.Width = 0
        m_rectSelectCellBlock.Height = 0
    End Sub
    ''' <summary>
    ''' Takes row before column but tests Contains(column, row), matching the block's cell units.
    ''' </summary>
    Friend Function IsCellBlockSelected(ByVal iRow As Integer, ByVal iCol As Integer) As Boolean
        Return m_rectSelectCellBlock.Contains(iCol, iRow)
    End Function

    Public Sub SetColumnWidth(ByVal sCol As String, ByVal iWidth As Integer)
        Dim col As CColumn = Me.p_col(sCol)
        If Not col Is Nothing Then
            SetColumnWidth(col, iWidth)
        End If
    End Sub
    Public Sub SetColumnWidth(ByVal iCol As Integer, ByVal iWidth As Integer)
        Dim col As CColumn = Me.p_col(iCol)
        If Not col Is Nothing Then
            SetColumnWidth(col, iWidth)
        End If
    End Sub

    ''' <summary>
    ''' When the formatter's preferred height varies with width, every row's cell in this column is
    ''' re-measured at the new width, and data tops are laid out again along the way. Either way the
    ''' edit control and layout follow the new width before the resize and data-rect events fire.
    ''' </summary>
    Private Sub PropogateNewColWidth(ByVal col As CColumn)
        If Not (col Is Nothing) Then           'PROPOGATE NEW WIDTH...
            If col.p_formatter.p_IsVariablePreferredHeight Then
                'can cause height change, 
                Me.SuspendDisplayUpdates()
                Dim gr As Graphics
                gr = Me.CreateGraphics()
                Dim row As CRow
                Dim irow As Integer
                Dim itm As CItem
                Dim idatayTopT As Integer = 0
                irow = 0
                For Each row In m_aRows
                    row.p_idatayTop = idatayTopT
                    itm = row.p_Item(col.m_ind)
                    itm.CalculatePreferedHeight(gr, col(CColumn.EWidthType.Aparrant))
                    idatayTopT += row.m_iHeight
                    irow += 1
                Next
                gr.Dispose()
                EnsureEditContorPosition()
                Reformat()
                Me.ResumeDisplayUpdates(IXTETO.general.EResumeAtZeroPolicy.Allways)
            Else
                EnsureEditContorPosition()
                Reformat()
            End If
            OnColumnResized(New CEventArgs_ColumnResized(col.p_sidPermanent))
            OnDataRectChanged()
        End If
    End Sub

    ''' <summary>
    ''' Acts only when the actual width changes, so setting the same width raises no events.
    ''' </summary>
    Public Sub SetColumnWidth(ByVal Col As CColumn, ByVal iWidth As Integer)
        If Not Col Is Nothing Then
            'Try to set width by the new value
            If (Col(CColumn.EWidthType.Actual) <> iWidth) Then
                Col(CColumn.EWidthType.Actual) = iWidth
                PropogateNewColWidth(Col)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Returns Nothing outside 0 to p_iNumRows - 1, which many callers use as their validity test.
    ''' </summary>
    Friend ReadOnly Property p_Row(ByVal index As Integer) As CRow
        Get
            If index >= 0 And index < p_iNumRows Then
                Return m_aRows(index)
            End If
        End Get
    End Property
    ''' <summary>
    ''' Changes the row only if the height differs. Forcing lets heights be laid out even during
    ''' suspension.
    ''' </summary>
    Friend Sub SetRowVisibleHeight(ByVal iRow As Integer, ByVal iNewRowVisibleHeight As Integer, Optional ByVal ForceHeightRedo As EForceHeightRedo = EForceHeightRedo.No)
        Dim row As CRow = Me.p_Row(iRow)
        If Not row Is Nothing AndAlso row.p_iVisibleHeight <> iNewRowVisibleHeight Then
            row.p_iVisibleHeight = iNewRowVisibleHeight
            RedoRowHeights(ForceHeightRedo)
            InvalidateWholeDisplay()
        End If
    End Sub
    ''' <summary>
    ''' A previous edit control is detached and torn down first. The cell is scrolled into view
    ''' before placement, since placement reads the cell rectangle. The control is named
    ''' "&lt;grid&gt;.(col,row)", e.g. "Grid1.(2,5)", and gets the grid font. It is then added,
    ''' focused, and reported to the parent.
    ''' </summary>
    Friend Sub SetEditControl(ByVal cEdit As IXTETO.UI_General.IEditable, ByVal iRowEdit As Integer, ByVal ColEdit As CColumn)
        If cEdit IsNot Nothing Then
            'IF WE HAVE AN EDIT AND WE ARE STARTING A NEW ONE THEN
            If Not (m_mycontrolEdit Is Nothing) Then
                m_mycontrolEdit.ClearWinName()
                Me.Controls.Remove(m_mycontrolEdit.p_control)
                IXTETO.general.modGenerlPublic.TearDown_ControlTree(m_mycontrolEdit.p_control)
                m_mycontrolEdit = Nothing
                m_ctrlEdit = Nothing
            End If

            m_datagridParent.EnsureCellInView(ColEdit.m_ind, iRowEdit)
            m_mycontrolEdit = cEdit
            m_mycontrolEdit.SetWinName(Me.p_sWinName & ".(" & ColEdit.m_ind.ToString() & "," & iRowEdit.ToString() & ")")
            m_mycontrolEdit.SetCmdManamgerReposotory(Me.m_datagridParent.m_CmdManager_Reposatory)
            m_ctrlEdit = cEdit.p_control()
            If Not m_ctrlEdit Is Nothing Then
                m_ctrlEdit.Font = Me.Font
            End If
            If Not cEdit Is Nothing Then
                cEdit.p_font = Me.Font
            End If
            m_iRowEdit = iRowEdit
            m_colEdit = ColEdit
            EnsureEditContorPosition()
            Me.Controls.Add(m_ctrlEdit)
            Dim bRes As Boolean = IXTETO.general.modGeneral.FocusOn(m_ctrlEdit)
            m_datagridParent.Event_EditStarted()
        End If
    End Sub

    ''' <summary>
    ''' Clears whichever edit control is current, if any.
    ''' </summary>
    Friend Sub ClearEditControl()
        If Not m_mycontrolEdit Is Nothing Then
            ClearEditControl(m_mycontrolEdit)
        End If
    End Sub
    ''' <summary>
    ''' The control is hidden, not removed. Clearing m_colEdit ends p_bIsEditInProgress, and the
    ''' parent is told the edit finished. Only the current edit control triggers this.
    ''' </summary>
    Friend Sub ClearEditControl(ByVal cEdit As IXTETO.UI_General.IEditable)
        If Not cEdit Is Nothing Then
            cEdit.ClearWinName()
        End If
        If (cEdit Is m_mycontrolEdit) Then
            If Not m_mycontrolEdit Is Nothing Then
                cEdit.p_control.Visible = False
                m_colEdit = Nothing
                m_datagridParent.Event_EditFinished()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Resolves indexes to row and column. Unknown ones become Nothing, which the next overload
    ''' treats as a no-op returning OK.
    ''' </summary>
    Friend Overloads Function SetItemValue_try(ByVal iCol As Integer, ByVal iRow As Integer, ByVal value As Object, ByVal RenderDataUpdatePolicy As ERenderDataUpdatePolicy) As IXTETO.general.ETryOpenResult
        Return SetItemValue_try(Me.p_Row(iRow), Me.p_col(iCol), value, RenderDataUpdatePolicy)
    End Function
    ''' <summary>
    ''' Without measurement graphics it calls gStop and returns GeneralFailure, because new contents
    ''' may need re-measuring.
    ''' </summary>
    Friend Overloads Function SetItemValue_try(ByVal r As CRow, ByVal col As CColumn, ByVal value As Object, ByVal RenderDataUpdatePolicy As ERenderDataUpdatePolicy) As IXTETO.general.ETryOpenResult
        Dim res As IXTETO.general.ETryOpenResult = IXTETO.general.ETryOpenResult.OK
        'note. if we are setting a new contents then there is a potential change in 
        'content height.
        If Not m_graphics Is Nothing Then
            If Not r Is Nothing And Not col Is Nothing And Not m_graphics Is Nothing Then
                res = r.p_Item(col.m_ind).SetValue_try(value, RenderDataUpdatePolicy)
            End If
        Else
            IXTETO.general.modGeneral.gStop()
            res = IXTETO.general.ETryOpenResult.GeneralFailure
        End If
        Return res
    End Function

    ''' <summary>
    ''' Render data is always refreshed, and with auto-sized rows a successful set re-measures the
    ''' row's content height when it changed.
    ''' </summary>
    Friend Overloads Function SetItemValue_try(ByVal iRow As Integer, ByVal col As CColumn, ByVal itm As CItem, ByVal value As Object) As IXTETO.general.ETryOpenResult
        Dim r As CRow = Me.p_Row(iRow)
        Dim res As IXTETO.general.ETryOpenResult = IXTETO.general.ETryOpenResult.OK
        If Not r Is Nothing And Not col Is Nothing And Not m_graphics Is Nothing Then
            res = itm.SetValue_try(value, ERenderDataUpdatePolicy.Allways)
            If res = IXTETO.general.ETryOpenResult.OK And m_bAutoSizeRows Then
                r.RedoContentsHeight(ESetHeight.ifchanged)
            End If
        End If
        Return res
    End Function

    ''' <summary>
    ''' The value goes through the item overload, so auto-sized rows re-measure.
    ''' </summary>
    Friend Function SetCellValue_Try(ByVal iRow As Integer, ByVal iCol As Integer, ByVal Value As String) As IXTETO.general.ETryOpenResult
        Dim item As CItem, res As IXTETO.general.ETryOpenResult
        res = IXTETO.general.ETryOpenResult.OK
        item = Me.p_Cell(iCol, iRow)
        IXTETO.general.modGeneral.gAssert(Not (item Is Nothing))
        If Not item Is Nothing Then
            res = Me.SetItemValue_try(iRow, Me.p_col(iCol), item, Value)
        End If
        Return res
    End Function

    ''' <summary>
    ''' Returns the new depth. The caller must hand this exact value back to ResumeRowIndexUpdates,
    ''' which asserts it, so nested suspensions resume in reverse order.
    ''' </summary>
    Friend Function SuspendRowIndexUpdates() As Integer
        m_iRowIndexUpdateSupensionCounter += 1
        Return m_iRowIndexUpdateSupensionCounter
    End Function
    Private ReadOnly Property p_bIsRowIndexUpdateSuspended() As Boolean
        Get
            Return m_iRowIndexUpdateSupensionCounter > 0
        End Get
    End Property


    ''' <summary>
    ''' Allways marks the indexes stale up front, so reaching zero renumbers everything. IfMissed
    ''' renumbers only if a renumbering was skipped, and Never leaves indexes stale.
    ''' </summary>
    Friend Sub ResumeRowIndexUpdates(ByVal iRowIndexUpdateSupensionCounter As Integer, Optional ByVal ResumeAtZeroPolicy As IXTETO.general.EResumeAtZeroPolicy = IXTETO.general.EResumeAtZeroPolicy.IfMissed)
        IXTETO.general.modGeneral.gAssert(iRowIndexUpdateSupensionCounter > 0)
        IXTETO.general.modGeneral.gAssert(m_iRowIndexUpdateSupensionCounter = iRowIndexUpdateSupensionCounter)
        m_iRowIndexUpdateSupensionCounter = iRowIndexUpdateSupensionCounter - 1
        If ResumeAtZeroPolicy = IXTETO.general.EResumeAtZeroPolicy.Allways Then
            m_bRowIndexUpdateMissed = True
        End If
        If m_iRowIndexUpdateSupensionCounter = 0 Then
            Select Case ResumeAtZeroPolicy
                Case IXTETO.general.EResumeAtZeroPolicy.Allways
                    RedoRowIndexes()
                Case IXTETO.general.EResumeAtZeroPolicy.IfMissed
                    If (m_bRowIndexUpdateMissed) Then
                        RedoRowIndexes()
                    End If
                Case IXTETO.general.EResumeAtZeroPolicy.Never

                Case Else
                    IXTETO.general.modGeneral.gStop()
            End Select
        End If
    End Sub
    ''' <summary>
    ''' Only rows from irowFrom onward are renumbered, since earlier rows keep their positions after
    ''' an insert or delete there.
    ''' </summary>
    Private Sub RedoRowIndexes(Optional ByVal irowFrom As Integer = 0)
        If Not p_bIsRowIndexUpdateSuspended Then
            Dim irow As Integer
            For irow = irowFrom To p_iNumRows - 1
                Me.p_Row(irow).p_index = irow
            Next
            m_bRowIndexUpdateMissed = False
        Else
            m_bRowIndexUpdateMissed = True
        End If
    End Sub
    ''' <summary>
    ''' An index of -1 or past the end appends with p_index set directly. An insert renumbers from
    ''' the insertion point. Heights are laid out again and the visible subset reset so the next
    ''' paint includes the row.
    ''' </summary>
    Public Function AddRow(ByVal rowNew As CRow, Optional ByVal irowAt As Integer = -1, Optional ByVal iRowHeight As Integer = 0) As CRow
        rowNew.Init(iRowHeight, Me)

        If (irowAt = -1 Or irowAt >= p_iNumRows) Then
            rowNew.p_index = p_iNumRows
            'add a row at the end of the rows and rbuttons collection
            m_aRows.Add(rowNew)
        Else
            m_aRows.Insert(irowAt, rowNew)
            'Note * Grid.p_GridData.p_Rows <> {collection of rows stored in grid prperties}->data.model.p_Rows
            'both now exists and one is a compoisite collection, The grid data's row collection
            'contains pointers to the row in the grid properties rowcollection, both
            'these are in visual indexing order
            RedoRowIndexes(irowAt)
        End If
        RedoRowHeights(EForceHeightRedo.No)
        ResetDisplayRowSubset()
        Me.InvalidateWholeDisplay()
        Return rowNew

    End Function
    ''' <summary>
    ''' Subclasses override this to supply their own row type for AddRow.
    ''' </summary>
    Public Overridable Function MakeNewRow() As CRow
        Return New CRow
    End Function
#Region "AddColumn"
    Public Function AddRow(Optional ByVal irowAt As Integer = -1, Optional ByVal iRowHeight As Integer = 0) As CRow
        'create blic row
        Return AddRow(MakeNewRow, irowAt, iRowHeight)
    End Function
    ''' <summary>
    ''' Looks up by permanent id key. Any exception during lookup yields Nothing.
    ''' </summary>
    Public ReadOnly Property p_col(ByVal spid As String) As CColumn
        Get
            Try
                If m_zColumns.Contains(spid) Then
                    Return CType(m_zColumns.Item(spid), CColumn)
                Else
                    Return Nothing
                End If
            Catch ex As Exception
                Return Nothing
            End Try
        End Get
    End Property
    ''' <summary>
    ''' Matches m_ind, not collection position. The two agree only after RedoColumnIndexes.
    ''' </summary>
    Public ReadOnly Property p_col(ByVal iCol As Integer) As CColumn
        Get
            Dim col As CColumn
            For Each col In m_zColumns
                If col.m_ind = iCol Then
                    Return col
                End If
            Next
            Return Nothing
        End Get
    End Property
    ''' <summary>
    ''' The column is looked up by m_ind. A colour change repaints the grid.
    ''' </summary>
    Public Property p_ColColor(ByVal iCol As Integer) As Color
        Get
            Return Me.p_col(iCol).p_colorBk
        End Get
        Set(ByVal Value As System.Drawing.Color)
            Me.p_col(iCol).p_colorBk = Value
            Me.Invalidate()
        End Set
    End Property

    Public ReadOnly Property p_iNumRows() As Integer
        Get
            Return m_iNumRows
        End Get

    End Property
    Private m_iDataHeight As Integer
    ''' <summary>
    ''' Sum of all row heights, set by RedoRowHeights. Zero makes GetRowFromDataY report no visible
    ''' rows.
    ''' </summary>
    Public ReadOnly Property p_iDataHeight() As Integer
        Get
            Return m_iDataHeight
        End Get
    End Property
    ''' <summary>
    ''' Forces height layout even under suspension and rebuilds the visible subset, because rows may
    ''' have moved without their indexes changing.
    ''' </summary>
    Friend Sub Event_RowsDisturbed()
        RedoRowHeights(EForceHeightRedo.Yes)
        InvalidateWholeDisplay()
        EnsureSubList(WGrid.EForceRedo.Yes)
    End Sub
    ''' <summary>
    ''' Columns lose names and sort buttons. Rows keep existing but lose every item, and pending
    ''' drags are dropped since they refer to columns.
    ''' </summary>
    Public Sub ClearColumns()
        SuspendDisplayUpdates()
        ClearSelections()
        'Disply columns cleared and data columns cleared.
        Dim col As CColumn
        Dim row As CRow
        For Each col In m_zColumns
            col.ClearWinName()
            col.EnsureSortButtonRemoved()
        Next
        m_zColumns = New Collection
        For Each row In m_aRows
            row.ClearItems()
        Next
        ClearMouseActivityStatusIndicators()
        OnDataRectChanged()
        Me.Invalidate()

        ResumeDisplayUpdates()
    End Sub


    ''' <summary>
    ''' Riders are removed first, while rows still carry valid indexes. Then rows are invalidated
    ''' and both the carrier and subset collections are replaced.
    ''' </summary>
    Public Sub ClearRows()
        SuspendDisplayUpdates()
        ClearSelections()

        Dim row As CRow
        For Each row In Me.p_zCarrierRows
            EnsureRowIsRiderless(row.p_index)
        Next
        m_zCarrierRows = New Collection

        For Each row In m_aRows
            row.MakeInvalid()

        Next
        m_zSubRows = New Collection
        Dim bWereRows As Boolean = m_aRows.Count > 0
        m_aRows = New List(Of CRow)
        If bWereRows Then
            InvalidateWholeDisplay()
        End If
        ClearMouseActivityStatusIndicators()

        Me.ResumeDisplayUpdates()
        Me.Invalidate()
    End Sub
    Public Sub ClearAll()
        SuspendDisplayUpdates()
        ClearEditControl() 'This must preceed before clear columns or else
        ClearSelections()
        ClearColumns()
        ClearRows()
        ClearMouseActivityStatusIndicators()
        Me.Invalidate()
        ResumeDisplayUpdates()
    End Sub
    ''' <summary>
    ''' Shifts items in every row, then moves the column in the collection. An adjacent move swaps.
    ''' Moving left shifts the items between one place right: from 4 to 1, items 1–3 move to 2–4 and
    ''' item 4 lands at 1. Moving right shifts them left. It returns the new index, or -1 for an
    ''' invalid or unchanged move.
    ''' </summary>
    Friend Function MoveColumn(ByVal IndexFrom As Integer, ByVal indexTo As Integer) As Integer
        'move contents in row.p_aItems, 
        'move organisation elements
        'Move display positions.

        If Me.IsVallidCol(indexTo) And Me.IsVallidCol(IndexFrom) And (indexTo <> IndexFrom) Then

            'First shuffle the row.p_aItems.
            Dim col As CColumn
            Dim item As CItem
            If (Math.Abs(indexTo - IndexFrom) = 1) Then
                Dim row As CRow
                For Each row In m_aRows
                    item = row.p_Item(IndexFrom)
                    row.p_aItems(IndexFrom) = row.p_aItems(indexTo)
                    row.p_aItems(indexTo) = item
                Next
            ElseIf IndexFrom > indexTo Then
                Dim row As CRow
                Dim irowEdit As Integer
                Dim iTo As Integer
                For Each row In m_aRows
                    item = row.p_Item(IndexFrom)
                    iTo = indexTo + 1
                    For irowEdit = IndexFrom To iTo Step -1
                        row.p_aItems(irowEdit) = row.p_aItems(irowEdit - 1)
                    Next irowEdit
                    row.p_aItems(indexTo) = item
                Next
            Else
                Dim row As CRow
                Dim irowEdit As Integer
                Dim iTop As Integer
                For Each row In m_aRows
                    item = row.p_Item(IndexFrom)
                    iTop = indexTo - 1
                    For irowEdit = IndexFrom To iTop
                        row.p_aItems(irowEdit) = row.p_aItems(irowEdit + 1)
                    Next irowEdit
                    row.p_aItems(indexTo) = item
                Next
            End If

            'Now move the orgainsation element
            IndexFrom += 1
            ' The collection is 1-based. After removing the column, inserting before indexTo
            ' leaves it at that position. A target past the shortened end is appended, e.g.
            ' 0-based 3 to 4 of 5 columns.
            indexTo += 1
            col = CType(m_zColumns.Item(IndexFrom), CColumn)
            m_zColumns.Remove(IndexFrom)
            If m_zColumns.Count = 0 Or indexTo > m_zColumns.Count Then
                m_zColumns.Add(col, col.p_sidPermanent)
            Else
                m_zColumns.Add(col, col.p_sidPermanent, indexTo)
            End If
            RedoColumnIndexes()
            Me.Reformat()
            InvalidateWholeDisplay()
            indexTo -= 1
        Else
            indexTo = -1
            Me.Reformat()
        End If

        Return indexTo

    End Function

    ''' <summary>
    ''' Moving left from column 0 yields target -1, so MoveColumn rejects it and returns -1.
    ''' </summary>
    Friend Function MoveColumnRel(ByVal IndexFrom As Integer, ByVal d As EMoveColumnDirection) As Integer
        Dim iTo As Integer = 0
        Select Case d
            Case EMoveColumnDirection.Left
                iTo = IndexFrom - 1
            Case EMoveColumnDirection.Right
                iTo = IndexFrom + 1
            Case EMoveColumnDirection.ToEnd
                iTo = p_iNumColumns - 1
            Case EMoveColumnDirection.ToStart
                iTo = 0
        End Select
        Return MoveColumn(IndexFrom, iTo)
    End Function

    ''' <summary>
    ''' For id 7 under grid "Grid1" the name is "Grid1.Col7".
    ''' </summary>
    Private Function MakeColWinName(ByVal col As CColumn) As String
        Return p_sWinName & ".Col" & col.p_idPermanent.ToString()
    End Function
    ''' <summary>
    ''' The index is clamped, and negative means append. The default of 0 inserts at the front. The
    ''' collection is 1-based, so insertion uses index + 1. Every row gets a new item at the same
    ''' index, wired to column and row, and the item count is asserted to match the column count.
    ''' </summary>
    Public Function AddColumn(ByVal colNew As CColumn, Optional ByVal index As Integer = 0) As CColumn
        colNew.SetGridAndColEventRep(Me, m_ColEventRep)
        If index < 0 Then index = m_zColumns.Count
        If index > m_zColumns.Count Then index = m_zColumns.Count

        If m_zColumns.Count = 0 Or index = m_zColumns.Count Then
            m_zColumns.Add(colNew, colNew.p_sidPermanent)
        Else
            m_zColumns.Add(colNew, colNew.p_sidPermanent, index + 1)
        End If
        If p_sWinName IsNot Nothing Then
            colNew.SetWinName(MakeColWinName(colNew))
        End If

        colNew.m_ind = index
        Dim itemNew As CItem, row As CRow
        For Each row In m_aRows
            itemNew = colNew.MakeNewItem()
            row.p_aItems.Insert(index, itemNew)
            itemNew.SetParentColAndRow(colNew, row)
            IXTETO.general.modGeneral.gAssert(row.p_aItems.Count = m_zColumns.Count)
        Next
        RedoColumnIndexes()

        Reformat()

        InvalidateWholeDisplay()
        OnDataRectChanged()
        Return colNew
    End Function
    Private Function GetNextPermanentColumnId() As Integer
        Return m_datagridParent.GetNextPermanentColumnId()
    End Function
    Public Function AddColumn(ByVal skey As String, ByVal sMarker As String, ByVal idPermanent As Integer, ByVal cd As CColDesc, Optional ByVal index As Integer = 0) As CColumn
        Dim col As CColumn = New CColumn(skey, cd, idPermanent)
        Return AddColumn(col, index)
    End Function

#End Region
    ''' <summary>
    ''' The rows to paint: visible rows between m_subLoRow and m_subHiRow, keyed by their index as a
    ''' string.
    ''' </summary>
    Private m_zSubRows As New Collection 'Of CRows (where row record height and contains cell objects for table
    Private m_subLoRow As Integer = 0
    Private m_subHiRow As Integer = 0
    ''' <summary>
    ''' An empty subset makes the next EnsureSubList rebuild it.
    ''' </summary>
    Private Sub ResetDisplayRowSubset()
        m_zSubRows = New Collection
        m_subLoRow = 0
        m_subHiRow = 0
    End Sub
    ''' <summary>
    ''' Covers the inclusive range but keeps only visible rows. For 5..9 with row 7 hidden, the keys
    ''' are 5, 6, 8 and 9, and lo/hi become 5 and 9.
    ''' </summary>
    Private Sub RedoList(ByVal iRowStartAt As Integer, ByVal iRowEndAt As Integer)
        m_zSubRows = New Collection
        m_subLoRow = iRowStartAt
        m_subHiRow = iRowStartAt - 1
        For iRowStartAt = iRowStartAt To iRowEndAt
            m_subHiRow += 1
            If (m_aRows(m_subHiRow).p_bIsVisible) Then
                m_zSubRows.Add(m_aRows(m_subHiRow), m_subHiRow.ToString)
            End If
        Next
    End Sub

    'use binary iteration to atempt to minimize number of iterations
    Private Function GetRowFromDataY(ByVal idataY As Integer, Optional ByRef RowHitType As ERowHitType = ERowHitType.PointOnARow) As Integer
        Dim ilo As Integer = 0

        Dim ihi As Integer = m_iNumRows - 1

        Dim imid As Integer
        Dim bFoundRow As Boolean
        RowHitType = ERowHitType.PointOnARow
        If p_iDataHeight = 0 Then
            RowHitType = ERowHitType.NoVisibileRows
            Return 0
        End If
        'look for hi row in case its above or below
        Dim iHiActual As Integer
        iHiActual = p_iDataHeight
        If idataY > iHiActual - 1 Then
            If idataY - (iHiActual - 1) > 3 Then
                RowHitType = ERowHitType.PointBelowRows
            End If
            idataY = iHiActual - 1
        End If
        If idataY <= 0 Then
            RowHitType = ERowHitType.PointAboveRows
            idataY = 0
        End If
        '*************
        Dim iLastNoMidRowFromOrTo As Integer
        iLastNoMidRowFromOrTo = -1
        bFoundRow = False
        Dim row As CRow
        While Not bFoundRow
            imid = (ihi + ilo) / 2
            row = m_aRows(imid)
            If row.IsYInside(idataY) Then
                Return imid

            ElseIf Math.Abs(ihi - ilo) = 1 Then
                If (m_aRows(ihi).IsYInside(idataY)) Then
                    Return ihi

                ElseIf (m_aRows(ilo).IsYInside(idataY)) Then
                    Return ilo
                End If
                RowHitType = ERowHitType.InvalidRows
                Return ilo
            ElseIf (idataY < row.p_idatayTop) Then
                'need to think here we can consicly say
                'ihi = imid -- first becausse imid is too big and second
                'because for any other row between ilo and imid wouldnt be visible at z!
                ihi = imid 'ihi can still equal ilo 
                IXTETO.general.modGeneral.gAssert(ihi >= ilo)
                '********
            ElseIf idataY = row.p_idatayTop Then
                IXTETO.general.modGeneral.gAssert(row.p_bIsVisible = False)
                ilo = imid 'ilo cant equal ihi
                IXTETO.general.modGeneral.gAssert(ihi >= ilo)
            Else
                ilo = imid 'ilo cant equal ihi
                IXTETO.general.modGeneral.gAssert(ihi >= ilo)
            End If
            If ihi = ilo Then
                imid = ihi
                Return imid
            End If
        End While
        Return imid
    End Function

    ''' <summary>
    ''' Lets EnsureSubList rebuild the subset even when its row range looks unchanged.
    ''' </summary>
    Private Enum EForceRedo
        Yes
        No
    End Enum
    ''' <summary>
    ''' Finds the rows from the top of the view to its bottom, widened by two rows above and one
    ''' below, then clamped to the row range. With origin Y -200, rows 20 high and height 100, that
    ''' is rows 8–16. The subset is rebuilt only when the range changes, the subset is empty, or a
    ''' rebuild is forced.
    ''' </summary>
    Private Sub EnsureSubList(ByVal fr As EForceRedo)
        Dim iLoRow As Integer
        Dim iHiRow As Integer
        iLoRow = 0
        If m_iNumRows > 0 Then
            iLoRow = 0
            Dim rht As ERowHitType
            iLoRow = GetRowFromDataY(-p_ptMoveableDataTL.Y, ERowHitType.PointOnARow) - 2
            iHiRow = GetRowFromDataY(-p_ptMoveableDataTL.Y + Me.Size.Height, rht) + 1

            If rht = ERowHitType.NoVisibileRows Then
                m_zSubRows = New Collection
                Return
            ElseIf iHiRow >= m_iNumRows Then
                iHiRow = m_iNumRows - 1
            End If
            If iLoRow < 0 Then
                iLoRow = 0
            End If
            If Not (m_subLoRow = iLoRow) Or Not (m_subHiRow = iHiRow) Or m_zSubRows.Count = 0 Or fr = EForceRedo.Yes Then
                RedoList(iLoRow, iHiRow)
            End If
        End If
    End Sub

    'OVERIDES
    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        ' Any exception during painting calls gStop instead of propagating out of the paint
        ' message.
        Try
            MyBase.OnPaint(e)
            Me.Rennder(e.Graphics, IXTETO.general.EOffset.None)
        Catch ex As Exception
            IXTETO.general.modGeneral.gStop()
        End Try


    End Sub


    ''' <summary>
    ''' Fills the control's bounds with solid blue. With the Location offset, drawing is shifted
    ''' into the parent's coordinates and shifted back afterwards.
    ''' </summary>
    Friend Sub RenderAsRect(ByVal g As System.Drawing.Graphics, ByVal offset As IXTETO.general.EOffset)
        If offset = IXTETO.general.EOffset.Location Then
            g.TranslateTransform(Me.Location.X, Me.Location.Y, System.Drawing.Drawing2D.MatrixOrder.Prepend)
        End If
        Using brushRect As New SolidBrush(Color.Blue)
            g.FillRectangle(brushRect, New Rectangle(0, 0, Me.Width, Me.Height))
        End Using
        If offset = IXTETO.general.EOffset.Location Then
            g.TranslateTransform(-Me.Location.X, -Me.Location.Y, System.Drawing.Drawing2D.MatrixOrder.Prepend)
        End If
    End Sub
    ''' <summary>
    ''' Paints the grid into any Graphics: the cells of the visible subset, background fills, grid
    ''' lines, help lines and divider cursors. With the Location offset it draws in the parent's
    ''' coordinates, e.g. for printing.
    ''' </summary>
    Friend Overrides Sub Rennder(ByVal g As System.Drawing.Graphics, ByVal offset As IXTETO.general.EOffset)
        MyBase.Rennder(g, offset)

        If offset = IXTETO.general.EOffset.Location Then
            g.TranslateTransform(Me.Location.X, Me.Location.Y, System.Drawing.Drawing2D.MatrixOrder.Prepend)
        End If
        Dim iHeightFont As Integer = Font.Height
        ' The caller's clip is saved here and restored at the end, since cell painting switches
        ' clips.
        Dim r As Region = g.Clip
        Dim rectRenderArea As New Rectangle(p_LeftEdge, p_TopEdge, p_HGap, p_VGap)

        g.SetClip(rectRenderArea, System.Drawing.Drawing2D.CombineMode.Intersect)
        Dim rGrid As Region = g.Clip
        Dim rGridFirst As Region = g.Clip
        ' Static locals in an instance method persist per grid instance, so the fill brush and
        ' rectangle are reused across paints.
        Static rectFill As System.Drawing.Rectangle = New System.Drawing.Rectangle
        Static brushFill As SolidBrush = New System.Drawing.SolidBrush(System.Drawing.Color.Red)

        EnsureSubList(EForceRedo.No)
        'added this to get the grid line color to show
        Dim Penline As Pen = New Pen(m_colorGrid, 1)
        Dim PenlineThick As Pen = New Pen(m_colorGrid, 2) 'px
        Dim PenSearchCursor As Pen = New Pen(Color.Red, 1)
        'Draw the horizonal grid lines
        Dim pt0 As New Point(0, 0)
        Dim pt1 As New Point(Me.Size.Width, 0)
        Dim imgRow As Image, imgRowAlternate As Image
        If Not m_imagelistRow Is Nothing Then
            If m_iiRow >= 0 Then
                imgRow = m_imagelistRow.Images(m_iiRow)
            End If
            If (m_iiRowAlternate >= 0) Then
                imgRowAlternate = m_imagelistRow.Images(m_iiRowAlternate)
            End If
        End If

        Dim irowLast As Integer = -1

        Dim pt As Point
        Dim cz As Size
        Dim iLeftPos As Integer
        Dim cS As CColumn
        Dim cSLast As CColumn
        Dim iItem As CItem
        Dim iDataYCurrent As Integer
        Dim row As CRow
        Dim renderinfo As IXTETO.general.CRenderInfo
        renderinfo = Me.p_parent.p_RenderInfo
        iLeftPos = 0
        'this code will be repetitive for every column so just get it once 
        'here.
        Dim rFrozen As Rectangle
        ' Frozen cells clip to the frozen strip and the rest to the area right of it, so scrolled
        ' columns never paint over frozen ones.
        rFrozen = New Rectangle(0, 0, m_iFrozenRight, Me.p_VGap)
        Dim rFrozenClipRegion As New Region(rFrozen)

        Dim rMoveable As Rectangle
        rMoveable = New Rectangle(m_iFrozenRight, 0, Me.p_HGap - m_iFrozenRight, p_VGap)
        Dim rMoveableClipRegion As New Region(rMoveable)

        Dim iFrozenCS As Integer = Me.p_iNumFrozenColumns
        m_iRightMostRender = 0
        m_iLowestRender = 0
        Dim signore As New Collection
        ' Collects the columns worth painting: it stops at the first minimized column or one
        ' starting past the right edge, and skips columns wholly left of 0. It also records the
        ' rightmost painted edge for help-panel placement.
        For Each cS In m_zColumns
            If cS.p_bIsMinized Then
                Exit For
            ElseIf cS.m_iRenderedLeft > Me.Width Then
                Exit For
            Else
                If cS.p_iRight > 0 Then
                    signore.Add(cS)
                End If
                m_iRightMostRender = cS.p_iRight

            End If
        Next
        Dim bIsFirst As Boolean = True
        Dim iRenderedRow As Integer = m_subLoRow
        ' Rows come from the visible subset, with Y from each row's data top plus the data origin.
        ' iRenderedRow counts painted rows from the subset's low index, which items can use for
        ' alternating styles.
        For Each row In m_zSubRows
            'get the row y from itss index # basically to put all the rows
            'one after the other so that the height of th row goes down accounding
            'to the the first row + the height of the next row.

            'Me.Rh = row.m_iHeight, must be set here to get the correct height of the next row.
            cz.Height = row.m_iHeight
            pt.Y = m_ptMoveableDataTL.Y + row.p_idatayTop

            Dim imgRenderNow As Image
            imgRenderNow = imgRow
            If row.m_bAlternateIcon Then
                imgRenderNow = imgRowAlternate
            End If
            For Each cS In signore
                pt.X = cS.m_iRenderedLeft
                If cS.p_bIsMinized Then
                    Exit For
                End If
                iItem = row.p_Item(cS.m_ind)
                cz.Width = cS(CColumn.EWidthType.Aparrant)

                ' A cell draws as selected through its column, its row, or the block.
                Dim bSelected As Boolean = cS.p_bSelected Or row.m_bSelected Or IsCellBlockSelected(row.p_index, cS.m_ind)
                If cS.m_bFrozen Then
                    g.Clip = rFrozenClipRegion
                Else
                    g.Clip = rMoveableClipRegion
                End If

                iItem.Paint(cS, bSelected, iRenderedRow, cz, pt, g, renderinfo)
                If (cS.m_ind = m_icolSpot) And row Is m_rowSpot And Not m_imgSpot Is Nothing Then
                    ' Centres the spot image in the cell: a column 80 wide and an image 16 wide
                    ' give an X offset of 32.
                    g.DrawImage(m_imgSpot, pt.X + ((cS(CColumn.EWidthType.Aparrant) - m_imgSpot.Width) / 2!), pt.Y + ((row.m_iHeight - m_imgSpot.Height) / 2!), m_imgSpot.Width, m_imgSpot.Height)
                End If
                If cS.m_ind = 0 And Not imgRenderNow Is Nothing Then
                    g.DrawImage(imgRenderNow, pt.X + ((cS(CColumn.EWidthType.Aparrant) - imgRenderNow.Width) / 2!), pt.Y + ((row.m_iHeight - imgRenderNow.Height) / 2!), imgRenderNow.Width, imgRenderNow.Height)
                End If
                iLeftPos = cS.p_iRight
            Next
            g.Clip = rGrid
            ' Right of the last painted column, the rest of the row is filled with the default
            ' background.
            pt.X = iLeftPos             'called  this before the else path so we get the end of the row
            If pt.X < Me.Size.Width Then
                cz.Width = Me.Size.Width - pt.X
                rectFill.Location = pt
                rectFill.Size = cz
                brushFill.Color = Me.p_DefaultColBkColor
                g.FillRectangle(brushFill, rectFill)
            End If

            'PAINT ROWS Controls
            If p_DisplayStyle = IXTETO.UI_General.EDisplayStyle.Print Then
                If Not row.p_rider Is Nothing Then
                    If Not row.p_rider.c_control Is Nothing Then
                        Dim rectRowControlOver As New Rectangle(row.p_rider.c_control.Location.X, row.p_rider.c_control.Location.Y, row.p_rider.c_control.Size.Width, row.p_rider.c_control.Size.Height + 2)
                        brushFill.Color = Me.p_DefaultColBkColor
                        g.FillRectangle(brushFill, rectRowControlOver)
                        rGridFirst.Exclude(rectRowControlOver)
                        row.p_rider.Render(g, IXTETO.general.EOffset.Location)
                    End If
                End If
            End If
            pt0.Y = pt.Y - 1
            pt1.Y = pt.Y - 1
            ' Each row gets a line along its top edge, except the first painted row.
            If bIsFirst Then
                bIsFirst = False
            Else
                If m_bHGridLines Then
                    g.DrawLine(Penline, pt0, pt1)
                End If
            End If
            iRenderedRow += 1
            pt.Y += row.m_iHeight
            m_iLowestRender = pt.Y
            irowLast = row.p_index
        Next row
        pt0.Y = pt.Y - 1
        pt1.Y = pt.Y - 1
        g.Clip = rGridFirst
        brushFill.Color = Me.p_DefaultColBkColor
        ' Below the last painted row the background is filled down to the bottom edge, and a
        ' closing line is drawn.
        If pt.Y < Me.Size.Height Then
            rectFill.X = -1
            rectFill.Y = pt.Y - 1
            rectFill.Width = Me.Size.Width + 1
            rectFill.Height = Me.Size.Height - pt.Y + 1
            g.FillRectangle(brushFill, rectFill)
        End If
        g.DrawLine(Penline, pt0, pt1)

        'line(s) on bottom
        Dim ptD0 As New Point(0, 0)
        Dim ptD1 As New Point(0, pt.Y - 1)

        ' Vertical lines run from the top to the bottom of the last row, drawn for frozen columns
        ' and for columns ending right of the frozen strip. The counter reaches 1 at the last
        ' frozen column, which gets the 2 px line: with 2 frozen columns, column 0 is thin and
        ' column 1 thick.
        Dim iFrozenEnum As Integer = iFrozenCS
        For Each cS In m_zColumns
            If cS.p_bIsMinized Then
                Exit For
            Else
                ptD0.X = cS.m_iRenderedLeft + cS(CColumn.EWidthType.Aparrant)
                ptD1.X = ptD0.X
                If (m_bVGridLines) And ((ptD0.X > m_iFrozenRight) Or (cS.m_bFrozen)) Then
                    If iFrozenEnum = 1 Then
                        g.DrawLine(PenlineThick, New Point(ptD0.X, ptD0.Y), New Point(ptD1.X, ptD1.Y))
                    Else
                        g.DrawLine(Penline, ptD0, ptD1)
                    End If
                End If
                iFrozenEnum = iFrozenEnum - 1
            End If
        Next cS
        ' Help lines appear only in screen style when the last row was painted, starting 4 px
        ' below it and moved down by the floater button's height if there is one.
        If irowLast = p_iNumRows - 1 And p_DisplayStyle = IXTETO.UI_General.EDisplayStyle.Screen And m_zLines.Count > 0 Then
            If Not c_btnFloater Is Nothing Then
                pt.Y = pt.Y + c_btnFloater.Height
            End If
            pt.Y = pt.Y + 4
            Dim ISubString As String
            Dim ix As Integer = Me.p_ptMoveableDataTL.X
            For Each ISubString In m_zLines
                g.DrawString(ISubString, Font, Brushes.Black, ix, pt.Y)
                pt.Y = pt.Y + Font.Height + 3
            Next
        End If
        Static penDevider As New System.Drawing.Pen(Color.DarkGray, 3)
        ' Divider cursors are drawn only while inside the control's bounds.
        If m_iVerticalDeviderCursor >= 0 And m_iVerticalDeviderCursor < Me.Width Then
            g.DrawLine(penDevider, m_iVerticalDeviderCursor, 0, m_iVerticalDeviderCursor, Me.Height)
        End If
        If m_iHorizontalDeviderCursor >= 0 And m_iHorizontalDeviderCursor < Me.Height Then
            g.DrawLine(penDevider, 0, m_iHorizontalDeviderCursor, Me.Width, m_iHorizontalDeviderCursor)
        End If
        ' The caller's clip is restored before the regions and pens made for this pass are
        ' disposed.
        g.Clip = r
        Penline.Dispose()
        PenlineThick.Dispose()
        PenSearchCursor.Dispose()
        rFrozenClipRegion.Dispose()
        rMoveableClipRegion.Dispose()
        rGrid.Dispose()
        rGridFirst.Dispose()
        r.Dispose()
        If offset = IXTETO.general.EOffset.Location Then
            g.TranslateTransform(-Me.Location.X, -Me.Location.Y, System.Drawing.Drawing2D.MatrixOrder.Prepend)
        End If

    End Sub

    ''' <summary>
    ''' Shared by every column through SetGridAndColEventRep in AddColumn, so one handler hears
    ''' every column's sort change and re-raises it as Event_SortChanged.
    ''' </summary>
    Private WithEvents m_ColEventRep As New CColEventRep
    'Pass on all meaningful coleven reps
    Private Sub m_ColEventRep_Event_SortChanged(ByVal sender As Object, ByVal e As CEventArgs_ColEvents) Handles m_ColEventRep.Event_SortChanged
        OnSortChanged(e)
    End Sub

    ''' <summary>
    ''' SetGeneralRef keeps c_contextmenu pointing at the strip in use, so its Opening event reaches
    ''' the handler below.
    ''' </summary>
    Friend Overrides Property p_ContextMenuStrip() As IXTETO.UI_Commands.CContextMenuStrip
        Get
            Return MyBase.p_ContextMenuStrip
        End Get
        Set(ByVal value As IXTETO.UI_Commands.CContextMenuStrip)
            MyBase.p_ContextMenuStrip = value
            IXTETO.UI_Commands.CContextMenuStrip.SetGeneralRef(c_contextmenu, value)
        End Set
    End Property



    ''' <summary>
    ''' Opening a menu drops any pending column resize or drag-select, so a later mouse move does
    ''' not continue it.
    ''' </summary>
    Private Sub c_contextmenu_Opening(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles c_contextmenu.Opening
        g_ColResize = Nothing
        g_DragSelect = Nothing
    End Sub
End Class 'WGrid

End Namespace
