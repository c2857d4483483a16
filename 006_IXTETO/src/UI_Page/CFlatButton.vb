' Draws a flat button whose colours track its state. Mouse handlers set mkbMouseOver, mkbDown and
' Capture. ReviewColors turns those flags, Enabled and mkbDim into BackColor and a border, and
' OnPaint draws centred text with optional bevel edges. The parent's back colour, captured in
' OnParentChanged, feeds the dimmed text and border colours. A press can record a "Focus" macro
' act, which DoAct replays.
Imports IXTETO.general.modGeneral
Imports IXTETO.Macro.Macro
Imports IXTETO.UI_Page
Imports IXTETO.Database.Database
Imports IXTETO.Types
Imports IXTETO.Store
Imports IXTETO.General
Imports TestScript

Namespace UI_Page
Friend Class CFlatButton : Inherits CMargined

    ''' <summary>
    ''' Width is the measured text width plus one font height of padding, and height is font height
    ''' plus 2, ignoring the vertical gutter. For example, 60 px of text in a 13 px font gives 73 ×
    ''' 15.
    ''' </summary>
    Public Sub ReformatToAutoSize()
        Dim g As Graphics
        g = CreateGraphics()
        If Not g Is Nothing Then
            Width = CInt(g.MeasureString(Text, Font, 10000).Width) + Font.Height
            Height = Font.Height + 2
            g.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' "Focus" replays the act that OnMouseDown records and returns an empty string; any other act
    ''' id goes to the base class.
    ''' </summary>
    Friend Overrides Function DoAct(ByVal idAct As String, ByVal arg As TestScript.CActArg, ByRef bufferAck As Byte()) As String
        DoAct = ""

        Select Case idAct
            Case "Focus" : FocusOn(Me)
            Case Else : DoAct = MyBase.DoAct(idAct, arg, bufferAck)
        End Select
    End Function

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
    ''' The parent's back colour is read only here, so later changes to it do not reach the dimmed
    ''' text and border colours.
    ''' </summary>
    Protected Overrides Sub OnParentChanged(ByVal e As System.EventArgs)
        MyBase.OnParentChanged(e)
        If Not Parent Is Nothing Then
            mkColorParent = Parent.BackColor
            ReviewColors()
            Invalidate()
        End If
    End Sub

    Public Property p_b3D() As Boolean
        Get
            Return mkb3D
        End Get
        Set(ByVal value As Boolean)
            If p_b3D = value Then
                Exit Property
            End If
            mkb3D = value
            Invalidate()
        End Set
    End Property

    Public Property p_bDim() As Boolean
        Get
            Return mkbDim
        End Get
        Set(ByVal value As Boolean)
            mkbDim = value
            ReviewColors()
            Invalidate()
        End Set
    End Property

    Public Property p_nDimnessFactor() As Double
        Get
            Return mkDimnessFactor
        End Get
        Set(ByVal Value As Double)
            mkDimnessFactor = Value
            ReviewColors()
            Invalidate()
        End Set
    End Property

    Private mkColorMouseOfText As Color = Color.FromArgb(255, 200, 200, 255)
    Private mkbDim As Boolean = True
    Private mkColorFace As Color = Color.Gray
    Private mkbMouseOver As Boolean = False
    Private mkb3D As Boolean = True
    Private mkbDown As Boolean = False
    Private mkColorParent As Color = Color.FromKnownColor(KnownColor.Control)
    Private mkDimnessFactor As Double = 0.8
    Private mkColorMouseDown As Color
    Private mkColorMouseOver As Color

    ''' <summary>
    ''' An idle dimmed button draws its text in Darken of the parent's colour by p_nDimnessFactor,
    ''' while hovered, captured or undimmed ones use ForeColor. A disabled one darkens BackColor,
    ''' which ReviewColors has set to the parent's.
    ''' </summary>
    Public ReadOnly Property p_colorRender_Fore() As Color
        Get
            If Enabled Then
                If mkbMouseOver Then
                    Return ForeColor 'Mouse over
                ElseIf Capture Then
                    Return ForeColor
                ElseIf mkbDim Then
                    Return Darken(mkColorParent, p_nDimnessFactor)
                Else
                    Return ForeColor
                End If
            Else
                Return Darken(BackColor, 0.5)
            End If
        End Get
    End Property

    ''' <summary>
    ''' The priority is hover (pressed or not), then capture with the pointer outside, then dimmed,
    ''' then the face colour. A disabled button copies its parent's back colour, or keeps its
    ''' BackColor if it has no parent. The border is reset on every call.
    ''' </summary>
    Private Sub ReviewColors(Optional ByVal bMouseOver As Boolean = False)

        If Enabled Then
            If mkbMouseOver Then
                If mkbDown Then
                    BackColor = mkColorMouseDown
                Else
                    BackColor = mkColorMouseOver
                End If
            ElseIf Capture Then  'Being dragged
                BackColor = mkColorMouseOver
            ElseIf mkbDim Then
                ' Color.Empty clears the control's own back colour, so WinForms falls back to the
                ' parent's and the idle button blends into its container.
                BackColor = Color.Empty
            Else
                BackColor = mkColorFace
            End If
        ElseIf Not Parent Is Nothing Then
            BackColor = Parent.BackColor
        End If

        SetBorder(1, Darken(mkColorParent, p_nDimnessFactor))
    End Sub

    Public Sub ReviewBasedOnFont()
        Height = Font.Height + 2 + mkiVerticalGutter
    End Sub

    Protected Overrides Sub OnFontChanged(ByVal e As EventArgs)
        ' Height changes before the base raises FontChanged, so handlers already see the new
        ' height.
        ReviewBasedOnFont()
        MyBase.OnFontChanged(e)
    End Sub

    Private mkiVerticalGutter As Integer

    Public Sub New(ByVal sText As String, ByVal f As Font, ByVal colorFace As Color, ByVal iWidth As Integer, Optional ByVal sToolTip As String = "", Optional ByVal iVerticalGutter As Integer = 0)
        ' Assigning Font after the other constructor raises OnFontChanged, which recomputes the
        ' height for this font with the same gutter.
        Me.New(sText, colorFace, iWidth, sToolTip, iVerticalGutter)
        Font = f
    End Sub

    Public Sub New(ByVal sText As String, ByVal colorFace As Color, ByVal iWidth As Integer, Optional ByVal sToolTip As String = "", Optional ByVal iVerticalGutter As Integer = 0)
        Text = sText
        SetAllMargins(0)
        Width = iWidth
        mkColorFace = colorFace
        SetBorder(1, Brighten(colorFace, 0.8))

        ' Both colours come from the same call, so pressed and hover differ only in the bevel
        ' direction OnPaint draws.
        mkColorMouseDown = Brighten(colorFace, 0.2)
        mkColorMouseOver = Brighten(colorFace, 0.2)
        mkiVerticalGutter = iVerticalGutter
        ReviewBasedOnFont()
        ReviewColors()
        p_bPaintBackground = True

        SetStyle(ControlStyles.StandardDoubleClick, False)
        ' A disabled button takes its parent's back colour, which may be transparent.
        SetStyle(ControlStyles.SupportsTransparentBackColor, True)

        If sToolTip <> "" Then
            p_ToolTip.ToolTipTitle = sText
            p_ToolTip.ShowAlways = True
            p_ToolTip.SetToolTip(Me, sToolTip)
        End If
    End Sub

    ''' <summary>
    ''' The gutter stays 0, and NoBackGround turns background painting back off after the main
    ''' constructor has turned it on.
    ''' </summary>
    Public Sub New(ByVal sText As String, ByVal colorFace As Color, ByVal iWidth As Integer, ByVal sToolTip As String, ByVal FlatButtonFlags As EFlatButtonFlags)
        Me.New(sText, colorFace, iWidth, sToolTip)
        If (FlatButtonFlags And EFlatButtonFlags.NoBackGround) <> 0 Then
            p_bPaintBackground = False
        End If
    End Sub

    Protected Overrides Sub OnEnabledChanged(ByVal e As System.EventArgs)
        MyBase.OnEnabledChanged(e)
        ReviewColors()
    End Sub

    ''' <summary>
    ''' Together with p_b3D, this decides whether OnPaint draws the bevel.
    ''' </summary>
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

    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        MyBase.OnPaint(e)
        Dim sz As SizeF = New SizeF(1000, 1000)
        sz = e.Graphics.MeasureString(Text, Font, sz)

        ' For example, Height 20 and a text height of 15 give (20 − 15) / 2 = 2.5, which CInt
        ' rounds to even, 2, before the correction is added.
        Dim iTopOffset As Integer = CInt((Height - sz.Height) / 2) + (mkiVOffsetCorrection)
        Dim iLeftOffset As Integer = CInt((Width - sz.Width) / 2) + (mkiHOffsetCorrection)

        Using br As New SolidBrush(p_colorRender_Fore)
            e.Graphics.DrawString(Text, Font, br, iLeftOffset, iTopOffset)
        End Using

        ' When up, the top and left edges are lighter and the bottom and right darker, so the
        ' button looks raised; when down, the pens swap. Width − 1 and Height − 1 keep the edges
        ' inside the control.
        If p_bForward And p_b3D Then
            Dim pn1 As Pen = New Pen(Darken(BackColor, 0.4))
            Dim pn2 As Pen = New Pen(Lighten(BackColor, 0.8))
            Dim iRight As Integer = Width - 1
            Dim iBottom As Integer = Height - 1
            If mkbDown Then
                e.Graphics.DrawLine(pn1, 0, iBottom, 0, 0)
                e.Graphics.DrawLine(pn1, 0, 0, iRight, 0)
                e.Graphics.DrawLine(pn2, iRight, 0, iRight, iBottom)
                e.Graphics.DrawLine(pn2, iRight, iBottom, 0, iBottom)
            Else
                e.Graphics.DrawLine(pn2, 0, iBottom, 0, 0)
                e.Graphics.DrawLine(pn2, 0, 0, iRight, 0)
                e.Graphics.DrawLine(pn1, iRight, 0, iRight, iBottom)
                e.Graphics.DrawLine(pn1, iRight, iBottom, 0, iBottom)
            End If
            pn1.Dispose()
            pn2.Dispose()
        End If
    End Sub

    Protected Overrides Sub OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs)
        MyBase.OnMouseDown(e)
        ' Base handlers may dispose the button, and in that case nothing more is touched.
        If m_bDisposed Then
            Exit Sub
        End If

        Dim bProceed As Boolean = True
        ' The focus act is recorded before focusing. If FocusOn returns False, no capture or
        ' pressed state is set, though colours are still reviewed.
        If p_bTakesFocus Then
            g_MacroManager.AddActorAct(p_sWinName, "Focus", New CActArg_Text(Text))
            bProceed = FocusOn(Me)
        End If
        If bProceed Then
            ' Capture keeps mouse events coming after the pointer leaves, which ReviewColors'
            ' Capture branch relies on.
            Capture = True
            mkbDown = True
        End If
        ReviewColors()
        Refresh()
    End Sub

    Protected Overrides Sub OnMouseMove(ByVal e As System.Windows.Forms.MouseEventArgs)
        MyBase.OnMouseMove(e)
    End Sub

    Protected Overrides Sub OnMouseUp(ByVal e As System.Windows.Forms.MouseEventArgs)
        MyBase.OnMouseUp(e)
        Capture = False
        ' ReviewColors runs while mkbDown is still True; the down and hover colours are identical,
        ' so the result is the same.
        ReviewColors()
        mkbDown = False
        Refresh()
    End Sub

    Protected Overrides Sub OnMouseEnter(ByVal e As EventArgs)
        MyBase.OnMouseEnter(e)
        mkbMouseOver = True
        ReviewColors()
        Refresh()
    End Sub

    Protected Overrides Sub OnMouseLeave(ByVal e As EventArgs)
        MyBase.OnMouseLeave(e)
        mkbMouseOver = False
        ReviewColors()
        Refresh()
    End Sub

End Class
End Namespace
