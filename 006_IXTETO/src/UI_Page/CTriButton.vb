' Draws a skinned button from three image pieces (left cap, stretched middle and right cap),
' tinted by the face colour through a colour matrix. Mouse handlers set mkbDown and mkbMouseOver
' and call Refresh. OnPaint turns those flags into a None, Over or Down image set and adds an
' untinted highlight layer when idle. A press can record a "Focus" macro act, which DoAct replays,
' and clicks are recorded in OnClick.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging

Imports System.Drawing
Imports System.Resources
Imports System.ComponentModel

Imports IXTETO.general.modGeneral
Imports IXTETO.Macro.Macro
Imports System.Windows.Forms
Imports TestScript
Imports IXTETO.Database.Database
Imports IXTETO.WinSupport.WinSupport
Imports IXTETO.General
Imports IXTETO.Types
Imports IXTETO.Store
Imports IXTETO.Translation
Imports IXTETO.Macro
Imports IXTETO.UI_Page

Namespace UI_Page
Partial Friend Class CTriButton : Inherits CMargined

    ''' <summary>
    ''' Holds one image per horizontal slice; DrawTri scales each one to the control's height.
    ''' </summary>
    Friend Structure STri
        Dim m_imgLeft As Image
        Dim m_imgMid As Image
        Dim m_imgRight As Image

        Sub New(ByVal imgLeft As Image, ByVal imgMid As Image, ByVal imgright As Image)
            m_imgLeft = imgLeft
            m_imgMid = imgMid
            m_imgRight = imgright
        End Sub
    End Structure

    ''' <summary>
    ''' Width becomes the measured text plus p_iWidthOverhead, leaving room for both end caps;
    ''' nothing changes if CreateGraphics returns Nothing.
    ''' </summary>
    Public Sub SetAutoWidth()
        Dim g As Graphics
        g = CreateGraphics()
        If Not g Is Nothing Then
            Width = CInt(g.MeasureString(Text, Font, 10000).Width) + p_iWidthOverhead
            g.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Estimates the width of the two caps from the pressed left piece's aspect ratio at the
    ''' current height. For example, Height 20 with a 12 × 24 image gives 2 × CInt(20 × 0.5) = 20.
    ''' Without the image it falls back to Height.
    ''' </summary>
    Public ReadOnly Property p_iWidthOverhead() As Integer
        Get
            Dim img As Image = My.Resources.Btn70_Down_Left
            If Not img Is Nothing Then
                Return 2 * CInt(Height * (img.Width / img.Height))
            End If
            Return Height
        End Get
    End Property

    ''' <summary>
    ''' "Focus" replays the act that OnMouseDown records; any other act id goes to the base class.
    ''' </summary>
    Friend Overrides Function DoAct(ByVal idAct As String, ByVal arg As CActArg, ByRef bufferAck As Byte()) As String
        DoAct = ""

        Select Case idAct
            Case "Focus" : FocusOn(Me)
            Case Else : DoAct = MyBase.DoAct(idAct, arg, bufferAck)
        End Select
    End Function

    Private mkColorMouseOfText As Color = Color.FromArgb(255, 200, 200, 255)
    Private mkbDim As Boolean = True
    Private mkColorFace As Color = Color.Gray
    Private mkbMouseOver As Boolean = False
    Private mkb3D As Boolean = True
    Private mkbDown As Boolean = False
    Private mkColorParent As Color = Color.FromKnownColor(KnownColor.Control)

    Private mkbTakesFocus As Boolean = False

    Public Property p_bTakesFocus() As Boolean
        Get
            Return mkbTakesFocus
        End Get
        Set(ByVal Value As Boolean)
            mkbTakesFocus = Value
        End Set
    End Property

    ''' <summary>
    ''' A disabled button paints with the parent's back colour through p_colorFace, so a new parent
    ''' needs a repaint.
    ''' </summary>
    Protected Overrides Sub OnParentChanged(ByVal e As System.EventArgs)
        MyBase.OnParentChanged(e)
        If Not Parent Is Nothing Then
            mkColorParent = Parent.BackColor
            Invalidate()
        End If
    End Sub

    Public Property p_bDim() As Boolean
        Get
            Return mkbDim
        End Get
        Set(ByVal value As Boolean)
            mkbDim = value
            Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' An enabled button always uses ForeColor; a disabled one darkens p_colorFace, which is then
    ''' the parent's back colour.
    ''' </summary>
    Public ReadOnly Property p_colorRender_Fore() As Color
        Get
            If Enabled Then
                If mkbMouseOver Then
                    Return ForeColor
                ElseIf Capture Then
                    Return ForeColor
                Else
                    Return ForeColor
                End If
            Else
                Return Darken(p_colorFace, 0.8)
            End If
        End Get
    End Property

    ''' <summary>
    ''' For example, a 13 px font with a 4 px gutter gives a height of 19.
    ''' </summary>
    Public Sub ReviewBasedOnFont()
        Height = Font.Height + 2 + mkiVerticalGutter
    End Sub

    Protected Overrides Sub OnFontChanged(ByVal e As EventArgs)
        ReviewBasedOnFont()
        MyBase.OnFontChanged(e)
    End Sub

    Private mkiVerticalGutter As Integer

    Public Sub New(ByVal sText As String, ByVal f As Font, ByVal colorFace As Color, ByVal iWidth As Integer, Optional ByVal sToolTip As String = "", Optional ByVal iVerticalGutter As Integer = 0)
        ' Setting Font afterwards raises OnFontChanged, so the height follows this font.
        Me.New(sText, colorFace, iWidth, sToolTip, iVerticalGutter)
        Font = f
    End Sub

    Public Sub New(ByVal sText As String, ByVal colorFace As Color, ByVal iWidth As Integer, Optional ByVal sToolTip As String = "", Optional ByVal iVerticalGutter As Integer = 0)
        Text = sText
        SetAllMargins(0)
        Width = iWidth
        mkColorFace = colorFace
        mkiVerticalGutter = iVerticalGutter
        ReviewBasedOnFont()

        SetStyle(ControlStyles.StandardDoubleClick, False)
        ' The control paints every pixel itself, double-buffered, and repaints on resize so the
        ' stretched middle piece is laid out again.
        SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw Or ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint, True)

        If sToolTip <> "" Then
            p_ToolTip.ToolTipTitle = sText
            p_ToolTip.ShowAlways = True
            p_ToolTip.SetToolTip(Me, sToolTip)
        End If
    End Sub

    ''' <summary>
    ''' Nothing needs recomputing here, because OnPaint reads Enabled directly for the tint and the
    ''' text colour.
    ''' </summary>
    Protected Overrides Sub OnEnabledChanged(ByVal e As System.EventArgs)
        MyBase.OnEnabledChanged(e)
    End Sub

    Public ReadOnly Property p_bForward() As Boolean
        Get
            Return (Not mkbDim) Or mkbMouseOver Or mkbDown
        End Get
    End Property

    Private mkiVOffsetCorrection As Integer = 0

    Public Property p_iVOffsetCorrection() As Integer
        Get
            Return mkiVOffsetCorrection
        End Get
        Set(ByVal Value As Integer)
            mkiVOffsetCorrection = Value
        End Set
    End Property

    Private mkiHOffsetCorrection As Integer = 0
    Public Property p_iHOffsetCorrection() As Integer
        Get
            Return mkiHOffsetCorrection
        End Get
        Set(ByVal Value As Integer)
            mkiHOffsetCorrection = Value
        End Set
    End Property

    ''' <summary>
    ''' When enabled this is the constructor's face colour; when disabled it is the parent's back
    ''' colour.
    ''' </summary>
    Public ReadOnly Property p_colorFace() As Color
        Get
            If Enabled Then
                Return mkColorFace
            ElseIf Not Parent Is Nothing Then
                Return Parent.BackColor
            End If
        End Get
    End Property

    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        Dim sz As SizeF = New SizeF(1000, 1000)
        sz = e.Graphics.MeasureString(Text, Font, sz)

        Dim iTopOffset As Integer = CInt((Height - sz.Height) / 2) + (mkiVOffsetCorrection)
        Dim iLeftOffset As Integer = CInt((Width - sz.Width) / 2) + (mkiHOffsetCorrection)
        ' The text shifts one pixel right and down only while the button is pressed with the
        ' pointer still over it.
        If mkbDown And mkbMouseOver Then
            iTopOffset += 1
            iLeftOffset += 1
        End If

        Dim screen As STri = New STri(My.Resources.Btn70_Left, My.Resources.Btn70_Mid, My.Resources.Btn70_Right)

        ' Pressed and over gives Down, pressed but dragged off gives Over, and hover without a
        ' press gives Over. Otherwise the state is None, which uses the default set built above.
        Dim eState As EGraphiState = EGraphiState.None
        If mkbDown Then
            If mkbMouseOver Then
                eState = EGraphiState.Down
            Else
                eState = EGraphiState.Over
            End If
        ElseIf Not mkbMouseOver Then
            eState = EGraphiState.None
        Else
            eState = EGraphiState.Over
        End If

        Select Case eState
            Case EGraphiState.Down
                screen = New STri(My.Resources.Btn70_Down_Left, My.Resources.Btn70_Down_Mid, My.Resources.Btn70_Down_Right)
            Case EGraphiState.Over
                screen = New STri(My.Resources.Btn70_Over_Left, My.Resources.Btn70_Over_Mid, My.Resources.Btn70_Over_Right)
        End Select

        Dim fAlpha As Single = 0
        If Enabled Then
            fAlpha = 1
        Else
            fAlpha = 0.6
        End If


        ' The matrix scales red, green and blue by the face colour's components and keeps alpha,
        ' so white skin pixels take the face colour. For example, a face of (255, 128, 0) keeps
        ' red, halves green to about 0.5 and removes blue.
        Dim Red As Single = p_colorFace.R / 255
        Dim Green As Single = p_colorFace.G / 255
        Dim Blue As Single = p_colorFace.B / 255

        Dim matrix As Single()()
        matrix = New Single()() { _
            New Single() {Red, 0, 0, 0, 0}, _
            New Single() {0, Green, 0, 0, 0}, _
            New Single() {0, 0, Blue, 0, 0}, _
            New Single() {0, 0, 0, 1, 0}, _
            New Single() {0, 0, 0, 0, 1}}

        Dim cm As New ColorMatrix(matrix)

        Dim attributes As New ImageAttributes
        attributes.SetColorMatrix(cm, ColorMatrixFlag.Default, ColorAdjustType.Bitmap)

        e.Graphics.CompositingMode = Drawing2D.CompositingMode.SourceOver


        DrawTri(e.Graphics, screen, attributes)
        ' The highlight pieces are drawn on top without attributes, so they stay untinted, and
        ' they appear only in the idle state.
        If eState = EGraphiState.None Then
            DrawTri(e.Graphics, New STri(My.Resources.Btn70_Hi_Left, My.Resources.Btn70_Hi_Mid, My.Resources.Btn70_Hi_Right), Nothing)
        End If

        attributes.Dispose()
        Using brushText As New SolidBrush(p_colorRender_Fore)
            e.Graphics.DrawString(Text, Font, brushText, iLeftOffset, iTopOffset)
        End Using

    End Sub

    ''' <summary>
    ''' Both caps keep their aspect ratio at the display height, with the right one anchored to the
    ''' right edge, and the middle stretches between them.
    ''' </summary>
    Public Sub DrawTri(ByVal g As Graphics, ByVal tri As STri, ByVal imgAttributes As ImageAttributes)
        Dim rcDisplay As Rectangle, rcLeft As Rectangle, rcMid As Rectangle, rcRight As Rectangle

        rcDisplay = DisplayRectangle

        rcLeft = New Rectangle(0, 0, rcDisplay.Height * (tri.m_imgLeft.Width / tri.m_imgLeft.Height), rcDisplay.Height)
        rcRight = New Rectangle(0, 0, rcDisplay.Height * (tri.m_imgRight.Width / tri.m_imgRight.Height), rcDisplay.Height)
        rcRight.X = rcDisplay.Width - rcRight.Width

        ' The middle is 4 px wider than the gap, so it overlaps the right cap, which is drawn last
        ' and covers it. For example, a display width of 100, a height of 20 and 10 × 20 caps put
        ' the middle at 10 with width 100 − 20 + 4 = 84, ending at 94 while the right cap starts
        ' at 90.
        rcMid = New Rectangle(rcLeft.Right, 0, rcDisplay.Width - (rcLeft.Width + rcRight.Width) + 4, rcDisplay.Height)

        g.DrawImage(tri.m_imgLeft, rcLeft, 0, 0, tri.m_imgLeft.Width, tri.m_imgLeft.Height, GraphicsUnit.Pixel, imgAttributes)
        g.DrawImage(tri.m_imgMid, rcMid, 0, 0, tri.m_imgMid.Width, tri.m_imgMid.Height, GraphicsUnit.Pixel, imgAttributes)
        g.DrawImage(tri.m_imgRight, rcRight, 0, 0, tri.m_imgRight.Width, tri.m_imgRight.Height, GraphicsUnit.Pixel, imgAttributes)


    End Sub

    Protected Overrides Sub OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs)
        MyBase.OnMouseDown(e)
        If m_bDisposed Then
            Exit Sub
        End If

        Dim bProceed As Boolean = True
        ' The focus act is recorded before focusing. If FocusOn returns False, capture and the
        ' pressed state are not set.
        If p_bTakesFocus Then
            g_MacroManager.AddActorAct(p_sWinName, "Focus", New CActArg_Text(Text))
            bProceed = FocusOn(Me)
        End If
        If bProceed Then
            ' Capture keeps the pressed state through a drag off the button, which OnPaint shows
            ' as Over.
            Capture = True
            mkbDown = True
        End If
        Refresh()
    End Sub

    Protected Overrides Sub OnMouseMove(ByVal e As System.Windows.Forms.MouseEventArgs)
        MyBase.OnMouseMove(e)
    End Sub

    ''' <summary>
    ''' The click is recorded before its handlers run, so a dialog that they open records its acts
    ''' after it; playback raises it again through DoAct's "Click".
    ''' </summary>
    Protected Overrides Sub OnClick(ByVal e As System.EventArgs)
        RecordMacroClick()
        MyBase.OnClick(e)
    End Sub

    Protected Overrides Sub OnMouseUp(ByVal e As System.Windows.Forms.MouseEventArgs)
        MyBase.OnMouseUp(e)
        Capture = False
        ' Releasing the mouse always clears capture and the pressed state, wherever the pointer
        ' is.
        mkbDown = False
        Refresh()
    End Sub

    Protected Overrides Sub OnMouseEnter(ByVal e As EventArgs)
        MyBase.OnMouseEnter(e)
        mkbMouseOver = True
        Refresh()
    End Sub

    Protected Overrides Sub OnMouseLeave(ByVal e As EventArgs)
        MyBase.OnMouseLeave(e)
        mkbMouseOver = False
        Refresh()
    End Sub

End Class

End Namespace
