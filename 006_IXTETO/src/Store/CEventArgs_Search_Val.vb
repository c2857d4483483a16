' Plain holder, not an EventArgs, passing objects and an environment to a search and carrying back
' an open result that starts as OK.
Namespace Store
Friend Class CEventArgs_Search_Val
    Friend m_zObjs As calc.ZObj
    Friend m_env As calc.IEnv
    Friend m_ret As general.EOpenResult = general.EOpenResult.OK
    Public Sub New(ByVal zObjs As calc.ZObj, ByVal env As calc.IEnv)
        Me.m_zObjs = zObjs
        Me.m_env = env
    End Sub
End Class
End Namespace
