' Carries the name and the overwrite choice for creating a database, written as a string then the
' overwrite value and read back in that order.
Namespace Storage
Friend Class CInfo_MakeNewDatabase_Call : Inherits CInfo

    Friend m_sName As String
    Friend m_Overwrite As EOverWriteDb

    Sub New()
    End Sub

    Sub New(envContext As calc.IEnv, br As System.IO.BinaryReader)
        MyBase.new(envContext, br)
    End Sub

    Sub New(ByVal sName As String, ByVal Overwrite As EOverWriteDb)
        m_sName = sName
        m_Overwrite = Overwrite
    End Sub

    Overrides Sub Load_io(envContext As calc.IEnv, ByVal br As System.IO.BinaryReader)
        MyBase.Load_io(envContext, br)
        m_sName = br.ReadString
        ' The overwrite choice travels as an Int32 and is converted back to EOverWriteDb when
        ' assigned.
        m_Overwrite = br.ReadInt32
    End Sub

    Overrides Sub WriteToBw_io(ByVal bw As System.IO.BinaryWriter)
        MyBase.WriteToBw_io(bw)
        bw.Write(m_sName)
        bw.Write(m_Overwrite)
    End Sub

End Class
End Namespace
