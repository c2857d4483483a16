' Print-layout state for a single page: the page number, the page rectangle, whether printing is
' at the page top, and the next Y to print at, measured from the page top. MoveNextPrintY moves
' that Y and the Graphics transform together, so m_graphics must be set before it is called.
' CPrintPos records a paragraph and sub-paragraph position.
Namespace general
Friend Class CPrePrintDetail
    Friend m_zDetail As New Collection
End Class

Friend Class CPageContext
    Friend m_PageTop As EPageTop = EPageTop.Yes
    Friend m_iPageNum As Int32 = 0
    Friend m_rectPage As Rectangle = New Rectangle
    Friend m_iPrintPageNextY As Int32 = 0

    Friend m_graphics As Graphics
    Friend Sub MoveNextPrintY(ByVal iDown As Int32)
        m_iPrintPageNextY += iDown
        ' Prepending the translation shifts later drawing down by the same amount, so drawing at
        ' local y 0 lands at the new print position.
        m_graphics.TranslateTransform(0, iDown, System.Drawing.Drawing2D.MatrixOrder.Prepend)
    End Sub
    Public ReadOnly Property p_iPageHeightRemaining() As Int32
        Get
            ' For example, a page height of 1000 with the next Y at 300 leaves 700.
            Return (m_rectPage.Height - m_iPrintPageNextY)
        End Get
    End Property

    Friend Sub AlterPrintHeightRemaining(ByVal iDelta As Int32)
        m_rectPage.Height = m_rectPage.Height + iDelta
    End Sub
    Friend Sub SetNextPrintYRelativeToGraphicsTop(ByVal iNextPrintY As Int32)
        ' Converts an absolute target into a step. For example, with a page Y of 50, a next Y of
        ' 100 and a target of 400, the step is 250 and the next Y becomes 350.
        Call MoveNextPrintY(iNextPrintY - m_rectPage.Y - m_iPrintPageNextY)
    End Sub
End Class


Friend Class CPrintPos
    ''' <summary>
    ''' Paragraph numbering starts at 1 and sub-paragraphs at 0.
    ''' </summary>
    Friend m_iPara As Int32 = 1
    Friend m_iSubPara As Int32 = 0
    Public Sub Init(ByVal PrintPos As CPrintPos)
        m_iPara = PrintPos.m_iPara
        m_iSubPara = PrintPos.m_iSubPara
    End Sub
    Public Sub New(ByVal PrintPos As CPrintPos)
        MyBase.New()
        Me.Init(PrintPos)
    End Sub

    Public Sub New()
        MyBase.New()
    End Sub
End Class
End Namespace
