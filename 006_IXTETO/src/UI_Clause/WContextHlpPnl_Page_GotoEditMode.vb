' Declares this class with an empty body, adding no members or behaviour.
Namespace UI_Clause
Friend Class WContextHlpPnl_Page_GotoEditMode

End Class
End Namespace
