Imports IXTETO.general
Imports IXTETO.UI_General
Imports TestScript

Namespace UI_Page
    ''' <summary>
    ''' Base control with a border and four margins. The edges (p_LeftEdge ... p_BottomEdge) are the
    ''' inside of the border plus the margins; the gaps are the room between them. The margins start
    ''' at zero, so DisplayRectangle is the whole control until a caller sets them. Window names,
    ''' macro acts, tooltip, context menu strip and positionable children are kept here.
    ''' </summary>
    Public Class CMargined
        Inherits Control
        Implements IWinName, IActor, ITearDown, IRender

        ''' <summary>
        ''' Sunk and Raised take a 2 px border width and are drawn with ControlPaint; None leaves
        ''' the width to SetBorder(iWidth, color).
        ''' </summary>
        Friend Enum E3dBorder
            None
            Sunk
            Raised
        End Enum

        ''' <summary>
        ''' Subclasses pass this to the help buttons they create, as WPropertyDesign does.
        ''' </summary>
        Friend m_store As IXTETO.Store.CStore
        ''' <summary>
        ''' Empty until SetWinName runs; the macro manager uses it as the key for registering,
        ''' unregistering and recording acts.
        ''' </summary>
        Protected m_sWinName As String
        ''' <summary>
        ''' Set before the base Dispose runs, so p_bIsDisposed already reads True while the base
        ''' class disposes children.
        ''' </summary>
        Protected m_bDisposed As Boolean = False

        Private m_Count As New CMarginedCount
        Private m_iLeftMargin As Integer = 0
        Private m_iTopMargin As Integer = 0
        Private m_iRightMargin As Integer = 0
        Private m_iBottomMargin As Integer = 0
        ''' <summary>
        ''' Counted once in each of the four edges; only SetBorder changes it, and both overloads
        ''' then reposition children.
        ''' </summary>
        Private m_iBorderWidth As Integer = 0
        Private m_colorBorder As Color = Color.Black
        ''' <summary>
        ''' When not None, Draw paints the 3D edge and ignores m_colorBorder.
        ''' </summary>
        Private m_3dBorder As E3dBorder = E3dBorder.None
        Private m_bPaintBackground As Boolean = False
        Private m_bRecordMouseActions As Boolean = True
        ''' <summary>
        ''' Follows OnEnter and OnLeave, unlike p_bIsFocused, which asks Windows Forms each time.
        ''' </summary>
        Private m_bEntered As Boolean = False
        Private m_DisplayStyle As EDisplayStyle = EDisplayStyle.Screen
        ''' <summary>
        ''' Created on first read of p_ToolTip, so it stays Nothing until something asks for it.
        ''' </summary>
        Private m_ToolTip As CToolTip
        Private m_ContextMenuStrip As IXTETO.UI_Commands.CContextMenuStrip
        ''' <summary>
        ''' Holds CPositionable entries; each is placed again whenever the margins, the border or
        ''' the size change.
        ''' </summary>
        Protected m_zPositionables As New Collection

        Public Sub New()
            MyBase.New()
            ' ResizeRedraw repaints the whole control on resize, which the border needs because
            ' Draw works from Width and Height; OptimizedDoubleBuffer paints through a buffer to
            ' cut flicker.
            SetStyle(ControlStyles.ResizeRedraw Or ControlStyles.OptimizedDoubleBuffer, True)
        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            m_bDisposed = True
            MyBase.Dispose(disposing)
        End Sub

        Friend ReadOnly Property p_bIsDisposed() As Boolean
            Get
                Return m_bDisposed
            End Get
        End Property

#Region "Margins and edges"
        Friend Overridable Property p_iLeftMargin() As Integer
            Get
                Return m_iLeftMargin
            End Get
            Set(ByVal Value As Integer)
                ' Each setter repositions and repaints, so setting four margins one by one does
                ' that work four times; SetAllMargins does it once.
                m_iLeftMargin = Value
                OnMarginsChanged()
            End Set
        End Property

        Friend Overridable Property p_iTopMargin() As Integer
            Get
                Return m_iTopMargin
            End Get
            Set(ByVal Value As Integer)
                m_iTopMargin = Value
                OnMarginsChanged()
            End Set
        End Property

        Friend Overridable Property p_iRightMargin() As Integer
            Get
                Return m_iRightMargin
            End Get
            Set(ByVal Value As Integer)
                m_iRightMargin = Value
                OnMarginsChanged()
            End Set
        End Property

        Friend Overridable Property p_iBottomMargin() As Integer
            Get
                Return m_iBottomMargin
            End Get
            Set(ByVal Value As Integer)
                m_iBottomMargin = Value
                OnMarginsChanged()
            End Set
        End Property

        Public Sub SetAllMargins(ByVal iMargin As Integer)
            ' Writes the fields directly, so overrides of the margin property setters are not
            ' called here.
            m_iLeftMargin = iMargin
            m_iTopMargin = iMargin
            m_iRightMargin = iMargin
            m_iBottomMargin = iMargin
            OnMarginsChanged()
        End Sub

        ''' <summary>
        ''' Overrides should call this base version, or positionables will stay at their old places
        ''' after margin and border changes.
        ''' </summary>
        Protected Overridable Sub OnMarginsChanged()
            PostionPositionables()
            Invalidate()
        End Sub

        Public ReadOnly Property p_LeftEdge() As Integer
            Get
                ' Reads the overridable margin property, not the field, so a subclass override of
                ' p_iLeftMargin moves this edge as well.
                Return m_iBorderWidth + p_iLeftMargin
            End Get
        End Property

        ''' <summary>
        ''' Overridable, so a subclass can move the top edge; p_VMarginGap and DisplayRectangle work
        ''' from the top margin itself instead.
        ''' </summary>
        Public Overridable ReadOnly Property p_TopEdge() As Integer
            Get
                Return m_iBorderWidth + p_iTopMargin
            End Get
        End Property

        Public ReadOnly Property p_RightEdge() As Integer
            Get
                ' For example, Width 200, border 1 and right margin 5 give 194.
                Return Width - m_iBorderWidth - p_iRightMargin
            End Get
        End Property

        Public ReadOnly Property p_BottomEdge() As Integer
            Get
                Return Height - m_iBorderWidth - p_iBottomMargin
            End Get
        End Property

        Public ReadOnly Property p_HGap() As Integer
            Get
                ' Goes negative when the border and margins are wider than the control, e.g. Width
                ' 10, border 2 and margins of 5 give 3 - 7 = -4.
                Return p_RightEdge - p_LeftEdge
            End Get
        End Property

        Public ReadOnly Property p_VGap() As Integer
            Get
                Return p_BottomEdge - p_TopEdge
            End Get
        End Property

        ''' <summary>
        ''' The vertical room between the top and bottom margins, whatever p_TopEdge is moved to.
        ''' </summary>
        Public ReadOnly Property p_VMarginGap() As Integer
            Get
                ' For example, Height 100, border 1 and margins of 4 give 95 - 5 = 90.
                Return p_BottomEdge - (m_iBorderWidth + p_iTopMargin)
            End Get
        End Property

        Public ReadOnly Property p_BottomGap() As Integer
            Get
                ' Works out to the border width plus the bottom margin.
                Return Height - p_BottomEdge
            End Get
        End Property

        Public ReadOnly Property p_VOverhead() As Integer
            Get
                ' With the default p_TopEdge this is twice the border plus the top and bottom
                ' margins, e.g. 1 + 1 + 4 + 4 = 10.
                Return Height - p_VGap
            End Get
        End Property

        Public ReadOnly Property p_rectMargin() As Rectangle
            Get
                ' Uses p_TopEdge and p_VGap, so it differs from DisplayRectangle when a subclass
                ' overrides p_TopEdge.
                Return New Rectangle(p_LeftEdge, p_TopEdge, p_HGap, p_VGap)
            End Get
        End Property

        Public ReadOnly Property p_rectBorder() As Rectangle
            Get
                ' Only the border is taken off here; the margins are ignored.
                Return New Rectangle(m_iBorderWidth, m_iBorderWidth, Width - 2 * m_iBorderWidth, Height - 2 * m_iBorderWidth)
            End Get
        End Property

        ''' <summary>
        ''' The room inside the border and margins; docked children fill this.
        ''' </summary>
        Public Overrides ReadOnly Property DisplayRectangle() As Rectangle
            Get
                ' Windows Forms lays out docked children in this rectangle, which is why
                ' c_cbTableType fills c_gbTableTypes in WPropertyDesign.
                Return New Rectangle(p_LeftEdge, m_iBorderWidth + p_iTopMargin, p_HGap, p_VMarginGap)
            End Get
        End Property
#End Region

#Region "Border and background"
        Friend Sub SetBorder(ByVal iWidth As Integer, ByVal colorBorder As Color)
            ' Clears any 3D style so that the plain line border of this width and colour is what
            ' Draw paints.
            m_3dBorder = E3dBorder.None
            m_iBorderWidth = iWidth
            m_colorBorder = colorBorder
            OnMarginsChanged()
        End Sub

        Friend Sub SetBorder(ByVal Border3d As E3dBorder)
            m_3dBorder = Border3d
            ' Any 3D style keeps 2 px for its edge, so the edges move in by 2 on every side.
            If Border3d = E3dBorder.None Then
                m_iBorderWidth = 0
            Else
                m_iBorderWidth = 2
            End If
            OnMarginsChanged()
        End Sub

        Public Overridable Property p_colorBorder() As Color
            Get
                Return m_colorBorder
            End Get
            Set(ByVal value As Color)
                m_colorBorder = value
                ' Only a repaint is needed, since colour does not move any edge.
                Invalidate()
            End Set
        End Property

        ''' <summary>
        ''' None takes the border away, FixedSingle gives a one-pixel line, Fixed3D a sunken edge.
        ''' </summary>
        Friend Overridable Property p_BorderStyle() As BorderStyle
            Get
                ' Raised also reads back as Fixed3D, and writing Fixed3D sets Sunk, so reading and
                ' writing this back turns a raised border sunken.
                If m_3dBorder <> E3dBorder.None Then Return BorderStyle.Fixed3D
                If m_iBorderWidth > 0 Then Return BorderStyle.FixedSingle
                Return BorderStyle.None
            End Get
            Set(ByVal Value As BorderStyle)
                Select Case Value
                    ' None and FixedSingle keep the current border colour.
                    Case BorderStyle.None : SetBorder(0, m_colorBorder)
                    Case BorderStyle.FixedSingle : SetBorder(1, m_colorBorder)
                    Case BorderStyle.Fixed3D : SetBorder(E3dBorder.Sunk)
                End Select
            End Set
        End Property

        ''' <summary>
        ''' When set, Rennder fills the control with BackColor before drawing it.
        ''' </summary>
        Friend Property p_bPaintBackground() As Boolean
            Get
                Return m_bPaintBackground
            End Get
            Set(ByVal Value As Boolean)
                m_bPaintBackground = Value
                Invalidate()
            End Set
        End Property

        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            MyBase.OnPaint(e)
            ' Draw runs after the base paint, so the border lies on top of whatever the base
            ' painted.
            Draw(e.Graphics)
        End Sub

        ''' <summary>
        ''' Draws the border. Overrides draw their own content after calling this.
        ''' </summary>
        Protected Overridable Sub Draw(ByVal g As Graphics)
            If m_3dBorder = E3dBorder.Sunk Then
                ControlPaint.DrawBorder3D(g, New Rectangle(0, 0, Width, Height), Border3DStyle.Sunken)
            ElseIf m_3dBorder = E3dBorder.Raised Then
                ControlPaint.DrawBorder3D(g, New Rectangle(0, 0, Width, Height), Border3DStyle.Raised)
            ElseIf m_iBorderWidth > 0 Then
                Using pn As New Pen(m_colorBorder)
                    ' Draws one 1 px rectangle per pixel of border width, stepping inward; a width
                    ' of 3 draws at insets 0, 1 and 2. The -1 is there because DrawRectangle
                    ' covers its right and bottom pixel lines too.
                    For i As Integer = 0 To m_iBorderWidth - 1
                        g.DrawRectangle(pn, i, i, Width - 1 - 2 * i, Height - 1 - 2 * i)
                    Next
                End Using
            End If
        End Sub

        Friend Sub ApplyLocationToGraphicsTransform(ByVal g As Graphics)
            ' Prepend applies the shift in this control's own coordinates, before the transform g
            ' already has.
            g.TranslateTransform(Location.X, Location.Y, Drawing2D.MatrixOrder.Prepend)
        End Sub

        Friend Sub UnApplyLocationToGraphicsTransform(ByVal g As Graphics)
            ' Undoes ApplyLocationToGraphicsTransform; the two must be called in pairs, or later
            ' drawing on g stays shifted.
            g.TranslateTransform(-Location.X, -Location.Y, Drawing2D.MatrixOrder.Prepend)
        End Sub

        ''' <summary>
        ''' Paints this control onto g (for printing), at its Location when offset is Location.
        ''' </summary>
        Friend Overridable Sub Rennder(ByVal g As Graphics, ByVal offset As EOffset) Implements IRender.Rennder
            ' Only this control's own Draw output is painted; children are not drawn here. The
            ' shift is undone only when it was applied.
            If offset = EOffset.Location Then ApplyLocationToGraphicsTransform(g)
            If m_bPaintBackground Then
                Using br As New SolidBrush(BackColor)
                    g.FillRectangle(br, 0, 0, Width, Height)
                End Using
            End If
            Draw(g)
            If offset = EOffset.Location Then UnApplyLocationToGraphicsTransform(g)
        End Sub

        Friend Overridable Property p_DisplayStyle() As EDisplayStyle
            Get
                Return m_DisplayStyle
            End Get
            Set(ByVal value As EDisplayStyle)
                ' Only stored here; no repaint or layout follows.
                m_DisplayStyle = value
            End Set
        End Property
#End Region

#Region "Layout"
        Friend Overridable Sub Reformat()
            ' The base version only places the positionables again.
            PostionPositionables()
        End Sub

        Friend Overridable ReadOnly Property p_AutoPosition() As EAutoPosition
            Get
                ' Subclasses override this to pick another placement.
                Return EAutoPosition.Centre
            End Get
        End Property

        Friend Sub PositionInsideMargins(ByVal c As Control)
            ' Fills the room inside the border and margins, the same as the Fill case of
            ' DoAutoPosition with both edges defaulted.
            c.Bounds = p_rectMargin
        End Sub

        ''' <summary>
        ''' Places c inside the margins, between iTop and iBottom (-1 takes the top or bottom edge).
        ''' </summary>
        Friend Sub DoAutoPosition(ByVal c As Control, ByVal AutoPosition As EAutoPosition, ByVal iBottom As Integer, ByVal iTop As Integer)
            ' Note that iBottom comes before iTop; -1 stands for the edge, so a real position of
            ' -1 cannot be passed.
            If c Is Nothing Then Exit Sub
            If iTop = -1 Then iTop = p_TopEdge
            If iBottom = -1 Then iBottom = p_BottomEdge
            Dim iVGap As Integer = iBottom - iTop
            Select Case AutoPosition
                Case EAutoPosition.TopLeft
                    c.Location = New Point(p_LeftEdge, iTop)
                Case EAutoPosition.Fill
                    c.Bounds = New Rectangle(p_LeftEdge, iTop, p_HGap, iVGap)
                Case EAutoPosition.Centre
                    ' CInt rounds halves to even; e.g. p_LeftEdge 5, p_HGap 100 and width 29 give
                    ' 5 + CInt(35.5) = 41. A control larger than the gap gets a negative offset
                    ' and overhangs both sides.
                    c.Location = New Point(p_LeftEdge + CInt((p_HGap - c.Width) / 2), iTop + CInt((iVGap - c.Height) / 2))
                Case EAutoPosition.VCenter
                    c.Location = New Point(p_LeftEdge, iTop + CInt((iVGap - c.Height) / 2))
                Case EAutoPosition.VTwoThirds
                    ' One third of the spare height goes above the control and two thirds below;
                    ' with a gap of 90 and height 30, the top is iTop + 20.
                    c.Location = New Point(p_LeftEdge + CInt((p_HGap - c.Width) / 2), iTop + CInt((iVGap - c.Height) / 3))
                Case EAutoPosition.HCenter
                    c.Location = New Point(p_LeftEdge + CInt((p_HGap - c.Width) / 2), iTop)
            End Select
        End Sub

        ''' <summary>
        ''' Puts c at iLeft, iTop and moves iTop below it by the gutter.
        ''' </summary>
        Friend Sub SetIncLocation(ByVal c As Control, ByVal iLeft As Integer, ByRef iTop As Integer, ByVal iGutter As Integer)
            c.Location = New Point(iLeft, iTop)
            ' For example, iTop 10, height 20 and gutter 4 leave iTop at 34 for the next control.
            iTop += c.Height + iGutter
        End Sub

        ''' <summary>
        ''' The y just below c.
        ''' </summary>
        Friend Function btm(ByVal c As Control) As Integer
            ' Gives the same value as c.Bottom.
            Return c.Top + c.Height
        End Function

        Friend Function RelLocation(ByVal c As Control, ByVal iXOffset As Integer, ByVal iYOffset As Integer) As Point
            ' The point lies iXOffset to the right of c and iYOffset below its top.
            Return New Point(c.Right + iXOffset, c.Top + iYOffset)
        End Function

        Friend Function AddNewPostionable(ByVal pos As CPositionable) As CPositionable
            m_zPositionables.Add(pos)
            ' Placed at once, so the control is right before any size or margin change occurs.
            PostionPositionable(pos)
            Return pos
        End Function

        Friend Sub PostionPositionables()
            Dim pos As CPositionable
            For Each pos In m_zPositionables
                PostionPositionable(pos)
            Next
        End Sub

        ''' <summary>
        ''' X is the origin plus the offset. Bottom origins count the offset upwards from the bottom
        ''' of the control being placed.
        ''' </summary>
        Private Sub PostionPositionable(ByVal pos As CPositionable)
            Dim c As Control = pos.m_control
            ' Starting from the current location means an origin that no case matches keeps that
            ' coordinate unchanged.
            Dim x As Integer = c.Left
            Dim y As Integer = c.Top
            Select Case pos.m_XOrigin
                Case EXOrigin.Left : x = pos.m_ptOffset.X
                Case EXOrigin.LeftMargin : x = p_LeftEdge + pos.m_ptOffset.X
                ' CInt rounds halves to even, so Width 101 gives 50 and Width 103 gives 52.
                Case EXOrigin.Middle : x = CInt(Width / 2) + pos.m_ptOffset.X
                Case EXOrigin.RightMargin : x = p_RightEdge + pos.m_ptOffset.X
                Case EXOrigin.Right : x = Width + pos.m_ptOffset.X
                Case EXOrigin.Right_3 : x = Width - 3 + pos.m_ptOffset.X
            End Select
            Select Case pos.m_yOrigin
                Case EYOrigin.Top : y = pos.m_ptOffset.Y
                Case EYOrigin.TopMargin : y = p_TopEdge + pos.m_ptOffset.Y
                Case EYOrigin.Middle : y = CInt(Height / 2) + pos.m_ptOffset.Y
                ' Bottom origins count up from the control's own bottom; e.g. Height 100, border
                ' 1, bottom margin 4, control height 20 and offset 5 give y = 95 - 20 - 5 = 70.
                Case EYOrigin.BottomMargin : y = p_BottomEdge - c.Height - pos.m_ptOffset.Y
                Case EYOrigin.Bottom : y = Height - c.Height - pos.m_ptOffset.Y
                Case EYOrigin.Bottom_3 : y = Height - 3 - c.Height - pos.m_ptOffset.Y
            End Select
            c.Location = New Point(x, y)
        End Sub

        Protected Overrides Sub OnSizeChanged(ByVal e As System.EventArgs)
            MyBase.OnSizeChanged(e)
            ' Right, middle and bottom origins depend on Width and Height, so every resize places
            ' the positionables again.
            PostionPositionables()
        End Sub
#End Region

#Region "Focus"
        Friend ReadOnly Property p_bIsEntered() As Boolean
            Get
                Return m_bEntered
            End Get
        End Property

        Friend ReadOnly Property p_bIsFocused() As Boolean
            Get
                ' True also when a child holds the focus.
                Return ContainsFocus
            End Get
        End Property

        Protected Overrides Sub OnEnter(ByVal e As System.EventArgs)
            ' Set before the base raises Enter, so Enter handlers already see True.
            m_bEntered = True
            MyBase.OnEnter(e)
        End Sub

        Protected Overrides Sub OnLeave(ByVal e As System.EventArgs)
            ' Cleared before the base raises Leave, so Leave handlers already see False.
            m_bEntered = False
            MyBase.OnLeave(e)
        End Sub
#End Region

#Region "ToolTip and context menu"
        ''' <summary>
        ''' Created on first use and reference-counted; DoTearDown releases it.
        ''' </summary>
        Friend ReadOnly Property p_ToolTip() As ToolTip
            Get
                ' Any read creates the tooltip and takes one reference; later reads return the
                ' same object without taking another.
                If m_ToolTip Is Nothing Then
                    m_ToolTip = New CToolTip
                    m_ToolTip.IncRef()
                End If
                Return m_ToolTip
            End Get
        End Property

        Friend Overridable Property p_ContextMenuStrip() As IXTETO.UI_Commands.CContextMenuStrip
            Get
                Return m_ContextMenuStrip
            End Get
            Set(ByVal value As IXTETO.UI_Commands.CContextMenuStrip)
                ' Both the tracked field and the base ContextMenuStrip are given the new value, so
                ' setting Nothing detaches the menu from the control too.
                IXTETO.UI_Commands.CContextMenuStrip.SetGeneralRef(m_ContextMenuStrip, value)
                ContextMenuStrip = value
            End Set
        End Property

        Public Overridable Sub DoTearDown() Implements ITearDown.DoTearDown
            If m_ToolTip IsNot Nothing Then
                ' Gives back the one reference taken when p_ToolTip first created the tooltip.
                CToolTip.DeRef(m_ToolTip)
            End If
            If m_ContextMenuStrip IsNot Nothing Then
                ' Goes through the property setter so the base ContextMenuStrip is cleared as well
                ' as the field.
                p_ContextMenuStrip = Nothing
            End If
        End Sub
#End Region

#Region "Window name and macro acts"
        Public ReadOnly Property p_sWinName() As String
            Get
                Return m_sWinName
            End Get
        End Property

        Public Overridable Sub SetWinName(ByVal sWinName As String) Implements IWinName.SetWinName
            ' The name is stored before registering, so acts recorded right after use it.
            m_sWinName = sWinName
            Macro.g_MacroManager.RegisterWindow(Me, m_sWinName)
        End Sub

        Public Overridable Sub ClearWinName() Implements IWinName.ClearWinName
            ' Unregisters by the current name; m_sWinName itself stays set.
            Macro.g_MacroManager.UnRegisterWindow(m_sWinName)
        End Sub

        ''' <summary>
        ''' With False, mouse downs and ups are not recorded as acts; the control records its own.
        ''' </summary>
        Friend Sub SetMouseActionRecordingState(ByVal bRecord As Boolean)
            ' Both OnMouseDown and OnMouseUp check this flag before recording.
            m_bRecordMouseActions = bRecord
        End Sub

        Friend Sub RecordMacroClick()
            ' For subclasses that record their own clicks, under this control's window name.
            Macro.g_MacroManager.AddActorAct(m_sWinName, Macro.k_sActId_Click)
        End Sub

        Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
            If m_bRecordMouseActions Then
                ' Recorded before the base raises MouseDown, so the act comes before anything the
                ' handlers record.
                Macro.g_MacroManager.AddActorAct(m_sWinName, Macro.k_sActId_MouseDown, New CActArg_Mouse(e))
            End If
            MyBase.OnMouseDown(e)
        End Sub

        Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
            If m_bRecordMouseActions Then
                Macro.g_MacroManager.AddActorAct(m_sWinName, Macro.k_sActId_MouseUp, New CActArg_Mouse(e))
            End If
            MyBase.OnMouseUp(e)
        End Sub

        ''' <summary>
        ''' Replays a recorded act. Returns "" when done, else a message naming the act.
        ''' </summary>
        Friend Overridable Function DoAct(ByVal idAct As String, ByVal arg As CActArg, ByRef bufferAck As Byte()) As String Implements IActor.DoAct
            ' The mouse acts cast arg to CActArg_Mouse, so a different argument type throws
            ' InvalidCastException; bufferAck is not touched here.
            Dim sErr As String = ""
            Select Case idAct
                Case Macro.k_sActId_MouseDown
                    OnMouseDown(CType(arg, CActArg_Mouse).m_e)
                Case Macro.k_sActId_MouseUp
                    OnMouseUp(CType(arg, CActArg_Mouse).m_e)
                Case Macro.k_sActId_Click
                    OnClick(New System.EventArgs)
                Case Macro.k_sActId_Focus
                    modGeneral.FocusOn(Me)
                Case Else
                    ' Only an unknown act id gives a message; every act id matched above returns
                    ' "".
                    sErr = "Command '" & idAct & "' Not Recoginzed by '" & m_sWinName & "'"
            End Select
            Return sErr
        End Function
#End Region

    End Class
End Namespace
