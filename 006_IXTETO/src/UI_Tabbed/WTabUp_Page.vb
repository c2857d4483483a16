' Abstract tab page that serves as a command handler: command dispatch is an overridable no-op
' here, and the window name comes from this instance viewed as a CMargined.
Imports IXTETO.general

Namespace UI_Tabbed
Friend MustInherit Class WTabUp_Page
    Inherits WTabUp
    Implements UI_Commands.ICmdHandler

    Public Sub New(ByVal store As Store.CStore, ByVal env As calc.IEnv)
        MyBase.New(store, env)
    End Sub
    Friend Overridable Sub DoCommand_Val(ByVal sID As String, ByVal CmdId As Integer, ByVal context As Object) Implements UI_Commands.ICmdHandler.DoCommand_Val
    End Sub

    Public ReadOnly Property p_sWinName() As String Implements UI_Commands.ICmdHandler.p_sWinName
        Get
            ' The cast requires every concrete subclass to also be a CMargined at run time.
            Return CType(Me, UI_Page.CMargined).p_sWinName
        End Get
    End Property

End Class
End Namespace
