' Holds an element reference as three numbers (uid, record index, unique id), filled from a CEIID
' or from a binary stream. The stream layout is Int64 uid, then Int32 record, then Int32 unique
' id, 16 bytes in all, and the read and write methods must keep that order.
Namespace Element
Friend Class CERef
	Friend m_uid As Long
	Friend m_iRec As Integer
	Friend m_idUnique As Integer
    Public Sub New()
    End Sub
    Public Sub New(ByVal uid As Long, ByVal iRec As Integer, ByVal iUniqueId As Integer)
        m_uid = uid
        m_iRec = iRec
        m_idUnique = iUniqueId
    End Sub
    Public Sub LoadFromEiid(ByVal eiid As CEIID)
        ' An empty CEIID zeroes all three fields rather than keeping the old values.
        If eiid.p_bEmpty Then
            m_uid = 0
            m_iRec = 0
            m_idUnique = 0
        Else
            m_uid = eiid.p_et.m_uid
            m_iRec = eiid.p_iRec
            m_idUnique = eiid.p_iUniqueID
        End If
    End Sub
    Public Overloads Sub io_LoadFromFile(ByVal file As IXTETO.general.CAccessor)
        LoadFromBr_io(file.m_BinaryReader)
    End Sub
    Public Overloads Sub LoadFromBr_io(ByVal br As IO.BinaryReader)
        m_uid = br.ReadInt64
        m_iRec = br.ReadInt32
        m_idUnique = br.ReadInt32
    End Sub
    Public Overloads Sub io_WriteToFile(ByVal file As IXTETO.general.CChangor)
        WriteToBw_io(file)
    End Sub
    Public Overloads Sub WriteToBw_io(ByVal bw As IO.BinaryWriter)
        bw.Write(m_uid)
        bw.Write(m_iRec)
        bw.Write(m_idUnique)
    End Sub
End Class
End Namespace
