' Extends the abstract grid control with rendering, focus tracking, tooltip routing, context-menu
' handling and scroll handling for its three child panels (column headers, row headers and main
' grid), plus three small nested holder types. The panels raise events, and the handlers here turn
' each one into a call on the grid. Focus changes adjust one overall focus counter. Tooltip
' requests are answered by overridable functions. External scroll ticks move the shared scroll
' bars while display updates are suspended. Rennder paints the grid lines and then each panel into
' a clipped, translated Graphics, and restores both the clip and the transform afterwards.
Option Strict On
Option Explicit On

Imports System.ComponentModel
Imports System.Drawing

Imports IXTETO.general
Imports IXTETO.UI_General

Namespace Datagrid
    Partial Friend MustInherit Class CDataGrid
        Inherits CSelectable
        Implements UI_Commands.ICmdHandler, IXTETO.UI_General.IMyControl, IXTETO.general.IPrintable

        Friend Event Event_CalculationInvalidated As IXTETO.UI_General.EventType_CalculationInvalidated Implements IXTETO.UI_General.IMyControl.Event_CalculationInvalidated

        Public Event Event_CalculationInvalidated1 As IXTETO.UI_General.EventType_CalculationInvalidated

        Private Sub c_pnlRowHeaders_Event_DoubleClickOnItem(ByVal sender As Object, ByVal e As CEventArgs_Item) Handles c_pnlRowHeaders.Event_DoubleClickOnItem
            Event_DoubleClick(EGridPanel.RowHeader, e)
        End Sub

        Public Sub Event_MissedRecalc()
        End Sub

        Public ReadOnly Property p_sWinName() As String Implements UI_Commands.ICmdHandler.p_sWinName
            Get
                Return MyBase.p_sWinName
            End Get
        End Property

        ''' <summary>
        ''' When offset is Location, the origin is first shifted by this control's position and
        ''' shifted back at the end, so each panel can be drawn with its own Location offset
        ''' relative to the grid. The two TranslateTransform calls must stay balanced, or later
        ''' drawing on the same Graphics would be displaced.
        ''' </summary>
        Friend Overrides Sub Rennder(ByVal g As System.Drawing.Graphics, ByVal offset As IXTETO.general.EOffset)
            MyBase.Rennder(g, offset)

            If offset = EOffset.Location Then
                g.TranslateTransform(Me.Location.X, Me.Location.Y, Drawing2D.MatrixOrder.Prepend)
            End If
            Dim region As System.Drawing.Region
            Dim rectClip As Rectangle

            ' The caller's clip is saved here and restored after the panels are drawn, so the clip
            ' narrowed to the grid area does not leak into drawing that follows.
            region = g.Clip
            ' The clip starts at the left and top edges and uses the horizontal and vertical gaps
            ' as its width and height; anything the panels paint outside it is discarded.
            rectClip = New Rectangle(Me.p_LeftEdge, Me.p_TopEdge, Me.p_HGap - 1, Me.p_VGap)
            g.SetClip(rectClip)

            ' Grid lines are drawn before the panels, so panel content paints over them.
            Me.DrawGrid(g)

            Me.c_pnlColHeaders.Rennder(g, EOffset.Location)
            Me.c_pnlRowHeaders.Rennder(g, EOffset.Location)
            Me.c_pnlGrid.Rennder(g, EOffset.Location)
            g.Clip = region

            If offset = EOffset.Location Then
                g.TranslateTransform(-Me.Location.X, -Me.Location.Y, Drawing2D.MatrixOrder.Prepend)
            End If

        End Sub

#Region "check status tree"
        ''' <summary>
        ''' Text shown for the grid in the check-state tree, built from a fixed prefix and the row
        ''' count.
        ''' </summary>
        ReadOnly Property p_sCheckStateText() As String Implements IXTETO.UI_General.IMyControl.p_sCheckStateText
            Get
                Return "CDataGrid " & Me.p_iNumRows.ToString & " " & Me.p_iNumRows.ToString
            End Get
        End Property
        ReadOnly Property p_bIsOkToUpdate() As Boolean Implements IXTETO.UI_General.IMyControl.p_bIsOkToUpdate
            Get
                Return True
            End Get

        End Property
#End Region

        Public Property p_sTypedFormat() As String Implements IXTETO.UI_General.IMyControl.p_sTypedFormat
            Get
                Return m_sTypedFormat
            End Get
            Set(ByVal value As String)
                m_sTypedFormat = value
            End Set
        End Property
#Region "Focus"
        ''' <summary>
        ''' The GotFocus and LostFocus handlers of all three panels feed one counter, and each
        ''' increment is paired with a decrement in the matching LostFocus handler below.
        ''' </summary>
        Private Sub c_pnlColHeaders_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_pnlColHeaders.GotFocus
            IncOverallFocusCount()
        End Sub

        Private Sub c_pnlColHeaders_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_pnlColHeaders.LostFocus
            DecOverallFocusCount()
        End Sub
        Private Sub c_pnlGrid_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_pnlGrid.GotFocus
            IncOverallFocusCount()
        End Sub

        Private Sub c_pnlGrid_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_pnlGrid.LostFocus
            DecOverallFocusCount()
        End Sub
        Private Sub c_pnlRowHeaders_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_pnlRowHeaders.GotFocus
            IncOverallFocusCount()
        End Sub

        Private Sub c_pnlRowHeaders_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_pnlRowHeaders.LostFocus
            DecOverallFocusCount()
        End Sub
#End Region

#Region "Tool Tip"


        ''' <summary>
        ''' Overridable tooltip providers, one per panel, each given the column and row under the
        ''' pointer. The base versions return Nothing, so no tooltip is supplied unless a derived
        ''' grid overrides them.
        ''' </summary>
        Protected Overridable Function Event_ToolTipRequest_Main(ByVal iCol As Integer, ByVal iRow As Integer) As IXTETO.general.CToolTipDesc
            Return Nothing
        End Function
        Protected Overridable Function Event_ToolTipRequest_RowHeader(ByVal iCol As Integer, ByVal iRow As Integer) As IXTETO.general.CToolTipDesc
            Return Nothing
        End Function
        Protected Overridable Function Event_ToolTipRequest_ColHeader(ByVal iCol As Integer, ByVal iRow As Integer) As IXTETO.general.CToolTipDesc
            Return Nothing
        End Function

        ''' <summary>
        ''' Each panel's tooltip request is answered by writing the provider's result into the event
        ''' args passed by the raising panel.
        ''' </summary>
        Private Sub c_pnlGrid_Event_ToolTipRequest(ByVal sender As Object, ByVal e As CEventArgs_ToolTipRequest) Handles c_pnlGrid.Event_ToolTipRequest
            e.m_ToolTip = Me.Event_ToolTipRequest_Main(e.m_iCol, e.m_iRow)
        End Sub

        Private Sub c_pnlColHeaders_Event_ToolTipRequest(ByVal sender As Object, ByVal e As CEventArgs_ToolTipRequest) Handles c_pnlColHeaders.Event_ToolTipRequest
            e.m_ToolTip = Me.Event_ToolTipRequest_ColHeader(e.m_iCol, e.m_iRow)
        End Sub
        Private Sub c_pnlRowHeaders_Event_ToolTipRequest(ByVal sender As Object, ByVal e As CEventArgs_ToolTipRequest) Handles c_pnlRowHeaders.Event_ToolTipRequest
            e.m_ToolTip = Me.Event_ToolTipRequest_RowHeader(e.m_iCol, e.m_iRow)
        End Sub

#End Region


        ''' <summary>
        ''' Derived grids get the opening notification only while p_bIsEntered is true. The
        ''' CancelEventArgs is never cancelled here, so the menu opens either way.
        ''' </summary>
        Private Sub c_contextmenu_Opening(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles c_contextmenu.Opening
            If p_bIsEntered Then
                Event_ContextMenuOpening()
            End If
        End Sub

        Protected Overridable Sub Event_ContextMenuOpening()
        End Sub

#Region "ScrollSpeed"
        ''' <summary>
        ''' Converts a raw scroll amount i into a step on sb by its size: above 120 it moves two
        ''' large changes, above k_iDefaultRowHeaderWidth one large change, above 40 three small
        ''' changes, and otherwise one small change. The sign of i sets the direction, and the new
        ''' value is clamped to 0..Maximum. Example: with Value 2, SmallChange 5 and i = -30, the
        ''' step is -5, giving -3, which is clamped to 0.
        ''' </summary>
        Private Sub ApplyDelta(ByVal i As Integer, ByVal sb As ScrollBar)
            Dim iDelta As Integer = sb.SmallChange
            If Math.Abs(i) > 120 Then
                iDelta = sb.LargeChange * 2
            ElseIf Math.Abs(i) > k_iDefaultRowHeaderWidth Then
                iDelta = sb.LargeChange
            ElseIf Math.Abs(i) > 40 Then
                iDelta = sb.SmallChange * 3
            Else
                iDelta = sb.SmallChange
            End If
            If i < 0 Then iDelta = -iDelta
            Dim iNewVal As Integer
            iNewVal = sb.Value + iDelta
            If iNewVal < 0 Then iNewVal = 0
            If iNewVal > sb.Maximum Then iNewVal = sb.Maximum
            sb.Value = iNewVal
        End Sub

        ''' <summary>
        ''' An axis is scrolled only when its amount is non-zero and its scroll bar is visible, so a
        ''' hidden bar is never moved.
        ''' </summary>
        Private Sub DoExternalScroll(ByVal iX As Integer, ByVal iY As Integer)
            If iY <> 0 AndAlso p_bScrollVisible_V Then
                ApplyDelta(iY, c_vscrl)
            End If
            If iX <> 0 AndAlso p_bScrollVisible_H Then
                ApplyDelta(iX, c_hscrl)
            End If
        End Sub

        ''' <summary>
        ''' Display updates stay suspended while the bars move and the last mouse move is replayed
        ''' against the new scroll position. The token from SuspendDisplayUpdates is handed back to
        ''' ResumeDisplayUpdates with the IfMissed policy.
        ''' </summary>
        Private Sub c_pnlGrid_Event_ExternalScrollTick(ByVal sender As Object, ByVal e As CEventArgs_ExternalScrollTick) Handles c_pnlGrid.Event_ExternalScrollTick
            Dim islDisplayUpdates As Integer = SuspendDisplayUpdates()
            DoExternalScroll(e.m_iX, e.m_iY)
            c_pnlGrid.RepeatLastMouseMove()
            ResumeDisplayUpdates(islDisplayUpdates, EResumeAtZeroPolicy.IfMissed)

        End Sub
        ''' <summary>
        ''' Row headers scroll only vertically, so their horizontal amount is ignored. A tick with
        ''' no vertical amount returns before anything is suspended.
        ''' </summary>
        Private Sub c_pnlRowHeaders_Event_ExternalScrollTick(ByVal sender As Object, ByVal e As CEventArgs_ExternalScrollTick) Handles c_pnlRowHeaders.Event_ExternalScrollTick
            If e.m_iY = 0 Then Exit Sub
            Dim islDisplayUpdates As Integer = SuspendDisplayUpdates()
            DoExternalScroll(0, e.m_iY)
            c_pnlRowHeaders.RepeatLastMouseMove()
            ResumeDisplayUpdates(islDisplayUpdates, EResumeAtZeroPolicy.IfMissed)
        End Sub
        ''' <summary>
        ''' Mirrors the row-header handler: column headers scroll only horizontally, so a tick with
        ''' no horizontal amount returns at once.
        ''' </summary>
        Private Sub c_pnlColHeaders_Event_ExternalScrollTick(ByVal sender As Object, ByVal e As CEventArgs_ExternalScrollTick) Handles c_pnlColHeaders.Event_ExternalScrollTick
            If e.m_iX = 0 Then Exit Sub
            Dim islDisplayUpdates As Integer = SuspendDisplayUpdates()
            DoExternalScroll(e.m_iX, 0)
            c_pnlColHeaders.RepeatLastMouseMove()
            ResumeDisplayUpdates(islDisplayUpdates, EResumeAtZeroPolicy.IfMissed)
        End Sub

#End Region

        ''' <summary>
        ''' Shadows the inherited member so that IMyControl.p_font reads and writes the control's
        ''' own Font.
        ''' </summary>
        Public Shadows Property p_font() As System.Drawing.Font Implements IXTETO.UI_General.IMyControl.p_font
            Get
                Return Me.Font
            End Get
            Set(ByVal Value As System.Drawing.Font)
                Me.Font = Value
            End Set
        End Property
#Region "IEditable"
        Friend Overridable Sub ClearHost()
        End Sub

        ''' <summary>
        ''' Interface entry point that forwards to the overridable ClearHost. The base version does
        ''' nothing, so clearing the host is left to derived grids.
        ''' </summary>
        Private Sub IEditable_ClearHost() Implements UI_General.IEditable.ClearHost

            Me.ClearHost()

        End Sub

        ''' <summary>
        ''' Opaque edit context exposed through IMyControl; it is stored and returned unchanged.
        ''' </summary>
        Dim m_context As Object
        Public Property p_EditContext() As Object Implements IXTETO.UI_General.IMyControl.p_EditContext
            Get
                Return Me.m_context
            End Get
            Set(ByVal Value As Object)
                Me.m_context = Value
            End Set
        End Property
#End Region



        ''' <summary>
        ''' Moving a header panel repaints the whole grid, not only the panel.
        ''' </summary>
        Private Sub c_pnlColHeaders_LocationChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_pnlColHeaders.LocationChanged
            Me.Invalidate()
        End Sub
        Private Sub c_pnlRowHeaders_LocationChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_pnlRowHeaders.LocationChanged
            Me.Invalidate()
        End Sub

    End Class

    Partial Friend Class CDataGrid
        ''' <summary>
        ''' Pairs a row with the height it occupies when printed.
        ''' </summary>
        Public Class CPrintableRow
            Friend m_row As CRow
            Friend m_iHeight As Integer

            Public Sub New(ByVal row As CRow, ByVal iHeight As Integer)
                m_row = row
                m_iHeight = iHeight
            End Sub

            ''' <summary>
            ''' Delegates the page-fit calculation to the row, then copies the row's possibly
            ''' changed height, so the cached value matches the returned print result.
            ''' </summary>
            Public Function RedoToPrintability(ByVal PageTop As EPageTop, ByVal pra As CPrintRedoArgs, ByVal iHeightRemaining As Integer) As CPrintRes
                Dim pr As CPrintRes
                pr = m_row.RedoToPrintability(PageTop, pra, iHeightRemaining)
                m_iHeight = m_row.m_iHeight
                Return pr
            End Function
        End Class

        ''' <summary>
        ''' Holds three integer suspension tokens, one each for the grid, the columns and the rows,
        ''' as a single value.
        ''' </summary>
        Public Class CTrySuspensionIdRecord
            Friend m_islGrid As Integer
            Friend m_islCol As Integer
            Friend m_islRow As Integer
            Public Sub New(ByVal islGrid As Integer, ByVal islCol As Integer, ByVal islRow As Integer)
                m_islGrid = islGrid
                m_islCol = islCol
                m_islRow = islRow
            End Sub
        End Class

        ''' <summary>
        ''' Pairs a column with a flag choosing whether filtering uses the column's text.
        ''' </summary>
        Public Class CFilterCol
            Friend m_col As CColumn
            Friend m_bUseText As Boolean
            Public Sub New(ByVal col As CColumn, ByVal bUseText As Boolean)
                m_col = col
                m_bUseText = bUseText
            End Sub
        End Class

    End Class

End Namespace
