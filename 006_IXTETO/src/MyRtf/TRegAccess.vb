Namespace MyRtf

''' <summary>
''' Reads and writes this program's settings, one registry value per member of the key enum.
''' </summary>
Friend Class TRegAccess(Of TKey)
    Private Const k_sRegSection As String = "Settings"
    Private m_sAppName As String = "IXTETO"

    Public Sub SetAppName(ByVal sAppName As String)
        m_sAppName = sAppName
    End Sub

    Public Sub WriteSetting(ByVal key As TKey, ByVal value As Object)
        SaveSetting(m_sAppName, k_sRegSection, key.ToString, CStr(value))
    End Sub

    Public Function ReadSetting_str(ByVal key As TKey, ByVal sDefault As String) As String
        Return GetSetting(m_sAppName, k_sRegSection, key.ToString, sDefault)
    End Function

    Public Function ReadSetting_bool(ByVal key As TKey, ByVal bDefault As Boolean) As Boolean
        Dim bValue As Boolean
        If Boolean.TryParse(GetSetting(m_sAppName, k_sRegSection, key.ToString, CStr(bDefault)), bValue) Then Return bValue
        Return bDefault
    End Function
End Class

End Namespace
