' Event arguments that carry one IPropTarget, fixed when the constructor runs, to the handler that
' shows its properties.
Option Strict Off
Option Explicit On 
Imports IXTETO.Properties

Namespace UI_Properties
Friend Class CEventArgs_PropertiesRequested
    Inherits System.EventArgs
    Friend m_Properties As IPropTarget
    Public Sub New(ByVal Properties As IPropTarget)
        m_Properties = Properties
    End Sub
End Class
End Namespace
