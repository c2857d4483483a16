' Asks to open a session of a given type at a data design version, serialised as two Int32 values
' after the base fields.
Namespace Storage
Friend Class CInfo_OpenSession_Call : Inherits CInfo


    Friend m_SessionType As general.ESessionType
    Friend m_iDataDesignVersion As Int32

    Public Overrides ReadOnly Property p_sDescription() As String
        Get
            Dim sRet As String = ""
            ' Every session type other than REad is described as Write. For example, REad with
            ' version 4 gives "Read  Dataversion - 4", with two spaces.
            If m_SessionType = IXTETO.general.ESessionType.REad Then
                sRet = "Read"
            Else
                sRet = "Write"
            End If
            sRet = sRet & "  Dataversion - " & m_iDataDesignVersion.ToString
            Return sRet
        End Get
    End Property

    Sub New()
    End Sub

    Sub New(envContext As calc.IEnv, br As System.IO.BinaryReader)
        MyBase.new(envContext, br)
    End Sub

    Sub New(ByVal SessionType As general.ESessionType, iDataDesignVersion As Int32)
        m_iDataDesignVersion = iDataDesignVersion
        m_SessionType = SessionType
    End Sub

    Overrides Sub Load_io(envContext As calc.IEnv, br As System.IO.BinaryReader)
        MyBase.Load_io(envContext, br)
        m_SessionType = CType(br.ReadInt32(), IXTETO.general.ESessionType)
        m_iDataDesignVersion = br.ReadInt32

    End Sub

    Overrides Sub WriteToBw_io(ByVal bw As System.IO.BinaryWriter)
        MyBase.WriteToBw_io(bw)
        ' Written with CInt and read back with CType, so the enum's integer value is what goes on
        ' the wire.
        bw.Write(CInt(m_SessionType))
        bw.Write(m_iDataDesignVersion)
    End Sub


End Class
End Namespace
