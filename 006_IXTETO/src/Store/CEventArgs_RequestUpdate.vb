' Event data for an update request with an optional tag, which stays Nothing when omitted.
Namespace Store
Friend Class CEventArgs_RequestUpdate
    Inherits EventArgs
    Friend m_sUpdateTag As String = Nothing
    Public Sub New(Optional ByVal sUpdateTag As String = Nothing)
        Me.m_sUpdateTag = sUpdateTag
    End Sub
End Class
End Namespace
