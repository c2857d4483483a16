Namespace UI_Page

Friend Class CEventArgs_ValueChanged
    Inherits System.EventArgs

    'these could be bound properties
    'or values which effect other values
    'for example a default attribute cost may be influence by the default amount

    Friend m_value As Object
    Friend m_contextVal As Object

    ''' <summary>
    ''' Parameter order is context then value.
    ''' </summary>
    Public Sub New(ByVal context As Object, ByVal value As Object)
        m_value = value
        m_contextVal = context
    End Sub

End Class

End Namespace
