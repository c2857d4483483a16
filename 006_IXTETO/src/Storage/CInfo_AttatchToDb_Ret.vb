' Carries the result of an attach request as the base return data followed by the attach state as
' an Int32.
Namespace Storage
Friend Class CInfo_AttatchToDb_Ret : Inherits CInfo_Ret

    Friend m_AttachResult As EAttachState

    Sub New()
        ' A reply built this way reports NotAttached until it is told otherwise.
        m_AttachResult = EAttachState.NotAttached
    End Sub

    Sub New(ByVal AttachResult As EAttachState)
        MyBase.New("")
        m_AttachResult = AttachResult
    End Sub

    Sub New(envContext As calc.IEnv, br As System.IO.BinaryReader)
        MyBase.new(envContext, br)
    End Sub

    Overrides Sub LoadRestOfRet_io(envContext As calc.IEnv, ByVal br As System.IO.BinaryReader)
        MyBase.LoadRestOfRet_io(envContext, br)
        m_AttachResult = CType(br.ReadInt32(), EAttachState)
    End Sub


    Friend Overrides Sub WriteRestOfREetToBw_io(ByVal bw As System.IO.BinaryWriter)
        MyBase.WriteRestOfREetToBw_io(bw)

        ' LoadRestOfRet_io reads this back as an Int32 and casts it to EAttachState.
        bw.Write(m_AttachResult)
    End Sub


End Class
End Namespace
