' Plain holder, not an EventArgs, pairing update arguments with a try-open result that starts as
' OK.
Namespace Store
Friend Class CEventArgs_RecalculateTry
    Friend m_ua As calc.CUpdateArgs
    Friend m_tor As general.ETryOpenResult = general.ETryOpenResult.OK

    Public Sub New(ByVal ua As calc.CUpdateArgs)
        Me.m_ua = ua
    End Sub
End Class
End Namespace
