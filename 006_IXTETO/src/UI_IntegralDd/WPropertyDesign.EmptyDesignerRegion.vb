Namespace UI_IntegralDd
Partial Class WPropertyDesign
    Inherits IXTETO.UI_Page.CMargined

#Region " Windows Form Designer generated code "

#End Region

End Class
End Namespace
