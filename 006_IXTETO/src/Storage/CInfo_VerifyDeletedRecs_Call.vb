' Carries a session id and the deletions to verify. The id comes first, then each deletion as a
' True flag followed by its data, then a closing False.
Namespace Storage
Friend Class CInfo_VerifyDeletedRecs_Call : Inherits CInfo

    Friend m_iSessionId As Int32
    Friend m_zDeletions As Collection 'Of CDeletions

    Sub New()
    End Sub

    Sub New(envContext As calc.IEnv, br As System.IO.BinaryReader)
        MyBase.new(envContext, br)
    End Sub

    Sub New(ByVal iSessionID As Int32, ByVal zDeletions As Collection)
        m_iSessionId = iSessionID
        m_zDeletions = zDeletions
    End Sub

    Overrides Sub Load_io(envContext As calc.IEnv, ByVal br As System.IO.BinaryReader)
        MyBase.Load_io(envContext, br)

        m_iSessionId = br.ReadInt32
        m_zDeletions = New Collection
        ' bMore starts as True so the loop is entered. The first flag read decides whether any
        ' deletion follows, so an empty set costs one False.
        Dim bMore As Boolean = True
        While (bMore)

            bMore = br.ReadBoolean
            If bMore Then
                Dim Deletion As New IXTETO.Element.CDeletion
                Deletion.LoadFromBr_io(br)
                ' Each deletion loads its own fields from the reader before it is added.
                m_zDeletions.Add(Deletion)
            End If

        End While
    End Sub

    Overrides Sub WriteToBw_io(ByVal bw As System.IO.BinaryWriter)
        MyBase.WriteToBw_io(bw)
        bw.Write(m_iSessionId)
        Dim Deletion As Element.CDeletion
        ' Every item must be a CDeletion, since each one is cast as the loop reaches it.
        For Each Deletion In m_zDeletions
            bw.Write(True)
            Deletion.WriteToBw_io(bw)
        Next
        bw.Write(False)
    End Sub

End Class
End Namespace
