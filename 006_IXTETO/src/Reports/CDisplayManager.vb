' Manages the saved view definitions for one element type. They are stored as child elements of a
' display-manager element in two collection fields, one for instance views and one for list views.
' Init binds to that element, resolves the context element type from a uid string stored on it and
' loads both fields into cached collections. BringUpToDate_AR reloads the cache whenever the
' element's local update version differs from the one recorded at the last load. IsView and
' GetViews read only the cached instance views, while GetView and the add, update and delete
' methods work on the stored fields directly, so the cache shows writes only after a reload. The
' store has to come through the constructor before Init, which uses it for the type lookup.
Imports System.Collections.ObjectModel
Imports IXTETO.UI_Grid
Imports IXTETO.UI_Form
Imports IXTETO.UI_Tabs
Imports IXTETO.Calc
Imports IXTETO.UI_DocText
Imports IXTETO.Element
Imports IXTETO.Store
Imports IXTETO.UI_Graph
Imports IXTETO.UI_General
Imports IXTETO.UI_Plot
Imports IXTETO.general
Imports IXTETO.UI_User

Namespace Reports
Friend Class CDisplayManager
Dim m_eiidDisplayManager As IXTETO.Element.CEIID
Dim m_store As IXTETO.Store.CStore
Dim m_etContext As IXTETO.Element.CElementType
''' <summary>
''' Stamped onto every view loaded into the cache, whatever was stored.
''' </summary>
Dim m_Globality as EGlobality = EGlobality.Ambiguous
''' <summary>
''' Element version recorded at the last reload, compared in BringUpToDate_AR.
''' </summary>
Dim m_iLocalUpdateVersion As Integer
Dim m_zInstanceViews As New Collection(Of CViewCarrier_eiid)
Dim m_zListViews As New Collection(Of CViewCarrier_eiid)
''' <summary>
''' The uid string of the context element type, as read in Init.
''' </summary>
Dim m_skey As String


''' <summary>
''' Compares case-insensitively through ToLower and looks at cached instance views only. With no
''' match, the Boolean default of False comes back.
''' </summary>
Friend Function IsView(ByVal sView As String) As Boolean
For Each view As CViewCarrier In m_zInstanceViews
	If view.m_sName.ToLower() = sView.ToLower() Then Return True
Next

End Function

Friend ReadOnly Property p_UpdateVerion As Integer
Get
	' Reads the element's live version, not the one cached at the last reload.
	p_UpdateVerion = m_eiidDisplayManager.p_e.p_iLocalUpdateVersion
End Get
End Property

Friend Function IsOld(Byval iVersion As Integer) as Boolean
' True for any difference, older or newer, from the version the caller holds.
IsOld = m_eiidDisplayManager.p_e.p_iLocalUpdateVersion <> iVersion
End Function


Friend ReadOnly Property p_skey() As String
Get
    p_skey = m_skey
End Get
End Property
Public Function Init(ByVal eiidDisplayManager As IXTETO.Element.CEIID) As Boolean
Init = True
' Precondition: the element is occupied and its type name equals k_sElementType_DisplayManager,
' ignoring case.
gAssert(eiidDisplayManager.p_bIsOccupied)
gAssert(eiidDisplayManager.p_et.m_sName.ToLower() = k_sElementType_DisplayManager.ToLower())
m_eiidDisplayManager = eiidDisplayManager
Dim sSuid As String = eiidDisplayManager.p_e.p_fval_str(k_sfield_DM_suidElementType)
' CLng raises an error if the stored text is not numeric. For "12345", the key becomes "12345" and
' the type lookup uses 12345.
Dim lSuid As Long = CLng(sSuid)
m_skey = sSuid
m_etContext = m_store.p_dd.GetElementType(lSuid)
' When the type is not found, Init returns False and no views are loaded.
Init = (m_etContext IsNot Nothing)

If Init Then
	Reload_AR()
End If
End Function


Public Sub New(ByVal store As IXTETO.Store.CStore, ByVal Globality as EGlobality)
m_store = store
m_Globality = Globality
End Sub

Friend Function p_bIsVallid() As Boolean
' A vacant element makes the manager invalid before the context type is even checked.
If Not m_eiidDisplayManager.p_bIsOccupied Then
	p_bIsVallid = False
	Exit Function
End If

p_bIsVallid = m_etContext.p_bIsVallid()
End Function


Friend Sub BringUpToDate_AR()
If m_eiidDisplayManager.p_e.p_iLocalUpdateVersion <> m_iLocalUpdateVersion Then
	Reload_AR()
End If
End Sub

Private Sub Reload_AR()
' The version is read before the views. A change during the reload still differs at the next
' BringUpToDate_AR, which then reloads again. A failed load records a different version, so the
' next BringUpToDate_AR also reloads.
m_iLocalUpdateVersion = m_eiidDisplayManager.p_e.p_iLocalUpdateVersion
Dim bLoaded As Boolean = True
' New collections are built on each reload. If a load stops partway, the views read before the
' failure still end up in the collection.
m_zInstanceViews = New Collection(Of CViewCarrier_eiid)
If GetViews_try(EViewSource.InstanceField, m_zInstanceViews) <> ETryOpenResult.ok Then bLoaded = False

m_zListViews = New Collection(Of CViewCarrier_eiid)
If GetViews_try(EViewSource.ListField, m_zListViews) <> ETryOpenResult.ok Then bLoaded = False
' Bitwise Not never returns its input; for example, Not 5 gives -6.
If Not bLoaded Then m_iLocalUpdateVersion = Not m_iLocalUpdateVersion
End Sub

Private Function ViewTypeToViewSource(Byval ViewType As EViewType) As EViewSource
' Only List goes to the list field; every other type, None included, goes to the instance field.
Select Case ViewType
	Case EViewType.List
		ViewTypeToViewSource = EViewSource.ListField
	Case Else
		ViewTypeToViewSource = EViewSource.InstanceField
End Select

End Function


Private Function GeViewFieldName(ByVal viewType As EViewType) As String
GeViewFieldName = GeViewFieldName(ViewTypeToViewSource(ViewType))
End Function


Private Function GeViewFieldName(ByVal ViewSource As EViewSource) As String
Select Case ViewSource
	Case EViewSource.InstanceField
		GeViewFieldName = k_sfield_DM_InstanceViews
	Case EViewSource.ListField
		GeViewFieldName = k_sfield_DM_ListViews
	Case Else
		' An unknown source stops and returns "", which GetViewField also checks.
		gStop()
		GeViewFieldName = ""
End Select

End Function

Private Function GetViewField(ByVal viewSource As EViewSource) As IXTETO.Element.CField
Dim sFieldName As String = GeViewFieldName(viewsource)
If sFieldName <> "" Then
	GetViewField = m_eiidDisplayManager.p_e.p_field(sFieldname)
Else
	' The result is then left as Nothing.
	gStop()
End If
End Function

Private Function GetViewField(ByVal viewtype As EViewType) As IXTETO.Element.CField
GetViewField = GetViewField(ViewTypeToViewSource(viewtype))
End Function

Friend Sub GetViews(Byval zViews As  Collection)
' Asserts, then still returns quietly on Nothing. Otherwise it appends cached instance views after
' whatever the caller's collection already holds; list views are not included.
gAssert(Not zViews Is Nothing)
If zViews Is Nothing Then Exit Sub
For Each view As CViewCarrier In m_zInstanceViews
	zViews.Add(view)
Next
End Sub

Friend Function GetViews() As Collection
GetViews = New Collection()
' The function's own result variable is filled through the Sub overload.
GetViews(GetViews)
End Function

''' <summary>
''' Opens the field, converts each child element into a view carrier, stamps the manager's globality
''' on it and stages it in a temporary collection before appending to zViews. The first conversion
''' failure ends the loop and becomes the result.
''' </summary>
Private Function GetViews_try(ByVal ViewSource As EViewSource, Byval zViews As Collection(Of CViewCarrier_eiid)) As ETryOpenResult
GetViews_try = ETryOpenResult.ok
Dim fView as IXTETO.Element.CField = GetViewField(ViewSource)
GetViews_try = fView.EnsureOpen_try(False)
If GetViews_try <> ETryOpenResult.ok Then Exit Function

Dim eiidView As IXTETO.Element.CEIID
Dim zTempViews As New Collection

For Each eiidView In fView.m_zeiidList
	Dim vcTemp As CViewCarrier
	GetViews_try = [global].GetViewCarrierFromViewElement_try(m_store, m_etContext, eiidView, vcTemp)
	If GetViews_try <> ETryOpenResult.ok Then
		Exit For
	End If
	vcTemp.m_Globality = m_Globality
	zTempViews.Add(vcTemp)
Next

' The staging collection is copied even after a failed conversion, so the views read before it are
' kept.
For Each vc As CViewCarrier_eiid In zTempViews
	zViews.Add(vc)
Next

End Function

''' <summary>
''' Writes a carrier into a view element. The key is set first, then the Buffer children are deleted
''' and rebuilt from the carrier's buffer. Only after both succeed are Name and ViewType set, and
''' only where those fields exist. A failure leaves the key already changed.
''' </summary>
Public Function PutViewCarrierToAnElement_val(ByVal eTarget As IXTETO.Element.CElement,ByVal vc As CViewCarrier) As EOpenResult
'Copy from an updated ViewCarrier
'Put to an element for storage.
PutViewCarrierToAnElement_val = EOpenResult.ok
	'Update an existing element: Key, Name, Buffer, 
	eTarget.p_fval_Key = vc.m_sName

	'copy buffer
	dim fBuffer as IXTETO.Element.CField = eTarget.p_field(k_sfieldViewBuffer)

	PutViewCarrierToAnElement_val = fBuffer.DeleteAllChildren_AR_Att() 
	If PutViewCarrierToAnElement_val =  EOpenResult.ok Then
		PutViewCarrierToAnElement_val = m_store.PutBufferToListOfBlobs_AR_Att(vc.m_buffer, fBuffer)
	End If
	
	If PutViewCarrierToAnElement_val = EOpenResult.ok Then
		If eTarget.p_field(k_sfieldView_Name) IsNot Nothing Then eTarget.p_fval_str(k_sfieldView_Name) = vc.m_sName
		If eTarget.p_field(k_sfieldView_ViewType) IsNot Nothing Then eTarget.p_fval_int32(k_sfieldView_ViewType) = vc.m_ViewType
		
	End If
	If vc.m_sName = "***@@@***" Then gAssert(vc.m_ViewType = EViewType.Tablet)

End Function


Public Function AddView_AW(ByVal view As CViewCarrier) As EOpenResult
AddView_AW = EOpenResult.ok
' The view type picks the target field, as in GetViewField.
Dim sFieldName As String = GeViewFieldName(view.m_ViewType)
gAssert(sFieldName <> "")
If sFieldName <> "" Then
	If view.m_sName = "***@@@***" Then gAssert(view.m_ViewType = EViewType.Tablet)
	'		Create a new object,  Give it Key, Name, Type (?), put the buffer to it. 
	      Dim etReport As IXTETO.Element.CElementType = m_store.m_dbs.GetElememtType(k_sElementType_View)
          gAssert(etReport IsNot Nothing)
	' The new element becomes a child in the chosen view field of the display-manager element.
	Dim eView as IXTETO.Element.CElement = m_eiidDisplayManager.p_e.CreateNewChildElement_AW(etReport, sFieldName, -999)
	
	'Update the element contents.  
	
	AddView_AW = PutViewCarrierToAnElement_val(eView, view)
	
End If
End Function


Public Function UpdateView_AW(ByVal viewUpdate As CViewCarrier_eiid) As EOpenResult
UpdateView_AW = EOpenResult.ok
' A vacant eiid gives GeneralFailure without touching any element.
If Not modElement.IsEiidOccupied(viewUpdate.m_eiidView) Then

	UpdateView_AW = EOpenResult.GeneralFailure
End If
If UpdateView_AW = EOpenResult.ok Then
	UpdateView_AW = UpdateView_AW(viewUpdate, viewUpdate.m_eiidView.p_e)
End If

End Function


Public Function UpdateView_AW(ByVal viewUpdate As CViewCarrier, ByVal eUpdate As IXTETO.Element.CElement) As EOpenResult
UpdateView_AW = EOpenResult.ok
' An invalid element gives GeneralFailure, and no write is made.
If Not eUpdate.p_bIsVallid() Then

	UpdateView_AW = EOpenResult.GeneralFailure
End If
	
If UpdateView_AW = EOpenResult.ok Then
	UpdateView_AW = PutViewCarrierToAnElement_val(eUpdate, viewUpdate)
End If
End Function

Public Function UpdateView_AW(ByVal viewUpdate As CViewCarrier) As EOpenResult
UpdateView_AW = EOpenResult.ok
' Finds the element by the carrier's name inside the field for its view type.
dim fView As IXTETO.Element.CField = GetViewField(viewUpdate.m_ViewType)
Dim [try] As ETryOpenResult = fView.EnsureOpen_try(False)
' Only NoReadableSession ends the update here; other open results go on to the lookup.
If [try] = EtryOpenResult.NoReadableSession Then
	gstop
	Return EOpenResult.GeneralFailure
End If
dim eUpdate as IXTETO.Element.CElement = fView.p_ChildElement_Unsafe(viewUpdate.m_sName)
gAssert(eUpdate IsNot Nothing)
' When no child has that name, the assertion fires and ok is still returned.
If eUpdate IsNot Nothing Then
	UpdateView_AW = UpdateView_AW(viewUpdate, eUpdate)
End If
End Function

Public Function DeleteView_AW(ByVal view As CViewCarrier_eiid) As EOpenResult
DeleteView_AW = EOpenResult.ok
' A vacant eiid gives GeneralFailure without deleting anything.
If Not modElement.IsEiidOccupied(view.m_eiidView) Then
	DeleteView_AW = EOpenResult.GeneralFailure
End If
If DeleteView_AW = EOpenResult.ok Then
	DeleteView_AW = DeleteView_AW(view.m_eiidView.p_e)
End If

End Function

''' <summary>
''' Scans the stored apparent list directly, not the cache, with an exact, case-sensitive match,
''' unlike IsView. A conversion failure ends the scan, and Nothing comes back when no view matches.
''' </summary>
Public Function GetView(ByVal sView As String, ByVal ViewSource As EViewSource) As CViewCarrier
	Dim vcCandidate As Cviewcarrier = Nothing
	Dim fView As IXTETO.Element.CField = GetViewField(ViewSource)
	If fView.EnsureOpen_try(false) = Etryopenresult.ok then
		For Each eiidView as IXTETO.Element.CEIID in fView.m_zeiidAparantList
			If [global].GetViewCarrierFromViewElement_try(m_store, m_etContext, eiidView, vcCandidate) <> ETryOpenResult.ok Then
				Exit For
			Else
				If vcCandidate.m_sName = sView Then Return vcCandidate

			End If

		Next
	End If

End Function
Public Function DeleteView_AW(ByVal sView As String, ByVal ViewSource As EViewSource) As EOpenResult
DeleteView_AW=EOpenResult.ok
dim fView As IXTETO.Element.CField = GetViewField(ViewSource)
Dim [try] As ETryOpenResult = fView.EnsureOpen_try(False)   'Wrong, what if it is missing

If [try] = EtryOpenResult.NoReadableSession Then
	gstop
	Return EOpenResult.Disconnected 'Right one
End If

dim eUpdate as IXTETO.Element.CElement = Nothing

	Dim vcCandidate As Cviewcarrier = Nothing
	' Same scan as GetView; when no element matches, nothing is deleted and ok is returned.
	For Each eiidView as IXTETO.Element.CEIID in fView.m_zeiidAparantList
		If [global].GetViewCarrierFromViewElement_try(m_store, m_etContext, eiidView, vcCandidate) <> ETryOpenResult.ok Then
			Exit For
		Else
			If vcCandidate.m_sName = sView Then
				eUpdate = eiidView.p_e
				Exit For
			end if
		End If

	Next


If eUpdate IsNot Nothing Then
	DeleteView_AW = DeleteView_AW(eUpdate)
End If
End Function

Public Function DeleteView_AW(ByVal view As CViewCarrier) As EOpenResult
DeleteView_AW = EOpenResult.ok
If view IsNot Nothing Then
	' Routes through the name-and-source overload. A Nothing view returns ok.
	DeleteView_AW = DeleteView_AW(view.m_sName, ViewTypeToViewSource(view.m_ViewType))
End If
End Function

''' <summary>
''' Every delete overload ends here, where the element deletes itself.
''' </summary>
Public Function DeleteView_AW(ByVal eUpdate As IXTETO.Element.CElement) As EOpenResult
DeleteView_AW = EOpenResult.ok
If eUpdate IsNot Nothing Then
	DeleteView_AW = eUpdate.Delete_AW()
End If
End Function

End Class
End Namespace
