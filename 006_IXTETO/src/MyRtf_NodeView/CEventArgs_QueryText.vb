Namespace MyRtf_NodeView
    ''' <summary>
    ''' m_bBlock starts False, so a handler must set it explicitly.
    ''' </summary>
    Friend Class CEventArgs_QueryText
        Public m_sText As String
        Public m_bBlock As Boolean 'Control incoming text for a single block

        Public Sub New()
            m_bBlock = False
        End Sub
    End Class

End Namespace
