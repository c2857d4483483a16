' Base for sparse-grid cells: it casts the parent column and row to their sparse types. Subclasses
' supply the edit host, the update step and the edit control.
Option Explicit On
Option Strict On

Imports System.Drawing.Printing

Namespace UI_Sparse
Friend MustInherit Class CItem_Sparse
	Inherits Datagrid.CItem


	Public ReadOnly Property p_seCol_Eiid() As CCol_Sparse_Eiid
		Get
			Return CType(m_colParent, CCol_Sparse_Eiid)
		End Get
	End Property

	Public ReadOnly Property p_seRow() As CRow_Sparse
		Get
			Return CType(m_rowParent, CRow_Sparse)
		End Get
	End Property

	Public MustOverride Function GetEditHost() As Element.CField


	Public Overridable Function Update_try(ByVal ua As calc.CUpdateArgs) As general.ETryOpenResult
		Return general.ETryOpenResult.OK
	End Function

	''' <summary>
	''' By default there is no editor; the bound subclass overrides this.
	''' </summary>
	Friend Overridable Function GetEditControl_Val(ByVal store As Store.CStore, ByVal env As calc.IEnv) As UI_General.IBindableEditControl
        Return Nothing
	End Function
End Class

End Namespace
