' Carries the backups listed in a reply as a count-prefixed array. A constructor taking an error
' string is also available for a failed reply.
Imports IXTETO.backup
Namespace Storage
Friend Class CInfo_GetListOfBackups_Ret : Inherits CInfo_Ret

    Friend m_aBackups() As CBackup

    Sub New(env As calc.IEnv, br As IO.BinaryReader)
        MyBase.New(env, br)
    End Sub

    Sub New(sError As String)
        MyBase.New(sError)
    End Sub

    Sub New(aBackups As CBackup())
        MyBase.New("")
        m_aBackups = aBackups
    End Sub

    Public Overrides Sub LoadRestOfRet_io(envContext As calc.IEnv, br As IO.BinaryReader)
        MyBase.LoadRestOfRet_io(envContext, br)
        Dim Count As Int32 = br.ReadInt32
        ' A negative count is treated as a corrupt stream; a count of zero yields an empty array.
        If Count < 0 Then
            Throw New IO.IOException
        End If
        Dim lstBackups As New System.Collections.Generic.List(Of CBackup)
        Dim i As Int32
        ' With a count of 3 the loop reads three backups, for i from 0 to 2.
        For i = 0 To Count - 1
            lstBackups.Add(New CBackup(br))
        Next
        m_aBackups = lstBackups.ToArray
    End Sub

    Friend Overrides Sub WriteRestOfREetToBw_io(ByVal bw As IO.BinaryWriter)
        MyBase.WriteRestOfREetToBw_io(bw)
        ' This needs m_aBackups to be set; the error constructor leaves it Nothing.
        Dim Count As Int32 = m_aBackups.Length
        bw.Write(Count)
        Dim i As Int32
        For i = 0 To Count - 1
            m_aBackups(i).WriteToBw_io(bw)
        Next
    End Sub


End Class

End Namespace
