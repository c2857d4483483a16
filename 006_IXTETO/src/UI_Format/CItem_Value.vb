' Pairs a display name with any value: ToString returns the name, so anything that shows the
' object through ToString displays the name, while p_value gives back the value.
Namespace UI_Format
Friend Class CItem_Value
    Private m_sName As String
    Private m_value As Object
    Sub New(ByVal sName As String, ByVal value As Object)
        m_sName = sName : m_value = value
    End Sub
    Public ReadOnly Property p_value() As Object
        Get
            Return m_value
        End Get
    End Property
    Public Overrides Function ToString() As String
        Return m_sName
    End Function
End Class
End Namespace
