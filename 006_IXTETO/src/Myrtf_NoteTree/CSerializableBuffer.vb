' Serializable pairing of a type label with a byte buffer, stored uncopied.
Namespace Myrtf_NoteTree
<Serializable()> _
Friend Class CSerializableBuffer
    Public m_sType As String = ""
    Public m_buffer() As Byte

    Public Sub New(ByVal sType As String, ByVal buffer() As Byte)
        m_buffer = buffer
        m_sType = sType
    End Sub
End Class
End Namespace
