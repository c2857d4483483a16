Namespace UI_Tabbed
    ''' <summary>
    ''' Names a record by element type, record number and unique id, so it can be looked up (or
    ''' created) later with GetEIID.
    ''' </summary>
    Friend Class CEiidDef
        Friend m_uidEt As Long
        Friend m_irecEiid As Integer
        Friend m_idEiid As Integer

        Sub New(ByVal eiid As Element.CEIID)
            m_uidEt = eiid.p_uidEt
            m_irecEiid = eiid.p_iRec
            m_idEiid = eiid.p_iUniqueID
        End Sub
    End Class
End Namespace
