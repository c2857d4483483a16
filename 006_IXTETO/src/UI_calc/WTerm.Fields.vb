Imports IXTETO.Calc

Namespace UI_calc
Partial Friend Class WTerm
	''' <summary>
	''' Friend, so every part of this partial class and the rest of the assembly can reach them.
	''' </summary>
	Friend m_env As IEnv
	Friend m_term As CTerm
	Friend m_odContext As IObjDef
End Class
End Namespace
