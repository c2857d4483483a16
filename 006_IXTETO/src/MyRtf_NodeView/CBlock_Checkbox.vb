' Represents one checkbox as a square inline block, one font height wide. It supplies the
' surrounding line layout with its size, caret offsets and drawing. Its size comes from the CFont
' passed to the constructor. Render draws an empty box, or a box with a doubled X when the
' content's m_bState is set. Render then moves the caller's ByRef point past the block, so the
' next block on the line is drawn after it. The owning checkbox content is exposed through
' p_contentBound.
Namespace MyRtf_NodeView
Friend Class CBlock_Checkbox
    Implements IBlock
    ''' <summary>
    ''' Content object this block draws; Render reads its m_bState and p_contentBound hands it back
    ''' to callers.
    ''' </summary>
    Private m_CheckBox As IXTETO.Myrtf_NoteTree.CContent_CheckBox
    ''' <summary>
    ''' Font whose height gives the block's width, height and drop, and whose m_iScale picks the box
    ''' geometry in Render.
    ''' </summary>
    Private m_font As IXTETO.modRtf.CFont
    ''' <summary>
    ''' Set only by the constructor; p_bIsFirstOnLine reports it unchanged for the block's lifetime.
    ''' </summary>
    Private m_bFirstOnLine As Boolean = False
    Private m_bLastOnLine As Boolean = False
    Private m_LineInfo As CLineInfo

    Public ReadOnly Property p_scBottom() As Integer Implements MyRtf_NodeView.IBlock.p_scBottom
        Get
            ' The block always reports a bottom of 0; its vertical extent comes from p_scHeight
            ' and p_scDrop.
            p_scBottom = 0
        End Get
    End Property

    Public Property p_LineInfo() As MyRtf_NodeView.CLineInfo Implements MyRtf_NodeView.IBlock.p_LineInfo
        Get
            Return m_LineInfo
        End Get
        Set(ByVal Value As MyRtf_NodeView.CLineInfo)
            m_LineInfo = Value
        End Set
    End Property

    Public Function OnDblClik(ByVal MouseArgs As IXTETO.Myrtf_NoteTree.CMouseArgs) As Boolean Implements MyRtf_NodeView.IBlock.OnDblClik
        Return False

    End Function
    ''' <summary>
    ''' Drop equals the full font height, the same value as p_scHeight.
    ''' </summary>
    Public ReadOnly Property p_scDrop() As Integer Implements MyRtf_NodeView.IBlock.p_scDrop
        Get
            Return m_font.m_scFontHeight
        End Get
    End Property

    Public ReadOnly Property p_scHeight() As Integer Implements MyRtf_NodeView.IBlock.p_scHeight
        Get
            Return m_font.m_scFontHeight
        End Get
    End Property

    ''' <summary>
    ''' bFirstOnLine is fixed here, while the last-on-line flag is left False until the line builder
    ''' sets p_bIsLastOnLine.
    ''' </summary>
    Public Sub New(ByVal cb As IXTETO.Myrtf_NoteTree.CContent_CheckBox, ByVal font As IXTETO.modRtf.CFont, ByVal bFirstOnLine As Boolean)
        m_CheckBox = cb
        m_font = font
        m_bFirstOnLine = bFirstOnLine
    End Sub

    ''' <summary>
    ''' Snaps a horizontal offset inside the block to caret position 0 or 1. The split uses CInt of
    ''' half the font height, and CInt rounds halves to even. For height 14 the split is 7, so scAt
    ''' 7 gives 1 and scAt 6 gives 0. For height 13, 6.5 rounds to 6, so scAt 6 already gives 1.
    ''' </summary>
    Public Function GetBeFromScOffset(ByVal g As Graphics, ByVal scAt As Integer, ByVal DisplayStyle As IXTETO.UI_General.EDisplayStyle) As Integer Implements MyRtf_NodeView.IBlock.GetBeFromScOffset
        If scAt >= CInt(m_font.m_scFontHeight / 2) Then
            Return 1
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Inverse of GetBeFromScOffset: any positive caret position maps to the block's right edge,
    ''' and zero or negative maps to its left edge.
    ''' </summary>
    Public Function GetScOffsetFromBe(ByVal g As Graphics, ByVal beAt As Integer, ByVal DisplayStyle As IXTETO.UI_General.EDisplayStyle) As Integer Implements MyRtf_NodeView.IBlock.GetScOffsetFromBe

        If beAt > 0 Then
            Return m_font.m_scFontHeight
        Else
            Return 0
        End If
    End Function

    Public ReadOnly Property p_bChopped() As Boolean Implements MyRtf_NodeView.IBlock.p_bChopped
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property p_bIsFirstOnLine() As Boolean Implements MyRtf_NodeView.IBlock.p_bIsFirstOnLine
        Get
            Return m_bFirstOnLine
        End Get
    End Property

    Public Property p_bIsLastOnLine() As Boolean Implements MyRtf_NodeView.IBlock.p_bIsLastOnLine
        Get
            Return m_bLastOnLine
        End Get
        Set(ByVal Value As Boolean)
            m_bLastOnLine = Value
        End Set
    End Property

    ''' <summary>
    ''' Reports a fixed length of 2 whatever the checkbox state.
    ''' </summary>
    Public ReadOnly Property p_exactLen() As Integer Implements MyRtf_NodeView.IBlock.p_exactLen
        Get
            Return 2
        End Get
    End Property

    Public ReadOnly Property p_scWidth() As Integer Implements MyRtf_NodeView.IBlock.p_scWidth
        Get
            Return m_font.m_scFontHeight
        End Get
    End Property

    ''' <summary>
    ''' Colours are chosen before drawing. A highlighted background switches to white strokes with
    ''' no fill. Otherwise, when the selection range spans the whole block (relative start at or
    ''' before 0 and end at or after 1), the block gets white strokes on a blue fill. Otherwise it
    ''' is black strokes with no fill.
    ''' </summary>
    Public Sub Render(ByVal friFace As CFaceRenderInfo, ByVal scsRectFace As Rectangle, ByRef scsPtAt As System.Drawing.Point) Implements MyRtf_NodeView.IBlock.Render
        Dim blockRect As New Rectangle(scsPtAt.X, scsPtAt.Y, m_font.m_iscFontHeight, m_font.m_iscFontHeight)
        Dim brFore As Brush
        Dim brBack As Brush
        Dim penFore As System.Drawing.Pen

        brFore = Brushes.Black
        penFore = Pens.Black
        brBack = Nothing

        If friFace.m_BackgroundStatus = EBackgroundStatus.Highlighted Then
            penFore = Pens.White
            brFore = Brushes.White
        ElseIf friFace.beSelectRelStart <= 0 And friFace.beSelectRelEnd >= 1 Then
            penFore = Pens.White
            brFore = Brushes.White
            brBack = Brushes.Blue
        End If
        If Not brBack Is Nothing Then
            friFace.m_graphics.FillRectangle(brBack, blockRect)
        End If
        ' Box geometry comes from the default font description at this font's scale, not from the
        ' block's own font, then is shifted to the drawing point.
        Dim rptFont As IXTETO.modRtf.CFontRect = modRtf.modScale.GetExp(modRtf.CFontDesc.g_dfDefault, m_font.m_iScale)

        Dim cbRect As Rectangle = rptFont.m_rectangle
        cbRect.Offset(scsPtAt.X, scsPtAt.Y)
        ' Trimming one unit off the height applies only when the box is at least 3 tall, so very
        ' small boxes keep their size.
        If cbRect.Height >= 3 Then cbRect.Height = cbRect.Height - 1
        If m_CheckBox.m_bState Then
            friFace.m_graphics.DrawRectangle(penFore, cbRect)
            'register middle location
            Dim scsXMid As Integer = CInt(m_font.m_iscFontHeight / 9)
            Dim scIX As Integer = (cbRect.X) + rptFont.m_scM
            Dim scIY As Integer = (cbRect.Y) + rptFont.m_scM
            Dim scIXLeft As Integer = (scIX - scsXMid)
            Dim scIXRight As Integer = (scIX + scsXMid)
            Dim scIYTop As Integer = (scIY - scsXMid)
            Dim scIYBot As Integer = (scIY + scsXMid)
            friFace.m_graphics.DrawLine(penFore, scIXLeft, scIYTop, scIXRight, scIYBot)
            friFace.m_graphics.DrawLine(penFore, scIXLeft, scIYBot, scIXRight, scIYTop)
            ' Drawing both diagonals a second time shifted one unit right thickens the X to two
            ' units.
            scIXLeft += 1 : scIXRight += 1
            friFace.m_graphics.DrawLine(penFore, scIXLeft, scIYTop, scIXRight, scIYBot)
            friFace.m_graphics.DrawLine(penFore, scIXLeft, scIYBot, scIXRight, scIYTop)
        Else
            friFace.m_graphics.DrawRectangle(penFore, cbRect)
        End If
        ' scsPtAt is ByRef, so this advance is how the caller learns where the next block starts.
        scsPtAt.X = scsPtAt.X + m_font.m_iscFontHeight
    End Sub

    Public ReadOnly Property p_contentBound() As Myrtf_NoteTree.IContent Implements IBlock.p_contentBound
        Get
            Return m_CheckBox
        End Get
    End Property

    Public ReadOnly Property p_MouseOverCursor(ByVal scsBlockRect As Rectangle, ByVal scAt As System.Drawing.Point) As System.Windows.Forms.Cursor Implements IBlock.p_MouseOverCursor
        Get
            ' A hand cursor shows over the checkbox, unlike the default cursor over plain blocks
            ' such as tabs.
            Return Cursors.Hand
        End Get
    End Property

    Public Function OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs, ByVal MouseArgs As IXTETO.Myrtf_NoteTree.CMouseArgs) As IMouseCaptor Implements IBlock.OnMouseDown
    End Function

    Public ReadOnly Property p_FontDesc() As modRtf.CFontDesc Implements IBlock.p_FontDesc
        Get
        End Get
    End Property
End Class
End Namespace
