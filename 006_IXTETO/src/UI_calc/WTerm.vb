' A bordered, margined base control that holds one term together with the environment, store,
' context object definition, required data type and an id passed in by the caller. GetTerm returns
' the stored term as it is. Subclasses override Format, ClearSelection and MakeCheckState and
' report edits through OnTermChanged.
Imports IXTETO.Calc
Imports IXTETO.general
Imports IXTETO.UI_Page

Namespace UI_calc
Partial Friend Class WTerm : Inherits CMargined
	Event Event_TermChanged As EventType_NoArgs
	Friend m_dtRequired As New CDataType(EDataType.none)
	Friend m_uidThis As Long = 0
    Public Sub New(ByVal store As Store.CStore, ByVal env As IEnv, ByVal term As CTerm, ByVal odContext As IObjDef, ByVal dtRequired As CDataType, ByVal uidthis As Long)
		MyBase.New()
		
		SetAllMargins(3)
		SetBorder(1, Color.Gray)
		m_env = env
		m_store = store
		m_term = term
		m_odContext = odContext
		m_dtRequired = dtRequired
		m_uidThis = uidthis
	End Sub
	Friend Overridable Function MakeCheckState() As TestScript.CCheckState
		
		modGeneral.gStop()
		Return New TestScript.CCheckState("", Nothing)
	End Function
	Friend Overridable Sub ClearSelection()
	End Sub
	Friend Function GetTerm() As CTerm
		
		Return m_term
	End Function
	''' <summary>
	''' Raises Event_TermChanged with this control as the sender.
	''' </summary>
	Protected Sub OnTermChanged(ByVal e As System.EventArgs)
		RaiseEvent Event_TermChanged(Me, e)
	End Sub
	Friend Overridable Sub Format()
	End Sub
	
	Protected ReadOnly Property m_dbs() As Element.CDataBase
		Get
			Return m_store.m_dbs
		End Get
	End Property
End Class 
End Namespace
