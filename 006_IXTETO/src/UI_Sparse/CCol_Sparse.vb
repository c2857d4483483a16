' Abstract base for sparse grid columns. Subclasses supply the sparse type and key and may refresh
' their label. The base ignores sorter clicks, so these columns never sort, and it always reports
' itself as not read-only. It reaches its owning grid through the panel's parent.
Option Strict On
Option Explicit On 

Imports IXTETO.calc
Imports IXTETO.Datagrid
Imports IXTETO.general
Imports IXTETO.UI_General
Namespace UI_Sparse
Friend MustInherit Class CCol_Sparse
    Inherits CColumn
    Protected Overrides Sub Event_SorterClicked(ByVal sender As Object, ByVal e As System.EventArgs)
        Return
    End Sub
    Public MustOverride ReadOnly Property p_SparseType() As ESparseType
    Public MustOverride ReadOnly Property p_sKey() As String
    Public Overridable Sub Review_Label()

    End Sub
    Public ReadOnly Property p_SparseGridEdit() As WSparseGrid
        Get
            ' CType throws InvalidCastException when the panel's parent is not a WSparseGrid.
            Return CType(m_pnl.p_parent, WSparseGrid)
        End Get
    End Property
    ' In the type level we can always overide the readonly and let the sparce grid manage this
    Public ReadOnly Property p_bReadOnly() As Boolean
        Get
            Return False
        End Get
    End Property
    '------------------------------------------------------------------------
    Sub New(ByVal sLabel As String, ByVal coldesc As CColDesc, ByVal idPermanent As Int32)
        MyBase.new(sLabel, coldesc, idPermanent)
    End Sub

End Class
End Namespace
