' Returns database names, encoded as pairs of a True flag and a string, ended by a False flag.
Namespace Storage
Friend Class CInfo_GetDbList_Ret : Inherits CInfo_Ret

    Friend m_zDatabases As Collection

    Sub New(envContext As calc.IEnv, br As System.IO.BinaryReader)
        MyBase.new(envContext, br)
    End Sub

    Sub new(zDatabases As Collection)
        m_zDatabases = zDatabases
    End Sub

    Friend Overrides Sub WriteRestOfREetToBw_io(ByVal bw As System.IO.BinaryWriter)
        MyBase.WriteRestOfREetToBw_io(bw)

        Dim sDatabase As String
        ' Each entry is cast to String as it is read. Two names give True, a, True, b, False; an
        ' empty list writes only False.
        For Each sDatabase In m_zDatabases
            bw.Write(True)
            bw.Write(sDatabase)
        Next
        bw.Write(False)
    End Sub

    Overrides Sub LoadRestOfRet_io(envContext As calc.IEnv, br As System.IO.BinaryReader)
        MyBase.LoadRestOfRet_io(envContext, br)
        m_zDatabases = New Collection
        ' The loop runs until the False terminator. A stream that ends first makes ReadBoolean
        ' throw.
        While br.ReadBoolean
            m_zDatabases.Add(br.ReadString)
        End While
    End Sub

End Class
End Namespace
