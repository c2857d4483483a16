' Builds a grid from three panels (main cells, row headers and column headers) and passes most of
' its work to them, including renderer setup, row lists, the row-header spot image and frozen
' columns. Freezing sets each column's flag in column order, then has the column-header panel
' match the main panel before the display is redone. The class also manages an optional add-row
' button at the bottom edge and local activation, which clears selections when switched off.
' Single-selection lookups return a row or column only when exactly one is selected.
Namespace Datagrid
Partial Friend MustInherit Class CDataGrid
    Inherits CSelectable

    Implements IXTETO.general.IPrintable

    Implements IXTETO.UI_General.IMyControl
    Implements IXTETO.UI_Commands.ICmdHandler


    Public Shadows Event Event_EditValueChanged As IXTETO.general.EventType_NoArgs Implements IXTETO.UI_General.IMyControl.Event_EditValueChanged
    Public Shadows Event Event_QueryText As IXTETO.UI_General.EventType_QueryText Implements IXTETO.UI_General.IMyControl.Event_QueryText
    Public Event Event_ToolBarChanging As IXTETO.UI_Commands.EventType_ToolBarAction
    Protected WithEvents c_contextmenu As IXTETO.UI_Commands.CContextMenuStrip
    Public Event CellValueChanged As CellValueChangedHandler
    Public Event VallidatingCellEdit As VallidatingCellEditHandler
    Public Event Event_UnableToContinue(Table As CDataGrid)
    Public Event Event_Filterchanged As EventType_ColFilter
    Public Event Event_ColFilterNeedsList As EventType_ColFilter

    ''' <summary>
    ''' The main cell panel; row and column header panels follow, and most members below forward to
    ''' one of these three.
    ''' </summary>
    Protected WithEvents c_pnlGrid As WGrid_Main
    Private WithEvents c_pnlRowHeaders As WGrid_RowHeader
    Private WithEvents c_pnlColHeaders As WGrid

    Public Shadows Event Event_PreferredHeightChanged As IXTETO.general.EventType_NoArgs Implements IXTETO.UI_General.IMyControl.Event_PreferredHeightChanged
    Public Shadows Event EditFinsihed As IXTETO.UI_General.EventType_EditFinished Implements IXTETO.UI_General.IMyControl.EditFinsihed
    Public Shadows Event EditStarted As IXTETO.general.EventType_NoArgs Implements IXTETO.UI_General.IMyControl.EditStarted

    Friend WithEvents c_hscrl As IXTETO.UI_General.CHScrollBar
    Friend WithEvents c_vscrl As IXTETO.UI_General.CVScrollBar
    Public Shadows Event Event_SavableViewChange As IXTETO.general.EventType_NoArgs

    ''' <summary>
    ''' Prepares renderers on the column headers first, then the row headers, then the main grid.
    ''' </summary>
    Public Sub EnsureRenderers()
        c_pnlColHeaders.EnsureRenderers()
        c_pnlRowHeaders.EnsureRenderers()
        c_pnlGrid.EnsureRenderers()
    End Sub

    ''' <summary>
    ''' Returns the main panel's row list object itself, so changes made through it act on the
    ''' grid's own rows.
    ''' </summary>
    Public ReadOnly Property p_zRows() As List(Of CRow)
        Get
            Return c_pnlGrid.m_aRows
        End Get
    End Property

    Public Function GetRightMostFrozenColumn() As CColumn
        Return c_pnlGrid.GetRightMostFrozenColumn
    End Function

    Friend Sub ClearRowHeaderSpot()
        c_pnlRowHeaders.ClearSpot()
    End Sub

    Friend Sub PostionRowHeaderSpot(ByVal icolSpot As Integer, ByVal irowSpot As Integer)
        c_pnlRowHeaders.PostionSpot(icolSpot, irowSpot)
    End Sub

    Friend Property p_imgRowHeaderSpot() As Image
        Get
            Return c_pnlRowHeaders.p_imgSpot
        End Get
        Set(ByVal Value As Image)
            c_pnlRowHeaders.p_imgSpot = Value
        End Set
    End Property

    Public Sub SetHelpPanel(ByVal cHlpPanel As Control)
        Me.c_pnlGrid.SetHelpPanel(cHlpPanel)
    End Sub

    Public Overridable Sub OnSavableViewChange()
        RaiseEvent Event_SavableViewChange(Me, New System.EventArgs)
    End Sub

    ''' <summary>
    ''' Freezes every column from the first up to and including cFreeze and unfreezes the rest,
    ''' because bDone only turns true after cFreeze has been marked. With columns A, B, C, D and
    ''' cFreeze = B, A and B become frozen and C and D unfrozen. If cFreeze is not among the
    ''' columns, every column ends up frozen.
    ''' </summary>
    Public Sub FreezeColumn(ByVal cFreeze As CColumn)
        Dim bDone As Boolean = False
        For Each cCol As CColumn In p_zColumns

            If Not bDone Then
                cCol.p_bFrozen = True
                bDone = cCol Is cFreeze
            Else
                cCol.p_bFrozen = False
            End If
        Next
        ' The header panel takes its frozen state from the main panel only after all flags are
        ' set, and RefactorDisplay then lays the grid out again.
        c_pnlColHeaders.MatchFrozenColumns(c_pnlGrid)
        RefactorDisplay()
    End Sub

    ''' <summary>
    ''' Looks the column up by its permanent id as a string and does nothing if none is found.
    ''' Otherwise it sets the m_bFrozen field directly on columns up to and including that one,
    ''' leaves later columns as they are, and skips RefactorDisplay.
    ''' </summary>
    Public Sub SetFrozenColumnByRightmosPermanentId(ByVal idPermanentRightMostFrozenCol As Integer)
        Dim cFreeze As CColumn = p_Col(idPermanentRightMostFrozenCol.ToString)
        If Not cFreeze Is Nothing Then
            For Each cCol As CColumn In p_zColumns
                cCol.m_bFrozen = True
                If cCol Is cFreeze Then Exit For
            Next
            c_pnlColHeaders.MatchFrozenColumns(c_pnlGrid)
        End If
    End Sub

    ''' <summary>
    ''' Clears the frozen flag on every column, then syncs the headers and redraws.
    ''' </summary>
    Public Sub UnFreezeColumns(ByVal cFreeze As CColumn)
        For Each cCol As CColumn In p_zColumns
            cCol.p_bFrozen = False
        Next
        c_pnlColHeaders.MatchFrozenColumns(c_pnlGrid)
        RefactorDisplay()
    End Sub

    ''' <summary>
    ''' Rebuilds each row's displayed name from MakeRowName.
    ''' </summary>
    Public Sub RedoRowHeaderText()
        For Each cRow As CRow In p_Rows
            cRow.p_sName = cRow.MakeRowName
        Next
    End Sub

    Public ReadOnly Property p_RenderInfo() As IXTETO.general.CRenderInfo
        Get
            Return m_renderInfo
        End Get
    End Property

    ''' <summary>
    ''' Runs the base teardown first, then releases the context menu's general reference and the
    ''' render info.
    ''' </summary>
    Public Overrides Sub DoTearDown()
        MyBase.DoTearDown()
        IXTETO.UI_Commands.CContextMenuStrip.SetGeneralRef(c_contextmenu, Nothing)
        general.modGeneral.TearDownValue(m_renderInfo)
    End Sub

    ''' <summary>
    ''' On screen this returns a new Graphics from the control on each call; other display styles
    ''' share the print measurement Graphics. A disposed control falls through and gets Nothing.
    ''' </summary>
    Public Function GetMeasurementGraphics() As System.Drawing.Graphics
        If Not IsDisposed Then
            If p_DisplayStyle = UI_General.EDisplayStyle.Screen Then
                Return Me.CreateGraphics
            Else
                Return general.modGeneral.g_graphicsPrintMeasurement
            End If
        End If
    End Function

    ''' <summary>
    ''' The base version reports OK and leaves Changed untouched.
    ''' </summary>
    Friend Overridable Function UpdateDesign_try(ByVal ua As calc.CUpdateArgs, ByRef Changed As UI_Page.EChanged) As general.ETryOpenResult Implements UI_General.IMyControl.UpdateDesign_try
        Return general.ETryOpenResult.OK
    End Function

    ''' <summary>
    ''' The base grid has no environment; subclasses supply one by overriding.
    ''' </summary>
    Public Overridable ReadOnly Property p_env() As calc.IEnv
        Get
            Return Nothing
        End Get
    End Property

    Protected Overridable Sub Event_SelectedRowDragOportunity(ByVal iRow As Integer)
        'do nothing
    End Sub
    ''' <summary>
    ''' Selects rows 0 through Count - 1 and rebuilds the selected-row list; an empty grid is left
    ''' alone.
    ''' </summary>
    Public Sub SelectAllRows()
        If Me.p_Rows.Count > 0 Then Me.SetSelectedRows(0, Me.p_Rows.Count - 1, ERowSelectionAction.DoSelect, CDataGrid.ERedoSelectedRowList.Yes)
    End Sub
    Private m_bLcalActivation As Boolean
    ''' <summary>
    ''' The hooks fire only when the value actually changes, so assigning the same value twice
    ''' raises nothing. Deactivation clears selections by default.
    ''' </summary>
    Public Property p_bLcalActivation() As Boolean
        Get
            Return m_bLcalActivation
        End Get
        Set(ByVal value As Boolean)
            If m_bLcalActivation <> value Then
                m_bLcalActivation = value
                If m_bLcalActivation Then
                    Me.event_LocallyActivated()
                Else
                    Me.Event_LocallyDeActivated()
                End If
            End If
        End Set
    End Property
    Protected Overridable Sub event_LocallyActivated()
        'do nothing
    End Sub
    Protected Overridable Sub Event_LocallyDeActivated()
        Me.ClearSelections()
    End Sub

    Public ReadOnly Property p_zHeaderColumns() As Microsoft.VisualBasic.Collection
        Get
            Return c_pnlColHeaders.m_zColumns
        End Get
    End Property

    ''' <summary>
    ''' Counts its way through the header columns and returns the grid column at the same position,
    ''' so header and grid columns must share one order. A match on the third header column gives
    ''' index 2 and p_Col(2). The first match wins, and Nothing is returned when no label matches.
    ''' </summary>
    Public Function GetColFromLabel(ByVal sLabel As String) As CColumn
        Dim iIndex As Integer = 0
        For Each cCol As CColumn In Me.p_zHeaderColumns
            If cCol.m_sLabel = sLabel Then
                Return Me.p_Col(iIndex)
            End If
            iIndex += 1
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Does nothing when there is no button. Otherwise it removes the button from both panels,
    ''' tears down and disposes it, and clears the field.
    ''' </summary>
    Friend Sub ClearRowButton()
        If c_AddRowBtn Is Nothing Then Exit Sub
        c_pnlRowHeaders.ClearRowButton()
        c_pnlGrid.ClearRowButton()
        general.modGenerlPublic.TearDownAndDispose_ControlTree(c_AddRowBtn)
        c_AddRowBtn = Nothing
    End Sub

    Public Overridable Sub Event_RowHeaderResizeFinished()
        ReviewRowButtonAutoPosition()
    End Sub

    ''' <summary>
    ''' Created by AddRowButton and released by ClearRowButton; its size changes call
    ''' ReviewRowButtonAutoPosition.
    ''' </summary>
    Private WithEvents c_AddRowBtn As IXTETO.UI_Page.CFlatButton

    Private Sub c_AddRowBtn_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_AddRowBtn.SizeChanged
        ReviewRowButtonAutoPosition()
    End Sub

    Friend Sub ReviewRowButtonAutoPosition()

    End Sub

    ''' <summary>
    ''' Anchors btn at the left and bottom with the given offsets. xOffset then moves past the
    ''' button for the next caller: with btn.Right = 80 and xOffset = 10, it becomes 96.
    ''' </summary>
    Friend Function AddBottomLeftButton(ByVal btn As Control, ByRef xOffset As Integer, ByVal yOffset As Integer) As IXTETO.UI_Page.CPositionable
        Dim cPos As UI_Page.CPositionable = Me.AddNewPostionable(New UI_Page.CPositionable(btn, UI_Page.EXOrigin.left, UI_Page.EYOrigin.bottom, New Point(xOffset, yOffset)))
        xOffset += btn.Right + 6
        Me.Controls.Add(btn)
        Return cPos
    End Function
    Friend Enum EBtnPosition
        belowLabel
        significantPosition
    End Enum
    ''' <summary>
    ''' Each call replaces the field with a new button anchored at the bottom with offset (3, 3) and
    ''' no horizontal origin; ClearRowButton is where a button gets disposed.
    ''' </summary>
    Friend Function AddRowButton(ByVal sText As String, ByVal colorFace As System.Drawing.Color, ByVal iWidth As Integer, BtnPosition As EBtnPosition, Optional sToolTip As String = "") As UI_Page.CFlatButton
        c_AddRowBtn = New UI_Page.CFlatButton(sText, colorFace, iWidth, sToolTip, 0)
        Me.Controls.Add(c_AddRowBtn)
        Me.AddNewPostionable(New UI_Page.CPositionable(c_AddRowBtn, UI_Page.EXOrigin.none, UI_Page.EYOrigin.bottom, New Point(3, 3)))
        c_AddRowBtn.Visible = True
        Return c_AddRowBtn
    End Function

    ''' <summary>
    ''' Collection indices start at 1, so z(1) is the only selected column; zero or several selected
    ''' give Nothing.
    ''' </summary>
    Public ReadOnly Property p_SelectedCol() As CColumn
        Get
            Dim z As Collection = GetSelectedCols()
            If z.Count = 1 Then Return z(1) Else Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Same rule as p_SelectedCol: Nothing unless exactly one row is selected.
    ''' </summary>
    Public ReadOnly Property p_SelectedRow() As CRow
        Get
            Dim z As Collection = GetSelectedRows()
            If z.Count = 1 Then Return z(1) Else Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' The row header panel's own rows, as distinct from p_zRows on the main panel.
    ''' </summary>
    Public ReadOnly Property p_zHeaderRows() As System.Collections.IList
        Get
            Return c_pnlRowHeaders.p_Rows
        End Get
    End Property

End Class
End Namespace
