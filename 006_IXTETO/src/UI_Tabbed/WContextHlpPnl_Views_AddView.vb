' Declares this class with only an empty Load handler, so loading does nothing extra.
Namespace UI_Tabbed
Friend Class WContextHlpPnl_Views_AddView

    Private Sub WHelpPanel_GridNoColumns_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub
End Class
End Namespace
