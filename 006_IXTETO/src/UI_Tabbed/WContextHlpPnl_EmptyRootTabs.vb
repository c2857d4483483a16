' Control class whose constructor builds its designer-defined child controls by calling
' InitializeComponent.
Namespace UI_Tabbed
    Friend Class WContextHlpPnl_EmptyRootTabs

        Public Sub New()
            InitializeComponent()
        End Sub

        Private Sub WTabs_EmptyRootTabs_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        End Sub
    End Class
End Namespace
