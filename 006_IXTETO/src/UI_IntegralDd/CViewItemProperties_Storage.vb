' Sets up the property-editing state for an item that lives in storage, recording the original
' settings of the field or calculated property being edited. The callers either pass just the
' store and element type, or pass a property definition whose concrete kind picks the edit mode.
' For a calculated property, the constructor also records its table display, its return type and
' the data type of any cache field.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic

Imports IXTETO.calc
Imports IXTETO.Element
Imports IXTETO.Store
Imports IXTETO.UI_General
Imports IXTETO.system.modSystem
Imports IXTETO.general.modGeneral
Imports IXTETO.assists.modAssists
Imports IXTETO.Element.modElement
Imports IXTETO.Struc.modStruc
Imports IXTETO.calc.modMaths
Imports IXTETO.valueset.modValueSet
Imports IXTETO.UI_ObjectAssist.modObjectAssist
Imports IXTETO.UI_Format.modFormat
Imports IXTETO.UI_Clause.modPara_Clause
Imports IXTETO.UI_Sparse.modPara_Clause_Sparse
Imports IXTETO.UI_Typed.modPara_Formats_Typed
Imports IXTETO.UI_General.modTypedFormat
Imports IXTETO.Store.modStore

Namespace UI_IntegralDd
Friend Class CViewItemProperties_Storage
	Inherits CViewItemProperties
	
	
	''' <summary>
	''' Uses the store as the evaluation environment and the element type as its own view context,
	''' so no separate environment or view object is needed.
	''' </summary>
	Public Sub New(ByVal store As CStore, ByVal etContext As CElementType, ByVal zMarkers As Collection, ByVal VisibleAs As EVisibleAs, Optional ByVal SubstiutionHandler As PrepareForFieldSubstitution = Nothing)
		MyBase.New(store, store, etContext, etContext, zMarkers, VisibleAs, SubstiutionHandler)
		
	End Sub
	
	Public Sub New(ByVal store As CStore, ByVal env As calc.IEnv, ByVal etContext As CElementType, ByVal odViewContext As IObjDef, ByVal zMarkers As Collection, ByVal pdOriginal As IPropDef, ByVal VisibleAs As EVisibleAs, Optional ByVal SubstiutionHandler As PrepareForFieldSubstitution = Nothing)
		MyBase.New(store, env, etContext, odViewContext, zMarkers, VisibleAs, SubstiutionHandler)
		
		' Compares the exact runtime type, so only a plain CFieldDef takes this branch; any other
		' kind goes on to the IsType test.
		If pdOriginal.GetType Is GetType(CFieldDef) Then
			m_fdOriginal = pdOriginal
			' A key field is edited as a title, and this branch records no typed format for it.
			If m_fdOriginal.p_bIsKey Then
				m_PropertyEditType = EPropertyEditType.FieldDef_title
			Else
				m_PropertyEditType = EPropertyEditType.FieldDef_standard
				m_sOriginalTypedFormat = m_fdOriginal.p_sTypedFormat
			End If
			
			m_bOriginallyFreezable = m_fdOriginal.p_bFreezable
		ElseIf IsType(pdOriginal, GetType(CCalculationPropertyDef)) Then
			m_CalculationPropertyDef = pdOriginal
			m_sOriginalTypedFormat = m_CalculationPropertyDef.p_sTypedFormat
			m_PropertyEditType = EPropertyEditType.FieldDef_Calc
			
			' Whether the property shows as a table is judged against the view context's id, not
			' the element type's.
			m_bDisplayAsTable_Original = IsTermTable(odViewContext.p_id, m_CalculationPropertyDef.m_term, m_CalculationPropertyDef.p_sTypedFormat)
			
			m_bOriginalIsCalcField = True
			m_bOriginallyFreezable = m_CalculationPropertyDef.p_bFreezable
			
			' The term's return type is resolved as if it were evaluated on an object of the
			' context element type.
			m_dtOriginalHardCalcPropContext = New CDataType(EDataType.Obj, etContext.p_id)
			Dim errstring As String
			m_dtOriginalCalcPropCache = m_CalculationPropertyDef.m_term.GetReturnType(m_dtOriginalHardCalcPropContext, errstring)
			' A missing result or any error text falls back to a type of none.
			If m_dtOriginalCalcPropCache Is Nothing Or errstring <> vbNullString Then
				m_dtOriginalCalcPropCache = New CDataType(EDataType.none)
			End If

			m_cpdOriginal = m_CalculationPropertyDef

			m_dtOriginalCalcPropCache = New CDataType(EDataType.none)
			
			' When the property names a cache field, the cache type comes from that field's
			' definition on the context element type; otherwise it stays none.
			If m_cpdOriginal.m_fdiCache <> Nothing Then
				Dim fd As CFieldDef
				fd = etContext.p_FieldDef(m_cpdOriginal.m_fdiCache)
				If Not fd Is Nothing Then
					m_dtOriginalCalcPropCache = fd.GetDataType
				End If
			End If
			
		Else
			gStop()
		End If
		
		' These fields come from the IPropDef interface, so they are set the same way for both
		' field and calculated definitions.
		m_sOriginalTypedFormat = pdOriginal.p_sTypedFormat
		m_sOriginalMarker = pdOriginal.p_sMarker
		m_sOriginalHint = pdOriginal.p_sHint
		m_edtOriginal = pdOriginal.p_dt
		
	End Sub
	
	Public Overrides ReadOnly Property p_Weight() As EWeight
		Get
			p_Weight = EWeight.Storage
		End Get
	End Property
End Class
End Namespace
