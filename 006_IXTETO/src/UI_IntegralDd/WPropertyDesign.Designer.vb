Namespace UI_IntegralDd
Partial Class WPropertyDesign
    Inherits IXTETO.UI_Page.CMargined

    Friend WithEvents c_GridCalcs As IXTETO.UI_IntegralDd.WGridCalcProps
    Private WithEvents c_TermRow As IXTETO.UI_calc.WDualExpEditor
End Class
End Namespace
