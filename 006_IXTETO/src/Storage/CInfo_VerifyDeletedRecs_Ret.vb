' Returns the entity references recovered by a deleted-records check, in the same flag-terminated
' list layout the call uses.
Namespace Storage
Friend Class CInfo_VerifyDeletedRecs_Ret : Inherits CInfo_Ret

    Friend m_zErefs As Collection 'of CERef

    Sub New()
    End Sub

    Sub New(zRecoveredErefs As Collection)
        MyBase.New("")
        m_zErefs = zRecoveredErefs
    End Sub

    Sub New(envContext As calc.IEnv, br As System.IO.BinaryReader)
        MyBase.new(envContext, br)
    End Sub

    Overrides Sub LoadRestOfRet_io(envContext As calc.IEnv, br As System.IO.BinaryReader)
        MyBase.LoadRestOfRet_io(envContext, br)


        ' The collection is recreated on every load, so loading replaces any earlier contents.
        ' Each True flag is followed by one CERef's data.
        m_zErefs = New Collection
        Dim bMore As Boolean = True
        While (bMore)
            bMore = br.ReadBoolean
            If bMore Then
                Dim Eref As New IXTETO.Element.CERef
                Eref.LoadFromBr_io(br)
                m_zErefs.Add(Eref)
            End If

        End While


    End Sub

    Friend Overrides Sub WriteRestOfREetToBw_io(ByVal bw As System.IO.BinaryWriter)
        MyBase.WriteRestOfREetToBw_io(bw)
        Dim Eref As IXTETO.Element.CERef

        ' Every item must be a CERef, because each one is cast as the loop reaches it.
        For Each Eref In m_zErefs
            bw.Write(True)
            Eref.WriteToBw_io(bw)
        Next
        ' The closing False ends the reader's loop. Writing two references gives True, ref, True,
        ' ref, False.
        bw.Write(False)
    End Sub


End Class
End Namespace
