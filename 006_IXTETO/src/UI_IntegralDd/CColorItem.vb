' Wraps a single colour as an IColored item. ToString returns an empty string, so a list showing
' it displays no text.
Namespace UI_IntegralDd
Friend Class CColorItem
    Implements general.IColored

    Private m_color As Color

    Public ReadOnly Property p_color() As System.Drawing.Color Implements general.IColored.p_color
        Get
            Return m_color
        End Get
    End Property

    Public Sub New(ByVal color As Color)
        m_color = color
    End Sub

    Public Overrides Function ToString() As String
        Return ""
    End Function
End Class
End Namespace
