' Keeps an editable image of a data dictionary: element type images and enumeration type images,
' built from a live CDataDictionary or read back from a binary stream, then edited through name
' checks, merges, additions and deletions. Lookups scan both collections by uid or by
' case-insensitive name. Parent properties are recomputed from composite reference fields by
' ReviewParentProperties, which a nesting counter can suspend during bulk construction.
' ApplyChanges_Att_Vali checks permission, rebuilds calculation cache columns, warns the user
' about data loss, validates managed columns and then hands this image to the database;
' ApplyChangesToTypes_AR writes the edited design into a dictionary.
Imports IXTETO.Element
Imports IXTETO.calc
Imports IXTETO.general
Imports IXTETO.store
Imports IXTETO.storage
Imports IXTETO.ui_general
Imports System.IO
Imports System.Collections.ObjectModel
Imports IXTETO.Element.CElementType
Imports IXTETO.Element.CDataBase
Imports IXTETO.Element.CElement
Imports IXTETO.Element.EIF
Imports IXTETO.UI_User


Namespace UI_DataDesign

	''' <summary>
	''' Implements IEnv so that code which resolves types through an environment can run against the
	''' edited design. Type lookups such as GetObjDef and p_EnumType are answered from the images
	''' held here, while environment properties and enumeration reference lookups are passed on to
	''' m_env.
	''' </summary>
	Friend Class CDataDictionaryImg
		Implements IEnv

#Region "data"
		Friend Event EnumTypeImgListChanged As EventType_NoArgs
		Friend Event ElementTypeDefImgListChanged As EventType_NoArgs

		''' <summary>
		''' Element type images, keyed by their uid as a string wherever they are added or the
		''' collection is rebuilt. Adding a second image with the same uid therefore raises an
		''' ArgumentException from Collection.Add. Name lookups do not use the key; they scan the
		''' collection.
		''' </summary>
		Friend m_zElementTypeImgs As New Collection
		''' <summary>
		''' Enumeration type images. The dictionary constructor keys them by name, but
		''' AddEnumTypeImg and DeleteEnumTypeImg add them with no key, so every lookup scans the
		''' collection.
		''' </summary>
		Friend m_zEnumTypeImgs As New Collection
		Friend m_env As iEnv
		''' <summary>
		''' Version of the dictionary this image was taken from. It is the first value written to
		''' and read from the stream.
		''' </summary>
		Friend m_iOriginalDataDictionaryVersion As Integer = 0

		''' <summary>
		''' While this counter is above zero, ReviewParentProperties does nothing. Suspend and
		''' Resume calls must pair in LIFO order, because Resume asserts that the counter still
		''' equals the value its own Suspend returned.
		''' </summary>
		Private m_iParentPropertiesReviewSuspensionCounter As Integer = 0
#End Region

#Region "Methods - New - General"
		''' <summary>
		''' Rebuilds an image previously saved with WriteToBw_io. m_env is assigned first because
		''' the IEnv members of this object pass calls on to it, and the images created during
		''' loading are given this object.
		''' </summary>
		Public Sub New(ByVal env As IEnv, ByVal br As BinaryReader)
			m_env = env
			Load_io(env, br)
		End Sub

		''' <summary>
		''' Builds the image in three passes: types without their fields, then enumerations, then
		''' the fields of every type. Fields are loaded last so that a field can find the image of
		''' any type or enumeration it refers to, whatever order the dictionary lists them in.
		''' Parent property review is suspended for the build; resuming only decrements the counter
		''' and does not run a review.
		''' </summary>
		Friend Sub New(ByVal dd As CDataDictionary, ByVal env As IEnv)
			m_env = env
			m_iOriginalDataDictionaryVersion = dd.p_iVersion

			Dim di As Integer = SuspendParentPropertiesReview()

			For Each et As CElementType In dd.m_zTypes
				m_zElementTypeImgs.Add(New CElementTypeImg(Me, et, CElementTypeImg.EWithFields.No), et.m_uid.ToString)
			Next

			For Each ent As CEnumType In dd.p_zEnumTypes
				m_zEnumTypeImgs.Add(New CEnumTypeId_Img(ent, Me), ent.m_sName)
			Next

			Dim etiImg As CElementTypeImg
			For Each et As CElementType In dd.m_zTypes
				' Finds the type image by case-insensitive name rather than by uid.
				etiImg = p_ElementTypeDefImg(et.m_sName)
				etiImg.LoadFieldDefenitions(et)
			Next

			ResumeParentPropertiesReview(di)
		End Sub

#End Region

#Region "Methods - DiskIo"
		''' <summary>
		''' Stream layout: an Int32 version, then a True marker before each enumeration image
		''' followed by a False terminator, then the same pattern for element type images. For
		''' example, two enumerations and one type are written as version, T, e1, T, e2, F, T, t1,
		''' F.
		''' </summary>
		Public Sub WriteToBw_io(ByVal bw As BinaryWriter)
			bw.Write(m_iOriginalDataDictionaryVersion)

			For Each entiImg As CEnumTypeId_Img In m_zEnumTypeImgs
				bw.Write(True)
				entiImg.WriteToBw_io(bw)
			Next
			bw.Write(False)

			For Each etiImg As CElementTypeImg In m_zElementTypeImgs
				bw.Write(True)
				etiImg.WriteToBw_io(bw)
			Next
			bw.Write(False)
		End Sub

		''' <summary>
		''' Mirrors WriteToBw_io and replaces both collections, so any earlier content is discarded.
		''' Images go through the Add methods, which means a uid of 0 receives a fresh uid,
		''' list-changed events fire for each image, and an element type whose name is already
		''' present is not added.
		''' </summary>
		Public Sub Load_io(ByVal env As IEnv, ByVal br As BinaryReader)
			Dim bNotDone As Boolean = False

			m_iOriginalDataDictionaryVersion = br.ReadInt32

			m_zEnumTypeImgs = New Collection
			bNotDone = True
			While bNotDone
				bNotDone = br.ReadBoolean
				If bNotDone Then
					AddEnumTypeImg(New CEnumTypeId_Img(Me, br))
				End If
			End While

			m_zElementTypeImgs = New Collection
			bNotDone = True
			While bNotDone
				bNotDone = br.ReadBoolean
				If bNotDone Then
					AddElementTypeDefImg(New CElementTypeImg(env, Me, br))
				End If
			End While

			' Runs only after every image has been read, so references to types that appear later
			' in the stream can still be resolved.
			EstablishRefLinks()
		End Sub

		''' <summary>
		''' Field references must be resolved before the review, because ReviewParentProperties
		''' reads each field's p_etiRef to decide which types gain parent properties.
		''' </summary>
		Public Sub EstablishRefLinks()
			For Each eti As CElementTypeImg In m_zElementTypeImgs
				eti.EnsureFieldReferences()
			Next
			ReviewParentProperties()
		End Sub

#End Region

#Region "Methods - name handling"
		''' <summary>
		''' Returns "" when the name is acceptable, otherwise a message. The checks run in order: an
		''' enumeration other than entiIgnore with that name, a row type with that name, then label
		''' validity. Because the lookup ignores case, renaming "Colour" to "colour" with entiIgnore
		''' set to the same image passes the first check.
		''' </summary>
		Friend Function IsNewEnumTypeNameOk(ByVal sName As String, Optional ByVal entiIgnore As CEnumTypeId_Img = Nothing) As String
			Dim sRet As String = ""
			Dim ent As CEnumTypeId_Img
			ent = p_EnumTypeDefImg(sName)
			If ent IsNot Nothing And ent IsNot entiIgnore Then
				sRet = "Name in use by existing enumeration type."
			ElseIf p_ElementTypeDefImg(sName) IsNot Nothing Then
				sRet = "Name in use by a row type"
			Else
				sRet = IsValidLabel(m_env, sName, EAllowSpaces.No, "enumeration")
			End If

			Return sRet
		End Function

		''' <summary>
		''' Returns "" when acceptable. A clash with another type returns at once, with sInUseMsg or
		''' a default text; otherwise an enumeration clash and then label validity are checked.
		''' </summary>
		Friend Function IsNewElementTypeNameOk _
			(ByVal sName As String, _
			ByVal etiIgnore As CElementTypeImg, _
			Optional ByVal sInUseMsg As String = "") As String

			Dim eti As CElementTypeImg
			Dim sRet As String = ""

			eti = p_ElementTypeDefImg(sName)
			If eti IsNot Nothing And eti IsNot etiIgnore Then
				If sInUseMsg = "" Then
					sInUseMsg = "A type called '" + sName + "' already exists."
				End If
				Return sInUseMsg
			ElseIf p_EnumTypeDefImg(sName) IsNot Nothing Then
				sRet = "There is an enumeration called '" + sName + "'"
			Else
				sRet = IsValidLabel(m_env, sName, EAllowSpaces.No, "row type")
			End If

			Return sRet
		End Function

#End Region

#Region "Methods - Components"
		''' <summary>
		''' Appends to the caller's collections. An enumeration is left out when tagged Tag_System
		''' or Tag_NonUserEditable. An element type is left out when tagged Tag_System, except the
		''' user object root, which the Or always lets through.
		''' </summary>
		Friend Sub GetNonSystemComponents(ByVal zEtis As Collection, ByVal zEntis As Collection)
			For Each enti As CEnumTypeId_Img In m_zEnumTypeImgs
				If Not enti.IsTag("Tag_System") And Not enti.IsTag("Tag_NonUserEditable") Then
					zEntis.Add(enti)
				End If
			Next

			For Each eti As CElementTypeImg In m_zElementTypeImgs
				If Not eti.IsTag("Tag_System") Or eti.m_uid = k_uidEt_UserObjectRoot Then
					zEtis.Add(eti)
				End If
			Next
		End Sub

		''' <summary>
		''' Compares a new type image with the existing image that has the same uid. A new field
		''' whose fid exists must be functionally identical to it, and a new field with an unknown
		''' fid must not reuse a column name derived from its marker. An id conflict ends the scan.
		''' A name conflict is recorded but scanning continues, so the message returned is the last
		''' conflict found up to any id conflict.
		''' </summary>
		Friend Function CheckTypeImgCompatibilityleWithExisitingType(ByVal etiExist As CElementTypeImg, ByVal etiNew As CElementTypeImg) As String
			Dim fiExist As IFieldImg
			Dim sRet As String = ""

			For Each fiNew As IFieldImg In etiNew.p_zFieldAndCalcImgs
				fiExist = etiExist.p_FieldOrCalcDefImg(fiNew.p_fid)
				If fiExist IsNot Nothing Then
					If Not fiExist.IsFunctionallyIdenticalTo(fiNew) Then
						sRet = "Component Id conflict"
						Exit For
					End If
				ElseIf etiExist.p_FieldOrCalcDefImg(MarkerToName(fiNew.p_sMarker)) IsNot Nothing Then
					sRet = "Component name conflict : column '" + fiNew.p_sMarker + "' already exists in '" + etiExist.p_sName + "'"
				End If
			Next

			Return sRet
		End Function

		''' <summary>
		''' Works in three phases: validate enumerations, validate element types, then commit only
		''' if both passed. Enumeration renames from the first phase stay on the incoming objects
		''' even if a later phase fails.
		''' </summary>
		Friend Function MergeComponents(ByVal zEtisNew As Collection, ByVal zEntisNew As Collection) As String
			Dim sRet As String = ""

			For Each entiNew As CEnumTypeId_Img In zEntisNew
				If p_EnumTypeDefImg(entiNew.m_uid) IsNot Nothing Then
					sRet = "Component Id conflict - enumeration '" + entiNew.m_sName + "'"
					Exit For
				End If
				If p_EnumTypeDefImg(entiNew.m_sName) IsNot Nothing Then
					' The suffix is appended to the already-suffixed name. If "Size" and "Size_1"
					' both exist, the first try is "Size_1" and the second is "Size_1_2".
					Dim iSuffix As Integer = 1
					Do
						entiNew.m_sName = entiNew.m_sName + "_" + iSuffix.ToString
						iSuffix += 1
					Loop While p_EnumTypeDefImg(entiNew.m_sName) IsNot Nothing
				End If
			Next

			If sRet = "" Then
				For Each etiNew As CElementTypeImg In zEtisNew
					Dim etiExist As CElementTypeImg = p_ElementTypeDefImg(etiNew.m_uid)
					' A type with a known uid will be merged into the existing image field by
					' field, so its fields must be compatible.
					If etiExist IsNot Nothing Then
						sRet = CheckTypeImgCompatibilityleWithExisitingType(etiExist, etiNew)
						If sRet <> "" Then Exit For
					ElseIf p_ElementTypeDefImg(etiNew.m_sName) IsNot Nothing Then
						sRet = "Component name conflict : row type '" + etiNew.m_sName + "' already exists"
						If sRet <> "" Then Exit For
					End If
				Next
			End If

			If sRet = "" Then
				For Each entiNew As CEnumTypeId_Img In zEntisNew
					AddEnumTypeImg(entiNew)
				Next

				Dim etiMerged As CElementTypeImg
				Dim zTouched As New Collection
				' A known uid is merged into the existing image, and an unknown uid is added as a
				' new image. Both cases are recorded in zTouched.
				For Each etiNew As CElementTypeImg In zEtisNew
					etiMerged = p_ElementTypeDefImg(etiNew.m_uid)
					If etiMerged IsNot Nothing Then
						etiMerged.MargeFieldsandCalcs(etiNew)
						zTouched.Add(etiMerged)
					Else
						AddElementTypeDefImg(etiNew)
						zTouched.Add(etiNew)
					End If
				Next

				' References are resolved only for touched types. Parent properties are then
				' recomputed once for the whole dictionary.
				For Each eti As CElementTypeImg In zTouched
					eti.EnsureFieldReferences()
				Next
				ReviewParentProperties()
			End If

			Return sRet
		End Function

		''' <summary>
		''' Classifies a lookup by uid against a lookup by name. The same object for both gives
		''' Found. Uid found with the name unused gives Found_DifferentNames. Uid found with the
		''' name held by another enumeration gives Found_ImvalidName. Uid missing with the name free
		''' gives NotFound. Uid missing with the name taken gives NotFound_NameConflict.
		''' </summary>
		Friend Function ReportOnEnumTypeCompatibility(ByVal sEnumType As String, ByVal uidEnum As Long) As ETypeCompatibility
			Dim entiByName As CEnumTypeId_Img = p_EnumTypeDefImg(sEnumType)
			Dim entiByUid As CEnumTypeId_Img = p_EnumTypeDefImg(uidEnum)

			If entiByUid IsNot Nothing Then
				If entiByUid Is entiByName Then
					Return ETypeCompatibility.Found
				ElseIf entiByName Is Nothing Then
					Return ETypeCompatibility.Found_DifferentNames
				Else
					Return ETypeCompatibility.Found_ImvalidName
				End If
			ElseIf entiByName Is Nothing Then
				Return ETypeCompatibility.NotFound
			Else
				Return ETypeCompatibility.NotFound_NameConflict
			End If
		End Function
#End Region

#Region "Methods - Name Changing"
		''' <summary>
		''' When eti is the registered image under its current name, the rename happens only if no
		''' type already uses the new name. A case-only change such as "order" to "Order" is
		''' therefore refused, because the lookup ignores case. An image not registered here is
		''' renamed directly. The collection is keyed by uid, so no re-keying is needed.
		''' </summary>
		Friend Sub ChangeEtName(ByVal eti As CElementTypeImg, ByVal sNewName As String)
			Dim etiCur As CElementTypeImg
			etiCur = p_ElementTypeDefImg(eti.m_sName)

			If etiCur Is eti Then
				gAssert(Not IsElementType(sNewName), "")
				If Not IsElementType(sNewName) Then
					Dim sOld As String = eti.m_sName
					eti.m_sName = sNewName
					' This check succeeds after the assignment because the name lookup now finds
					' eti itself.
					If IsElementType(sNewName) Then
						DealWithChangeInEtDefImgName(sOld, sNewName)
					End If
				End If
			Else
				eti.m_sName = sNewName
			End If
		End Sub

		''' <summary>
		''' Follows the same rules as ChangeEtName, applied to enumeration images.
		''' </summary>
		Friend Sub ChangeEntName(ByVal enti As CEnumTypeId_Img, ByVal sNewName As String)
			gAssert(Not IsEnumType(sNewName), "")
			Dim entiCur As CEnumTypeId_Img

			entiCur = p_EnumTypeDefImg(enti.m_sName)
			If entiCur Is enti Then
				If Not IsEnumType(sNewName) Then
					Dim sOld As String = enti.m_sName
					enti.m_sName = sNewName
					If IsEnumType(sNewName) Then
						DealWithChangeInEnumTypeImgName(sOld, sNewName)
					End If
				End If
			Else
				enti.m_sName = sNewName
			End If
		End Sub

#End Region

#Region "Methods - EnumTypes"
		Friend Function AddEnumTypeImg _
			(ByVal sName As String, _
			Optional ByVal uid As Long = 0) As CEnumTypeId_Img

			Return AddEnumTypeImg(New CEnumTypeId_Img(sName, uid))
		End Function

		''' <summary>
		''' Uid 0 gets a fresh uid. MakeUid checks uniqueness against element type images only.
		''' </summary>
		Friend Function AddEnumTypeImg(ByVal enti As CEnumTypeId_Img) As CEnumTypeId_Img
			If enti.m_uid = 0 Then
				enti.m_uid = MakeUid()
			End If
			enti.SetDdiParent(Me)
			' Added without a key, unlike element type images.
			m_zEnumTypeImgs.Add(enti)
			OnEnumTypeImgListChanged(New EventArgs)
			Return enti
		End Function

		Protected Overridable Sub OnElementTypeDefImgListChanged(ByVal e As System.EventArgs)
			RaiseEvent ElementTypeDefImgListChanged(Me, e)
		End Sub

		Friend Overridable Sub OnEnumTypeImgListChanged(ByVal e As EventArgs)
			RaiseEvent EnumTypeImgListChanged(Me, e)
		End Sub

		Friend Function IsElementType(ByVal sElementType As String) As Boolean
			Return p_ElementTypeDefImg(sElementType) IsNot Nothing
		End Function

		Friend Function IsEnumType(ByVal sEnumType As String) As Boolean
			Return p_EnumTypeDefImg(sEnumType) IsNot Nothing
		End Function

		''' <summary>
		''' Rebuilds the collection in the same order, keyed again by uid.
		''' </summary>
		Friend Sub Event_ElementTypeImgNameChanged _
			(ByVal sOld As String, _
			 ByVal sNew As String)

			Dim zOld As Collection
			zOld = m_zElementTypeImgs
			m_zElementTypeImgs = New Collection

			Dim eti As CElementTypeImg
			For Each eti In zOld
				m_zElementTypeImgs.Add(eti, eti.m_uid.ToString)
			Next

		End Sub

		Friend Sub Event_EnumTypeImgNameChanged _
			(ByVal sOld As String, _
			 ByVal sNew As String)

			DealWithChangeInEnumTypeImgName(sOld, sNew)
		End Sub

		Private Sub DealWithChangeInEnumTypeImgName _
			(ByVal sOld As String, _
			 ByVal sNew As String)

		End Sub

		Friend Sub Event_FieldDefImgNameChanged _
			(ByVal sOld As String, _
			 ByVal sNew As String)

			DealWithChangeInFieldDefImgName(sOld, sNew)
		End Sub

		Private Sub DealWithChangeInFieldDefImgName _
			(ByVal sOld As String, _
			 ByVal sNew As String)

		End Sub

		Private Sub DealWithChangeInEtDefImgName _
			(ByVal sOld As String, _
			 ByVal sNew As String)
		End Sub

		''' <summary>
		''' Matches on the uid of the dictionary type the image came from. Images created in the
		''' editor are skipped, so they never map to an existing dictionary type.
		''' </summary>
		Friend Function FindElementTypeImgFromOriginalUid(ByVal uid As Long) As CElementTypeImg
			For Each etiImg As CElementTypeImg In m_zElementTypeImgs
				If Not etiImg.p_bIsNewCreation AndAlso etiImg.m_uid_etOriginal = uid Then Return etiImg
			Next
			Return Nothing
		End Function

		''' <summary>
		''' Enumeration images keep their original uid in m_uid, so that field is matched directly.
		''' </summary>
		Friend Function FindEnumTypeImgFromOriginalUid(ByVal uidOrginal As Long) As CEnumTypeId_Img
			For Each entiImg As CEnumTypeId_Img In m_zEnumTypeImgs
				If entiImg.m_uid = uidOrginal Then Return entiImg
			Next
			Return Nothing
		End Function


#End Region

#Region "Methods - ApplyChanges"
		''' <summary>
		''' The dictionary enumeration is created with the image's uid, so later lookups by uid in
		''' ApplyChangesToTypes_AR and TestValidate find it. Each value is then copied.
		''' </summary>
		Private Function AddNewEnumTypeToDataDictionary(ByVal enti As CEnumTypeId_Img, ByVal dd As CDataDictionary) As CEnumType
			Dim newEt As CEnumType
			gAssert(enti.m_uid <> 0, "")
			newEt = dd.AddEnumType(enti.m_sName, enti.m_uid)
			For Each entv As CEnumVal In enti.p_zVals
				newEt.AddCopyVal(entv)
			Next
			Return newEt
		End Function

		''' <summary>
		''' Check run after applying changes: counts must match, and every image must have a
		''' dictionary counterpart with the same uid that passes its own TestValidate.
		''' </summary>
		Friend Sub TestValidate(ByVal dd As CDataDictionary)
			gAssert(m_zElementTypeImgs.Count = dd.m_zTypes.Count, "")
			gAssert(m_zEnumTypeImgs.Count = dd.p_zEnumTypes.Count, "")

			For Each entiImg As CEnumTypeId_Img In m_zEnumTypeImgs
				Dim entiDd As CEnumType = dd.p_EnumType(entiImg.m_uid)
				gAssert(entiDd IsNot Nothing, "")
				entiImg.TestValidate(entiDd)
			Next

			For Each etiImg As CElementTypeImg In m_zElementTypeImgs
				Dim eti As CElementType = dd.GetElementType(etiImg.m_uid)
				gAssert(eti IsNot Nothing, "")
				etiImg.TestValidate(eti)
			Next

		End Sub

		Friend Sub Event_ElementTypeFieldDefListChanged(ByVal eti As CElementTypeImg)
			ReviewParentProperties()
		End Sub

		''' <summary>
		''' Adds the type only when its name is free in the dictionary. Colours and tags come from
		''' the image.
		''' </summary>
		Private Sub AddNewElementTypeToDataDictionary(ByVal dd As CDataDictionary, ByVal eti As CElementTypeImg)
			Dim et As CElementType
			If dd.GetElementType(eti.p_sName) Is Nothing Then
				et = dd.AddNewElementType(eti.m_sName, eti.m_uid)
				If et IsNot Nothing Then
					et.m_colorBack = eti.m_colorBack
					et.m_colorGrid = eti.m_colorGrid
				End If
				et.SetTags(eti)
			End If
		End Sub

		''' <summary>
		''' Visits every record slot of the type's file. For each header reporting a loaded record,
		''' it obtains or creates the instance id, makes sure the instance is occupied, and adds it
		''' to el. The file header is initialised first so that the record count and headers can be
		''' read.
		''' </summary>
		Private Sub BuildListOfLoadedEiidsFromTypeFile_io _
			(ByVal et As CElementType, _
			 ByVal ws As CSession, _
			 ByVal el As CEiidList)

			et.EnsureFileHeaderInitialized_io(ws)

			Dim eiid As CEIID
			Dim iSid As Integer
			Dim iEid As Integer

			Dim iRecType As ERecType
			For iSid = 0 To et.m_iNumberOfRecords - 1
				iRecType = et.DoReadElementRecHeader_io _
						(iSid, 0, 0, Nothing, iEid, ECacheOlderSiblngs.No)
				If iRecType = ERecType.Loaded Then
					eiid = et.GetEIID(iSid, iEid, EIfNone.Create)
					If eiid.EnsureOccupied_try(Nothing, Nothing) = ETryOpenResult.OK Then
						el.EnsureEiidOnList(eiid)
					Else
						gStop()
					End If
				End If
			Next
		End Sub

		''' <summary>
		''' True only for a composite reference field whose referenced type is one of zEt, compared
		''' by object identity.
		''' </summary>
		Private Function DoesFieldCompositeAnyOf(ByVal fd As CFieldDef, ByVal zEt As Collection) As Boolean
			If fd.p_st = EStorageType.EiidCompRef Then
				For Each et As CElementType In zEt
					If fd.p_etRefType Is et Then
						Return True
					End If
				Next
			End If
			Return False
		End Function

		''' <summary>
		''' Writes the image into dd in this order: enumerations (delete, rename, create, sync
		''' values), element types (delete, rename, recolour, tag), new types, management flags and
		''' dependencies, then each type's field, calculation and parent definitions. Returns False
		''' when some image still has no dictionary type by uid afterwards, for example when its
		''' name was already taken so it could not be added.
		''' </summary>
		Public Function ApplyChangesToTypes_AR(ByVal dd As CDataDictionary) As Boolean
			Dim bRet As Boolean
			Dim bChangeDd As Boolean = True
			ReviewParentProperties()

			'---- Add New Enum Types
			For Each ent As CEnumType In dd.p_zEnumTypes
				Dim entiImg As CEnumTypeId_Img
				entiImg = FindEnumTypeImgFromOriginalUid(ent.m_uid)
				If entiImg Is Nothing Then
					dd.DeleteEnumType(ent.m_uid)
				Else
					If entiImg.m_sName <> ent.m_sName Then
						ent.ChangeName(entiImg.m_sName)
					End If
				End If
			Next

			' Every enumeration image ends with a dictionary counterpart under the same uid, with
			' values and tags brought up to date.
			For Each entiImg As CEnumTypeId_Img In m_zEnumTypeImgs
				Dim env As CEnumType = dd.p_EnumType(entiImg.m_uid)
				If env Is Nothing Then env = AddNewEnumTypeToDataDictionary(entiImg, dd)

				entiImg.EnsureEnumTypeValuesAreUptoDate(dd, env)
				env.SetTags(entiImg)
			Next

			'---- Add New Element Types
			Dim zAll As New Collection
			For Each et As CElementType In dd.m_zTypes
				zAll.Add(et)
			Next

			For Each et As CElementType In zAll
				Dim etiImg As CElementTypeImg

				etiImg = FindElementTypeImgFromOriginalUid(et.m_uid)
				If etiImg Is Nothing Then
					dd.DeleteElementType(et.m_uid)
				Else
					'Force name change
					If etiImg.m_sName <> et.m_sName And Not et.IsTag("Tag_System") Then
						dd.ChangeElementTypeName(et, etiImg.m_sName)
					End If
					If etiImg.m_colorBack <> et.m_colorBack Or etiImg.m_colorGrid <> et.m_colorGrid Then
						dd.ChangeElementTypeColors(et, etiImg.m_colorBack, etiImg.m_colorGrid)
					End If
					' SetTags reports a change, which marks the dictionary dirty and bumps its
					' file version id.
					If et.SetTags(etiImg) Then
						dd.MakeDirty()
						dd.IncFileVersionSyntId()
					End If
				End If
			Next

			For Each eti As CElementTypeImg In m_zElementTypeImgs
				' A type is added only when neither its uid nor its name exists in the dictionary.
				If dd.GetElementType(eti.m_uid) Is Nothing And dd.GetElementType(eti.p_sName) Is Nothing Then
					AddNewElementTypeToDataDictionary(dd, eti)
				End If
			Next

			' Maps the uid of each table referenced by a managed field to that field's management
			' definition. Only the first managed field found for a table is recorded.
			Dim zTablesManaged As New Collection

			For Each etiTables As CElementTypeImg In m_zElementTypeImgs
				For Each fd As CFieldDefImg In etiTables.m_zFieldDefImgs
					If fd.p_bIsManaged Then
						If fd.p_etiRef IsNot Nothing Then
							If Not zTablesManaged.Contains(fd.p_etiRef.m_uid.ToString) Then
								zTablesManaged.Add(Item:=fd.m_FieldDesc.m_ManProp, Key:=fd.p_etiRef.m_uid.ToString)
							End If
						End If
					End If
				Next
			Next
			Dim etiImgRoot As CElementTypeImg
			etiImgRoot = p_ElementTypeDefImg(k_uidEt_UserObjectRoot)

			' Every field image loses its management dependencies and the ManagedAxialRef bit
			' first, so the recomputation below leaves no stale entries.
			For Each eti As CElementTypeImg In m_zElementTypeImgs
				For Each fdi As CFieldDefImg In eti.m_zFieldDefImgs
					fdi.m_FieldDesc.ClearManagementDependencies()
					fdi.p_FieldDefFlags = fdi.p_FieldDefFlags And Not FFieldDefFlags.ManagedAxialRef
				Next
			Next

			For Each eti As CElementTypeImg In m_zElementTypeImgs
				For Each fdi As CFieldDefImg In eti.m_zFieldDefImgs
					If fdi.p_bIsManaged Then
						' The X and Y feeders each record a dependency on the feeding field.
						PropagateManagementDependencies(etiImgRoot, eti, fdi, fdi.m_FieldDesc.m_ManProp.m_bFeederXAbs, fdi.m_FieldDesc.m_fidFeederX)
						PropagateManagementDependencies(etiImgRoot, eti, fdi, fdi.m_FieldDesc.m_ManProp.m_bFeederYAbs, fdi.m_FieldDesc.m_fidFeederY)
					End If
					' In a table referenced by a managed field, the X and Y reference columns
					' named in the recorded management definition are flagged ManagedAxialRef.
					If zTablesManaged.Contains(eti.m_uid.ToString) Then
						Dim md As CManDef
						md = CType(zTablesManaged.Item(eti.m_uid.ToString), CManDef)
						Dim fd As CFieldDefImg
						fd = eti.p_FieldDefImg(md.m_fidRefX)
						If fd IsNot Nothing Then
							fd.p_FieldDefFlags = fd.p_FieldDefFlags Or FFieldDefFlags.ManagedAxialRef
						End If
						fd = eti.p_FieldDefImg(md.m_fidRefY)
						If fd IsNot Nothing Then
							fd.p_FieldDefFlags = fd.p_FieldDefFlags Or FFieldDefFlags.ManagedAxialRef
						End If
					End If
				Next
			Next

			'---- Review Element Type Definitions
			For Each etiImg As CElementTypeImg In m_zElementTypeImgs
				gAssert(etiImg.m_uid <> 0, "")
				Dim etNew As CElementType
				etNew = dd.GetElementType(etiImg.m_uid)
				If etNew IsNot Nothing Then
					Dim zFds As Collection
					Dim zCps As Collection
					Dim zPps As Collection
					zFds = New Collection
					zPps = New Collection
					zCps = New Collection
					Dim bDefChanged As Boolean

					bDefChanged = False
					For Each fdNew As CFieldDef In etNew.p_zFieldDefs
						Dim fdiImg As CFieldDefImg
						fdiImg = etiImg.p_FieldDefImg(fdNew.m_fid)
						' A dictionary field with no matching image is invalidated and left out of
						' the new field list.
						If fdiImg Is Nothing Then
							bDefChanged = True
							fdNew.Invallidate()
						Else
							Dim bDifferent As Boolean

							bDifferent = False

							If Not bDifferent Then
								fdNew.SetTags(fdiImg)
								zFds.Add(fdNew)

								' Individual updates are addressed by m_sOriginalName, the name
								' the field has in the dictionary.
								If fdiImg.m_FieldDesc.m_sTypedFormat <> fdNew.p_sTypedFormat Then
									etNew.SetNewFieldDefFormat(fdiImg.m_sOriginalName, fdiImg.m_FieldDesc.m_sTypedFormat)
								End If
								If fdiImg.m_FieldDesc.m_sHint <> fdNew.p_sHint Then
									etNew.SetNewFieldDefHint(fdiImg.m_sOriginalName, fdiImg.m_FieldDesc.m_sHint)
								End If
								If fdiImg.m_FieldDesc.m_FieldDefFlags <> fdNew.p_FieldDefFlags Then
									etNew.SetNewFieldDefFlags(fdiImg.m_sOriginalName, fdiImg.m_FieldDesc.m_FieldDefFlags)
								End If
								If fdiImg.m_FieldDesc.IsManagementDifferent(fdNew.m_fielddesc) Then
									etNew.SetNewFieldDefManagementInfo(fdiImg.m_sOriginalName, fdiImg.m_FieldDesc)
								End If
								If Not CompareTerms(fdiImg.p_termHelper, fdNew.p_termHelper) Then
									etNew.SetNewHelperTerm(fdiImg.m_sOriginalName, fdiImg.p_termHelper)
								End If
								If fdiImg.m_FieldDesc.m_sMarker <> fdNew.p_sMarker Then
									etNew.SetNewFieldDefMarker(fdiImg.m_sOriginalName, fdiImg.m_FieldDesc.m_sMarker)
								End If
							End If
						End If
					Next
					' Image fields whose fid the dictionary type lacks become new CFieldDef
					' objects.
					For Each fdiImg As CFieldDefImg In etiImg.m_zFieldDefImgs
						gAssert(fdiImg.m_fid <> 0, "")
						If etNew.p_FieldDef(fdiImg.m_fid) Is Nothing Then
							Dim fdNew As CFieldDef
							fdNew = New CFieldDef(etNew, dd, fdiImg.m_FieldDesc.MakeFieldDesc(dd), fdiImg.m_fid)
							fdNew.SetTags(fdiImg)
							zFds.Add(fdNew)
							bDefChanged = True
						End If
					Next

					' Calculation properties are reconciled the same way: missing images
					' invalidate, differing ones are reset, and new images are created.
					For Each ccpd As CCalculationPropertyDef In etNew.p_zCalcPropDefs
						Dim ccpdi As CCalculationPropdertDef_img
						ccpdi = etiImg.p_CalcPropDefImg(ccpd.m_idPropDef)
						If ccpdi Is Nothing Then
							bDefChanged = True
							ccpd.Invallidate()
						Else
							zCps.Add(ccpd)
							If ccpdi.IsDifferentFrom(ccpd) Then
								etNew.ResetCalcPropBitsAndPieces(ccpd.m_idPropDef, ccpdi)
							End If
						End If
					Next
					For Each ccpdi As CCalculationPropdertDef_img In etiImg.m_zCalcPropDefImgs
						gAssert(ccpdi.m_idPropDef <> 0, "")
						If etNew.p_CalcPropDef(ccpdi.m_idPropDef) Is Nothing Then
							zCps.Add(New CCalculationPropertyDef(ccpdi, etNew))
							bDefChanged = True
						End If
					Next

					' zPps is rebuilt from the images every time. A change is flagged only for a
					' missing definition or a differing active state.
					For Each ppdi As CParentPropDefImg In etiImg.m_zParentPropDefImgs
						gAssert(ppdi.m_idPropDef <> 0, "")
						zPps.Add(New CParentrPropDef(etNew, ppdi))
						Dim ppd As CParentrPropDef
						ppd = etNew.p_ParentPropDef(ppdi.m_idPropDef)
						If ppd IsNot Nothing Then
							If ppd.m_bActive <> ppdi.m_bActive Then
								bDefChanged = True
							End If
						Else
							bDefChanged = True
						End If
					Next

					' Differences in element type flags are ignored for system types.
					If etiImg.m_ElementTypeFlags <> etNew.p_ElementTypeFlags And Not etNew.IsTag("Tag_System") Then
						bDefChanged = True
					End If

					' If the sort field was removed, the image falls back to its default sort
					' field before comparing.
					If etiImg.p_fidSortedBy <> 0 Then
						If etiImg.p_FieldDefImg(etiImg.p_fidSortedBy) Is Nothing Then
							etiImg.p_fidSortedBy = etiImg.GetDefaulSortField
						End If
					End If
					If etiImg.p_fidSortedBy <> etNew.p_fidSortedBy Then
						bDefChanged = True
					End If

					If bDefChanged Then
						etNew.SetNewDefenition(New CElementTypeDef(etNew, zFds, zCps, etiImg.m_ElementTypeFlags, etiImg.p_fidSortedBy), zPps)
					End If

					' Tags are copied whether or not the definition was replaced.
					etNew.GetAllTagsFrom(etiImg)
				Else
					' A type missing from the dictionary makes the method return False, but the
					' loop continues.
					bChangeDd = False
				End If
			Next

			bRet = bChangeDd
			Return bRet
		End Function

		''' <summary>
		''' For an absolute feeder, the feeder is a column of the tables root, and the dependency
		''' stores the path from the root to the sub-table the managed field appears to reference;
		''' nothing is added when no path is found. For a relative feeder, the feeder is a column of
		''' the host type, and the dependency stores the managed field's fid.
		''' </summary>
		Private Sub PropagateManagementDependencies _
				(ByVal etiTables As CElementTypeImg, _
				 ByVal etiHost As CElementTypeImg, _
				  ByVal fdiManaged As CFieldDefImg, _
				  ByVal bAbs As Boolean, _
				  ByVal fidFeeder As Integer)

			Dim fdiTable As CFieldDefImg
			If bAbs Then
				If etiTables IsNot Nothing Then
					fdiTable = etiTables.p_FieldDefImg(fidFeeder)
					If fdiTable IsNot Nothing Then
						Dim etiT As CElementTypeImg
						etiT = fdiManaged.p_etiAparantRef
						If etiT IsNot Nothing Then
							Dim zLL As New Collection
							If etiTables.GetRootToSubTable(zLL, etiT.m_uid) Then
								fdiTable.m_FieldDesc.m_zMngdDependencies.Add _
								(New CManagedDependency(zLL))
							End If
						End If
					Else
						gStop()
					End If
				End If
			Else
				fdiTable = etiHost.p_FieldDefImg(fidFeeder)
				If fdiTable IsNot Nothing Then
					fdiTable.m_FieldDesc.m_zMngdDependencies.Add _
						(New CManagedDependency(fdiManaged.m_fid))
				End If
			End If
		End Sub
		Private Sub EnsureTypeInCollection(ByVal z As Collection, ByVal t As CElementType)
			If Not z.Contains(t.m_sName) Then
				z.Add(t, t.m_sName)
			End If
		End Sub

		''' <summary>
		''' Lists dictionary fields of types that still have an image but whose fid no longer
		''' appears in that image. Types with no dictionary counterpart are skipped.
		''' </summary>
		Friend Function GetFieldDefsToBeDeleted(ByVal dd As CDataDictionary) As Collection
			Dim zDie As New Collection
			For Each etiImg As CElementTypeImg In m_zElementTypeImgs
				Dim eti As CElementType
				eti = dd.GetElementType(etiImg.m_uid)
				If eti IsNot Nothing Then
					For Each fd As CFieldDef In eti.p_zFieldDefs
						Dim fdi As CFieldDefImg
						fdi = etiImg.p_FieldDefImg(fd.m_fid)
						If fdi Is Nothing Then
							zDie.Add(fd)
						End If
					Next
				End If
			Next
			Return zDie
		End Function

		''' <summary>
		''' Fills zFdsTogo with dictionary fields missing from their images. When zels is given, it
		''' also fills zels with every loaded instance of types being removed, plus all descendants
		''' held in each removed composite reference field across the loaded instances of that
		''' field's type.
		''' </summary>
		Friend Function GetToBeDeleted_AR_io _
			(ByVal dd As CDataDictionary, _
			 ByVal zels As CEiidList, _
			 ByVal zFdsTogo As Collection) As EOpenResult

			Dim dbs As CDataBase = dd.m_dbs
			Dim et As CElementType
			Dim eiid As CEIID
			Dim etiImg As CElementTypeImg
			Dim fieldInst As CField
			Dim fd As CFieldDef
			Dim fdi As CFieldDefImg
			Dim eor As EOpenResult
			Dim ws As CSession
			Dim zEtSolo As New Collection
			Dim zETsCompositeEmytted As New Collection
			eor = EOpenResult.OK
			ws = dd.m_dbs.p_ReadbleSession

			' Types with no image are being deleted, so all of their loaded instances are listed.
			If zels IsNot Nothing Then
				For Each et In dd.m_zTypes
					etiImg = FindElementTypeImgFromOriginalUid(et.m_uid)
					If etiImg Is Nothing Then
						BuildListOfLoadedEiidsFromTypeFile_io(et, ws, zels)
					End If
				Next
			End If
			For Each etiImg In m_zElementTypeImgs
				et = dd.GetElementType(etiImg.m_uid)
				If et IsNot Nothing Then

					For Each fd In et.p_zFieldDefs
						fdi = etiImg.p_FieldDefImg(fd.m_fid)
						If fdi Is Nothing Then
							zFdsTogo.Add(fd)
							If zels IsNot Nothing Then
								'Can be big problem - once you've started a walk THERE IS NO KNOWING WHO
								'the addadd means they own stuff and you need to repeatedly change which tables are being walked on each pass.
								If fd.p_st = EStorageType.EiidCompRef Then
									If Not DoesFieldCompositeAnyOf(fd, zETsCompositeEmytted) Then
										Dim etCompositeEmytted As CElementType
										Dim zElsIn As CEiidList
										etCompositeEmytted = fd.p_etParent
										zElsIn = New CEiidList
										BuildListOfLoadedEiidsFromTypeFile_io(etCompositeEmytted, ws, zElsIn)
										For Each eiidInnerLoop As CEIID In zElsIn.m_zEiids
											If eiidInnerLoop.p_bIsOccupied Then
												fieldInst = eiidInnerLoop.p_e.p_field(fd.m_fid)
												' A failed open sets eor, and the scan of the
												' remaining instances continues, so a later failure
												' of the other kind overwrites it. The outer loops
												' stop after the instance scan.
												Select Case fieldInst.EnsureOpen_try(True)
													Case ETryOpenResult.Disconnected
														eor = EOpenResult.Disconnected
													Case ETryOpenResult.OK
														fieldInst.AddAllDescendantsToList_AR(zels)
													Case Else
														eor = EOpenResult.GeneralFailure
												End Select
											End If
										Next
										If eor <> EOpenResult.OK Then Exit For
									End If

								End If
							End If
						End If
					Next
					If eor <> EOpenResult.OK Then Exit For
				End If
			Next

			Return eor
		End Function

		''For now this routine just deals with one level deep sub
		Public Sub EnsureCalcCacheFields()
			Dim bChangeDone As Boolean = False
			Dim iLoops As Integer = 0
			Do
				bChangeDone = False
				For Each eti As CElementTypeImg In m_zElementTypeImgs
					gAssert(eti.m_uid <> 0, "")
					Dim zccpdiChanged As New Collection(Of CCalculationPropdertDef_img)
					Dim zFdisToLose As New Collection
					For Each fdi As CFieldDefImg In eti.m_zFieldDefImgs
						If fdi.IsFieldDefFlagsSet(FFieldDefFlags.Cache) Then
							' Keyed by fid string so a kept cache column can be taken off the
							' removal list by key.
							zFdisToLose.add(fdi, fdi.m_fid.ToString)
						End If
					Next


					zccpdiChanged = New Collection(Of CCalculationPropdertDef_img)
					For Each ccpdi As CCalculationPropdertDef_img In eti.m_zCalcPropDefImgs

						Dim bWasChanged As Boolean = False
						If ccpdi.IsFieldDefFlagsSet(FFieldDefFlags.Freezable) Then
							Dim fidCurCache As Integer = ccpdi.m_fdiCache
							If fidCurCache <> 0 Then
								Dim fdiCache As CFieldDefImg
								fdiCache = eti.p_FieldDefImg(fidCurCache)
								If fdiCache Is Nothing Then
									' The cache link points to a column that no longer exists, so
									' it is cleared and a new column will be requested.
									ccpdi.m_fdiCache = 0
									bWasChanged = True
								Else
									Dim trm As CTerm = ccpdi.p_term
									Dim dtEnvir As New CDataType(EDataType.Obj, eti.m_uid)
									Dim dt As CDataType
									Dim sError As String = ""
									dt = trm.GetReturnType(dtEnvir, sError)
									If dt IsNot Nothing Then
										Dim edt As EDataType
										Dim uid As Long
										edt = dt.MakeCalcCacheDataType(uid)
										' On a type mismatch the old column stays on the removal
										' list and a new one is created.
										If Not fdiCache.IsType(edt, uid) Then
											bWasChanged = True
										Else
											zFdisToLose.Remove(fidCurCache.ToString)
										End If
									Else
										'why could this happen? Cyclical / self reference, ref to relationship that has now been removed, field refers to something else.
										bWasChanged = True
									End If
								End If
							Else
								bWasChanged = True
							End If
						Else
							' A non-freezable calculation loses its cache link, so its old column
							' is not kept.
							ccpdi.m_fdiCache = 0
						End If
						If bWasChanged Then
							zccpdiChanged.Add(ccpdi)
						End If
					Next

					For Each fdi As CFieldDefImg In zFdisToLose
						bChangeDone = True
						eti.RemoveFieldDefImg(fdi.m_sName)
					Next

					Dim ccpdi_Loop As CCalculationPropdertDef_img
					For Each ccpdi_Loop In zccpdiChanged
						Dim sError As String = ""
						Dim dt As CDataType = ccpdi_Loop.p_term.GetReturnType(New CDataType(EDataType.Obj, eti.m_uid), sError)
						If dt IsNot Nothing Then
							Dim edt As EDataType
							Dim uid As Long
							edt = dt.MakeCalcCacheDataType(uid)
							Dim cdtWant As New CDataType(edt, uid)
							' When the derived type is not a valid field type, no column is made
							' and bChangeDone stays unset, so this calculation does not keep the
							' loop running.
							If cdtWant.IsValidFieldType Then
								Dim fd As CFieldDefImg
								' A calculation with p_fid 42 gets a column named "_Cache_42". The
								' fid of 0 is replaced with the one AddFieldDefImg assigns, which
								' is read back on the next line.
								fd = New CFieldDefImg(New CFieldDescImg("_Cache_" + ccpdi_Loop.p_fid.tostring, edt, uid), 0)
								fd.p_FieldDefFlags = fd.p_FieldDefFlags Or FFieldDefFlags.Cache
								eti.AddFieldDefImg(fd)
								ccpdi_Loop.m_fdiCache = fd.m_fid
								bChangeDone = True
							End If
						End If
					Next
				Next
				iLoops += 1
			Loop Until Not bChangeDone Or iLoops > 100
		End Sub

		''' <summary>
		''' Without the DataDesign permission nothing is done and OK is returned. Otherwise: settle
		''' cache columns, reject deleting an enumeration table's key column, reject mis-fed managed
		''' columns, run prompts and further checks on Load volume, then pass this image to
		''' ChangeDataDesign_val.
		''' </summary>
		Friend Function ApplyChanges_Att_Vali _
		(ByVal Permissions As Element.IPermissions, _
		 ByVal dd As CDataDictionary, _
		 Optional ByVal Volume As EVolume = EVolume.Load, _
		 Optional ByRef ErrorDisplayedToUser As EErrorDisplayedToUser = EErrorDisplayedToUser.No _
		 ) As EOpenResult

			Dim dbs As CDataBase
			Dim bCancelledbuUser As Boolean
			Dim iActionsDone As Integer = 0
			Dim eor As EOpenResult

			bCancelledbuUser = False
			Dim sError As String = ""
			dbs = dd.m_dbs

			eor = EOpenResult.OK

			bCancelledbuUser = False

			ReviewParentProperties()

			If Permissions.CheckLocalUserPermission(EUserPermissions.DataDesign, Volume) Then

				Dim zDie As New Collection

				' Runs before the deletion list is built, so cache columns it removed are included
				' in zDie.
				EnsureCalcCacheFields()

				zDie = GetFieldDefsToBeDeleted(dd)
				Dim fd As CFieldDef
				For Each fd In zDie
					If fd.p_bIsKey AndAlso fd.p_etParent IsNot Nothing Then
						Dim etiHost As CElementTypeImg
						etiHost = p_ElementTypeDefImg(fd.p_etParent.m_uid)
						If etiHost IsNot Nothing Then
							If etiHost.IsTag("Enumeration") Then
								sError = "Can not delete the 'Name' column of an enumeration table"
								eor = EOpenResult.GeneralFailure
								Exit For
							End If
						End If
					End If
				Next

				If eor = EOpenResult.OK And Not bCancelledbuUser Then
					Dim fdiMisFed As CFieldDefImg
					fdiMisFed = GetNextMisFedManagedField()
					If fdiMisFed IsNot Nothing Then
						sError = "One managed table can not be dependant on another."
						eor = EOpenResult.GeneralFailure
					End If
				End If

				' Prompts and the disrupted and contained checks run only on Load volume; other
				' volumes go straight to the database call.
				If Volume = EVolume.Load And eor = EOpenResult.OK Then
					Dim sWarning As String = ""
					Dim sCacheProps As String = ""
					Dim sNonCacheProps As String = ""
					Dim bHasCompositeRef As Boolean = False
					If eor = EOpenResult.OK And zDie.Count > 0 Then

						For Each fd In zDie
							If fd.IsFieldDefFlagsSet(FFieldDefFlags.Cache) Then
								Dim ccpd As CCalculationPropertyDef
								Dim et As CElementType
								et = fd.p_etParent
								For Each ccpd In et.p_zCalcPropDefs
									' A cache column is listed under the calculation whose cache
									' fid matches, and GoTo skips the non-cache branch. A cache
									' column with no matching calculation is listed nowhere.
									If ccpd.m_fdiCache = fd.p_id Then
										sCacheProps += "     " + et.p_sName + ":" + ccpd.p_sName + vbNewLine
										GoTo found1
									End If
								Next
							Else
								sNonCacheProps += "     " + fd.p_etParent.m_sName + ":" + fd.p_sName + vbNewLine
							End If
found1:
							If fd.p_dt = EDataType.CompRefCol Then
								bHasCompositeRef = True
							End If
						Next
						Dim sLossWarning As String
						sLossWarning = ""
						If sNonCacheProps <> "" Then
							sLossWarning += "ALL data stored in the following column(s) will be lost." + vbNewLine + vbNewLine
							sLossWarning += sNonCacheProps
						End If
						If sCacheProps <> "" Then
							If sLossWarning <> "" Then
								sLossWarning += vbNewLine
							End If
							sLossWarning += "Frozen values in the following derived column(s) will be lost." + vbNewLine + vbNewLine
							sLossWarning += sCacheProps
						End If
						' The warning lists plain columns first and frozen derived columns second,
						' then closes with the undo question.
						sLossWarning += (vbNewLine + "This action can not be undone. Is it OK to proceed?")

						If MyMsgBox(sLossWarning, MsgBoxStyle.YesNo, "Warning. Data may be lost!", GetWarningImage) = MsgBoxResult.No Then
							eor = EOpenResult.CancelledByUser
							bCancelledbuUser = True
						End If
					End If
					If eor = EOpenResult.OK And Not bCancelledbuUser Then
						If bHasCompositeRef Then
							If MyMsgBox("This action will cause rows to be deleted." + vbNewLine + "This action can not be undone.  Is it OK to proceed?", MsgBoxStyle.YesNo, "Warning!", Nothing) = MsgBoxResult.No Then
								bCancelledbuUser = True
								eor = EOpenResult.CancelledByUser
							End If
						End If
					End If
					If eor = EOpenResult.OK And Not bCancelledbuUser Then
						Dim fdiDisrupted As CFieldDefImg
						' Asks about each disrupted managed column in turn. Yes clears its
						' management so the next search moves on; No cancels.
						Do
							fdiDisrupted = FindFirstDisruptedManagedField()
							If fdiDisrupted IsNot Nothing Then
								If MyMsgBox("This action will break managed column'" + fdiDisrupted.p_sName + "'." + vbNewLine + "This action can not be undone.  Is it OK to proceed?", MsgBoxStyle.YesNo, "Warning!", Nothing) = MsgBoxResult.No Then
									bCancelledbuUser = True
									eor = EOpenResult.CancelledByUser
								Else
									fdiDisrupted.ClearManagement()
								End If
							End If
						Loop Until fdiDisrupted Is Nothing Or bCancelledbuUser
					End If
					If eor = EOpenResult.OK And Not bCancelledbuUser Then
						Dim fdiGoMisFed As CFieldDefImg = Nothing
						fdiGoMisFed = GetNextContainedManagedField()
						If fdiGoMisFed IsNot Nothing Then
							sError = "One managed table can not be 'Inside another'."
							eor = EOpenResult.GeneralFailure
						End If
					End If
				End If
				If eor = EOpenResult.OK And Not bCancelledbuUser Then
					' Final handover: the database applies this image with validation and may fill
					' sError.
					eor = dbs.ChangeDataDesign_val(Me, CDataBase.EWithValidation.Yes, sError)
				End If
				' The error box appears only for a general failure with text on Load volume; a
				' user cancel shows nothing here.
				If eor = EOpenResult.GeneralFailure And sError <> "" And Volume = EVolume.Load Then
					MyMsgBox(sError, MsgBoxStyle.OkOnly, "Unable to change the data design.", Nothing)
					ErrorDisplayedToUser = EErrorDisplayedToUser.Yes
				End If

			End If
			Return eor
		End Function

		''' <summary>
		''' Returns the first managed field whose feeder is itself or another managed field. The X
		''' feeder is checked only when non-zero; the Y feeder is always checked, and a fid that
		''' resolves to no field passes.
		''' </summary>
		Public Function GetNextMisFedManagedField() As CFieldDefImg
			For Each eti As CElementTypeImg In m_zElementTypeImgs
				For Each fd As CFieldDefImg In eti.m_zFieldDefImgs
					If fd.p_bIsManaged Then
						If fd.m_FieldDesc.m_ManProp.m_fidFeederX <> 0 Then
							If Not CheckFeeder(eti, fd, fd.m_FieldDesc.m_ManProp.m_fidFeederX, fd.m_FieldDesc.m_ManProp.m_bFeederXAbs) Then Return fd
						End If
						If Not CheckFeeder(eti, fd, fd.m_FieldDesc.m_ManProp.m_fidFeederY, fd.m_FieldDesc.m_ManProp.m_bFeederYAbs) Then Return fd
					End If
				Next
			Next
			Return Nothing
		End Function

		''' <summary>
		''' False when the feeder resolves to the host field itself or to a managed field. A feeder
		''' that cannot be found passes.
		''' </summary>
		Public Function CheckFeeder(ByVal etiHost As CElementTypeImg, _
				ByVal fdiHost As CFieldDefImg, ByVal fidFeeder As Integer, ByVal bAbs As Boolean) As Boolean
			Dim fdiFeeder As CFieldDefImg
			fdiFeeder = GetFeederFdi(etiHost, fidFeeder, bAbs)
			If fdiFeeder IsNot Nothing Then
				If fdiFeeder Is fdiHost Then
					Return False
				Else
					If fdiFeeder.p_bIsManaged Then
						Return False
					End If
				End If
			End If
			Return True

		End Function

		''' <summary>
		''' Returns the first contained managed field any type reports. One zList is shared across
		''' all the type calls.
		''' </summary>
		Public Function GetNextContainedManagedField() As CFieldDefImg
			Dim fdi As CFieldDefImg
			Dim zList As New Collection
			fdi = Nothing
			For Each eti As CElementTypeImg In m_zElementTypeImgs
				fdi = eti.GetNextContainedManagedField(zList, False)
				If fdi IsNot Nothing Then Return fdi
			Next
			Return fdi
		End Function


		''' <summary>
		''' A managed field is disrupted if it is not a composite collection, has no referenced
		''' type, or has a non-zero feeder that fails CheckManagement. Y is checked before X.
		''' </summary>
		Public Function FindFirstDisruptedManagedField() As CFieldDefImg
			Dim fdi As CFieldDefImg
			Dim etiRoot As CElementTypeImg

			etiRoot = p_ElementTypeDefImg(k_uidEt_UserObjectRoot)
			For Each eti As CElementTypeImg In m_zElementTypeImgs
				For Each fdi In eti.m_zFieldDefImgs
					If fdi.p_bIsManaged Then
						Dim etiRef As CElementTypeImg
						Dim mdf As CManDef

						If fdi.p_dt <> EDataType.CompRefCol Then Return fdi
						etiRef = fdi.p_etiRef
						If etiRef Is Nothing Then Return fdi

						mdf = fdi.m_FieldDesc.m_ManProp
						If mdf.m_fidFeederY <> 0 Then
							If Not CheckManagement _
								(etiRoot, eti, fdi, _
								 mdf.m_fidFeederY, mdf.m_fidRefY, _
								 mdf.m_bFeederYAbs) Then Return fdi
						End If
						If mdf.m_fidFeederX <> 0 Then
							If Not CheckManagement _
								(etiRoot, eti, fdi, _
								 mdf.m_fidFeederX, mdf.m_fidRefX, _
								 mdf.m_bFeederXAbs) Then Return fdi
						End If
					End If
				Next
			Next
			Return Nothing
		End Function
		''' <summary>
		''' Absolute feeders are columns of the user object root, and relative feeders are columns
		''' of the host. Returns Nothing when an absolute lookup finds no root.
		''' </summary>
		Public Function GetFeederFdi _
			(ByVal etiHost As CElementTypeImg, _
			 ByVal fidFeeder As Integer, _
			 ByVal bAbs As Boolean) As CFieldDefImg

			If bAbs Then
				Dim etiT As CElementTypeImg
				etiT = p_ElementTypeDefImg(k_uidEt_UserObjectRoot)
				If etiT IsNot Nothing Then
					Return etiT.p_FieldDefImg(fidFeeder)
				End If
			Else
				Return etiHost.p_FieldDefImg(fidFeeder)
			End If
			Return Nothing
		End Function

		''' <summary>
		''' True only when all of these hold: the managed field references a type; the feeder
		''' exists, is a composite collection and is not itself managed; that type has the fidRef
		''' column; and that column references the same table the feeder's column holds. When the
		''' feeder references the generic reference type, its meta reference type is used instead.
		''' </summary>
		Public Function CheckManagement _
			(ByVal etiTables As CElementTypeImg, _
			 ByVal eti As CElementTypeImg, _
			 ByVal fdiManaged As CFieldDefImg, _
			 ByVal fidFeeder As Integer, _
			 ByVal fidRef As Integer, _
			 ByVal bAbs As Boolean) As Boolean

			Dim etiTyped As CElementTypeImg
			Dim fdiTyped As CFieldDefImg
			Dim etiColumn As CElementTypeImg

			etiTyped = fdiManaged.p_etiRef
			If etiTyped Is Nothing Then Return False

			fdiTyped = GetFeederFdi(eti, fidFeeder, bAbs)
			If fdiTyped Is Nothing Then Return False

			If fdiTyped.p_dt <> EDataType.CompRefCol Then Return False

			Dim fdiPointedTo As CFieldDefImg
			fdiPointedTo = etiTyped.p_FieldDefImg(fidRef)
			If fdiPointedTo Is Nothing Then Return False


			If fdiTyped.p_bIsManaged Then Return False

			etiColumn = fdiTyped.p_etiRef
			If etiColumn Is Nothing Then Return False

			If etiColumn.m_uid = k_uidEt_Ref Then
				etiColumn = p_ElementTypeDefImg(fdiTyped.m_FieldDesc.m_uidMetaRef)
			End If
			If etiColumn Is Nothing Then Return False


			If fdiPointedTo.p_etiRef IsNot etiColumn Then Return False

			Return True

		End Function

#End Region

#Region "Methods"

		''' <summary>
		''' Draws random positive uids until one is not used by any element type image.
		''' </summary>
		Private Function MakeUid() As Long
			Dim uid As Long
			Do
				uid = MakePositiveUid()
			Loop Until p_ElementTypeDefImg(uid) Is Nothing
			Return uid
		End Function

		Private Function SuspendParentPropertiesReview() As Integer
			m_iParentPropertiesReviewSuspensionCounter += 1
			Return m_iParentPropertiesReviewSuspensionCounter
		End Function

		Private Sub ResumeParentPropertiesReview(ByVal isl As Integer)
			gAssert(m_iParentPropertiesReviewSuspensionCounter = isl, "")
			m_iParentPropertiesReviewSuspensionCounter -= 1
		End Sub

		''' <summary>
		''' Clears every type's parent properties, then gives each type referenced by a composite
		''' reference field, solo or collection, a parent property for the containing type. For
		''' example, an Order type with a composite collection of Line makes Order a parent of Line.
		''' </summary>
		Friend Sub ReviewParentProperties()
			If m_iParentPropertiesReviewSuspensionCounter = 0 Then
				For Each eti As CElementTypeImg In m_zElementTypeImgs
					eti.ResetParentProperties()
				Next

				For Each etiImg As CElementTypeImg In m_zElementTypeImgs
					For Each fdImg As CFieldDefImg In etiImg.m_zFieldDefImgs
						Dim et As EDataType = fdImg.m_FieldDesc.m_edt
						If (et = EDataType.CompRefSolo Or et = EDataType.CompRefCol) Then
							Dim etiRef As CElementTypeImg
							etiRef = fdImg.p_etiRef
							If etiRef IsNot Nothing Then
								etiRef.EnsureParentProperty(etiImg)
							End If
						End If
					Next
				Next
			End If
		End Sub
#End Region

#Region "Pub Meth"
		''' <summary>
		''' Deletes non-system types that no composite collection field references by name. Deleting
		''' a type also removes fields in other types that refer to it, which can orphan further
		''' types, so passes repeat until one finds no orphan.
		''' </summary>
		Public Sub RemoveAllNonSysteOrphanTypes()
			Dim bFoundOrphan As Boolean
			Dim zOrphans As New Collection
			bFoundOrphan = True
			While bFoundOrphan
				bFoundOrphan = False
				zOrphans = New Collection
				For Each eti As CElementTypeImg In m_zElementTypeImgs
					If Not eti.IsTag("Tag_System") AndAlso Not IsEtiReferencedByAnyCompositeField(eti.p_sName) Then
						zOrphans.Add(eti)
						bFoundOrphan = True
					End If
				Next
				For Each etiOrphan As CElementTypeImg In zOrphans
					DeleteElementTypeImg(etiOrphan.p_sName)
				Next
			End While
		End Sub

		Friend Function IsEtiReferencedByAnyCompositeField(ByVal sEti As String) As Boolean
			For Each eti As CElementTypeImg In m_zElementTypeImgs
				For Each fdi As CFieldDefImg In eti.m_zFieldDefImgs
					If fdi.p_dt = EDataType.CompRefCol AndAlso fdi.m_FieldDesc.p_sAparantRef = sEti Then
						Return True
					End If
				Next
			Next
			Return False
		End Function

		Public Function AddNewElementType _
			(ByVal sName As String, _
			Optional ByVal uid As Long = 0) As CElementTypeImg

			Return AddElementTypeDefImg(New CElementTypeImg(sName, uid))
		End Function

		''' <summary>
		''' Each type image updates its own calculations for the created items; the returned string
		''' stays "".
		''' </summary>
		Public Function EnusureCalculationsRelatingToCreatedElements(ByVal zCreatedImgs As Collection(Of CCreatedImg)) As String
			Dim sRet As String = ""
			For Each eti As CElementTypeImg In m_zElementTypeImgs
				eti.EnusureCalculationsRelatingToCreatedElements(zCreatedImgs)
			Next
			Return sRet
		End Function

		Public Function AddEnumRefTypeDefImg _
			(ByVal sEnumType As String, _
			Optional ByVal uid As Long = 0) As CElementTypeImg

			Dim etiImg As CElementTypeImg
			etiImg = AddElementTypeDefImg(New CElementTypeImg(sEnumType, uid))
			' Creates the type image, then turns it into an enumeration table.
			etiImg.EnsureEnumerationStatus(ECreating.Yes)
			Return etiImg
		End Function

		''' <summary>
		''' When the name is already taken, case-insensitively, nothing is added and the given image
		''' is returned unchanged, so the return value does not show whether it was added. Otherwise
		''' it gets a uid if needed, is keyed by uid, and triggers a parent review and the
		''' list-changed event.
		''' </summary>
		Friend Function AddElementTypeDefImg(ByVal eti As CElementTypeImg) As CElementTypeImg
			If p_ElementTypeDefImg(eti.p_sName) Is Nothing Then
				If eti.m_uid = 0 Then
					eti.m_uid = MakeUid()
				End If
				eti.SetDdiParent(Me)
				m_zElementTypeImgs.Add(eti, eti.m_uid.ToString)
				ReviewParentProperties()
				OnElementTypeDefImgListChanged(New System.EventArgs)
			End If
			Return eti
		End Function
#End Region

#Region "Formatters"
		Friend Function MakeStringListFormatter_ElementTypeList() As CFormatter_StrList
			Dim sfs As New CFormatter_StrList
			For Each eti As CElementTypeImg In m_zElementTypeImgs
				sfs.AddValue(eti.m_sName)
			Next
			Return sfs
		End Function

		Friend Function MakeStringListFormatter_EnumTypeList() As CFormatter_StrList
			Dim sfs As New CFormatter_StrList
			For Each eit As CEnumTypeId_Img In m_zEnumTypeImgs
				sfs.AddValue(eit.m_sName)
			Next
			Return sfs
		End Function
#End Region

#Region "IEnv"

		Public Function BrGetValue(ByVal br As System.IO.BinaryReader) As Object Implements IEnv.BrGetValue
			gStop()
			Return Nothing
		End Function

		Public Sub BwPutValue(ByVal bw As System.IO.BinaryWriter, ByVal value As Object) Implements IEnv.BwPutValue
			gStop()
		End Sub

		''' <summary>
		''' Environment properties come from the wrapped environment, not from the images.
		''' </summary>
		Public Function GetEnvProp(ByVal pidEnvProp As Integer) As IPropDef Implements iEnv.GetEnvProp
			Return m_env.GetEnvProp(pidEnvProp)
		End Function

		Public Function GetEnvProp(ByVal sEnvProp As String) As IPropDef Implements iEnv.GetEnvProp
			Return m_env.GetEnvProp(sEnvProp)
		End Function

		Public Function GetGetEnvValue_try _
		(ByVal ua As CUpdateArgs, _
		 ByVal pid As Integer, _
		 ByRef result As Object) As ETryOpenResult Implements iEnv.GetGetEnvValue_try
			gStop()
			Return ETryOpenResult.GeneralFailure
		End Function


		Public Function GetEnumRef _
		 (ByVal uidObjDef As Long, _
			 ByVal idOriginal As Integer, _
			 ByVal sidOriginalDb As String) As IObj Implements iEnv.GetEnumRef
			Return m_env.GetEnumRef(uidObjDef, idOriginal, sidOriginalDb)
		End Function

		Public Function GetInstance_try_tr _
		 (ByVal uidObjDef As Long, _
		 ByVal idInstance As Long, _
		 ByRef objRet As IObj) As ETryOpenResult Implements iEnv.GetInstance_try_tr

			gStop()
			Return ETryOpenResult.GeneralFailure
		End Function

		Public Function GetNextFreeDinamicObjDefIdGroup(Optional ByVal iGroupSize As Integer = 1) As Long Implements iEnv.GetNextFreeDinamicObjDefIdGroup
			gStop()
			Return 0
		End Function

		''' <summary>
		''' Resolves object definitions against the edited images, so callers see unapplied changes.
		''' </summary>
		Public Function GetObjDef(ByVal id As Long, Optional ByVal Ghost As EGhost = EGhost.No) As IObjDef Implements iEnv.GetObjDef
			Return p_ElementTypeDefImg(id)
		End Function

		Public Function GetObjDef(ByVal sName As String) As IObjDef Implements iEnv.GetObjDef
			Return p_ElementTypeDefImg(sName)
		End Function

		Public Function GetRefAddressFromEnumKey_try_tr _
		 (ByVal sObjDef As String, _
			 ByVal sKey As String, _
			 ByRef sRefAddress As String) As ETryOpenResult Implements iEnv.GetRefAddressFromEnumKey_try_tr

			' sRefAddress is cleared first. When m_env is Nothing, the function ends without a
			' Return and yields the enum's zero value.
			sRefAddress = ""
			If m_env IsNot Nothing Then
				Return m_env.GetRefAddressFromEnumKey_try_tr(sObjDef, sKey, sRefAddress)
			End If
		End Function

		Public Function GetEnumRefFromEnumKey_try_tr _
		(ByVal sObjDef As String, _
		 ByVal sKey As String, _
		 ByRef idOriginal As Integer, _
		 ByRef sidDbOriginal As String) As ETryOpenResult Implements iEnv.GetEnumRefFromEnumKey_try_tr

			If m_env IsNot Nothing Then
				Return m_env.GetEnumRefFromEnumKey_try_tr(sObjDef, sKey, idOriginal, sidDbOriginal)
			End If
		End Function

		Public Function IsReservedWord(ByVal sLabel As String) As Boolean Implements iEnv.IsReservedWord
			gStop()
			Return False
		End Function

		Public Function p_EnumType(ByVal uid As Long) As CEnumTypeDefId Implements iEnv.p_EnumType
			Return p_EnumTypeDefImg(uid)
		End Function

		''' <summary>
		''' Linear scan by uid.
		''' </summary>
		Default Friend ReadOnly Property p_EnumTypeDefImg(ByVal uid As Long) As CEnumTypeId_Img
			Get
				For Each enti As CEnumTypeId_Img In m_zEnumTypeImgs
					If enti.m_uid = uid Then Return enti
				Next
				Return Nothing
			End Get
		End Property

		''' <summary>
		''' Case-insensitive scan by name, using ToLower on both sides.
		''' </summary>
		Default Friend ReadOnly Property p_EnumTypeDefImg(ByVal sEnumTypeDefImg As String) As CEnumTypeId_Img
			Get
				For Each enti As CEnumTypeId_Img In m_zEnumTypeImgs
					If enti.m_sName.ToLower = sEnumTypeDefImg.ToLower Then Return enti
				Next
				Return Nothing
			End Get
		End Property

		Public Function p_EnumType(ByVal sName As String) As CEnumTypeDefId Implements iEnv.p_EnumType
			Return p_EnumTypeDefImg(sName)
		End Function

		Public Function p_EnumTypes() As Collection Implements iEnv.p_EnumTypes
			gStop()
			Return New Collection
		End Function

		Public Function p_zEnvProps() As Collection Implements iEnv.p_zEnvProps
			Return m_env.p_zEnvProps
		End Function

		Public Function QueryUserForObjectRefAddress(ByVal formModalParent As System.Windows.Forms.Form) As String Implements iEnv.QueryUserForObjectRefAddress
			gStop()
			Return ""
		End Function
#End Region

#Region "ApplyChanges"
		Friend ReadOnly Property p_ElementTypeDefImg(ByVal uid As Long) As CElementTypeImg
			Get
				For Each eti As CElementTypeImg In m_zElementTypeImgs
					If eti.m_uid = uid Then
						Return eti
					End If
				Next
				Return Nothing
			End Get
		End Property

		''' <summary>
		''' A Nothing name returns Nothing; other names are compared case-insensitively.
		''' </summary>
		Friend ReadOnly Property p_ElementTypeDefImg(ByVal sElementTypeDefImg As String) As CElementTypeImg
			Get
				If sElementTypeDefImg IsNot Nothing Then
					For Each eti As CElementTypeImg In m_zElementTypeImgs
						If eti.m_sName.ToLower = sElementTypeDefImg.ToLower Then
							Return eti
						End If
					Next
				End If
				Return Nothing
			End Get
		End Property

		''' <summary>
		''' Rebuilds the collection without enumerations of that name, then removes every
		''' enumeration field that refers to it. Each type's fields are copied first because
		''' RemoveFieldDefImg changes m_zFieldDefImgs during the loop. The event fires only if
		''' something was deleted.
		''' </summary>
		Friend Sub DeleteEnumTypeImg(ByVal sEnumTypeName As String)
			Dim bFound As Boolean = False
			Dim ent As CEnumTypeId_Img
			Dim zOriginal As Collection

			zOriginal = m_zEnumTypeImgs
			m_zEnumTypeImgs = New Collection
			For Each ent In zOriginal
				If ent.m_sName.ToLower <> sEnumTypeName.ToLower Then
					m_zEnumTypeImgs.Add(ent)
				Else
					bFound = True
				End If
			Next
			If bFound Then

				Dim eti As CElementTypeImg
				For Each eti In m_zElementTypeImgs
					Dim zFie As New Collection
					Dim fi As CFieldDefImg
					For Each fi In eti.m_zFieldDefImgs
						zFie.Add(fi)
					Next
					For Each fi In zFie
						If fi.m_FieldDesc.m_edt = EDataType.Enumeration Then
							If fi.m_FieldDesc.m_entiRef.m_sName.ToLower = sEnumTypeName.ToLower Then
								eti.RemoveFieldDefImg(fi.m_FieldDesc.m_sName)
							End If
						End If
					Next
				Next

				OnEnumTypeImgListChanged(New EventArgs)
			End If

		End Sub

		''' <summary>
		''' Rebuilds the collection keyed by uid without the named type, then removes
		''' reference-meta-type fields whose reference or meta reference type name matches, ignoring
		''' case. Fields are copied before removal for the same reason as in DeleteEnumTypeImg.
		''' </summary>
		Friend Sub DeleteElementTypeImg(ByVal sElementTypeDefImg As String)
			Dim bFound As Boolean = False
			Dim eti As CElementTypeImg
			Dim zOriginalVersion As Collection

			zOriginalVersion = m_zElementTypeImgs
			m_zElementTypeImgs = New Collection
			For Each eti In zOriginalVersion
				If eti.m_sName.ToLower <> sElementTypeDefImg.ToLower Then
					m_zElementTypeImgs.Add(eti, eti.m_uid.ToString)
				Else
					bFound = True
				End If
			Next
			If bFound Then

				For Each eti In m_zElementTypeImgs
					Dim zFie As New Collection
					Dim fi As CFieldDefImg
					For Each fi In eti.m_zFieldDefImgs
						zFie.Add(fi)
					Next
					For Each fi In zFie
						If fi.p_bIsReferenceMetaType Then
							If String.Compare(fi.m_FieldDesc.p_sRefElementType, sElementTypeDefImg, True) = 0 _
							Or String.Compare(fi.m_FieldDesc.p_sMetaRefElementType, sElementTypeDefImg, True) = 0 Then
								eti.RemoveFieldDefImg(fi.m_FieldDesc.m_sName)
							End If
						End If
					Next
				Next

				OnElementTypeDefImgListChanged(New EventArgs)
			End If
		End Sub

#End Region

	End Class
End Namespace
