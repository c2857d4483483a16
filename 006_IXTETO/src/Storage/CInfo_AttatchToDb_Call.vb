' Holds the database name for an attach call, written after the base fields and read back in the
' same order.
Namespace Storage
Friend Class CInfo_AttatchToDb_Call : Inherits CInfo

    Friend m_sName As String

    Sub New()
    End Sub

    Sub New(envContext As calc.IEnv, br As System.IO.BinaryReader)
        MyBase.new(envContext, br)
    End Sub

    Sub New(ByVal sName As String)
        m_sName = sName
    End Sub

    Overrides Sub Load_io(envContext As calc.IEnv, ByVal br As System.IO.BinaryReader)
        MyBase.Load_io(envContext, br)
        ' This must mirror WriteToBw_io: base fields first, then the name string.
        m_sName = br.ReadString
    End Sub

    Overrides Sub WriteToBw_io(ByVal bw As System.IO.BinaryWriter)
        MyBase.WriteToBw_io(bw)
        bw.Write(m_sName)
    End Sub

End Class
End Namespace
