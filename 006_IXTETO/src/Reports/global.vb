' Constants naming the view and display-manager element types, their fields and their uids,
' together with three routines built on them. CreateDisplayManagerElementTypes defines the schema:
' views sit under display managers, managers and locations sit under folders, and a folder
' collection is added to User. CreateDisplayManagerElementInstances_AW looks the folder type up by
' uid, so the types have to be created first. GetViewCarrierFromViewElement_try reads back a view
' element of the form that CDisplayManager.PutViewCarrierToAnElement_val writes.
Imports System.IO
Imports IXTETO.General
Imports IXTETO.UI_DataDesign

Namespace Reports
Module [global]
'Keys:
Friend Const k_sTag_DefaultInstanceView as String = "Tag_DefaultInstanceView"
Friend Const k_sTag_DefaultListView as String = "Tag_DefaultListView"
Friend Const k_sNaturalView As String = "Simple"

Friend g_fidReportPara_Type As Integer 'Should be readonly (ReportParameter.Type)
Friend g_fidReportPara_Term As Integer 'Should be readonly
Friend g_fidReport_ElementType as Integer 
Friend g_gidEtDisplayManager As Int16
Friend Const k_sElementType_View As String = "ElementType_Report"

Friend Const k_sElementType_SubListSetting As String = "ElementType_SubListSetting"
Friend Const k_sElementType_DisplayManager As String = "ElementType_DisplayManager"
Friend Const k_sElementType_DisplayManagerFolder As String = "ElementType_DisplayManagerFolder"
Friend Const k_sETDisplayManagerFolder As String = "ETDisplayManagerFolder" 'Unique key
Friend Const k_sfieldView_ID As String = "id"
Friend Const k_sfieldViewBuffer as String = "Buffer"
Friend Const k_sfield_DM_suidElementType As String = "idElementType"
Friend Const k_sfield_DMF_managers As String = "managers"
Friend Const k_sfield_DM_InstanceViews As String = "InstanceViews"
Friend Const k_sfield_DM_ListViews As String = "ListViews"
Friend Const k_sfield_sls_sNodeId As String = "sNodeId"
Friend Const k_sfield_sls_eInclusion As String = "eInclusion"
Friend Const k_sfield_sls_bSheetEnabled As String = "slsSheetEnabled"
Friend Const k_sfieldView_Name As String = "Name"
Friend Const k_sfieldView_ViewType As String = "ViewType"
Friend Const k_skeyDisplayManagerFolder As String = "DisplayManagerFolder"
Friend Const k_sfield_User_ETDisplayManagersFolder as String = "ETDisplayManagersFolder"
Friend Const k_sfield_DMF_Locations as String = "Locations"

''' <summary>
''' Each type is registered under one of these uids in CreateDisplayManagerElementTypes and can be
''' looked up by it later, as CreateDisplayManagerElementInstances_AW does.
''' </summary>
Friend Const k_uidEnt_Inclusion as Long = 44324568892362345
Friend Const k_uidEt_View as Long = 44324568892362345
Friend Const k_uidEt_DisplayManager as Long = 363343523557
Friend Const k_uidEt_DisplayManagerFolder as Long = 8999899796478
Friend Const k_uidEt_SubListSetting as Long = 12992929281743614

''' <summary>
''' Reads the Buffer bytes first. On any non-ok result, that result is returned and vcRet is left
''' untouched.
''' </summary>
Public Function GetViewCarrierFromViewElement_try(byval store as IXTETO.Store.CStore,byval etContext as IXTETO.Element.CElementType, ByVal eiidView as IXTETO.Element.CEIID, byref vcRet as IXTETO.Reports.CViewCarrier) As IXTETO.General.ETryOpenResult
	Dim arByte() as Byte
	GetViewCarrierFromViewElement_try = store.GetBufferFromStreamField_Try(eiidView, k_sfieldViewBuffer, arByte)
	If GetViewCarrierFromViewElement_try = ETryOpenResult.OK Then
		' The stream wraps the byte array read above and is handed to the carrier.
		Dim stream As New MemoryStream(arByte)

		dim sName as string = eiidView.p_e.p_fval_Key
		if (not eiidView.p_e.p_field("Name")  is nothing) Then  'Safety, just in case eventually there is not name field.
			' The Name field wins over the key; with key "A" and Name "Sales", the carrier is
			' named "Sales".
			sName = eiidView.p_e.p_fval_str("Name")
		end if

		dim eTypeView as EViewType = EViewType.None
		If (Not eiidView.p_e.p_field(k_sfieldView_ViewType) is Nothing ) Then
			' Without a ViewType field, the type stays None, which CDisplayManager maps to the
			' instance field.
			eTypeView = eiidView.p_e.p_fval_int32(k_sfieldView_ViewType)
		End If

		If sName = "***@@@***" Then gAssert(eTypeView = EViewType.Tablet)

		' An eiid-bearing carrier is built so that CDisplayManager can later update or delete the
		' source element through m_eiidView.
		vcRet = New IXTETO.Reports.CViewCarrier_eiid( _
					Store,sName ,etContext , eTypeView , stream, _
					eiidView)

	End If
End Function

''' <summary>
''' Location type, stored in the folder's Locations collection with a name and a tree address.
''' </summary>
Friend Const k_sElementType_Location as String = "Location"
Friend Const k_uidEt_Location as Int64 = 2212909303494509533
Friend Const k_sField_Location_Name as String = "Name"
Friend Const k_sField_Location_TreeAddress as String = "Address"

''' <summary>
''' Adds all five types to the data-dictionary image, then their fields at fixed positions.
''' Collection fields reference child types by uid, so the types are created before any field that
''' refers to them.
''' </summary>
Friend Sub CreateDisplayManagerElementTypes(byval store as IXTETO.Store.cStore,byval ddi as IXTETO.UI_DataDesign.CDataDictionaryImg)
Dim etiSubListSetting as IXTETO.UI_DataDesign.CElementTypeImg = ddi.AddNewElementType(k_sElementType_SubListSetting, k_uidEt_SubListSetting)

Dim etiView as IXTETO.UI_DataDesign.CElementTypeImg = ddi.AddNewElementType(k_sElementType_View, k_uidEt_View)

Dim etiDisplayManager as CElementTypeImg= ddi.AddNewElementType(k_sElementType_DisplayManager, k_uidEt_DisplayManager)
Dim etiDisplayManagerFolder as CElementTypeImg = ddi.AddNewElementType(k_sElementType_DisplayManagerFolder, k_uidEt_DisplayManagerFolder)
Dim etiLocations as CElementTypeImg = ddi.AddNewElementType(k_sElementType_Location, k_uidEt_Location)

' Each of the five types gets the same Tag_System null tag.
etiView.AddNullTag("Tag_System")
etiLocations.AddNullTag("Tag_System")
etiSubListSetting.AddNullTag("Tag_System")
etiDisplayManager.AddNullTag("Tag_System")
etiDisplayManagerFolder.AddNullTag("Tag_System")


store.AddSystemField(etiLocations, 1, k_sField_Location_Name, IXTETO.calc.EDataType.Str,64)
store.AddSystemField(etiLocations, 2, k_sField_Location_TreeAddress, IXTETO.calc.EDataType.Str,256)

store.AddSystemField(etiSubListSetting, 2, k_sfield_sls_sNodeId, IXTETO.calc.EDataType.Str,64)
store.AddSystemField(etiSubListSetting, 3, k_sfield_sls_bSheetEnabled, IXTETO.calc.EDataType.Bool)


'Add the element key
store.AddSystemKeyField(etiView, "")

' The view's key field is added just above; PutViewCarrierToAnElement_val fills it with the view
' name.
store.AddSystemField(etiView, 2, k_sfieldView_ID, IXTETO.calc.EDataType.Int)
store.AddSystemField(etiView, 3, k_sfieldViewBuffer, IXTETO.calc.EDataType.CompRefCol, 0)
store.AddSystemField(etiView, 4, k_sfieldView_Name, IXTETO.calc.EDataType.Str,128)
store.AddSystemField(etiView, 5, k_sfieldView_ViewType, IXTETO.calc.EDataType.Int)

store.AddSystemField(etiDisplayManager, 1, k_sfield_DM_suidElementType, IXTETO.calc.EDataType.Str,32)
' Both view collections hold elements of the view type, so instance and list views differ only by
' the field they sit in.
store.AddSystemField(etiDisplayManager, 2, k_sfield_DM_InstanceViews, IXTETO.calc.EDataType.CompRefCol, etiView.m_uid)
store.AddSystemField(etiDisplayManager, 3, k_sfield_DM_ListViews, IXTETO.calc.EDataType.CompRefCol, etiView.m_uid)

store.AddSystemKeyField(etiDisplayManagerFolder, "")
store.AddSystemField(etiDisplayManagerFolder, 2, k_sfield_DMF_managers, IXTETO.calc.EDataType.CompRefCol, etiDisplayManager.m_uid)
store.AddSystemField(etiDisplayManagerFolder, 3, k_sfield_DMF_Locations, IXTETO.calc.EDataType.CompRefCol, etiLocations.m_uid)

' The User type must already exist in the image, because the folder collection is added to it at
' position 100.
Dim etdUser as IXTETO.UI_DataDesign.CElementTypeImg = ddi.p_ElementTypeDefImg("User")
store.AddSystemField(etdUser, 100, k_sfield_User_ETDisplayManagersFolder, IXTETO.calc.EDataType.CompRefCol, etiDisplayManagerFolder.m_uid)

End Sub


''' <summary>
''' Needs the types created above, since the folder type is looked up by its uid. The folder is
''' created as a child of the system element under the DisplayManagerFolder key.
''' </summary>
Friend Sub CreateDisplayManagerElementInstances_AW(byval store as IXTETO.Store.cStore)
Dim db as IXTETO.element.cDataBase = store.m_dbs
Dim etdtDisplayManagerFolder as IXTETO.Element.CElementType = db.GetElememtType(k_uidEt_DisplayManagerFolder)
Dim eDisplayManagerFolder As IXTETO.Element.CElement = db.m_eSystem.CreateNewChildElement_AW(etdtDisplayManagerFolder, k_skeyDisplayManagerFolder, "Roots", -999)
End Sub


End Module
End Namespace
