' Supporting types for a data grid. They cover drag event data copied from a drag-selection
' snapshot, cell hit addresses, a rider that wraps a control shown under a row, a print cursor, a
' row that sizes itself and lays itself out for printing, and an item that stores its own value. A
' CRow owns one CItem per column and at most one CRider. When the rider's control changes size,
' the row reruns RedoContentsHeight, which passes the new height to the parent grid through
' SetHeightViaParentGrid instead of setting it directly. During printing, one CPrintRedoArgs is
' passed down through the row's and the rider's RedoToPrintability. Init must run before any
' member that uses the parent grid.
Option Strict On
Option Explicit On

Namespace Datagrid
''' <summary>
''' Event data for a drag over the grid. The selection bounds and row/column indices default to -1,
''' meaning "none", until a CDragSelectData snapshot fills them in.
''' </summary>
Friend Class CEventArgs_GridSelectionDrag : Inherits EventArgs
  Friend m_bDoubleClick As Boolean = False
  Friend m_p As Point
  Friend m_sCol As String = Nothing
  Friend m_iRowDown As Integer = -1
  Friend m_iRowAt As Integer = -1
  Friend m_iColDown As Integer = -1
  Friend m_iColAt As Integer = -1
  Friend m_iNewRowHeight As Integer = -1
  Friend m_irowSelectedTop As Integer = -1
  Friend m_irowSelectedBottom As Integer = -1
  Friend m_icolSelectedLeft As Integer = -1
  Friend m_icolSelectedRight As Integer = -1
  ''' <summary>
  ''' The data constructor replaces this with the snapshot's own Collection reference, so both share
  ''' one collection.
  ''' </summary>
  Friend m_zColsSelected As Collection = New Collection
  Friend m_value As Object
  Friend m_bCancel As Boolean = False
  Friend m_DragPart As EDragPart
  Friend m_mea As IXTETO.general.CMouseState
  Friend m_button As MouseButtons = MouseButtons.None
  
  ''' <summary>
  ''' True when the pointer is over a row, the pressed column has a permanent id, and the selection
  ''' is exactly one cell. For example, left = right = 3 and top = bottom = 7.
  ''' </summary>
  Friend ReadOnly Property p_bIsAtCell() As Boolean
    Get
      Return m_iRowAt >= 0 And Not m_sCol Is Nothing _
        And m_icolSelectedLeft = m_icolSelectedRight _
        And m_irowSelectedTop = m_irowSelectedBottom
    End Get
  End Property

  Friend m_bDraggedABit As Boolean = False

  Friend ReadOnly Property p_bBlockDragged() As Boolean
    Get
      ' With the default -1 bounds, both width and height work out to 1, so a fresh instance
      ' reports no block drag.
      Return Me.p_iBlockWidth > 1 Or Me.p_iBlockHeight > 1
    End Get
  End Property
  
  Friend ReadOnly Property p_iBlockWidth() As Integer
    Get
      ' Inclusive span: left 2 and right 4 give a width of 3.
      Return Me.m_icolSelectedRight - Me.m_icolSelectedLeft + 1
    End Get
  End Property

  Friend ReadOnly Property p_iBlockHeight() As Integer
    Get
      ' Inclusive span: top 5 and bottom 5 give a height of 1.
      Return Me.m_irowSelectedBottom - Me.m_irowSelectedTop + 1
    End Get
  End Property


  Sub New(ByVal DragPart As EDragPart, ByVal mea As IXTETO.general.CMouseState)
    m_DragPart = DragPart
    m_mea = mea
  End Sub

  Public Sub New( _
      ByVal ds As CDragSelectData, _
      ByVal DragPart As EDragPart, _
      ByVal mea As MouseEventArgs)
  
    Me.New(ds, DragPart, New IXTETO.general.CMouseState(mea))
  End Sub

  ''' <summary>
  ''' Copies the selection state from ds. When ds is Nothing, every index stays -1 and m_button
  ''' stays None.
  ''' </summary>
  Public Sub New(ByVal ds As CDragSelectData, ByVal DragPart As EDragPart, ByVal mea As IXTETO.general.CMouseState)
    Me.New(DragPart, mea)
    m_bDoubleClick = False

    ' Movement of more than this many pixels on either axis counts as a real drag rather than a
    ' click.
    Const iDragMin As Integer = 5
    If Not ds Is Nothing Then
      m_irowSelectedTop = ds.m_irowSelectedTop
      m_irowSelectedBottom = ds.m_irowSelectedBottom
      m_icolSelectedLeft = ds.m_icolSelectedLeft
      m_icolSelectedRight = ds.m_icolSelectedRight
      m_zColsSelected = ds.m_zColsSelected
      m_iRowDown = ds.m_rowDown
      m_iRowAt = ds.m_rowAt
      m_iColDown = ds.m_colDown
      m_iColAt = ds.m_ColAt
      ' For example, pressing at x 100 and now being at x 106 gives 6 > 5, so this is True. At x
      ' 105 it stays False unless y moved more than 5.
      m_bDraggedABit = Math.Abs(ds.m_xDown - ds.m_xAt) > iDragMin Or _
        Math.Abs(ds.m_yDown - ds.m_yAt) > iDragMin

      ' The column is named by its permanent id rather than its index. m_sCol stays Nothing when
      ' no column was pressed or the lookup returns Nothing.
      If ds.m_colDown >= 0 Then
        Dim col As CColumn = ds.m_mpParent.p_col(ds.m_colDown)
        If Not col Is Nothing Then
          m_sCol = col.p_sidPermanent
        End If
      End If
      m_button = mea.button
    End If
  End Sub
End Class

''' <summary>
''' Result of a hit test. An index of -1 means that axis was not hit. The handle flags mark a hit on
''' a resize edge.
''' </summary>
Public Class CCellAddress
  Public m_iCol As Integer = -1
  Public m_iRow As Integer = -1
  Public m_bWidthResizeHandle As Boolean = False
  Public m_bHeightResizeHandle As Boolean = False
  Public m_iOffsetX As Integer
  Public m_iOffsetY As Integer

  Public ReadOnly Property p_bIsRowHit() As Boolean
    Get
      Return m_iRow >= 0
    End Get
  End Property

  Public ReadOnly Property p_bIsColHit() As Boolean
    Get
      Return m_iCol >= 0
    End Get
  End Property

End Class

''' <summary>
''' Wraps the control attached under a row. Printing, rendering, check-state and window-name
''' requests are passed on to that control through the interfaces it implements.
''' </summary>
Public Class CRider : Implements IXTETO.UI_General.IWinName
  Friend m_sidColumn As String = ""
  ''' <summary>
  ''' Declared WithEvents so that the control's SizeChanged is relayed as this rider's SizeChanged,
  ''' which CRow handles.
  ''' </summary>
  Friend WithEvents c_control As Control
  Friend m_sRiderKey As String = ""

  Friend Function RedoToPrintability(ByVal PageTop As IXTETO.general.EPageTop, _
      ByVal pra As CPrintRedoArgs, ByVal iHeightRemaining As Integer, ByVal SubTable As CDataGrid.ESubTable, _
      ByRef iDesiredHeight As Integer) As CPrintRes

    ' When the control does not implement IRedoForPrint, no Return runs and the function yields
    ' Nothing.
    If IXTETO.general.IsInterface(Me.c_control, GetType(IRedoForPrint)) Then
      Return CType(Me.c_control, IRedoForPrint).RedoToPrintability( _
        PageTop, pra, iHeightRemaining, SubTable, iDesiredHeight)
    End If
  End Function

  Friend ReadOnly Property p_Renderer() As IXTETO.general.IRender
    Get
      If Not Me.c_control Is Nothing AndAlso IXTETO.general.IsInterface(Me.c_control, GetType(IXTETO.general.IRender)) Then
        Return CType(Me.c_control, IXTETO.general.IRender)
      Else
        Return Nothing
      End If
    End Get
  End Property

  
  Friend Sub Render(ByVal g As Graphics, ByVal offset As ixteto.general.EOffset)
    If Not Me.p_Renderer Is Nothing Then
      ' Draws only when the control implements IRender; otherwise nothing is drawn.
      Me.p_Renderer.Rennder(g, offset)
    End If
  End Sub
  
  Friend Function MakeCheckState() As TestScript.CCheckState
    ' The interface is matched by its simple name through GetInterface, not by type identity.
    If Not Me.c_control Is Nothing AndAlso Not Me.c_control.GetType.GetInterface(GetType(TestScript.ICheckstateSuppler).Name) Is Nothing Then
      Return CType(Me.c_control, TestScript.ICheckstateSuppler).GetCheckState()
    End If
    Return Nothing
  End Function


  Public Event SizeChanged As IXTETO.general.EventType_NoArgs

  Public Sub OnSizeChanged()
    RaiseEvent SizeChanged(Me, New EventArgs)
  End Sub

  Private Sub c_control_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_control.SizeChanged
    OnSizeChanged()
  End Sub

  ''' <summary>
  ''' Falls through to Integer's default, so the height is 0 when no control is attached.
  ''' </summary>
  Public ReadOnly Property p_iHeight() As Integer
    Get
      If Not Me.c_control Is Nothing Then
        Return Me.c_control.Height
      End If
    End Get
  End Property

  ''' <summary>
  ''' Both window-name members cast the control directly, so the control must implement IWinName.
  ''' </summary>
  Public Sub ClearWinName() Implements IXTETO.UI_General.IWinName.ClearWinName
    CType(Me.c_control, IXTETO.UI_General.IWinName).ClearWinName()
  End Sub
    
  Public Sub SetWinName(ByVal sWinName As String) Implements IXTETO.UI_General.IWinName.SetWinName
    CType(Me.c_control, IXTETO.UI_General.IWinName).SetWinName(sWinName)
  End Sub

End Class

''' <summary>
''' Print cursor. m_iRowAt is the row being walked and m_iPrintRow is the next row to print. A row
''' is printed only while the two are equal.
''' </summary>
Friend Class CPrintRedoArgs
  Friend m_iRowAt As Integer = 0
  ''' <summary>
  ''' SetCritera starts the walk at row 1, as the print row that Print passes counts from 1; it is
  ''' passed as the first argument of New.
  ''' </summary>
  Friend Enum EInitType
    SetCritera = 1
  End Enum
  Friend m_iPrintRow As Integer = 0
  ''' <summary>
  ''' Copies only the two positions. Copy also carries the page-finished flag.
  ''' </summary>
  Public Sub CopyPosition(ByVal pra As CPrintRedoArgs)
    m_iRowAt = pra.m_iRowAt
    m_iPrintRow = pra.m_iPrintRow
  End Sub

  Sub New(ByVal iRowAt As Integer, ByVal iPrintRow As Integer)
    m_iRowAt = iRowAt
    m_iPrintRow = iPrintRow
  End Sub

  Sub New(ByVal pra As CPrintRedoArgs)
    Copy(pra)
  End Sub

  Private m_bPsgeFinished As Boolean = False

  Public Property p_bPageFinished() As Boolean
    Get
      Return m_bPsgeFinished
    End Get
    Set(ByVal Value As Boolean)
      m_bPsgeFinished = Value
    End Set
  End Property

  Friend Sub Copy(ByVal pra As CPrintRedoArgs)
    m_iRowAt = pra.m_iRowAt
    m_iPrintRow = pra.m_iPrintRow
    m_bPsgeFinished = pra.m_bPsgeFinished
  End Sub

  Public ReadOnly Property p_bAtPrintableRow() As Boolean
    Get
      Return m_iRowAt = m_iPrintRow
    End Get
  End Property

  ''' <summary>
  ''' Keeps the two counters equal, so a printable row is followed by another printable row.
  ''' </summary>
  Friend Sub AdvanceBoth()
    m_iRowAt += 1
    m_iPrintRow += 1
  End Sub
  
  ''' <summary>
  ''' Moves only the walk position, so rows are passed over as rider-only until m_iRowAt catches up
  ''' with m_iPrintRow again.
  ''' </summary>
  Public Sub AdvanceAtOnly()
    Me.m_iRowAt += 1
  End Sub

End Class


Partial Friend Class CRow : Implements IXTETO.general.IResizeRequestor

  ''' <summary>
  ''' Row position within the grid. It is the key p_sName uses when it asks the data grid for names.
  ''' </summary>
  Protected m_index As Integer = -1
  Private m_idatayTop As Integer
  Friend m_iVisibleHeight As Integer = 0
  Friend m_iHeight As Integer = 0
  ''' <summary>
  ''' Tallest preferred cell height, without the rider allowance. It is stored by
  ''' RedoContentsHeight.
  ''' </summary>
  Friend m_iContentHeight As Integer
  Friend m_Tag As Object
  Public m_sKey As String = ""

  ''' <summary>
  ''' One CItem per grid column, in the column order built by Init.
  ''' </summary>
  Private m_aItems As ArrayList = New ArrayList

  Protected WithEvents c_rider As CRider

  Friend WithEvents m_suspenderRedoContentsHeight As New IXTETO.general.CSuspender()
  ''' <summary>
  ''' Any size change of the rider's control triggers a height recheck that reaches the parent grid
  ''' only if the height actually differs.
  ''' </summary>
  Private Sub c_rider_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_rider.SizeChanged
    RedoContentsHeight(ESetHeight.ifchanged)
  End Sub

  Public Sub EnsureRenderAllValuesUptoDate()
    For Each item As CItem In Me.m_aItems
      item.EnsureRenderValueUptoDate()
    Next
  End Sub

  Public Overridable Function ShouldUseAlternateIcon() As Boolean
    Return False
  End Function

  ''' <summary>
  ''' Undoes the count added by the parameterless constructor.
  ''' </summary>
  Public Overridable Sub TearDown()
    Me.c_rider = Nothing
    Me.m_suspenderRedoContentsHeight = Nothing
    g_iNumberOfRowsBuilt -= 1
  End Sub

  ''' <summary>
  ''' Rider-only rows show no cells, so they contribute no content height. This puts the rider at
  ''' the row's top in p_iRiderTop.
  ''' </summary>
  Public ReadOnly Property p_iQuallifiedContentHeight() As Integer
    Get
      If Me.p_bRiderOnly Then
        Return 0
      Else
        Return Me.m_iContentHeight
      End If
    End Get
  End Property

  ''' <summary>
  ''' Bit flags packed into m_flags. Each Boolean property below sets or clears one bit.
  ''' </summary>
  Enum ERowFlags As Integer
    None = 0
    Selected = 1
    RecordedSelectionState = 2
    Visible = 4
    Valid = 8
    RiderOnly = 16
    'Used when the row is printed.
    PrintMode = 32
    AlternateIcon = 64
  End Enum

  ''' <summary>
  ''' New rows start out visible and valid, and not selected.
  ''' </summary>
  Private m_flags As ERowFlags = ERowFlags.Visible Or ERowFlags.Valid

  Public Property p_bPrintMode() As Boolean
    Get
      Return Not ((Me.m_flags And ERowFlags.PrintMode) = 0)
    End Get
    Set(ByVal value As Boolean)
      If value Then
        Me.m_flags = Me.m_flags Or ERowFlags.PrintMode
      Else
        Me.m_flags = Me.m_flags And Not ERowFlags.PrintMode
      End If
    End Set
  End Property

  Public Property m_bSelected() As Boolean
    Get
      Return Not ((Me.m_flags And ERowFlags.Selected) = 0)
    End Get
    Set(ByVal value As Boolean)
      If value Then
        Me.m_flags = Me.m_flags Or ERowFlags.Selected
      Else
        Me.m_flags = Me.m_flags And Not ERowFlags.Selected
      End If
    End Set
  End Property


  Public Property p_bRiderOnly() As Boolean
    Get
      Return Not ((Me.m_flags And ERowFlags.RiderOnly) = 0)
    End Get
    Set(ByVal value As Boolean)
      If value Then
        Me.m_flags = Me.m_flags Or ERowFlags.RiderOnly
      Else
        Me.m_flags = Me.m_flags And Not ERowFlags.RiderOnly
      End If
    End Set
  End Property


  Friend Property m_bAlternateIcon() As Boolean
    Get
      Return Not ((Me.m_flags And ERowFlags.AlternateIcon) = 0)
    End Get
    Set(ByVal value As Boolean)
      ' Invalidates the display only when the bit actually flips. Setting the same value twice
      ' redraws nothing.
      Dim bInvalidate As Boolean = False
      If value Then
        bInvalidate = (Me.m_flags And ERowFlags.AlternateIcon) = 0
        Me.m_flags = Me.m_flags Or ERowFlags.AlternateIcon
      Else
        bInvalidate = Not ((Me.m_flags And ERowFlags.AlternateIcon) = 0)
        Me.m_flags = Me.m_flags And Not ERowFlags.AlternateIcon
      End If
      If bInvalidate And Not Me.m_gridParent Is Nothing Then
        Me.m_gridParent.InvallidateDisplay()
      End If
    End Set
  End Property


  Private Property m_bRecordedSelectionState() As Boolean
    Get
      Return Not ((Me.m_flags And ERowFlags.RecordedSelectionState) = 0)
    End Get
    Set(ByVal value As Boolean)
      If value Then
        Me.m_flags = Me.m_flags Or ERowFlags.RecordedSelectionState
      Else
        Me.m_flags = Me.m_flags And Not ERowFlags.RecordedSelectionState
      End If
    End Set
  End Property
  Private Property m_bVisible() As Boolean
    Get
      Return Not ((Me.m_flags And ERowFlags.Visible) = 0)
    End Get
    Set(ByVal value As Boolean)
      If value Then
        Me.m_flags = Me.m_flags Or ERowFlags.Visible
      Else
        Me.m_flags = Me.m_flags And Not ERowFlags.Visible
      End If
    End Set
  End Property

  Public Property m_bValid() As Boolean
    Get
      Return Not ((Me.m_flags And ERowFlags.Valid) = 0)
    End Get
    Set(ByVal value As Boolean)
      If value Then
        Me.m_flags = Me.m_flags Or ERowFlags.Valid
      Else
        Me.m_flags = Me.m_flags And Not ERowFlags.Valid
      End If
    End Set
  End Property


  ''' <summary>
  ''' Lays the row out for one printed page. It consumes iHeightRemaining and advances pra only when
  ''' the row's content fits, or when it starts at the page top. When a rider is present, the
  ''' rider's CPrintRes replaces the result built here. The row's cells are printed only when pra is
  ''' at the printable row; otherwise only the rider is considered.
  ''' </summary>
  Public Overridable Function RedoToPrintability( _
      ByVal PageTop As IXTETO.general.EPageTop, ByVal pra As CPrintRedoArgs, _
      ByVal iHeightRemaining As Integer) As CPrintRes
    Dim prc As New CPrintRes(ERowPrintRes.NeverFoundStart, EPrintComponentInclusion.No)
    Dim iHeightRemainingInitially As Integer = iHeightRemaining

    'Determbine if we want to print components or not print this row:
    Dim npra As CPrintRedoArgs
    ' Works on a copy, npra, so that pra stays unchanged if the row is pushed to the next page.
    If pra.p_bAtPrintableRow Then
      Me.p_bRiderOnly = False
      npra = New CPrintRedoArgs(pra)
      iHeightRemaining -= Me.GetTallestPreferredCellHeight(ERecalcNow.Yes)
      npra.AdvanceBoth()
      prc.m_RowPrintRes = ERowPrintRes.NoneTogo
    Else
      Me.p_bRiderOnly = True
      npra = New CPrintRedoArgs(pra)
      npra.AdvanceAtOnly()
    End If

    Dim bNaturalBreakPage As Boolean = False

    ' Starts from zero, so a row whose result stays NeverFoundStart keeps a height of 0.
    Me.m_iHeight = 0
    If Not p_rider Is Nothing Then
      ' If the cells alone already overflow, the rider is given a height of 0 and is not asked.
      If iHeightRemaining >= 0 Then
        Dim iDesiredHeight As Integer = 0

        prc = p_rider.RedoToPrintability(PageTop, npra, iHeightRemaining, CDataGrid.ESubTable.Yes, iDesiredHeight)
        If prc.m_PrintComponentInclusion <> EPrintComponentInclusion.No Then
          p_rider.c_control.Height = iDesiredHeight
          bNaturalBreakPage = prc.m_RowPrintRes <> ERowPrintRes.NeverFoundStart
          iHeightRemaining -= iDesiredHeight
        Else
          p_rider.c_control.Height = 0
        End If
      Else
        p_rider.c_control.Height = 0
      End If
    End If

    ' Fits: the advanced position is committed, and a full row is included when pra is now at a
    ' printable row.
    If iHeightRemaining >= 0 Then
      pra.Copy(npra)
      If pra.p_bAtPrintableRow Then
        prc.m_PrintComponentInclusion = EPrintComponentInclusion.YesFull
      End If
    Else
      'save the new row/Printrow position for next call to this method:
      If PageTop = IXTETO.general.EPageTop.Yes Then
        ' At the page top the row is committed anyway and cut off, so a row taller than a whole
        ' page still moves the walk forward instead of being retried for ever.
        pra.Copy(npra)
        prc.m_PrintComponentInclusion = EPrintComponentInclusion.YesCutoff
      Else
        ' Otherwise pra is left untouched, and the row is retried on the next page.
        prc.m_RowPrintRes = ERowPrintRes.MoreTogo
        prc.m_PrintComponentInclusion = EPrintComponentInclusion.No
      End If
      pra.p_bPageFinished = True
    End If
    If prc.m_RowPrintRes <> ERowPrintRes.NeverFoundStart Then
      Me.m_iHeight = Me.MakeAppropriateTotalHeight
      ' Clamps an overflowing row to the space that was left. For example, with 30 remaining,
      ' cells of 20 and a rider wanting 25, the total of 45 is cut to 30.
      If iHeightRemaining < 0 Then
        Me.m_iHeight = iHeightRemainingInitially
      End If
    End If

    Return prc
  End Function

  Friend Overridable Function MakeRowName() As String
    Return ""
  End Function

  Public Sub ClearItems()
    m_aItems = New ArrayList()
  End Sub

  ''' <summary>
  ''' Ignores column indices past the item list. Otherwise it clears the cached unformatted value
  ''' and the renderer so that the new formatter is applied.
  ''' </summary>
  Public Sub UpdateFormatter(ByVal iCol As Integer)
    If iCol < Me.m_aItems.Count Then
      Me.p_Item(iCol).SetValueUnformatted(Nothing)
      Me.p_Item(iCol).ClearRenderer()
    End If
  End Sub

  Public ReadOnly Property p_aItems() As ArrayList
    Get
      Return Me.m_aItems
    End Get
  End Property

  Public Overridable ReadOnly Property p_sUniqueId() As String
    Get
      Return ""
    End Get
  End Property

  ''' <summary>
  ''' The rider sits directly below the cell content.
  ''' </summary>
  Friend Overridable ReadOnly Property p_iRiderTop() As Integer
    Get
      Return p_iTop + p_iQuallifiedContentHeight
    End Get
  End Property

  Friend ReadOnly Property p_rider() As CRider
    Get
      Return Me.c_rider
    End Get
  End Property

  Friend ReadOnly Property p_controlRider() As Control
    Get
      ' Yields Nothing when there is no rider.
      If Not Me.c_rider Is Nothing Then
        Return Me.c_rider.c_control
      End If
    End Get
  End Property

  Friend ReadOnly Property p_sRiderKey() As String
    Get
      If Not Me.c_rider Is Nothing Then
        Return Me.c_rider.m_sRiderKey
      End If
      Return ""
    End Get
  End Property

  Friend Overridable Sub Event_RiderCleared()

  End Sub

  ''' <summary>
  ''' Recomputes the height first, so the hook runs after the parent grid has been told about a
  ''' height change.
  ''' </summary>
  Public Sub ClearRider()
    Me.c_rider = Nothing
    Me.RedoContentsHeight(ESetHeight.ifchanged)
    Event_RiderCleared()
  End Sub

  Friend Overridable Sub Event_RiderSet()

  End Sub

  Public Sub SetRider(ByVal rider As Control, _
    ByVal sRiderKey As String, _
    ByVal colParent As CColumn, _
    ByVal SetHeight As ESetHeight)

    ' A new CRider is made on every call. Because c_rider is WithEvents, this also switches the
    ' SizeChanged handler to the new control.
    Me.c_rider = New CRider
    Me.c_rider.c_control = rider
    Me.c_rider.m_sRiderKey = sRiderKey
    ' Only the column's permanent id is kept, not the column object. colParent must not be
    ' Nothing.
    Me.c_rider.m_sidColumn = colParent.p_sidPermanent
    RedoContentsHeight(SetHeight)
    Event_RiderSet()
  End Sub

  Friend Overridable Sub MakeInvalid()
    m_bValid = False
  End Sub

  Public Overridable ReadOnly Property p_bIsValid() As Boolean
    Get
      Return Me.m_bValid
    End Get
  End Property

  Friend ReadOnly Property p_DataGridParent() As CDataGrid
    Get
      Dim gridParent As WGrid = m_gridParent
      If Not gridParent Is Nothing Then
        Return gridParent.p_parent
      End If
    End Get
  End Property

  Friend Property p_sName() As String
    Get
      Dim datagrid As CDataGrid = p_DataGridParent
      If Not datagrid Is Nothing Then
        Return datagrid.p_sRowName(m_index)
      End If
      Return ""
    End Get
    Set(ByVal Value As String)
      Dim datagrid As CDataGrid = p_DataGridParent
      If Not datagrid Is Nothing Then
        datagrid.p_sRowName(m_index) = value
      End If
    End Set
  End Property

  Friend ReadOnly Property p_Cell(ByVal sCol As String) As CItem
    Get
      ' The item is found at the column's m_ind, which relies on item order matching the column
      ' list used in Init.
      Dim col As CColumn = Me.m_gridParent.p_col(sCol)
      Return Me.p_Item(col.m_ind)
    End Get
  End Property

  Default Public ReadOnly Property p_Value(ByVal index As Integer) As Object
    Get
      Return Me.p_Item(index).p_value
    End Get
  End Property


  
  Public Property p_bIsVisible() As Boolean
    Get
      Return m_bVisible
    End Get
    Set(ByVal Value As Boolean)
      ' The parent grid must be in its visibility-changing state before it flips row visibility.
      IXTETO.general.gAssert(Me.m_gridParent.m_bChangingRowVisibility)
      If Me.m_bVisible <> Value Then
        Me.m_bVisible = Value
        If Value Then
          ' Showing a row restores the height it had while visible. Hiding it drops the selection
          ' and collapses the height to 0, so IsYInside never matches it.
          Me.m_iHeight = Me.m_iVisibleHeight
        Else
          Me.m_bSelected = False
          Me.m_iHeight = 0
        End If
      End If
    End Set
  End Property

  Friend Property p_index() As Integer
    Get
      Return m_index
    End Get
    Set(ByVal Value As Integer)
      m_index = Value
    End Set
  End Property

  Friend Overridable ReadOnly Property p_Item(ByVal index As Integer) As CItem
    Get
      Return CType(Me.p_aItems.Item(index), CItem)
    End Get
  End Property

  ''' <summary>
  ''' The returned value is the one to hand back to ResumeRedoContentsHeight.
  ''' </summary>
  Friend Function SuspendRedoContentsHeight() As Integer
    Return m_suspenderRedoContentsHeight.Suspend()
  End Function

  Friend Sub ResumeRedoContentsHeight(ByVal isl As Integer, Optional ByVal RZP As ixteto.general.EResumeAtZeroPolicy = ixteto.general.EResumeAtZeroPolicy.IfMissed)
    m_suspenderRedoContentsHeight.Resumme(isl, RZP)
  End Sub


  ''' <summary>
  ''' Takes the maximum preferred height over every column's item, after making sure each item has a
  ''' renderer and an up-to-date render value. It gives 0 for rider-only rows and for a grid with no
  ''' columns.
  ''' </summary>
  Friend Function GetTallestPreferredCellHeight(ByVal RecalcNow As ERecalcNow) As Integer
    If Me.p_bRiderOnly Then
      Return 0
    Else
      Dim iColHeight As Integer
      Dim iMaxHeight As Integer = 0
      Dim icol As Integer
      For icol = 0 To Me.m_gridParent.p_iNumColumns - 1
        Dim item As CItem = Me.p_Item(icol)
        item.EnsureRenderer()
        item.EnsureRenderValueUptoDate()
        iColHeight = item.p_iPreferredHieght(RecalcNow)
        If iMaxHeight < iColHeight Then iMaxHeight = iColHeight
      Next
      Return iMaxHeight
    End If
  End Function

  ''' <summary>
  ''' The rider's control height, plus 2 when printing. For example, a rider of 40 in print mode
  ''' gives 42. It is 0 without a rider.
  ''' </summary>
  Public ReadOnly Property p_iRiderAllowance() As Integer
    Get
      Dim iRiderAllowance As Integer = 0
      If Not Me.c_rider Is Nothing Then
        iRiderAllowance += p_rider.p_iHeight
        If p_bPrintMode Then
          iRiderAllowance += 2
        End If
      End If
      Return iRiderAllowance
    End Get
  End Property

  ''' <summary>
  ''' Uses the cached cell heights (no recalculation). Cells of 20 plus that 42 give 62.
  ''' </summary>
  Friend Function MakeAppropriateTotalHeight() As Integer
    Return Me.GetTallestPreferredCellHeight(ERecalcNow.No) _
      + Me.p_iRiderAllowance
  End Function

  ''' <summary>
  ''' While suspended, only the missed flag is recorded. Otherwise it recalculates the cells, adds
  ''' the rider allowance and compares the total with m_iHeight to decide whether the parent grid is
  ''' told.
  ''' </summary>
  Friend Sub RedoContentsHeight(ByVal RaiseEvents As ESetHeight)
    If Not Me.m_suspenderRedoContentsHeight.p_bSuspended Then
      Me.m_suspenderRedoContentsHeight.p_bMissed = False
      Dim iContentHeight As Integer = Me.GetTallestPreferredCellHeight(ERecalcNow.Yes)
      Me.m_iContentHeight = iContentHeight
      iContentHeight += Me.p_iRiderAllowance

      Dim bHeightChanged As Boolean = Me.m_iHeight <> iContentHeight
      Dim bIsLing As Boolean = Me.m_iHeight < iContentHeight

      ' For example, with m_iHeight 21 and a new total of 18, ifchanged passes the height on but
      ' IfBigger does not. allways passes it on every time.
      If RaiseEvents = ESetHeight.allways _
        Or (bHeightChanged And RaiseEvents = ESetHeight.ifchanged) _
          Or (bIsLing And RaiseEvents = ESetHeight.IfBigger) Then
        Me.SetHeightViaParentGrid(iContentHeight)
      End If
    Else
      Me.m_suspenderRedoContentsHeight.p_bMissed = True
    End If
  End Sub

  ''' <summary>
  ''' The height is not applied here. It is sent to the parent grid as a contents-height-changed
  ''' event carrying the row and its index.
  ''' </summary>
  Friend Sub SetHeightViaParentGrid(ByVal iHeight As Integer)
    Dim e As New CEventArgs_RowContentsHeightChanged
    e.m_row = Me
    e.m_irow = Me.m_index
    e.m_iContentsHeight = iHeight
    Me.m_gridParent.OnRowContentsHeightChanged(e)
  End Sub

  Friend Property p_iVisibleHeight() As Integer
    Get
      Return Me.m_iVisibleHeight
    End Get
    Set(ByVal Value As Integer)
      ' Clamped up to the grid's minimum row height. It becomes the row's real height only while
      ' the row is visible.
      Me.m_iVisibleHeight = Value
      If Me.m_iVisibleHeight < Me.m_gridParent.p_iMinimumRowHeight Then
        Me.m_iVisibleHeight = Me.m_gridParent.p_iMinimumRowHeight
      End If
      If Me.m_bVisible Then
        Me.m_iHeight = Me.m_iVisibleHeight
      End If
    End Set
  End Property


  ''' <summary>
  ''' Saves the pre-action state for RecoverRecordedSelectionState and reports whether the selection
  ''' actually changed. Unknown actions stop through gStop.
  ''' </summary>
  Friend Function SetSelectionState(ByVal RowSelectionAction As ERowSelectionAction) As Boolean
    Dim bOriginalSetting As Boolean = Me.m_bSelected
    Me.m_bRecordedSelectionState = Me.m_bSelected
    Select Case RowSelectionAction
      Case ERowSelectionAction.DoSelect : Me.m_bSelected = True
      Case ERowSelectionAction.DoInvert : Me.m_bSelected = Not Me.m_bSelected
      Case ERowSelectionAction.DoUnselect : Me.m_bSelected = False
      Case Else : IXTETO.general.modGeneral.gStop()
    End Select
    Return bOriginalSetting <> Me.m_bSelected
  End Function


  Friend Sub RecoverRecordedSelectionState()
    Me.m_bSelected = Me.m_bRecordedSelectionState
  End Sub

  
  ''' <summary>
  ''' Binds the row to its grid, sets print mode from the grid's display style and builds one item
  ''' per column in column order. A height of 0 is replaced by 21.
  ''' </summary>
  Friend Sub Init(ByVal iRowHeight As Integer, ByVal gridParent As WGrid)
    IXTETO.general.gAssert(Not gridParent Is Nothing)
    Me.m_gridParent = gridParent
    Me.p_bPrintMode = (gridParent.p_DisplayStyle = IXTETO.UI_General.EDisplayStyle.Print)
    If iRowHeight = 0 Then
      iRowHeight = 21
    End If
    Me.p_iVisibleHeight = iRowHeight

    For Each col As CColumn In gridParent.m_zColumns
      Dim item As CItem = col.MakeNewItem()
      p_aItems.Add(item)
      item.SetParentColAndRow(col, Me)
    Next

  End Sub

  Sub New(ByVal iRowHeight As Integer, ByVal gridParent As WGrid)
    Me.New()
    Me.Init(iRowHeight, gridParent)
  End Sub

  ''' <summary>
  ''' Every row built adds one to the global row count, and TearDown takes one away.
  ''' </summary>
  Sub New()
    modDataGrid.g_iNumberOfRowsBuilt += 1
  End Sub

  ''' <summary>
  ''' Top and bottom are relative to the data area; these add the grid's data top to give control
  ''' coordinates.
  ''' </summary>
  Friend ReadOnly Property p_iTop() As Integer
    Get
      Return Me.m_gridParent.p_iDataTop + Me.p_idatayTop
    End Get
  End Property

  Friend ReadOnly Property p_iBottom() As Integer
    Get
      Return Me.m_gridParent.p_iDataTop + Me.p_idatayBottom
    End Get
  End Property

  Friend Property p_idatayTop() As Integer
    Get
      Return m_idatayTop
    End Get
    Set(ByVal Value As Integer)
      m_idatayTop = Value
    End Set
  End Property

  Friend ReadOnly Property p_idatayBottom() As Integer
    Get
      Return Me.m_idatayTop + Me.m_iHeight
    End Get
  End Property

  ''' <summary>
  ''' Half-open test: a row with top 100 and height 21 covers y 100 through 120. Hidden rows never
  ''' match.
  ''' </summary>
  Friend Function IsYInside(ByVal iDataY As Integer) As Boolean
    Return Me.m_bVisible AndAlso (iDataY < Me.p_idatayBottom _
      And iDataY >= Me.p_idatayTop)
  End Function

  ''' <summary>
  ''' Requests cached cell height plus the rider height asked for, passed through the parent grid
  ''' like any other height change.
  ''' </summary>
  Public Overridable Sub Event_ReiszeRequested(ByVal iRequestedRiderHeight As Integer) Implements ixteto.general.IResizeRequestor.Event_ReiszeRequested
    SetHeightViaParentGrid(GetTallestPreferredCellHeight(ERecalcNow.No) + iRequestedRiderHeight)
  End Sub

End Class


''' <summary>
''' An item that keeps its value in its own field and tracks whether its rendered form is stale.
''' </summary>
Friend Class CItem_Val : Inherits CItem

  Protected m_object As Object

  Public Overrides Property m_value() As Object
    Get
      Return Me.m_object
    End Get
    Set(ByVal Value As Object)
      Me.m_object = Value
    End Set
  End Property

  ''' <summary>
  ''' Starts True, so the first render always pulls the value. Clearing, resetting or marking the
  ''' renderer out of date sets it again; only being brought up to date clears it.
  ''' </summary>
  Private m_bRenderDataOutOfDate As Boolean = True
  Public Overrides Sub OnRendererCleared()
    MyBase.OnRendererCleared()
    m_bRenderDataOutOfDate = True

  End Sub
  Public Overrides Sub OnRendererReset()
    MyBase.OnRendererReset()
    m_bRenderDataOutOfDate = True
  End Sub

  Public Overrides Function ShouldRenderableBeUpdated() As Boolean
    Return m_bRenderDataOutOfDate
  End Function

  Public Overrides Sub OnRendererBroughtUptoDate()
    MyBase.OnRendererBroughtUptoDate()
    Me.m_bRenderDataOutOfDate = False
  End Sub

  Public Overrides Sub OnRenderOutOfDate()
    MyBase.OnRenderOutOfDate()
    Me.m_bRenderDataOutOfDate = True
  End Sub

End Class

End Namespace
