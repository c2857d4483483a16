' Event data that passes the menu being created to the handlers of that event.
Namespace UI_Clause
Friend Class CEventArgs_ChildMenuBeingCreated
    Inherits EventArgs
    Friend m_menu As System.Windows.Forms.Menu
    Public Sub New(ByVal m As System.Windows.Forms.Menu)
        Me.m_menu = m
    End Sub
End Class
End Namespace
