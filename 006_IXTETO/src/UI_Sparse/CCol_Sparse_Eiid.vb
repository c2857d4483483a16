' Sparse grid column bound to one element id. Its label follows the element's reference text, its
' key is the element's unique id, and final or interim edits are forwarded to the owning grid
' before base handling.
Option Strict On
Option Explicit On 

Imports IXTETO.calc
Imports IXTETO.Datagrid
Imports IXTETO.general
Imports IXTETO.UI_General
Imports IXTETO.Element

Namespace UI_Sparse
Partial Class CCol_Sparse_Eiid
    Inherits CCol_Sparse
    Friend m_eiid As CEIID
    Public Overrides Sub Review_Label()
        ' Compares the stored label with the element's current reference and asks the grid to
        ' relabel only when they differ. This assumes m_eiid is set, while p_sKey returns an empty
        ' string when it is not.
        Dim sNewLabel As String = m_eiid.p_sReference
        If Not Me.m_sLabel = sNewLabel Then
            p_SparseGridEdit.SetColumnLabel_Ignores(m_ind, sNewLabel)
        End If
    End Sub

    Public Overrides ReadOnly Property p_SparseType() As ESparseType
        Get
            Return ESparseType.Eiid
        End Get
    End Property


    Sub New(ByVal sLabel As String, ByVal coldesc As CColDesc, ByVal idPermanent As Int32, ByVal ref As CEIID)
        MyBase.New(sLabel, coldesc, idPermanent)
        Me.m_eiid = ref
    End Sub

    Public Overrides ReadOnly Property p_sKey() As String
        Get
            If Not m_eiid Is Nothing Then
                Return m_eiid.p_iUniqueID.ToString
            End If
            Return ""
        End Get
    End Property
    Protected Overrides Sub Event_EditFinsihed(ByVal sender As Object, ByVal e As IXTETO.UI_General.CEventArgs_EditFinished)
        ' Both Final and Interimn finalities notify the grid first. Other finalities go straight
        ' to the base handler.
        If e.m_Finality = EFinality.Final _
          Or e.m_Finality = EFinality.Interimn Then
            p_SparseGridEdit.Event_TargetCommitting(e)
        End If
        MyBase.Event_EditFinsihed(sender, e)
    End Sub

    Friend Overrides Function MakeNewItem() As CItem
        Return New CItem_Sparse_EditIntersect
    End Function

End Class
End Namespace
