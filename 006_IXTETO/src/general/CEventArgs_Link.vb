' Event data that carries one link string in a Friend field.
Namespace general
Class CEventArgs_Link
    Inherits EventArgs
    Friend m_sLink As String

    Friend Sub New(ByVal sLink As String)

        m_sLink = sLink
    End Sub

End Class
End Namespace
