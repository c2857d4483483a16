' Builds the property-editing state for a view item, where the edit mode comes from what the
' caller supplies. The constructors chain through MyClass.New down to the base call at the top of
' the class. Each outer constructor first gets the marker, hint and typed format set by an inner
' one, then picks the edit mode. The options are a spin-table term list, an input description, a
' calculation term (virtual table or plain calc), or the property type of a clause. The input
' description and sparse descriptors are kept in private fields and exposed through read-only
' overrides.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic

Imports IXTETO.calc
Imports IXTETO.Element
Imports IXTETO.Store
Imports IXTETO.UI_General
Imports IXTETO.UI_Clause
Imports IXTETO.UI_Sparse
Imports IXTETO.Element.modElement
Imports IXTETO.UI_Sparse.modPara_Clause_Sparse
Imports IXTETO.Store.modStore
Imports IXTETO.calc.modMaths
Imports IXTETO.valueset.modValueSet
Imports IXTETO.UI_ObjectAssist.modObjectAssist
Imports IXTETO.UI_Clause.modPara_Clause
Imports IXTETO.UI_Format.modFormat
Imports IXTETO.UI_General.modTypedFormat
Imports IXTETO.system.modSystem

Namespace UI_IntegralDd
Friend Class CViewItemProperties_View
	Inherits CViewItemProperties
	
	
	''' <summary>
	''' Spin-table item: there is no typed format, the data type stays none, and the term list is
	''' kept as the original term.
	''' </summary>
	Public Sub New(ByVal store As CStore, ByVal env As calc.IEnv, ByVal etContext As CElementType, ByVal odViewContext As IObjDef, ByVal zMarkers As Collection, ByVal sMarker As String, ByVal sHint As String, ByVal termList As calc.CTerm, ByVal VisibleAs As EVisibleAs, Optional ByVal SubstiutionHandler As PrepareForFieldSubstitution = Nothing)
		MyClass.New(store, env, etContext, odViewContext, zMarkers, VisibleAs, SubstiutionHandler)
		
		m_sOriginalMarker = sMarker
		m_sOriginalHint = sHint
		m_edtOriginal = EDataType.none
		m_termOriginal = termList
		m_PropertyEditType = EPropertyEditType.View_SpinTable
		m_dtOriginalHardCalcPropContext = New CDataType(EDataType.Obj, etContext.p_id)
	End Sub
	
	''' <summary>
	''' Only passes through to the base constructor and picks no edit mode; the other constructors
	''' build on it.
	''' </summary>
	Public Sub New(ByVal store As CStore, ByVal env As calc.IEnv, ByVal etContext As CElementType, ByVal odCalcContext As IObjDef, ByVal zMarkers As Collection, ByVal VisibleAs As EVisibleAs, Optional ByVal SubstiutionHandler As PrepareForFieldSubstitution = Nothing)
		MyBase.New(store, env, etContext, odCalcContext, zMarkers, VisibleAs, SubstiutionHandler)
		
	End Sub
	
	Public Overrides ReadOnly Property p_Weight() As EWeight
		Get
			p_Weight = EWeight.View
		End Get
	End Property
	
	''' <summary>
	''' Records the marker, hint and typed format with a data type of none, but leaves the edit mode
	''' for the calling constructor to choose.
	''' </summary>
	Public Sub New(ByVal store As CStore, ByVal env As calc.IEnv, ByVal etContext As CElementType, ByVal odViewContext As IObjDef, ByVal zMarkers As Collection, ByVal sMarker As String, ByVal sHint As String, ByVal sTypedFormat As String, ByVal VisibleAs As EVisibleAs, Optional ByVal SubstiutionHandler As PrepareForFieldSubstitution = Nothing)
		MyClass.New(store, env, etContext, odViewContext, zMarkers, VisibleAs, SubstiutionHandler)
		
		m_sOriginalTypedFormat = sTypedFormat
		m_sOriginalMarker = sMarker
		m_sOriginalHint = sHint
		m_edtOriginal = EDataType.none
	End Sub
	
	
	''' <summary>
	''' Input item: reuses the typed-format constructor, then fixes the mode to View_Input and keeps
	''' the input description for p_idOriginal.
	''' </summary>
	Public Sub New(ByVal store As CStore, ByVal env As calc.IEnv, ByVal etContext As CElementType, ByVal odViewContext As IObjDef, ByVal zMarkers As Collection, ByVal sMarker As String, ByVal sHint As String, ByVal sTypedFormat As String, ByVal idOriginal As CInputDesc, ByVal VisibleAs As EVisibleAs, Optional ByVal SubstiutionHandler As PrepareForFieldSubstitution = Nothing)
		MyClass.New(store, env, etContext, odViewContext, zMarkers, sMarker, sHint, sTypedFormat, VisibleAs, SubstiutionHandler)
		
		m_PropertyEditType = EPropertyEditType.View_Input
		m_idOriginal = idOriginal
	End Sub
	
	''' <summary>
	''' A calculation term takes priority over the clause; the clause is read only when termViewCalc
	''' is Nothing.
	''' </summary>
	Public Sub New(ByVal store As CStore, ByVal env As calc.IEnv, ByVal etContext As CElementType, ByVal odViewContext As IObjDef, ByVal zMarkers As Collection, ByVal sMarker As String, ByVal sHint As String, ByVal sTypedFormat As String, ByVal pdViewOriginal As IPropDef, ByVal termViewCalc As CTerm, ByVal VisibleAs As EVisibleAs, ByVal clause As CPara_Clause, Optional ByVal SubstiutionHandler As PrepareForFieldSubstitution = Nothing)
		MyClass.New(store, env, etContext, odViewContext, zMarkers, sMarker, sHint, sTypedFormat, VisibleAs, SubstiutionHandler)
		
		m_termOriginal = termViewCalc
		
		m_pdViewOriginal = pdViewOriginal
		
		If Not termViewCalc Is Nothing Then
			Dim err As String
			err = ""
			
			Dim dt As CDataType
			' This call uses the element type's m_uid, while the other context types here use
			' p_id. If the call reports an error or returns Nothing, m_edtOriginal keeps the none
			' set by the chained constructor.
			dt = termViewCalc.GetReturnType(New CDataType(EDataType.Obj, etContext.m_uid), err)
			If err = "" And Not dt Is Nothing Then
				m_edtOriginal = dt.m_dt
			End If
			' A term judged to be a table becomes a virtual-table edit; any other term becomes a
			' plain calculated view item.
			m_bDisplayAsTable_Original = IsTermTable(odViewContext.p_id, termViewCalc, sTypedFormat)
			If m_bDisplayAsTable_Original Then
				m_PropertyEditType = EPropertyEditType.View_VirtualTable
			Else
				m_PropertyEditType = EPropertyEditType.View_Calc
			End If
		Else
			If Not clause Is Nothing Then
				' Any property type other than these three leaves the edit mode as the chained
				' constructors left it.
				Select Case clause.p_PropertyType
					Case EPropertyType.Input
						m_PropertyEditType = EPropertyEditType.View_Input
					Case EPropertyType.SparseEdit
						m_PropertyEditType = EPropertyEditType.View_SparseEdit
						Dim idClause As CPara_Clause_Sparse_Edit
						' With Option Strict Off this is an implicit narrowing cast, which throws
						' InvalidCastException at runtime if the clause is not that subclass.
						idClause = clause
						m_sdeOriginal = idClause.p_SparseDesc_Edit.Clone
					Case EPropertyType.CalcGrid
						m_PropertyEditType = EPropertyEditType.View_CalcGrid
						Dim cgClause As CPara_Clause_Sparse_Calc
						cgClause = clause
						m_sdcOriginal = cgClause.p_SparseDesc_calc.Clone
				End Select
			Else
				' With neither a term nor a clause, the item falls back to being an input.
				m_PropertyEditType = EPropertyEditType.View_Input
			End If
			
			
		End If
		
		' Set on every path through this constructor, so later code always has an
		' object-of-element-type context.
		m_dtOriginalHardCalcPropContext = New CDataType(EDataType.Obj, etContext.p_id)
		
	End Sub
	
	
	''' <summary>
	''' Filled only by the input-description constructor; every other constructor leaves it Nothing.
	''' </summary>
	Private m_idOriginal As CInputDesc
	Public Overrides ReadOnly Property p_idOriginal() As CInputDesc
        Get
            p_idOriginal = m_idOriginal
        End Get
	End Property
	
	
	''' <summary>
	''' Holds what Clone returned from a SparseEdit clause; it is Nothing on every other path.
	''' </summary>
	Private m_sdeOriginal As CSparseDesc_Edit
	Public Overrides ReadOnly Property p_sdeOriginal() As CSparseDesc_Edit
        Get
            p_sdeOriginal = m_sdeOriginal
        End Get
	End Property
	
	''' <summary>
	''' Holds what Clone returned from a CalcGrid clause; it is Nothing on every other path.
	''' </summary>
	Private m_sdcOriginal As CSparseDesc_Calc
	Public Overrides ReadOnly Property p_sdcOriginal() As CSparseDesc_Calc
        Get
            p_sdcOriginal = m_sdcOriginal
        End Get
	End Property
	
End Class
End Namespace
