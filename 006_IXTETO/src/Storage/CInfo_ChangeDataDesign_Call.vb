' Wraps a data dictionary image for a change-data-design call. It is written after the base fields
' and rebuilt from the reader on load.
Namespace Storage
Friend Class CInfo_ChangeDataDesign_Call : Inherits CInfo

    Friend m_ddi As IXTETO.UI_DataDesign.CDataDictionaryImg

    Sub New()
    End Sub

    Sub New(envContext As calc.IEnv, br As System.IO.BinaryReader)
        MyBase.new(envContext, br)
    End Sub

    Sub New(ByVal ddi As IXTETO.UI_DataDesign.CDataDictionaryImg)
        m_ddi = ddi
    End Sub

    Overrides Sub Load_io(envContext As calc.IEnv, br As System.IO.BinaryReader)
        MyBase.Load_io(envContext, br)
        Try
            m_ddi = New UI_DataDesign.CDataDictionaryImg(envContext, br)
        Catch ex As System.IO.IOException
            m_bIsMalfored = True
            Throw New IO.IOException
        End Try
    End Sub

    Overrides Sub WriteToBw_io(ByVal bw As System.IO.BinaryWriter)
        MyBase.WriteToBw_io(bw)
        m_ddi.WriteToBw_io(bw)
    End Sub

End Class
End Namespace
