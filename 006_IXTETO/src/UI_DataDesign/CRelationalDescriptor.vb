' Holds a relation type and a name, and the name starts as an empty string.
Option Strict Off
Option Explicit On 

Imports IXTETO.Data_Structure.RelationalModel

Namespace UI_DataDesign
	Class CRelationalDescriptor
		
		
		Friend m_RelType As ERelType
		Friend m_Name As String
		Public Sub New()
			MyBase.New()
			m_Name = ""
		End Sub
		
	End Class
End Namespace
