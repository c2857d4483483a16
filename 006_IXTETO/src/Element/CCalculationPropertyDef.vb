' Wraps a CCalculationPropertyDesc as an IPropDef tied to a parent object definition. Most typed
' answers come from the term's return type, worked out with the parent's id as an Obj data type.
' p_dt, p_type, p_imgindIcon and p_RefObjDef all build on that lookup, and p_dt repeats it on
' every read. Flags start fully visible and gain hidden or BackAdder bits from the field def flags
' and the typed format. A property counts as valid only while it has a parent and Invallidate has
' not been called.
Option Strict Off
Option Explicit On

Namespace Element
Friend Class CCalculationPropertyDef
	Inherits CCalculationPropertyDesc
	Implements IXTETO.calc.IPropDef
	''' <summary>
	''' Parent object definition whose id is the context for typing the term; without it
	''' MakeDataType returns Nothing and p_bIsVallid is False.
	''' </summary>
	Friend m_odParent As IXTETO.calc.IObjDef
	''' <summary>
	''' Only Invallidate sets this, and nothing here clears it, so once invalidated the property
	''' stays invalid.
	''' </summary>
	Friend m_bInvallid As Boolean = False
	
	Public ReadOnly Property p_bIsTable() As Boolean
		Get
			Dim lidParentObjDef As Long = 0
			' With no parent, id 0 is passed on to IsTermTable.
			If Not m_odParent Is Nothing Then lidParentObjDef = m_odParent.p_Id
			p_bIsTable = IXTETO.UI_Format.modFormat.IsTermTable(lidParentObjDef, m_term, MyBase.p_sTypedFormat)
		End Get
	End Property
	
	Public Shadows ReadOnly Property p_sTypedFormat() As String Implements IXTETO.calc.IPropDef.p_sTypedFormat
		Get
			p_sTypedFormat = MyBase.p_sTypedFormat
		End Get
	End Property
	
	Public ReadOnly Property p_Flags() As IXTETO.calc.EPropDefFlags Implements IXTETO.calc.IPropDef.p_Flags
		Get
			' The hidden bits are OR'd on top and never clear the visible ones, so with only
			' HiddenInViews the result is ViewVisible|CalcVisible|UserVisible|UserHiddenFromview.
			p_Flags = IXTETO.calc.EPropDefFlags.ViewVisible Or IXTETO.calc.EPropDefFlags.CalcVisible Or IXTETO.calc.EPropDefFlags.UserVisible
			If IsFieldDefFlagsSet(FFieldDefFlags.HiddenInViews) Then
				p_Flags = p_Flags Or IXTETO.calc.EPropDefFlags.UserHiddenFromview
			End If
			If IsFieldDefFlagsSet(FFieldDefFlags.HiddenInCalcs) Then
				p_Flags = p_Flags Or IXTETO.calc.EPropDefFlags.UserHiddenFromCalcs
			End If
			' Any "A" anywhere in the typed format, case-sensitive, adds BackAdder.
			If Me.m_sTypedFormat.Contains("A") Then
				p_Flags = p_Flags Or IXTETO.calc.EPropDefFlags.BackAdder
			End If
		End Get
	End Property
	
	Friend Sub New(ByVal cpdesc As CCalculationPropertyDesc, ByVal odParent As IXTETO.calc.IObjDef)
		MyBase.New(cpdesc)
		m_odParent = odParent
	End Sub
	
	Friend Sub New(ByVal env As IXTETO.calc.IEnv, ByVal odParent As IXTETO.calc.IObjDef, ByVal f As IXTETO.general.CAccessor)
		MyBase.New(env, f)
		m_odParent = odParent
	End Sub
	
	Friend Function MakeDataType() As IXTETO.calc.CDataType Implements IXTETO.calc.IPropDef.MakeDataType
		If Not m_odParent Is Nothing Then
			' The term is typed as if applied to an object of the parent's type; with no parent
			' the result stays Nothing.
			MakeDataType = m_term.GetReturnType(New IXTETO.calc.CDataType(IXTETO.calc.EDataType.Obj, m_odParent.p_Id), "")
		End If
	End Function
	
	
	Friend ReadOnly Property p_dt() As IXTETO.calc.EDataType Implements IXTETO.calc.IPropDef.p_dt
		Get
			Dim dt As IXTETO.calc.CDataType
			Dim sError As String
			
			sError = ""
			dt = m_term.GetReturnType(New IXTETO.calc.CDataType(IXTETO.calc.EDataType.Obj, m_odParent.p_Id), "")
			If (dt Is Nothing) And (sError = "") Then
				sError = "Can not ascertain data type"
			End If
			
			' A return type that cannot be resolved is reported as EDataType.Err, not Nothing.
			If Not dt Is Nothing Then p_dt = dt.m_dt Else p_dt = IXTETO.calc.EDataType.Err
		End Get
	End Property
	
	Public ReadOnly Property p_id() As Integer Implements IXTETO.calc.IPropDef.p_id
		Get
			p_id = m_idPropDef
		End Get
	End Property
	
	Public ReadOnly Property p_imgindIcon() As Integer Implements IXTETO.calc.IPropDef.p_imgindIcon
		Get
			Select Case Me.p_dt
				' Single references and collections get different icons; every other data type,
				' Err included, falls to the value icon.
				Case IXTETO.calc.EDataType.Obj, IXTETO.calc.EDataType.AggReference, IXTETO.calc.EDataType.CompRefSolo
					p_imgindIcon = 4 'IXTETO.eImageIndex_Singular 
				Case IXTETO.calc.EDataType.ObjCollection, IXTETO.calc.EDataType.CompRefCol
					p_imgindIcon = 2 ' eImageIndex_Collection
				Case IXTETO.calc.EDataType.ValueCollection
					p_imgindIcon = 9 'eImageIndex_ValueCollection
				Case Else
					p_imgindIcon = 17 'eImageIndex_Value
			End Select
		End Get
	End Property
	
	
	
	Friend ReadOnly Property p_RefObjDef() As IXTETO.calc.IObjDef Implements IXTETO.calc.IPropDef.p_RefObjDef
		Get
			Dim dt As IXTETO.calc.CDataType
			
			' Resolves the element type uid of the term's data type through the term's
			' environment, with no ghosts; any missing link in the chain leaves the result
			' Nothing.
			dt = MakeDataType()
			If Not dt Is Nothing Then
				If Not m_term Is Nothing Then
					If Not m_term.m_env Is Nothing Then
						p_RefObjDef = m_term.m_env.GetObjDef(dt.p_uidElementType, IXTETO.calc.EGhost.No)
					End If
				End If
			End If
		End Get
	End Property
	
	
	Public ReadOnly Property p_sHint() As String Implements IXTETO.calc.IPropDef.p_sHint
		Get
			p_sHint = m_sHint
		End Get
	End Property
	
	
	Public ReadOnly Property p_sName() As String Implements IXTETO.calc.IPropDef.p_sName
		Get
			p_sName = m_sName
		End Get
	End Property
	
	Friend ReadOnly Property p_type() As IXTETO.calc.EPropType Implements IXTETO.calc.IPropDef.p_type
		Get
			Dim dt As IXTETO.calc.EDataType
			
			dt = Me.p_dt
			' Each read recomputes p_dt, so the type follows any change in the term.
			p_type = ConvertReturnTypeToPropertyType(dt)
		End Get
	End Property
	
	Public Function p_bIsVallid() As Boolean Implements IXTETO.calc.IPropDef.p_bIsVallid
		' Both conditions must hold.
		p_bIsVallid = Not (m_odParent Is Nothing) And Not m_bInvallid
	End Function
	
	Public Sub Invallidate()
		m_bInvallid = True
	End Sub
	
	Public ReadOnly Property p_Term() As IXTETO.calc.CTerm Implements IXTETO.calc.IPropDef.p_Term
		Get
			p_Term = m_term
		End Get
	End Property
	
	Public ReadOnly Property p_sMarker() As String Implements IXTETO.calc.IPropDef.p_sMarker
		Get
			p_sMarker = m_sMarker
		End Get
	End Property
	
End Class
End Namespace
