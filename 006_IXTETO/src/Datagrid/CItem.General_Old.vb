' Holds one grid cell's raw value and draws it through a renderer taken from the parent column's
' formatter. The renderer is created lazily. Its renderable data is rebuilt from the raw value
' only while m_bRenderDataOutOfDate is set; ClearRenderer, ResetRenderer and SetValue_try set the
' flag, and EnsureRenderValueUptoDate clears it. Paint, the mouse handlers and the text properties
' all refresh or use that renderer. Link events from the renderer are passed on to the grid.
' SetParentColAndRow must run first, because almost every member dereferences the parent column
' and row.
Imports IXTETO.general.modGeneral
Imports IXTETO.general
Imports IXTETO.calc
Imports IXTETO.calc.modCalc

Namespace Datagrid
Partial Friend Class CItem_Old

    ''' <summary>
    ''' WithEvents lets m_renderer_Event_Link follow whichever renderer is currently assigned.
    ''' </summary>
    Protected WithEvents m_renderer As IXTETO.general.IRenderer


    Protected m_rowParent As CRow
    Protected m_value As Object
    ''' <summary>
    ''' Starts True so that the first paint or text read converts the value.
    ''' </summary>
    Private m_bRenderDataOutOfDate As Boolean = True
    Public Sub EnsureRenderer()
        If Me.m_renderer Is Nothing Then ResetRenderer()
    End Sub
    ''' <summary>
    ''' The next EnsureRenderValueUptoDate recreates the renderer from the formatter and reloads its
    ''' data.
    ''' </summary>
    Public Sub ClearRenderer()
        m_renderer = Nothing
        m_bRenderDataOutOfDate = True
    End Sub
    ''' <summary>
    ''' Does nothing when there is no column or no formatter, so m_renderer can stay Nothing;
    ''' callers still check it.
    ''' </summary>
    Friend Sub ResetRenderer()
        If Not Me.m_colParent Is Nothing AndAlso Not Me.m_colParent.p_formatter Is Nothing Then
            Me.m_renderer = Me.m_colParent.p_formatter.GetRenderer()
            m_bRenderDataOutOfDate = True
        End If
    End Sub
    ''' <summary>
    ''' Returns an empty string when the panel has no Graphics yet or no renderer can be made. It
    ''' behaves the same as p_TextValue.
    ''' </summary>
    Friend ReadOnly Property p_StringDisplayValue() As String
        Get
            If Not Me.m_colParent.m_pnl.m_graphics Is Nothing Then
                EnsureRenderValueUptoDate(Me.m_colParent.m_pnl.m_graphics, Me.m_colParent.p_iWidth(CColumn.EWidthType.Aparrant))
                If Not m_renderer Is Nothing Then
                    Return Me.m_renderer.GetSingleLineStraightTextVersion()
                End If
            End If
            Return ""
        End Get
    End Property
    ''' <summary>
    ''' Asserts that a value is present, converts the given value through the column formatter, and
    ''' asserts that the existing renderer regards the result as its current data.
    ''' </summary>
    Public Sub Test_Validate(ByVal value As Object)
        gAssert(Not m_value Is Nothing, "")
        Dim dv As Object
        Dim res As ETryOpenResult = Me.m_colParent.p_formatter.GetRenderableData_try(value, Me.p_env, dv)
        If Not Me.m_renderer Is Nothing Then
            gAssert(Me.m_renderer.IsRenderableValueTheSame(dv), "")
        End If
    End Sub
    ''' <summary>
    ''' Calls gStop and returns Nothing when the item has no parent column.
    ''' </summary>
    Private ReadOnly Property p_RenderInfo() As CRenderInfo
        Get
            If Not Me.m_colParent Is Nothing Then
                Return Me.m_colParent.p_RenderInfo
            Else
                gStop()
                Return Nothing
            End If
        End Get
    End Property
    Friend Sub GetDataTopLeft(ByRef p As Point)
        p.X = Me.m_colParent.m_iRenderedLeft
        p.Y = Me.m_rowParent.p_idatayTop
    End Sub
    ''' <summary>
    ''' Subtracts the grid's data top-left from the data-space position. Example: column left 300
    ''' and grid X offset 120 give X 180.
    ''' </summary>
    Friend Sub GetTopLeft(ByRef p As Point)
        GetDataTopLeft(p)
        p.X -= Me.m_rowParent.m_gridParent.p_iMDataTopLeftX
        p.Y -= Me.m_rowParent.m_gridParent.p_iDataTopLeftY
    End Sub
    Friend Function GetSize(ByRef s As Size) As Size
        s.Width = Me.m_colParent.p_iWidth(CColumn.EWidthType.Aparrant)
        s.Height = m_rowParent.m_iHeight
        Return s
    End Function
    ''' <summary>
    ''' The origin is (0,0), so the renderer works in cell-local coordinates. A Graphics is created
    ''' from the grid for each call and disposed afterwards. The render flags are cleared even when
    ''' there is no renderer, in which case the result is False.
    ''' </summary>
    Friend Overridable Function OnMouseDown(ByVal e As MouseEventArgs) As Boolean
        Me.p_RenderInfo.ClearFlags()
        Dim sz As Size : GetSize(sz)
        Dim p As New Point(0, 0)
        If Me.m_renderer Is Nothing Then Return False
        Using g As Graphics = Me.m_rowParent.m_gridParent.CreateGraphics()
            Return m_renderer.OnMouseDown(e, g, p, sz, Me.p_RenderInfo)
        End Using
    End Function
    Friend Overridable Function OnMouseMove(ByVal e As CMouseState) As Cursor
        Me.p_RenderInfo.ClearFlags()
        Dim sz As Size : GetSize(sz)
        Dim p As New Point(0, 0)
        If Not Me.m_renderer Is Nothing Then
            Using g As Graphics = Me.m_rowParent.m_gridParent.CreateGraphics()
                Return Me.m_renderer.OnMouseMove(e, g, p, sz, Me.p_RenderInfo)
            End Using
        End If
        Return Cursors.Default
    End Function
    ''' <summary>
    ''' Falls back to the default cursor when there is no renderer.
    ''' </summary>
    Friend Overridable Function OnMouseUp(ByVal e As MouseEventArgs) As Cursor
        Me.p_RenderInfo.ClearFlags()
        Dim sz As Size : GetSize(sz)
        Dim p As New Point(0, 0)
        If Not Me.m_renderer Is Nothing Then
            Using g As Graphics = Me.m_rowParent.m_gridParent.CreateGraphics()
                Return Me.m_renderer.OnMouseUp(e, g, p, sz, Me.p_RenderInfo)
            End Using
        End If
        Return Cursors.Default
    End Function
    ''' <summary>
    ''' Derived from the current raw value, so it changes whenever SetValue_try or
    ''' SetValueUnformatted stores a value of another type.
    ''' </summary>
    Friend ReadOnly Property p_dt() As EDataType
        Get
            Return gGetDataType(Me.m_value)
        End Get
    End Property
    Friend ReadOnly Property p_value() As Object
        Get
            Return Me.m_value
        End Get
    End Property
    Friend ReadOnly Property p_TextValue() As String
        Get
            If Not Me.m_colParent.m_pnl.m_graphics Is Nothing Then
                EnsureRenderValueUptoDate(Me.m_colParent.m_pnl.m_graphics, Me.m_colParent.p_iWidth(CColumn.EWidthType.Aparrant))
                If Not m_renderer Is Nothing Then
                    Return Me.m_renderer.GetSingleLineStraightTextVersion()
                End If
            End If
            Return ""

        End Get
    End Property
    ''' <summary>
    ''' The base version ignores ua and always succeeds with the raw value.
    ''' </summary>
    Friend Overridable Function Prop_GetValue_try(ByRef Value As Object, ByVal ua As CUpdateArgs) As IXTETO.general.ETryOpenResult
        Value = p_value
        Return IXTETO.general.ETryOpenResult.OK
    End Function
    Overridable ReadOnly Property p_env() As IEnv
        Get
            Return Me.m_rowParent.p_DataGridParent.p_env
        End Get
    End Property
    ''' <summary>
    ''' Does not mark the render data out of date, so the display keeps the old rendering until
    ''' something else sets the flag.
    ''' </summary>
    Friend Sub SetValueUnformatted(ByVal value As Object)

        Me.m_value = value

    End Sub

    ''' <summary>
    ''' Passes the width inside the cell margins. Example: w 100 with margins 4 and 4 gives 92.
    ''' </summary>
    Friend Sub CalculatePreferedHeight(ByVal g As Graphics, ByVal w As Int32)
        If Not Me.m_renderer Is Nothing Then
            m_renderer.CalculatePreferedHeight(g, w - (Me.m_colParent.p_iCellLeftMargin + m_colParent.p_iCellRightMargin), Me.p_RenderInfo)
        End If



    End Sub
    ''' <summary>
    ''' Yields 0 when the column is missing or minimized, or when there is no renderer. It
    ''' recalculates only for ERecalcNow.Yes and when the panel, its Graphics and its render info
    ''' exist. Otherwise it uses the renderer's last height. Example: renderer height 14 with top
    ''' margin 2 and bottom margin 3 gives 19.
    ''' </summary>
    Default Friend ReadOnly Property p_iPreferredHieght(ByVal RecalcNow As ERecalcNow) As Int32
        Get
            Dim i As Int32 = 0
            If Not Me.m_colParent Is Nothing AndAlso Not Me.m_colParent.p_bIsMinized Then
                If Not Me.m_renderer Is Nothing Then
                    If RecalcNow = ERecalcNow.Yes And Me.m_colParent.m_pnl Is Nothing = False And (Me.m_renderer Is Nothing) = False AndAlso (Me.m_colParent.m_pnl.m_graphics Is Nothing = False And Not Me.m_colParent.m_pnl.p_RenderInfo Is Nothing = True) Then
                        m_renderer.CalculatePreferedHeight(Me.m_colParent.m_pnl.m_graphics, Me.m_colParent.p_iWidth(CColumn.EWidthType.Aparrant) - (Me.m_colParent.p_iCellLeftMargin + m_colParent.p_iCellRightMargin), Me.m_colParent.m_pnl.p_RenderInfo)
                    End If
                    i = m_renderer.p_iPreferredHeight + Me.m_colParent.p_iCellTopMargin + Me.m_colParent.p_iCellBottomMargin
                End If
            End If
            Return i
        End Get
    End Property
    ''' <summary>
    ''' Hook for subclasses. It runs after both parents are set and the renderer is cleared.
    ''' </summary>
    Protected Overridable Sub Event_ParentAndRowSet()

    End Sub

    ''' <summary>
    ''' Clearing the renderer makes the next use build it from the new column's formatter.
    ''' </summary>
    Friend Sub SetParentColAndRow(ByVal col As CColumn, ByVal row As CRow)
        m_colParent = col
        m_rowParent = row
        ClearRenderer()
        Me.Event_ParentAndRowSet()
    End Sub
    Friend ReadOnly Property p_colParent() As CColumn
        Get
            Return m_colParent
        End Get
    End Property

    ''' <summary>
    ''' Paint uses this for unselected cells, so a subclass can colour individual cells.
    ''' </summary>
    Public Overridable ReadOnly Property p_iCellBkColor() As Color
        Get
            Return Me.m_colParent.p_iCellBkColor
        End Get

    End Property
    Sub EnsureRenderValueUptoDate()
        Me.EnsureRenderValueUptoDate(m_colParent.m_pnl.m_graphics, m_colParent.p_iWidth(CColumn.EWidthType.Aparrant))
    End Sub
    Public Overridable Function ShouldRenerableBeUpdated() As Boolean
        Return m_bRenderDataOutOfDate
    End Function
    ''' <summary>
    ''' The flag is cleared whatever the conversion returns, so the conversion runs again only after
    ''' something sets the flag.
    ''' </summary>
    Public Overridable Sub EnsureRenderValueUptoDate(ByVal g As Graphics, ByVal iWidth As Int32)
        EnsureRenderer()
        If Not m_renderer Is Nothing AndAlso ShouldRenerableBeUpdated() Then
            UpdateRenderableDataFromValue_try(g, iWidth)
            m_bRenderDataOutOfDate = False
        End If
    End Sub
    Public Overridable Sub Paint(ByVal c As CColumn, ByVal bSelected As Boolean, ByVal iRow As Integer, ByVal sz As Size, ByVal p As Point, ByVal g As Graphics, ByVal RenderInfo As CRenderInfo)

        ' Static locals are created once and reused by every call on every item, which avoids
        ' allocating drawing objects for each paint.
        Static s_brBk As New SolidBrush(Color.Black), s_rgn As New Region, s_rectDst As New Rectangle, s_rect As New Rectangle, s_pth As New System.Drawing.Drawing2D.GraphicsPath, s_sf As New StringFormat, s_pen1 As New Pen(Color.Green, 1), s_pen2 As New Pen(Color.Blue, 1), s_ppp As New Point
        EnsureRenderValueUptoDate(g, sz.Width)
        RenderInfo.ClearFlags()
        s_rectDst.X = p.X
        s_rectDst.Y = p.Y
        s_rectDst.Width = sz.Width
        s_rectDst.Height = sz.Height
        s_rgn.MakeEmpty()
        s_rgn.Union(s_rectDst)
        ' Intersecting the clip with the cell rectangle keeps the background and content inside
        ' this cell.
        g.SetClip(s_rgn, Drawing2D.CombineMode.Intersect)
        RenderInfo.p_ForeColor = Color.Black
        RenderInfo.p_BackColor = m_colParent.p_iCellBkColor

        ' A selected cell gets the Selected flag and the ActiveCaption background only while the
        ' parent is active. Otherwise it is painted with the column background.
        If bSelected Then
            If m_colParent.m_pnl.p_parent.p_bIsActive Then
                RenderInfo.SetFlags(ERenderFlags.Selected)
                s_brBk.Color = SystemColors.ActiveCaption
            Else
                s_brBk.Color = m_colParent.p_iCellBkColor
            End If
        Else
            s_brBk.Color = Me.p_iCellBkColor
        End If

        g.FillRectangle(s_brBk, s_rectDst)

        ' Content is drawn inside the margins. Example: p (10,20), size 100x18 and margins left 4,
        ' right 4, top 2, bottom 2 give a rectangle at (14,22) of size 92x14.
        If Not m_renderer Is Nothing AndAlso m_renderer.p_bIsEmpty = False Then

            s_rect.X = p.X + Me.m_colParent.p_iCellLeftMargin
            s_rect.Y = p.Y + Me.m_colParent.p_iCellTopMargin
            s_rect.Width = sz.Width - (Me.m_colParent.p_iCellLeftMargin + m_colParent.p_iCellRightMargin)
            s_rect.Height = sz.Height - (Me.m_colParent.p_iCellTopMargin + m_colParent.p_iCellBottomMargin)

            s_rgn.MakeEmpty()
            s_rgn.Union(s_rect)
            g.SetClip(s_rgn, Drawing2D.CombineMode.Intersect)

            s_ppp.X = s_rect.X
            s_ppp.Y = s_rect.Y
            m_renderer.Rennder(g, s_ppp, s_rect.Size, RenderInfo)

        End If

    End Sub

    ''' <summary>
    ''' Converts the raw value with the formatter and environment. On OK it hands the data to the
    ''' renderer at the width inside the margins and signals a display update. On failure the
    ''' renderer is left unchanged and the code is returned.
    ''' </summary>
    Friend Function UpdateRenderableDataFromValue_try(ByVal g As Graphics, ByVal w As Integer) As IXTETO.general.ETryOpenResult
        Dim eTry As IXTETO.general.ETryOpenResult = IXTETO.general.ETryOpenResult.OK
        Dim dv As Object
        eTry = Me.m_colParent.p_formatter.GetRenderableData_try(Me.m_value, Me.p_env, dv)
        If eTry = IXTETO.general.ETryOpenResult.OK Then
            Dim info As CRenderInfo = m_colParent.p_RenderInfo
            info.ClearFlags()
            m_renderer.SetData(dv, g, w - (Me.m_colParent.p_iCellLeftMargin + m_colParent.p_iCellRightMargin), info)
            Me.m_colParent.m_pnl.p_parent.SignalDisplayNeedsUpdating()
        End If
        Return eTry
    End Function

    ''' <summary>
    ''' Allways forces a refresh. IfValueDifferent refreshes on a changed value, and also
    ''' invalidates the panel. For an equal value it refreshes only if the formatter says its
    ''' renderable data can change on its own. Any other policy never refreshes. The value is stored
    ''' in every case. A refresh only marks the data stale; the conversion happens later, on the
    ''' next EnsureRenderValueUptoDate.
    ''' </summary>
    Friend Overridable Function SetValue_try(ByVal value As Object, ByVal RenderDataUpdatePolicy As ERenderDataUpdatePolicy) As IXTETO.general.ETryOpenResult
        Dim bUpdataRenderableData As Boolean = False
        Dim eTry As IXTETO.general.ETryOpenResult
        Dim eResult As IXTETO.general.ETryOpenResult = IXTETO.general.ETryOpenResult.OK

        bUpdataRenderableData = False
        Select Case RenderDataUpdatePolicy
            Case ERenderDataUpdatePolicy.Allways
                bUpdataRenderableData = True
            Case ERenderDataUpdatePolicy.IfValueDifferent
                If Me.m_colParent.p_formatter.IsSame(Me.m_value, value) Then
                    bUpdataRenderableData = Me.m_colParent.p_formatter.p_bRenderableDataMightChangeIndependantlyOfValue
                Else
                    bUpdataRenderableData = True
                    p_colParent.m_pnl.Invalidate()
                End If
        End Select
        Me.m_value = value
        If bUpdataRenderableData Then
            m_bRenderDataOutOfDate = True
            Me.m_colParent.m_pnl.p_parent.SignalDisplayNeedsUpdating()
        Else
            ' No refresh is needed, so the call reports OK.
            Return IXTETO.general.ETryOpenResult.OK
        End If
        Return eTry
    End Function

    ''' <summary>
    ''' Wraps the link text with this cell's column and row so the grid knows where the link came
    ''' from.
    ''' </summary>
    Private Sub m_renderer_Event_Link(ByVal sender As Object, ByVal e As IXTETO.general.CEventArgs_Link) Handles m_renderer.Event_Link
        Me.m_rowParent.m_gridParent.OnLink(New CEventArgs_LinkRequested(e.m_sLink, Me.m_colParent, Me.m_rowParent))
    End Sub
End Class

''' <summary>
''' Event data carrying the string supplied for a resized column.
''' </summary>
Friend Class CEventArgs_ColumnResized : Inherits EventArgs

    Friend Sub New(ByVal sCol As String)
        m_sCol = sCol
    End Sub

    Public m_sCol As String = Nothing
End Class
End Namespace
