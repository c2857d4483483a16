Namespace GenericUI
    Partial Class WGenericDlg_NewView
        Private c_NewView As WNewView
    End Class
End Namespace
