' Abstract serializable holder that pairs a type tag with a byte array. The second constructor
' rebuilds both from the SerializationInfo entries named "type" and "buffer".
Namespace general
<System.Serializable()> _
Friend MustInherit Class CBufer

    Public m_sType As String
    Public m_buffer() As Byte
    Public Sub New(ByVal sType As String, ByVal buffer() As Byte)
        m_sType = sType
        ' Only the array reference is stored, so later changes the caller makes to the array show
        ' through here.
        m_buffer = buffer
    End Sub
    Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.new()
        m_sType = info.GetString("type")
        m_buffer = info.GetValue("buffer", GetType(System.Byte()))

    End Sub

End Class
End Namespace
