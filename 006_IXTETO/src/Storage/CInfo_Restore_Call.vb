' Carries the folder to restore from, written as a single string after the base fields.
Namespace Storage
Friend Class CInfo_Restore_Call : Inherits CInfo

    Friend m_sRestoreFromFolder As String

    Sub New()
    End Sub

    Sub New(ByVal sRestoreFromFolder As String)
        m_sRestoreFromFolder = sRestoreFromFolder
    End Sub

    Overrides Sub Load_io(envContext As calc.IEnv, ByVal br As System.IO.BinaryReader)
        MyBase.Load_io(envContext, br)
        ' The read order must match WriteToBw_io.
        m_sRestoreFromFolder = br.ReadString
    End Sub

    Overrides Sub WriteToBw_io(ByVal bw As System.IO.BinaryWriter)
        MyBase.WriteToBw_io(bw)
        bw.Write(m_sRestoreFromFolder)
    End Sub

End Class
End Namespace
