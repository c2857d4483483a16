' Common base for sparse clause view items; both construction paths, from a clause or from a
' stream, pass straight through to CViewItem_Clause.
Imports IXTETO.UI_Clause
Imports ixteto.element
Imports IXTETO.general
Imports IXTETO.calc
Imports System.IO

Namespace UI_Sparse
  Friend MustInherit Class CViewItem_Clause_Sparse
    Inherits CViewItem_Clause

    Public Sub New(ByVal store As Store.CStore, ByVal odContext As IObjDef, ByVal clause As CPara_Clause, ByVal idPropDef As Integer)
      MyBase.new(store, odContext, clause, idPropDef)
    End Sub

    ''' <summary>
    ''' Left empty, so sparse clauses add nothing when absolute references are assured.
    ''' </summary>
    Friend Overrides Sub AssureAbsoluteRefs(ByVal zCreatedImgs As Collections.ObjectModel.Collection(Of CCreatedImg))

    End Sub

    ''' <summary>Load contructor to be called from the derived view items instead of WViewFormat_Document</summary>
    Public Sub New(ByVal store As Store.CStore, ByVal envLoadContext As IEnv, ByVal etContext As CElementType, ByVal br As BinaryReader)
      MyBase.new(store, envLoadContext, etContext, br)
    End Sub

  End Class

End Namespace
