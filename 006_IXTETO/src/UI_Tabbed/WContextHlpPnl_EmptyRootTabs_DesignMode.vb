' Control class whose constructor calls InitializeComponent to create its child controls, Label1
' among them.
Namespace UI_Tabbed
    Friend Class WContextHlpPnl_EmptyRootTabs_DesignMode

        Public Sub New()
            InitializeComponent()
        End Sub

        Private Sub Label1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Label1.Click

        End Sub
    End Class
End Namespace
