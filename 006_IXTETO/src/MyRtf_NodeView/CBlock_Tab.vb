' Represents a tab as an empty inline block whose width and height are fixed by the caller at
' construction. It gives the line layout a size, snaps caret positions to one edge or the other,
' and draws nothing. Rendering only moves the caller's ByRef point across the tab's width, leaving
' blank space before the next block. p_contentBound exposes the tab content it stands for.
Namespace MyRtf_NodeView
Friend Class CBlock_Tab
    Implements IBlock
    Private m_Tab As IXTETO.Myrtf_NoteTree.CContent_Tab
    Private m_bFirstOnLine As Boolean = False
    ''' <summary>
    ''' Height and width are copied once from the constructor and never recomputed, so a change in
    ''' tab width needs a new block.
    ''' </summary>
    Private m_scHeight As Integer = 0
    Private m_scWidth As Integer = 0
    Private m_bLastOnLine As Boolean = False
    Private m_LineInfo As CLineInfo

    Public ReadOnly Property p_scBottom() As Integer Implements MyRtf_NodeView.IBlock.p_scBottom
        Get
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
    Public ReadOnly Property p_scDrop() As Integer Implements MyRtf_NodeView.IBlock.p_scDrop
        Get
            ' Drop is always 0 for a tab, so only p_scHeight contributes to the line's vertical
            ' size.
            Return 0
        End Get
    End Property

    Public ReadOnly Property p_scHeight() As Integer Implements MyRtf_NodeView.IBlock.p_scHeight
        Get
            Return m_scHeight
        End Get
    End Property

    ''' <summary>
    ''' The caller works out scWidth, for example the distance to the next tab stop; this class
    ''' stores it as given.
    ''' </summary>
    Public Sub New(ByVal tab As IXTETO.Myrtf_NoteTree.CContent_Tab, ByVal scWidth As Integer, ByVal scHeight As Integer, ByVal bFirstOnLine As Boolean)
        m_Tab = tab
        m_scHeight = scHeight
        m_scWidth = scWidth
        m_bFirstOnLine = bFirstOnLine
    End Sub

    ''' <summary>
    ''' Chooses the caret side nearer to scAt. With m_scWidth 40 the split is 20, so scAt 20 returns
    ''' 1 and scAt 19 returns 0. CInt rounds a half to even, so width 5 splits at 2.
    ''' </summary>
    Public Function GetBeFromScOffset(ByVal g As Graphics, ByVal scAt As Integer, ByVal DisplayStyle As IXTETO.UI_General.EDisplayStyle) As Integer Implements MyRtf_NodeView.IBlock.GetBeFromScOffset
        If scAt >= CInt(m_scWidth / 2) Then
            Return 1
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Inverse mapping: any positive caret position sits at the tab's right edge, and anything else
    ''' sits at its left edge.
    ''' </summary>
    Public Function GetScOffsetFromBe(ByVal g As Graphics, ByVal beAt As Integer, ByVal DisplayStyle As IXTETO.UI_General.EDisplayStyle) As Integer Implements MyRtf_NodeView.IBlock.GetScOffsetFromBe

        If beAt > 0 Then
            Return m_scWidth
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

    Public ReadOnly Property p_exactLen() As Integer Implements MyRtf_NodeView.IBlock.p_exactLen
        Get
            ' Reports a fixed length of 2, the same as the checkbox block, whatever the tab's
            ' width.
            Return 2
        End Get
    End Property

    Public ReadOnly Property p_scWidth() As Integer Implements MyRtf_NodeView.IBlock.p_scWidth
        Get
            Return m_scWidth
        End Get
    End Property

    ''' <summary>
    ''' Nothing is painted. The only effect on the caller is the ByRef advance of scsPtAt.X by the
    ''' tab width, which leaves the gap blank.
    ''' </summary>
    Public Sub Render(ByVal friFace As CFaceRenderInfo, ByVal scsRectFace As Rectangle, ByRef scsPtAt As System.Drawing.Point) Implements MyRtf_NodeView.IBlock.Render
        Dim blockRect As New Rectangle(scsPtAt.X, scsPtAt.Y, m_scWidth, m_scWidth)
        scsPtAt.X = scsPtAt.X + m_scWidth
    End Sub

    Public ReadOnly Property p_contentBound() As Myrtf_NoteTree.IContent Implements IBlock.p_contentBound
        Get
            Return m_Tab
        End Get
    End Property

    Public ReadOnly Property p_MouseOverCursor(ByVal scsBlockRect As Rectangle, ByVal scAt As System.Drawing.Point) As System.Windows.Forms.Cursor Implements IBlock.p_MouseOverCursor
        Get
            ' Plain default cursor, since a tab has no click behaviour here.
            Return Cursors.Default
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
