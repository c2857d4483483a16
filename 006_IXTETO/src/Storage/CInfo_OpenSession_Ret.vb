Namespace Storage
Friend Class CInfo_OpenSession_Ret : Inherits CInfo_Ret

    Friend m_iSessionId As Int32

    'Dont check against the system element fields version unless you know its been sent down.
    'it has been sent down if the app data design had been changed to a version different to m_iSystemElementFieldsVersion.
    Friend m_iSystemElementFieldsVersion As Int32

    'Only set to true if the app data design version has been changed to something different to g_AppDataDesignVersion
    Friend m_bDataDesignChanged As Boolean
    Friend m_bufferDataDesign() As Byte
    Friend m_iChangedDataDesignVersion As Int32

    Sub New()
    End Sub

    ''' <summary>
    ''' Used when the data design has changed. It sets the changed flag and carries the new design
    ''' bytes and their version.
    ''' </summary>
    Sub New(ByVal iSessionId As Int32, ByVal iSystemElementFieldsVersion As Int32, ByVal bufferDataDesign() As Byte, ByVal iChangedDataDesignVersion As Int32)
        MyBase.New("")
        m_iSessionId = iSessionId
        m_iSystemElementFieldsVersion = iSystemElementFieldsVersion
        m_bDataDesignChanged = True
        m_bufferDataDesign = bufferDataDesign
        m_iChangedDataDesignVersion = iChangedDataDesignVersion
    End Sub
    Sub New(ByVal iSessionId As Int32)
        m_iSessionId = iSessionId
    End Sub
    ''' <summary>
    ''' Used when the design is unchanged. m_iChangedDataDesignVersion stays 0 and no design buffer
    ''' is set.
    ''' </summary>
    Sub New(ByVal iSessionId As Int32, ByVal iSystemElementFieldsVersion As Int32)
        MyBase.New("")
        m_iSessionId = iSessionId
        m_iSystemElementFieldsVersion = iSystemElementFieldsVersion
        m_bDataDesignChanged = False
    End Sub
    Sub New(ByVal sError As String)
        MyBase.New(sError)
    End Sub
    Sub New(envContext As calc.IEnv, br As System.IO.BinaryReader)
        MyBase.New(envContext, br)
    End Sub
    ''' <summary>
    ''' Fields are session id, system fields version, changed flag, design buffer and changed
    ''' version. All five are read even when the flag is False, so the writer must always send each
    ''' one.
    ''' </summary>
    Overrides Sub LoadRestOfRet_io(envContext As calc.IEnv, br As System.IO.BinaryReader)
        MyBase.LoadRestOfRet_io(envContext, br)

        m_iSessionId = br.ReadInt32
        m_iSystemElementFieldsVersion = br.ReadInt32

        m_bDataDesignChanged = br.ReadBoolean
        m_bufferDataDesign = general.ModGeneral.ReadBufferFromBr_io(br)
        m_iChangedDataDesignVersion = br.ReadInt32

    End Sub

    Friend Overrides Sub WriteRestOfREetToBw_io(ByVal bw As System.IO.BinaryWriter)
        MyBase.WriteRestOfREetToBw_io(bw)

        bw.Write(m_iSessionId)
        bw.Write(m_iSystemElementFieldsVersion)

        ' The buffer and version are written whatever the flag says, keeping the layout fixed for
        ' LoadRestOfRet_io.
        bw.Write(m_bDataDesignChanged)
        general.ModGeneral.WriteBufferToBw_io(m_bufferDataDesign, bw)
        bw.Write(m_iChangedDataDesignVersion)
    End Sub

End Class
End Namespace
