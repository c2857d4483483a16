Namespace UI_General
Partial Friend Class WGenericDlg
    Inherits Form

    Protected WithEvents c_OkCancel As WOkCancel

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

End Class
End Namespace
