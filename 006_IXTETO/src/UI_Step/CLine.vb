' Holds one display line plus an optional link: the character indexes of the link's first and last
' letters and its target string. p_bLink is true only when those indexes differ, so a
' one-character span reads as no link.
Namespace UI_Step
Friend Class CLine

    Friend m_sText As String
    Public ReadOnly Property p_bLink() As Boolean
        Get
            Return m_iLinkFirst <> m_iLinkLast
        End Get
    End Property


    Friend m_iLinkFirst As Integer = 0
    Friend m_iLinkLast As Integer = 0
    Friend m_sLinkTarget As String = ""

    Friend Sub New(ByVal sText As String)
        m_sText = sText

    End Sub


    Friend Sub New(ByVal sText As String, ByVal iFirst As Integer, _
                   ByVal iLast As Integer, ByVal sLinkTarget As String)
        m_sText = sText
        m_iLinkFirst = iFirst
        m_iLinkLast = iLast
        m_sLinkTarget = sLinkTarget

    End Sub
End Class
End Namespace
