Namespace UI_Tabbed
    ''' <summary>
    ''' Name panel of a tablet page.
    ''' </summary>
    Friend Class WName_Tablet
        Inherits UI_Page.CNamed_Generic

        Public Sub New(ByVal store As Store.CStore)
            MyBase.New(store)
        End Sub
    End Class
End Namespace
