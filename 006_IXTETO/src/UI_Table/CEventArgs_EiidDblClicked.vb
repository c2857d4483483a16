' Event arguments that carry one CEIID, held in m_eiid for handlers to read.
Option Strict Off
Option Explicit On
Imports IXTETO.Element


Namespace UI_Table
Class CEventArgs_EiidDblClicked
	Inherits System.EventArgs
	Friend m_eiid As CEIID
	
	Public Sub New(ByVal eiid As IXTETO.Element.CEIID)
        MyBase.New()
		m_eiid = eiid
	End Sub
End Class
End Namespace
