' A snapshot of one sparse row's key and heights, taken at construction, so later changes to the
' row do not alter it; re.m_eiid must be set.
Option Explicit On
Option Strict On

Namespace UI_Sparse
Friend Class CPrintSparseRowDetail
    '
    '   all rows
    Friend m_sLocalInstKey As String = ""
    Friend m_iHeight As Int32 = 0
    Friend m_iVisibleHeight As Int32 = 0
    Friend m_iContentHeight As Int32 = 0

    Sub New(ByVal re As CRow_Sparse)
        m_sLocalInstKey = re.m_eiid.p_iUniqueID.ToString
        m_iHeight = re.m_iHeight
        m_iVisibleHeight = re.m_iVisibleHeight
        m_iContentHeight = re.m_iContentHeight
    End Sub

End Class
End Namespace
