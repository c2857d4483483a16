Option Strict On
Option Explicit On 

Imports IXTETO.calc
Imports IXTETO.Datagrid
Imports IXTETO.general
Imports IXTETO.UI_General
Imports IXTETO.Element

Namespace UI_Sparse
Partial Class CCol_Sparse_Bound
    Inherits CCol_Sparse
    Friend m_pdBound As IPropDef
    ''' <summary>
    ''' The column label follows the bound property's name. It is left alone when no property is
    ''' bound.
    ''' </summary>
    Public Overrides Sub Review_Label()
        If Not m_pdBound Is Nothing Then
            Dim sNewLabel As String = m_pdBound.p_sName
            ' During EscapeToFlat mode, the pd is bound to a clone.  The original name is removed from the prop and used
            ' the the column label.  The designated clone remains intact for snapsot reasons
            ' each screen update the column labels must be verified.
            If Not m_sLabel = sNewLabel Then
                p_SparseGridEdit.SetColumnLabel_Ignores(m_ind, sNewLabel)
            End If
        End If
    End Sub
    Public Overrides ReadOnly Property p_SparseType() As ESparseType
        Get
            Return ESparseType.Pd
        End Get
    End Property
    Public ReadOnly Property p_fidBound() As Int32
        Get
            ' Returns 0 when no property is bound.
            If Not m_pdBound Is Nothing Then
                Return m_pdBound.p_id
            End If
            Return 0
        End Get
    End Property

    '---------------------------------------------------------------
    Sub New(ByVal sLabel As String, ByVal coldesc As CColDesc, ByVal idPermanent As Int32, ByVal pd As IPropDef)
        MyBase.new(sLabel, coldesc, idPermanent)
        m_pdBound = pd
    End Sub
    Public Overrides ReadOnly Property p_sKey() As String
        Get
            If Not m_pdBound Is Nothing Then
                ' Prefixed keys keep property columns apart from eiid columns; id 17 gives
                ' "pd_17". An unbound column gives "".
                Return "pd_" & m_pdBound.p_id.ToString
            End If
            Return ""
        End Get
    End Property

    Protected Overrides Sub Event_EditFinsihed(ByVal sender As Object, ByVal e As IXTETO.UI_General.CEventArgs_EditFinished)
        MyBase.Event_EditFinsihed(sender, e)
    End Sub

    ''' <summary>
    ''' Cells of property-bound columns use the bound edit item.
    ''' </summary>
    Friend Overrides Function MakeNewItem() As CItem
        Return New CItem_Sparse_EditBound
    End Function
End Class
End Namespace
