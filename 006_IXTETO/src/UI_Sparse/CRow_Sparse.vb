Option Explicit On 
Option Strict On

Imports IXTETO.general
Imports IXTETO.UI_Table

Namespace UI_Sparse
''' <summary>
''' Grid row keyed by one element eiid, from which its name and key are taken.
''' </summary>
Friend Class CRow_Sparse
	Inherits Datagrid.CRow


	Friend m_eiid As Element.CEIID

	Friend Overrides Function MakeRowName() As String
		If Element.IsEiidNotEmpty(m_eiid) Then
			Return m_eiid.p_sReference
		Else
			Return ""
		End If
	End Function

	Public Overridable Sub Review_Label()
		'
		' called when the row needs to review its label_ignores label that may have irrelevant flags
		'
		If Not m_eiid Is Nothing And Not m_gridParent Is Nothing Then
			m_gridParent.p_parent.SetRowLabel_Ignores(m_index, m_eiid.p_sReference)
		End If
	End Sub

	' [index] cell to return : 1 based [0 == row ref]
	Default Public ReadOnly Property p_ItemSparse(ByVal iCol As Integer) As CItem_Sparse
		Get
			' CType throws InvalidCastException if the cell at iCol is not a CItem_Sparse.
			Return CType(p_Item(iCol), CItem_Sparse)
		End Get
	End Property

	''' <summary>
	''' Updates only the columns listed in cup and stops at the first cell reporting Disconnected or
	''' NoReadableSession. Every other cell result, failures included, leaves the row result OK.
	''' </summary>
	Friend Function Update_try(ByVal ua As calc.CUpdateArgs, ByVal cup As IXTETO.Element.CColUpdatePattern) As ETryOpenResult

		'
		' called from self and CCell..
		'

		Dim tryres As ETryOpenResult = ETryOpenResult.OK

		If Not m_gridParent Is Nothing And Not cup Is Nothing Then
			'
			' a blank eid means the cell mimics missing target values 
			'
			For Each edc As CCol_Sparse In cup.m_xDos
				Select Case Me.p_ItemSparse(edc.m_ind).Update_try(ua)
					Case general.ETryOpenResult.Disconnected
						tryres = general.ETryOpenResult.Disconnected
					Case general.ETryOpenResult.NoReadableSession
						tryres = general.ETryOpenResult.NoReadableSession
					Case Else
				End Select
				If tryres <> general.ETryOpenResult.OK Then Exit For
			Next


		End If
		Return tryres

	End Function

	Sub New(ByVal eiid As Element.CEIID)
		m_eiid = eiid
	End Sub

	''' <summary>
	''' Empty when no eiid is set. Otherwise it is the unique ID as text, the same text
	''' CPrintSparseRowDetail stores.
	''' </summary>
	Public ReadOnly Property p_sKey() As String
		Get
			If Not m_eiid Is Nothing Then
				Return m_eiid.p_iUniqueID.ToString
			Else
				Return ""
			End If
		End Get
	End Property
End Class

End Namespace
