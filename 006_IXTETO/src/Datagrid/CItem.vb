' Holds one grid cell's value and a renderer from its column's formatter that turns the value into
' something drawable. The renderer is created lazily. EnsureRenderValueUptoDate first calls
' EnsureRenderer, then asks the formatter to convert the value into renderable data, and hands
' that data to the renderer sized to the column width minus the margins. Paint, the text
' properties, the height calculation and the mouse handlers all work through the renderer and the
' cell's column and row parents, so SetParentColAndRow must run first; it also discards any
' existing renderer. SetValue_try stores new values and flags the display when the renderable form
' may have changed.
Namespace Datagrid
Partial Friend MustInherit Class CItem 'represents the contents of one cell
    '-----------------------------------------------------------------------------------------
    '    Renderer
    '-----------------------------------------------------------------------------------------
    Protected WithEvents m_renderer As IXTETO.general.IRenderer 'the actual displayed format
    ''' <summary>
    ''' Row that owns this cell, set only through SetParentColAndRow; it supplies position, height,
    ''' the environment, and the grid that creates Graphics objects and receives links.
    ''' </summary>
    Protected m_rowParent As CRow

    ''' <summary>
    ''' Storage of the raw value is left to derived classes, and everything here reads and writes it
    ''' through this property.
    ''' </summary>
    Public MustOverride Property m_value() As Object 'must override with a public of the same name

    Public Sub EnsureRenderer()
        ' A renderer is built only when none exists, so an existing renderer keeps its data until
        ' ClearRenderer drops it.
        If m_renderer Is Nothing Then ResetRenderer()
    End Sub
    Public Overridable Sub OnRendererCleared()
    End Sub
    Public Sub ClearRenderer()
        ' Dropping the renderer makes the next EnsureRenderer fetch a fresh one from the column's
        ' formatter; derived classes are told through OnRendererCleared.
        m_renderer = Nothing
        OnRendererCleared()
    End Sub


    Public Overridable Sub OnRendererReset()
    End Sub
    Friend Sub ResetRenderer()
        ' Without a column or formatter the renderer stays Nothing and OnRendererReset is not
        ' raised, so callers must cope with a missing renderer.
        If Not m_colParent Is Nothing AndAlso Not m_colParent.p_formatter Is Nothing Then
            m_renderer = m_colParent.p_formatter.GetRenderer()
            OnRendererReset()
        End If
    End Sub


    '-----------------------------------------------------------------------------------------
    '    Text Value
    '-----------------------------------------------------------------------------------------
    Friend ReadOnly Property p_StringDisplayValue() As String
        'what would be displayed on the screen
        Get
            ' Text is produced only when the panel holds a Graphics object, which bringing the
            ' render data up to date needs; otherwise the empty string is returned.
            If Not m_colParent.m_pnl.m_graphics Is Nothing Then
                EnsureRenderValueUptoDate(m_colParent.m_pnl.m_graphics, m_colParent.p_iWidth(IXTETO.Datagrid.CColumn.EWidthType.Aparrant))
                If Not m_renderer Is Nothing Then
                    Return m_renderer.GetSingleLineStraightTextVersion

                End If
            End If
            Return ""
        End Get
    End Property
    '-----------------------------------------------------------------------------------------
    '    Value
    '-----------------------------------------------------------------------------------------
    Public Sub Test_Validate(ByVal value As Object)
        ' Check-only routine: it converts the given value with the column's formatter and asserts
        ' that the renderer already holds equivalent data, without changing any state.
        IXTETO.general.modGeneral.gAssert(Not m_value Is Nothing, "")
        Dim r As IXTETO.general.ETryOpenResult
        Dim data As Object
        r = m_colParent.p_formatter.GetRenderableData_try(value, p_env, data)
        If Not m_renderer Is Nothing Then
            IXTETO.general.modGeneral.gAssert(m_renderer.IsRenderableValueTheSame(data), "")
        End If
    End Sub

    '-----------------------------------------------------------------------------------------
    '    RenderInfo
    '-----------------------------------------------------------------------------------------
    Private ReadOnly Property p_RenderInfo() As IXTETO.general.CRenderInfo
        Get
            ' Render info comes from the column, so every cell in a column clears and sets the
            ' same flags object.
            If Not Me.m_colParent Is Nothing Then
                Return m_colParent.p_RenderInfo()
            Else
                IXTETO.general.modGeneral.gStop()
                Return Nothing
            End If
        End Get
    End Property


    '-----------------------------------------------------------------------------------------
    '    Get
    '-----------------------------------------------------------------------------------------
    Friend Sub GetDataTopLeft(ByRef p As Point)
        ' Data coordinates: X is the column's rendered left edge and Y is the row's top within the
        ' data.
        p.X = m_colParent.m_iRenderedLeft
        p.Y = Me.m_rowParent.p_idatayTop
    End Sub
    Friend Sub GetTopLeft(ByRef p As Point)
        GetDataTopLeft(p)
        ' Subtracting the grid's data top-left gives a position relative to the visible data area,
        ' e.g. data X 300 with an origin X of 100 gives 200.
        p.X = p.X - m_rowParent.m_gridParent.p_iMDataTopLeftX
        p.Y = p.Y - m_rowParent.m_gridParent.p_iDataTopLeftY
    End Sub
    ''' <summary>
    ''' Fills s with the column's apparent width and the row height and also returns it; margins are
    ''' not removed here.
    ''' </summary>
    Friend Function GetSize(ByRef s As Size) As Size
        s.Width = m_colParent.p_iWidth(IXTETO.Datagrid.CColumn.EWidthType.Aparrant)
        s.Height = m_rowParent.m_iHeight
        Return s
    End Function

    '------------------------------------------------------------------------------
    '   Event handlers
    '------------------------------------------------------------------------------
    Friend Overridable Function OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs) As Boolean
        ' Flags are cleared before each mouse call so the renderer sees no state left over from a
        ' previous paint or event.
        Me.p_RenderInfo.ClearFlags()
        ' Mouse handlers pass a cell-local origin of (0,0) and the full cell size with margins
        ' included. Each call creates a new Graphics from the grid and disposes it.
        Dim p As New Point(0, 0)
        Dim s As New Size
        GetSize(s)
        ' With no renderer the event is reported as not handled, before any Graphics is created.
        If m_renderer Is Nothing Then Return False
        Using g As Graphics = m_rowParent.m_gridParent.CreateGraphics()
            Return m_renderer.OnMouseDown(e, g, p, s, p_RenderInfo)
        End Using
    End Function
    Friend Overridable Function OnMouseMove(ByVal e As IXTETO.general.CMouseState) As Windows.Forms.Cursor
        Me.p_RenderInfo.ClearFlags()
        Dim p As New Point(0, 0)
        Dim s As New Size
        GetSize(s)
        If Not m_renderer Is Nothing Then
            Using g As Graphics = m_rowParent.m_gridParent.CreateGraphics()
                Return m_renderer.OnMouseMove(e, g, p, s, Me.p_RenderInfo)
            End Using
        End If

        ' The default cursor is returned when no renderer exists to choose one.
        Return Cursors.Default
    End Function
    Friend Overridable Function OnMouseUp(ByVal e As System.Windows.Forms.MouseEventArgs) As Windows.Forms.Cursor
        Me.p_RenderInfo.ClearFlags()
        Dim p As New Point(0, 0)
        Dim s As New Size
        GetSize(s)

        If Not m_renderer Is Nothing Then
            Using g As Graphics = m_rowParent.m_gridParent.CreateGraphics()
                Return m_renderer.OnMouseUp(e, g, p, s, Me.p_RenderInfo)
            End Using
        End If
        Return Cursors.Default
    End Function

    '------------------------------------------------------------------------------
    '   Properties etc
    '------------------------------------------------------------------------------
    Friend ReadOnly Property p_dt() As IXTETO.calc.EDataType
        Get
            ' The data type is derived from the current value on each read, not stored.
            Return IXTETO.calc.modCalc.gGetDataType(Me.m_value)
        End Get
    End Property
    Friend ReadOnly Property p_value() As Object
        Get
            Return m_value
        End Get
    End Property
    ''' <summary>
    ''' Same computation as p_StringDisplayValue: refresh the render data at the column's apparent
    ''' width and return the renderer's single-line text, or the empty string when there is no
    ''' Graphics or renderer.
    ''' </summary>
    Friend ReadOnly Property p_TextValue() As String
        Get
            If Not m_colParent.m_pnl.m_graphics Is Nothing Then
                EnsureRenderValueUptoDate(m_colParent.m_pnl.m_graphics, m_colParent.p_iWidth(IXTETO.Datagrid.CColumn.EWidthType.Aparrant))
                If Not m_renderer Is Nothing Then
                    Return m_renderer.GetSingleLineStraightTextVersion()
                End If
            End If
            Return ""
        End Get
    End Property

    ''' <summary>
    ''' The base version always succeeds with the stored value and ignores ua, leaving it to
    ''' overrides.
    ''' </summary>
    Friend Overridable Function Prop_GetValue_try(ByRef Value As Object, ByVal ua As IXTETO.calc.CUpdateArgs) As IXTETO.general.ETryOpenResult
        Value = p_value
        Return IXTETO.general.ETryOpenResult.OK
    End Function

    Public Overridable ReadOnly Property p_env() As IXTETO.calc.IEnv
        Get
            ' The environment comes from the row's data grid and is passed to the formatter when
            ' it converts the value.
            Return m_rowParent.p_DataGridParent.p_env
        End Get
    End Property

    '-----------------------------------------------------------------------------------------
    '    Set/Get cell value
    '-----------------------------------------------------------------------------------------
    Friend Sub SetValueUnformatted(ByVal value As Object)
        ' Stores the value without touching the renderer or signalling the display, so the render
        ' data stays stale until EnsureRenderValueUptoDate runs.
        m_value = value
    End Sub

    '------------------------------------------------------------------------------
    '   PreferedHeight
    '------------------------------------------------------------------------------
    Friend Sub CalculatePreferedHeight(ByVal g As System.Drawing.Graphics, ByVal w As Integer)
        ' The renderer gets the width inside the left and right margins, e.g. w 100 with margins 4
        ' and 4 gives 92.
        If Not m_renderer Is Nothing Then m_renderer.CalculatePreferedHeight(g, w - (m_colParent.p_iCellLeftMargin + m_colParent.p_iCellRightMargin), p_RenderInfo)
    End Sub
    Friend ReadOnly Property p_iPreferredHieght(ByVal RecalcNow As ERecalcNow) As Integer
        Get
            ' Zero is returned for a missing column, a minimized column or no renderer.
            Dim r As Integer = 0
            If Not m_colParent Is Nothing AndAlso Not m_colParent.p_bIsMinized AndAlso Not m_renderer Is Nothing Then
                ' Recalculation happens only on request and only when the panel supplies both
                ' Graphics and render info; otherwise the renderer's last computed height is used.
                If RecalcNow = ERecalcNow.Yes And Not m_colParent.m_pnl Is Nothing And Not m_renderer Is Nothing AndAlso (Not m_colParent.m_pnl.m_graphics Is Nothing And Not m_colParent.m_pnl.p_RenderInfo Is Nothing) Then
                    m_renderer.CalculatePreferedHeight(m_colParent.m_pnl.m_graphics, m_colParent.p_iWidth(IXTETO.Datagrid.CColumn.EWidthType.Aparrant) - (m_colParent.p_iCellLeftMargin + m_colParent.p_iCellRightMargin), m_colParent.m_pnl.p_RenderInfo)
                End If
                ' Vertical margins are added to the renderer's height, e.g. 20 plus a top margin
                ' of 2 and a bottom margin of 3 gives 25.
                r = m_renderer.p_iPreferredHeight + m_colParent.p_iCellTopMargin + m_colParent.p_iCellBottomMargin
            End If
            Return r
        End Get
    End Property

    '------------------------------------------------------------------------------
    '   Set ParentCol and Row
    '------------------------------------------------------------------------------
    Protected Overridable Sub Event_ParentAndRowSet()
    End Sub
    Friend Sub SetParentColAndRow(ByVal col As CColumn, ByVal row As CRow)
        m_colParent = col
        m_rowParent = row
        ' The renderer came from the previous column's formatter, so it is dropped and rebuilt
        ' lazily on the next update.
        ClearRenderer()
        Event_ParentAndRowSet()
    End Sub
    Friend ReadOnly Property p_colParent() As CColumn
        Get
            Return m_colParent
        End Get
    End Property
    ''' <summary>
    ''' The base colour is the column's; overrides can supply per-row colours, which Paint uses for
    ''' unselected cells.
    ''' </summary>
    Overridable ReadOnly Property p_iCellBkColor() As Color
        'row colours:
        'col when whole col is same colour, e.g. read only cols
        Get
            Return m_colParent.p_iCellBkColor
        End Get
    End Property

    '------------------------------------------------------------------------------
    '   Calculate Data to dispaly on screen
    '------------------------------------------------------------------------------
    Public Sub EnsureRenderValueUptoDate()
        ' Overload that measures with the panel's Graphics and the column's apparent width.
        EnsureRenderValueUptoDate(m_colParent.m_pnl.m_graphics, m_colParent.p_iWidth(IXTETO.Datagrid.CColumn.EWidthType.Aparrant))
    End Sub
    Public Overridable Function ShouldRenderableBeUpdated() As Boolean
        Return True
    End Function
    Public Overridable Sub OnRendererBroughtUptoDate()
    End Sub
    Public Overridable Sub EnsureRenderValueUptoDate(ByVal g As System.Drawing.Graphics, ByVal iWidth As Integer)
        EnsureRenderer()
        ' ShouldRenderableBeUpdated lets derived classes skip the conversion; the base always
        ' returns True, so each call re-runs the formatter.
        If Not m_renderer Is Nothing AndAlso ShouldRenderableBeUpdated() Then
            UpdateRenderableDataFromValue_try(g, iWidth)
            OnRendererBroughtUptoDate()
        End If
    End Sub


    '------------------------------------------------------------------------------
    '   Paint
    '------------------------------------------------------------------------------
    Public Overridable Sub Paint(ByVal c As CColumn, ByVal bSelected As Boolean, ByVal iRow As Integer, ByVal sz As Size, ByVal p As System.Drawing.Point, ByVal g As System.Drawing.Graphics, ByVal RenderInfo As IXTETO.general.CRenderInfo)
        'Setup static fields
        Static brBack As New SolidBrush(Color.Black)
        ' Static locals keep one set of drawing objects per cell instance across calls, so
        ' repeated paints reuse them instead of allocating new ones.
        Static rgnClip As New Region
        Static rcCell As New Rectangle
        Static rcData As New Rectangle
        Static pathCell As New Drawing2D.GraphicsPath
        Static sfCell As New System.Drawing.StringFormat
        Static penGreen As New Pen(Color.Green, 1)
        Static penBlue As New Pen(Color.Blue, 1)
        Static ptData As New System.Drawing.Point

        'Do Paint
        EnsureRenderValueUptoDate(g, sz.Width) 'make sure that the current display values are upto date

        'setup static structures
        RenderInfo.ClearFlags()

        ' The cell rectangle covers the whole cell including margins; Intersect narrows any clip
        ' already set on g rather than replacing it.
        rcCell.X = p.X : rcCell.Y = p.Y : rcCell.Width = sz.Width : rcCell.Height = sz.Height

        rgnClip.MakeEmpty()
        rgnClip.Union(rcCell)
        g.SetClip(rgnClip, Drawing2D.CombineMode.Intersect)

        RenderInfo.p_ForeColor = Color.Black
        RenderInfo.p_BackColor = Me.m_colParent.p_iCellBkColor
        '-------------- do back color --------------
        If bSelected Then
            ' Selected cells get the active-caption colour and the Selected flag only while the
            ' panel's parent is active; otherwise a selected cell shows the column background.
            If m_colParent.m_pnl.p_parent.p_bIsActive Then 'turn this on to use active selection colours
                RenderInfo.SetFlags(general.ERenderFlags.Selected)
                brBack.Color = SystemColors.ActiveCaption
            Else
                brBack.Color = m_colParent.p_iCellBkColor
            End If
        Else
            ' Unselected cells use the overridable colour, so derived cells can differ from their
            ' column.
            brBack.Color = p_iCellBkColor
        End If
        g.FillRectangle(brBack, rcCell)

        '--------------------------------------------
        If Not m_renderer Is Nothing AndAlso Not m_renderer.p_bIsEmpty Then
            ' The data area is the cell shrunk by all four margins, e.g. width 100 with left and
            ' right margins of 4 gives 92, starting 4 pixels in.
            rcData.X = p.X + m_colParent.p_iCellLeftMargin
            rcData.Y = p.Y + m_colParent.p_iCellTopMargin
            rcData.Width = sz.Width - (m_colParent.p_iCellLeftMargin + m_colParent.p_iCellRightMargin)
            rcData.Height = sz.Height - (m_colParent.p_iCellTopMargin + m_colParent.p_iCellBottomMargin)

            ' The clip is narrowed again to the data area so the renderer cannot draw into the
            ' margins.
            rgnClip.MakeEmpty()
            rgnClip.Union(rcData)
            g.SetClip(rgnClip, Drawing2D.CombineMode.Intersect)

            ptData.X = rcData.X
            ptData.Y = rcData.Y
            m_renderer.Rennder(g, ptData, rcData.Size, RenderInfo)
        End If
    End Sub

    '------------------------------------------------------------------------------
    '   GetRenderableData
    '------------------------------------------------------------------------------
    Friend Function UpdateRenderableDataFromValue_try(ByVal g As System.Drawing.Graphics, ByVal w As Integer) As IXTETO.general.ETryOpenResult
        Dim b As IXTETO.general.ETryOpenResult = IXTETO.general.ETryOpenResult.OK
        Dim data As Object
        ' The formatter converts the raw value into renderable data; on any result other than OK
        ' the renderer keeps its old data and no display update is signalled.
        b = m_colParent.p_formatter.GetRenderableData_try(m_value, p_env, data)
        If b = IXTETO.general.ETryOpenResult.OK Then
            Dim ri As IXTETO.general.CRenderInfo = m_colParent.p_RenderInfo
            ri.ClearFlags()
            ' The width passed excludes the horizontal margins, matching the space Paint gives the
            ' renderer.
            m_renderer.SetData(data, g, w - (m_colParent.p_iCellLeftMargin + m_colParent.p_iCellRightMargin), ri)
            m_colParent.m_pnl.p_parent.SignalDisplayNeedsUpdating()
        End If
        Return b
    End Function


    '------------------------------------------------------------------------------
    '   SetValue_try
    '       Updates value and refreshes the renderable data either always or only
    '       if different depending on Policy.
    '       Invalidates the panel if value is different.
    '------------------------------------------------------------------------------
    Friend Overridable Function SetValue_try(ByVal value As Object, ByVal RenderDataUpdatePolicy As ERenderDataUpdatePolicy) As IXTETO.general.ETryOpenResult
        Dim bDoRenderableDataUpdate As Boolean
        Dim r As IXTETO.general.ETryOpenResult
        Dim rtn As IXTETO.general.ETryOpenResult = IXTETO.general.ETryOpenResult.OK
        bDoRenderableDataUpdate = False
        'sets value if different unless AllwaysOn
        Select Case RenderDataUpdatePolicy
            Case ERenderDataUpdatePolicy.Allways
                bDoRenderableDataUpdate = True
            Case ERenderDataUpdatePolicy.IfValueDifferent
                ' Equality is judged by the formatter; an equal value still refreshes when the
                ' formatter says its renderable data can change independently of the value.
                If m_colParent.p_formatter.IsSame(m_value, value) Then 'only update value if different
                    'Value is the same, so only update if the renderable data may change on its own
                    bDoRenderableDataUpdate = m_colParent.p_formatter.p_bRenderableDataMightChangeIndependantlyOfValue
                Else
                    'value is defferent, so need to update display
                    bDoRenderableDataUpdate = True
                    ' The panel is invalidated only when the value really changed.
                    p_colParent.m_pnl.Invalidate()
                End If
        End Select
        ' The value is stored under every policy, even when it is equal to the old one.
        m_value = value 'even though same value the display may have to change
        If bDoRenderableDataUpdate Then
            ' The renderer is not updated here: derived classes learn through OnRenderOutOfDate
            ' and the display is flagged, so conversion waits for the next
            ' EnsureRenderValueUptoDate.
            OnRenderOutOfDate()
            Me.m_colParent.m_pnl.p_parent.SignalDisplayNeedsUpdating()
        Else
            Return IXTETO.general.ETryOpenResult.OK
        End If
        Return r
    End Function
    Public Overridable Sub OnRenderOutOfDate()
    End Sub

    '***************************
    'Menu Link requested
    '***************************
    Private Sub m_renderer_Event_Link(ByVal sender As Object, ByVal e As IXTETO.general.CEventArgs_Link) Handles m_renderer.Event_Link
        ' Links raised by the renderer are forwarded to the grid with this cell's column and row
        ' attached.
        m_rowParent.m_gridParent.OnLink(New IXTETO.Datagrid.CEventArgs_LinkRequested(e.m_sLink, m_colParent, m_rowParent))
    End Sub

End Class

End Namespace
