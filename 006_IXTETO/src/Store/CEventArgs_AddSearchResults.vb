' Event data pairing a search name with the collection of element ids it found, both stored as
' passed.
Namespace Store
Friend Class CEventArgs_AddSearchResults
    Inherits EventArgs
    Friend m_sName As String
    Friend m_zEiids As Collection
    Public Sub New(ByVal sName As String, ByVal zEiids As Collection)
        MyBase.New()
        Me.m_sName = sName
        Me.m_zEiids = zEiids
    End Sub
End Class
End Namespace
