Imports IXTETO.calc

Namespace UI_calc
Partial Friend MustInherit Class CPara_termbase
	''' <summary>
	''' Protected, so classes derived from this abstract base share these three fields directly.
	''' </summary>
	Protected m_env As IEnv
	Protected m_TermEventRepresentative As CTermEventRepresentative
	Protected m_SymbolSuplier As ISymbolSuplier
End Class

Partial Friend Class CPara_TermPair
	Private c_calculationParent As WTerm_Calculation
	Private m_dtContext As CDataType
	Private m_term As CTerm
	''' <summary>
	''' Friend, so other code in the assembly can read and set the name directly.
	''' </summary>
	Friend m_sTermName As String = ""
End Class
End Namespace
