Option Strict On
Option Explicit On 

Imports IXTETO.calc
Imports IXTETO.Datagrid
Imports IXTETO.general
Imports IXTETO.UI_General
imports IXTETO.Element

Namespace UI_Sparse
''' <summary>
''' Eiid column for the calc grid. Only the item type differs from the base.
''' </summary>
Friend Class CCol_Sparse_Eiid_Calc
    Inherits CCol_Sparse_Eiid

    Public Sub New(ByVal sLabel As String, ByVal coldesc As CColDesc, ByVal idPermanent As Int32, ByVal ref As CEIID)
        MyBase.New(sLabel, coldesc, idPermanent, ref)
    End Sub
    '   The calc grid needs to oveload this so that it can distiguish between columns with the same
    '       def but diffenrent eiid bindings
    Friend Overrides Function MakeNewItem() As CItem
        Return New CItem_Sparse_GridCalc
    End Function

End Class
End Namespace
