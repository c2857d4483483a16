' Event data for an automatic recalculation request, carrying one on/off flag.
Namespace UI_Clause
Friend Class CEventArgs_AutoRecalcRequest
    Inherits EventArgs
    Friend m_bSet As Boolean = False
    Public Sub New(ByVal bSet As Boolean)
        Me.m_bSet = bSet
    End Sub
End Class
End Namespace
