' Column whose tag holds a calc term used as its condition; the constructor passes name,
' descriptor and permanent id to the base column.
Imports System.Math
Imports IXTETO.Element

Namespace UI_Spin
Friend Class CColumn_Condition
	Inherits Datagrid.CColumn
	Public Sub New(ByVal sName As String, ByVal termCondition As calc.CTerm, ByVal coldesc As Datagrid.CColDesc, _
	ByVal idPermanent As Integer)
		MyBase.New(sName, coldesc, idPermanent)
		p_termCondition = termCondition
	End Sub
	''' <summary>
	''' The term is kept in the inherited m_tag, so the getter and setter share that field.
	''' </summary>
	Public Property p_termCondition() As calc.CTerm
		Get
			Return m_tag
		End Get
		Set(ByVal Value As calc.CTerm)
			m_tag = Value
		End Set
	End Property
End Class

End Namespace
