' Reports the outcome of a create-database request as the base return data followed by the
' creation result as an Int32.
Namespace Storage
Friend Class CInfo_MakeNewDatabase_Ret : Inherits CInfo_Ret

    Friend m_CreationResult As ECreationResult

    ''' <summary>
    ''' With no argument, the result stays at the enum's zero value.
    ''' </summary>
    Sub New()
    End Sub

    Sub New(envContext As calc.IEnv, br As System.IO.BinaryReader)
        MyBase.new(envContext, br)
    End Sub

    Sub New(ByVal CreationResult As ECreationResult)
        MyBase.New("")
        m_CreationResult = CreationResult
    End Sub

    Overrides Sub LoadRestOfRet_io(envContext As calc.IEnv, ByVal br As System.IO.BinaryReader)
        MyBase.LoadRestOfRet_io(envContext, br)
        m_CreationResult = br.ReadInt32()
    End Sub

    Friend Overrides Sub WriteRestOfREetToBw_io(ByVal bw As System.IO.BinaryWriter)
        MyBase.WriteRestOfREetToBw_io(bw)
        ' This must match the Int32 read in LoadRestOfRet_io.
        bw.Write(m_CreationResult)
    End Sub

End Class
End Namespace
