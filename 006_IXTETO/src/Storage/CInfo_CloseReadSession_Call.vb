' Carries the id of the session to close, serialised as one Int32 after the base fields.
Namespace Storage
Friend Class CInfo_CloseReadSession_Call : Inherits CInfo

    Friend m_iSessionId As Int32

    Sub New()
    End Sub

    Sub New(envContext As calc.IEnv, br As System.IO.BinaryReader)
        MyBase.new(envContext, br)
    End Sub

    Sub New(ByVal iSessionId As Int32)
        m_iSessionId = iSessionId
    End Sub

    Overrides Sub Load_io(envContext As calc.IEnv, br As System.IO.BinaryReader)
        MyBase.Load_io(envContext, br)
        ' This must stay in step with WriteToBw_io, which writes the same Int32 in the same
        ' position.
        m_iSessionId = br.ReadInt32

    End Sub

    Overrides Sub WriteToBw_io(ByVal bw As System.IO.BinaryWriter)
        MyBase.WriteToBw_io(bw)
        bw.Write(m_iSessionId)
    End Sub

End Class
End Namespace
