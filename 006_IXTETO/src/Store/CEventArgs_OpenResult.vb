' Event data carrying an open result; the constructor argument replaces the OK initializer.
Namespace Store
Friend Class CEventArgs_OpenResult
    Inherits EventArgs
    Friend m_eorRet As general.EOpenResult = general.EOpenResult.OK
    Public Sub New(ByVal eor As general.EOpenResult)
        Me.m_eorRet = eor
    End Sub
End Class
End Namespace
