' Declares this class with a Load handler that does nothing.
Namespace UI_Tabbed
Friend Class WContextHlpPnl_Views_GotoEditMode

    Private Sub WHelpPanel_GridNoColumns_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub
End Class
End Namespace
