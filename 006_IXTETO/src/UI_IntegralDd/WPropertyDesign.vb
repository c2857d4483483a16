Option Strict Off
Option Explicit On

Imports IXTETO.Types.eExpContext
Imports IXTETO.eFlowProcessingType
Imports IXTETO.Types.eNodeSubType
Imports IXTETO.Types.eNodeType
Imports IXTETO.general
Imports IXTETO.Types.eNodeMode
Namespace UI_IntegralDd
Partial Friend Class WPropertyDesign
    Inherits IXTETO.UI_Page.CMargined
End Class
End Namespace
