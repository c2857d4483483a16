Imports IXTETO.UI_DataDesign
Imports IXTETO.Element
Imports IXTETO.calc
Imports IXTETO.general
Imports IXTETO.Store
Imports IXTETO.GenericUI

Namespace UI_Table
''' <summary>
''' Builds the etA, etB and etEnum test types and fills them with sample rows for table tests. Type
''' creation and data creation both find the types through these uids.
''' </summary>
Friend Module modTableTest
	Const k_uidA As Long = 51231
	Const k_uidB As Long = 51232
	Const k_uidEnum As Long = 51235
	
	''' <summary>
	''' Adds one field per data type to eti. It looks up etA, etB and etEnum by uid, so those types
	''' must already be added to ddi. Field uids 99001 to 99014 repeat on every type this is called
	''' for, so they are unique only within one type.
	''' </summary>
	Private Sub MakeNonCompTestType(ByVal ddi As CDataDictionaryImg, ByVal eti As CElementTypeImg)
		'make a fieldDef for each data type
		Dim etA As CElementTypeImg = ddi.p_ElementTypeDefImg(k_uidA)
		Dim etB As CElementTypeImg = ddi.p_ElementTypeDefImg(k_uidB)
		Dim etEnum As CElementTypeImg = ddi.p_ElementTypeDefImg(k_uidEnum)
		Dim etFile As CElementTypeImg = ddi.p_ElementTypeDefImg(11123563769849L)
		Dim etDocText As CElementTypeImg = ddi.p_ElementTypeDefImg(2200438839020L)
        
		eti.AddFieldDefImg(New CFieldDefImg(New CFieldDescImg("Name", EDataType.Str, 64), k_fidCaption))
		eti.AddFieldDefImg(New CFieldDefImg(New CFieldDescImg("dateTest", EDataType.D8), 99001))
		eti.AddFieldDefImg(New CFieldDefImg(New CFieldDescImg("durationTest", EDataType.Duration), 99002))
		' The format is set on the field def that AddFieldDefImg returns.
		eti.AddFieldDefImg(New CFieldDefImg(New CFieldDescImg("enumTest", EDataType.AggReference, etEnum), 99003)).p_sTypedFormat = _
		    "RPS03000000032a2a2a21ca663101410000010000001000000001000000032a2a2a21ca66310000" & _
		    "000b0100000000000001000000d57e010009000000032a2a2a21ca663100000004000000065461" & _
		    "626c65730000"
		eti.AddFieldDefImg(New CFieldDefImg(New CFieldDescImg("agrTest_B", EDataType.AggReference, etB), 99004))
		eti.AddFieldDefImg(New CFieldDefImg(New CFieldDescImg("boolTest", EDataType.Bool), 99005))
		eti.AddFieldDefImg(New CFieldDefImg(New CFieldDescImg("floatTest", EDataType.Float), 99006))
		eti.AddFieldDefImg(New CFieldDefImg(New CFieldDescImg("intTest", EDataType.Int), 99007))
		eti.AddFieldDefImg(New CFieldDefImg(New CFieldDescImg("strTest", EDataType.Str, 16), 99008))
		eti.AddFieldDefImg(New CFieldDefImg(New CFieldDescImg("fileTest", EDataType.CompRefSolo, etFile), 99010))
		eti.AddFieldDefImg(New CFieldDefImg(New CFieldDescImg("doctextTest", EDataType.CompRefSolo, etDocText), 99011))
		' This overload takes ddi and no data type, and makes a list of references to etB.
		eti.AddFieldDefImg(New CFieldDefImg(New CFieldDescImg(ddi, "ListOf_RefB", etB), 99014))
	End Sub
	
	''' <summary>
	''' Gives a test type its plain fields plus two component sub-collections. A sub-type uid is
	''' eti.m_uid * 10 + 1 or + 2, so 51231 gives 512311 and 512312. Sub-types get only plain
	''' fields, so nesting stops one level down.
	''' </summary>
	Private Sub MakeTestType(ByVal ddi As CDataDictionaryImg, ByVal eti As CElementTypeImg)
		'make the fields for the etA or etB type
		MakeNonCompTestType(ddi, eti)
		
		'make two subs and assign non-comp fields
		Dim etSub1 As CElementTypeImg = ddi.AddElementTypeDefImg(New CElementTypeImg(eti.p_sName & "_One", ((eti.m_uid * 10) + 1)))
		MakeNonCompTestType(ddi, etSub1)
		eti.AddFieldDefImg(New CFieldDefImg(New CFieldDescImg("Sub_" & eti.p_sName & "_one", EDataType.CompRefCol, etSub1), 99012))
		
		Dim etSub2 As CElementTypeImg = ddi.AddElementTypeDefImg(New CElementTypeImg(eti.p_sName & "_Two", ((eti.m_uid * 10) + 2)))
		MakeNonCompTestType(ddi, etSub2)
		eti.AddFieldDefImg(New CFieldDefImg(New CFieldDescImg("Sub_" & eti.p_sName & "_two", EDataType.CompRefCol, etSub2), 99013))
	End Sub
	
	''' <summary>
	''' All edits go to an image of the dictionary. Nothing reaches the database until
	''' ApplyChanges_Att_Vali at the end. The types are added before MakeTestType because
	''' MakeNonCompTestType looks them up by uid.
	''' </summary>
	Private Sub MakeTestDataTypes(ByVal store As CStore)
		Dim db As CDataBase = store.m_dbs
		Dim dd As CDataDictionary = db.m_DataDictionary
		Dim ddi As New CDataDictionaryImg(dd, store.m_dbs)
		
		'Add a sub to user objects


		'get the et by name
		Dim etA As CElementTypeImg
		Dim etB As CElementTypeImg
		Dim etEnum As CElementTypeImg
		Dim etUserObject As CElementTypeImg = ddi.p_ElementTypeDefImg(k_sEtUserObjectRoot)
		
		'Add an element type for the tests
		etA = ddi.AddElementTypeDefImg(New CElementTypeImg("etA", k_uidA))
		etB = ddi.AddElementTypeDefImg(New CElementTypeImg("etB", k_uidB))
		etEnum = ddi.AddEnumRefTypeDefImg("etEnum", k_uidEnum)
		Dim etFile As CElementTypeImg = ddi.FindElementTypeImgFromOriginalUid(store.p_etFile.m_uid)
		Dim etDocText As CElementTypeImg = ddi.FindElementTypeImgFromOriginalUid(store.p_etDocText.m_uid)
		
		MakeTestType(ddi, etA)
		MakeTestType(ddi, etB)
		
		'attach et as a sublist of userObject
		Dim etUserObjects As CElementTypeImg = ddi.p_ElementTypeDefImg(k_uidEt_UserObjectRoot)
		etUserObjects.AddFieldDefImg(New CFieldDefImg(New CFieldDescImg("AAAs", EDataType.CompRefCol, etA), 98001))
        etUserObjects.AddFieldDefImg(New CFieldDefImg(New CFieldDescImg("BBBs", EDataType.CompRefCol, etB), 98002))
		
		etUserObjects.AddFieldDefImg(New CFieldDefImg(New CFieldDescImg("Enum", EDataType.CompRefCol, etEnum), 98005))
		
		'write the changes to the database
		ddi.ApplyChanges_Att_Vali(store, dd, EVolume.Quiet, EErrorDisplayedToUser.No)

	End Sub
	
	'give the refs, make field names and value sets to use
	Private Sub SetTestValues(ByVal store As CStore, ByVal aEiidBBBs() As CEIID, ByVal refsEnum() As CEIID, ByVal e As CElement, ByVal i As Integer, ByVal MakeSub As EMakeSub, Optional ByVal eiidRef As CEIID = Nothing)
		Dim typeEnum As CEnumTypeDef = e.m_dbs.m_DataDictionary.p_EnumType(k_uidEnum)
		
		Dim startDate As Date = New Date(2007, 1, 2)
		' Row i is startDate plus i steps. One step is about 398.6 days (3.4436e14 ticks / 8.64e11
		' ticks per day).
		Dim ticksPerStep As Double = 3.4436266639488E+14
		e.p_fval_date("dateTest") = startDate.Add(TimeSpan.FromTicks(CLng(i * ticksPerStep)))
		
		Dim durationStep As Double = 7.466666598719999E+12
		Dim durationStart As Double = -1.4817600000000002E+13
		' Start and step are each rounded to Long separately. i = 1 gives -14817600000000 +
		' 7466666598720 = -7350933401280, and i = 2 gives 115733197440, so values cross zero
		' between rows 1 and 2.
		e.p_fval_duration("durationTest") = CLng(durationStart) + CLng(i * durationStep)
		
		Dim remainder As Integer = 0
		' remainder is i mod 5, so refsEnum needs at least 5 entries. Rows 1 to 4 take entries 1
		' to 4, and row 5 wraps to entry 0.
		Math.DivRem(i, 5, remainder)
		e.p_fval_AgrRef("enumTest") = refsEnum(remainder)
		
		If Not (eiidRef Is Nothing) Then
			e.p_fval_AgrRef("agrTest_B") = eiidRef
		End If
		
		' (-1)^i is a Double, so this is True for even i and False for odd i.
		e.p_fval_bool("boolTest") = ((-1) ^ i > 0)
		e.p_fval_float("floatTest") = -3.5 + i
		' i = 1 gives -200000, and i = 3 gives 0.
		e.p_fval_int64("intTest") = -300000 + (i * 100000)
		e.p_fval_str("strTest") = "test string " & i.ToString
		
		If Not aEiidBBBs Is Nothing Then
			'add rows to list
			Dim et As CElementType = store.p_dd.GetElementType(k_uidEt_Ref)
			' This loop reuses i, and every value that depends on the row index is already set
			' above. aEiidBBBs is read at indexes 1 to 7.
			For i = 1 To 7
				Dim elemCur As CElement = e.CreateNewChildElement_AW(et, "ListOf_RefB", -999)
				elemCur.p_fval_AgrRef("Shortcut") = aEiidBBBs(i)
			Next 
		End If

		If MakeSub = EMakeSub.Yes Then
			Dim kvp As KeyValuePair(Of Integer, CField)
			For Each kvp In e.m_zFields
				Dim cur As CField = kvp.Value
				' Only component collections that are not reference lists get child rows.
				If cur.p_FieldDef.p_dt = EDataType.CompRefCol Then
					If Not cur.p_FieldDef.p_bIsRefList Then
						'add 7 sub elements
						For i = 1 To 7
							Dim elem As CElement = e.CreateNewChildElement_AW(cur.p_FieldDef.p_etRefType, cur.p_sName, -999)
							'add values to them
							SetTestValues(store, aEiidBBBs, refsEnum, elem, i, EMakeSub.No, eiidRef)
						Next
					End If
				End If
			Next 
		End If

	End Sub
	
	''' <summary>
	''' Creates five enum values in the "Enum" collection under the user-object root. Their ids are
	''' returned at indexes 0 to 4 in creation order. The callers here open a write session first.
	''' </summary>
	Friend Function MakeTestEnums(ByVal store As CStore) As CEIID()
		Dim eUserObjectRoot As CElement = store.p_eUserObjectRoot
		Dim dd As CDataDictionary = store.m_dbs.m_DataDictionary
		Dim typeEnum As CElementType = dd.GetElementType(k_uidEnum)
		Dim enumValueA As CElement
		
		Dim Result(4) As CEIID
		enumValueA = eUserObjectRoot.CreateNewChildElement_AW(typeEnum, "Enum", -999)
		enumValueA.p_sKey = "ValueOne"
		enumValueA.InitAsEnumVal()
		Result(0) = enumValueA.p_Eiid
		enumValueA = eUserObjectRoot.CreateNewChildElement_AW(typeEnum, "Enum", -999)
		enumValueA.p_sKey = "ValueTwo"
		enumValueA.InitAsEnumVal()
		Result(1) = enumValueA.p_Eiid
		enumValueA = eUserObjectRoot.CreateNewChildElement_AW(typeEnum, "Enum", -999)
		enumValueA.p_sKey = "ValueThree"
		enumValueA.InitAsEnumVal()
		Result(2) = enumValueA.p_Eiid
		enumValueA = eUserObjectRoot.CreateNewChildElement_AW(typeEnum, "Enum", -999)
		enumValueA.p_sKey = "ValueFout"
		enumValueA.InitAsEnumVal()
		Result(3) = enumValueA.p_Eiid
		enumValueA = eUserObjectRoot.CreateNewChildElement_AW(typeEnum, "Enum", -999)
		enumValueA.p_sKey = "ValueFive"
		enumValueA.InitAsEnumVal()
		Result(4) = enumValueA.p_Eiid
		Return Result
	End Function

	Enum EMakeSub
		Yes
		No
	End Enum

''' <summary>
''' Writes all rows in one write session. First come 7 BBB rows with no reference list, then 7 AAA
''' rows. Each AAA lists all seven BBBs and has agrTest_B set to the third.
''' </summary>
Friend Sub MakeTestTypes_Table_one(ByVal store As CStore)
	'New data types for table tests
    'make an elementType
	Dim db As CDataBase = store.m_dbs
	Dim dd As CDataDictionary = db.m_DataDictionary
	
	MakeTestDataTypes(store)
	
	'add a couple realy sub elements and indirect subs
	Dim sessionid As Integer = db.StartWriteSession(True)
	Dim eUserObjectRoot As CElement = store.p_eUserObjectRoot
	Dim etA As CElementType = dd.GetElementType(k_uidA)
	Dim etB As CElementType = dd.GetElementType(k_uidB)
	Dim typeEnum As CElementType = dd.GetElementType(k_uidEnum)
	
	Dim SubB As CElement
	Dim SubA As CElement
	'make 2 sets of enumVals (only need to do one set for real)
	Dim refsEnum() As CEIID = MakeTestEnums(store)
	
	'make a list of BBBs to ref an AAA to
    Dim aEiidBBBs(7) As CEIID
    ' aEiidBBBs(7) has indexes 0 to 7. Index 0 stays Nothing and 1 to 7 hold the BBB ids, matching
    ' the 1-to-7 loop in SetTestValues.
    For i As Integer = 1 To 7
        SubB = eUserObjectRoot.CreateNewChildElement_AW(etB, "BBBs", -999)
        ' Passing Nothing skips the reference-list rows, because the BBB ids are still being
        ' collected.
        SetTestValues(store, Nothing, refsEnum, SubB, i, EMakeSub.Yes)
        aEiidBBBs(i) = SubB.p_Eiid
    Next

	'get list to add SubA2 to, get target of ref
	Dim SubB3 As CElement = eUserObjectRoot.p_Child_Unsafe("BBBs", 3)
	
	'add 7 child AAAs to userObjectRoot  (good test for table sort after add if >11)
	For i = 1 To 7
		SubA = eUserObjectRoot.CreateNewChildElement_AW(etA, "AAAs", -999)
		SetTestValues(store, aEiidBBBs, refsEnum, SubA, i, EMakeSub.Yes, SubB3.p_Eiid)
	Next

	db.EndWriteSession(sessionid)

End Sub

''' <summary>
''' Same steps and data as MakeTestTypes_Table_one.
''' </summary>
Friend Sub MakeTestTypes_Table_two(ByVal store As CStore)
	'New data types for table tests
    'make an elementType
	Dim db As CDataBase = store.m_dbs
	Dim dd As CDataDictionary = db.m_DataDictionary
	
	MakeTestDataTypes(store)
	
	'add a couple realy sub elements and indirect subs
	Dim sessionid As Integer = db.StartWriteSession(True)
	Dim eUserObjectRoot As CElement = store.p_eUserObjectRoot
	Dim etA As CElementType = dd.GetElementType(k_uidA)
	Dim etB As CElementType = dd.GetElementType(k_uidB)
	Dim typeEnum As CElementType = dd.GetElementType(k_uidEnum)
	
	Dim SubB As CElement
	Dim SubA As CElement
	'make 2 sets of enumVals (only need to do one set for real)
	Dim refsEnum() As CEIID = MakeTestEnums(store)
	
	'make a list of BBBs to ref an AAA to
    Dim aEiidBBBs(7) As CEIID
    For i As Integer = 1 To 7
        SubB = eUserObjectRoot.CreateNewChildElement_AW(etB, "BBBs", -999)
        SetTestValues(store, Nothing, refsEnum, SubB, i, EMakeSub.Yes)
        aEiidBBBs(i) = SubB.p_Eiid
    Next

	'get list to add SubA2 to, get target of ref
	Dim SubB3 As CElement = eUserObjectRoot.p_Child_Unsafe("BBBs", 3)
	
	'add 7 child AAAs to userObjectRoot  (good test for table sort after add if >11)
	For i = 1 To 7
		SubA = eUserObjectRoot.CreateNewChildElement_AW(etA, "AAAs", -999)
		SetTestValues(store, aEiidBBBs, refsEnum, SubA, i, EMakeSub.Yes, SubB3.p_Eiid)
	Next

	db.EndWriteSession(sessionid)

End Sub

''' <summary>
''' Only adds the types. The write session opens and closes with no rows written.
''' </summary>
Friend Sub MakeTestTypes_Table_three(ByVal store As CStore)
	Dim db As CDataBase = store.m_dbs
	Dim dd As CDataDictionary = db.m_DataDictionary
	'create a DD imag from the original DD
	Dim ddi As New CDataDictionaryImg(dd, store.m_dbs)

	'New data types for table tests
	MakeTestDataTypes(store)
	
	'add a couple realy sub elements and indirect subs
	Dim sessionid As Integer = db.StartWriteSession(True)

    db.EndWriteSession(sessionid)

End Sub

''' <summary>
''' Deletes by name a type that this module does not create.
''' </summary>
Friend Sub Change_Table_DataDesign_one(ByVal store As CStore)
'Delete an elementTypes

    'Get the store, dd, ddi
	Dim db As CDataBase = store.m_dbs
	Dim dd As CDataDictionary = db.m_DataDictionary
	Dim ddi As New CDataDictionaryImg(dd, store.m_dbs)

	'delete the et for the etNT_B (that has no sublist in it, or in any base type)
	ddi.DeleteElementTypeImg("etNT_B_")
	
	'write the changes to the database
	ddi.ApplyChanges_Att_Vali(store, dd, EVolume.Quiet, EErrorDisplayedToUser.No)
End Sub

''' <summary>
''' Removes at most one field per call, the first one in this order that is still present. A field
''' found by uid 998989899 leads to removing the field named "Title".
''' </summary>
Friend Sub Change_Table_DataDesign_two (ByVal store As CStore)
'remove some of the fields

    'Get the store, dd, ddi
    Dim db As CDataBase = store.m_dbs
    Dim dd As CDataDictionary = db.m_DataDictionary
    Dim ddi As New CDataDictionaryImg(dd, store.m_dbs)

    'get the et for the etNT_A (only gets a new field)
    Dim etNT_A_ As CElementTypeImg = ddi.p_ElementTypeDefImg("etNT_A_")
	Dim etNT_C_ As CElementTypeImg = ddi.p_ElementTypeDefImg("etNT_C_")
	Dim etNT_D_ As CElementTypeImg = ddi.p_ElementTypeDefImg("etNT_D_")
    
    'remove the fields
	If etNT_A_("dateTest") IsNot Nothing Then
		etNT_A_.RemoveFieldDefImg("dateTest")
	ElseIf etNT_A_("durationTest") IsNot Nothing Then
		etNT_A_.RemoveFieldDefImg("durationTest")
	ElseIf etNT_A_("enumTest") IsNot Nothing Then
		etNT_A_.RemoveFieldDefImg("enumTest")
	ElseIf etNT_A_("boolTest") IsNot Nothing Then
		etNT_A_.RemoveFieldDefImg("boolTest")
	ElseIf etNT_A_("floatTest") IsNot Nothing Then
		etNT_A_.RemoveFieldDefImg("floatTest")
	ElseIf etNT_A_("intTest") IsNot Nothing Then
		etNT_A_.RemoveFieldDefImg("intTest")
	ElseIf etNT_A_("strTest") IsNot Nothing Then
		etNT_A_.RemoveFieldDefImg("strTest")
	ElseIf etNT_A_(k_fidKey) IsNot Nothing Then
		etNT_A_.RemoveFieldDefImg("Title")
	ElseIf etNT_A_("agrTest_B") IsNot Nothing Then
		etNT_A_.RemoveFieldDefImg("agrTest_B")
	End If
	
   'write the changes to the database
    ddi.ApplyChanges_Att_Vali(store, dd, EVolume.Quiet, EErrorDisplayedToUser.No)
End Sub

End Module
End Namespace
