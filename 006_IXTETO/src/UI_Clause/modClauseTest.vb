' Builds a test schema and a tree of test data in a store, then changes that schema.
' MakeTestDataTypes_Clause defines four element types, an enumeration and four root collections on
' a CDataDictionaryImg image of the dictionary, and commits them with ApplyChanges_Att_Vali.
' MakeTestTypes_Clause calls it first, then opens one write session, looks up the committed types
' by name and creates nested elements, references and scalar values under the user-object root.
' Change_Clause_DataDesign_one takes a fresh image and edits the same types by name, so it expects
' the schema above to be in place.
Option Strict Off
Option Explicit On

Imports IXTETO.Store
Imports IXTETO.Element
Imports IXTETO.UI_DataDesign
Imports IXTETO.calc
Imports IXTETO.general

Imports IXTETO.UI
Namespace UI_Clause
Module modClauseTest
    Private Sub MakeTestDataTypes_Clause(ByVal store As CStore)
        Dim dbs As CDataBase = store.m_dbs
        Dim dcd As CDataDictionary = dbs.m_DataDictionary
        ' Every edit below goes into this image of the dictionary and only reaches the live
        ' dictionary when ApplyChanges_Att_Vali runs at the end.
        Dim img As New CDataDictionaryImg(dcd, store.m_dbs)

        ' The returned image objects are kept so the fields added below can use them as target
        ' types.
        Dim etA As CElementTypeImg = img.AddElementTypeDefImg(New CElementTypeImg("etNT_A_", 51231))
        Dim etB As CElementTypeImg = img.AddElementTypeDefImg(New CElementTypeImg("etNT_B_", 51232))
        Dim etC As CElementTypeImg = img.AddElementTypeDefImg(New CElementTypeImg("etNT_C_", 51233))
        Dim etD As CElementTypeImg = img.AddElementTypeDefImg(New CElementTypeImg("etNT_D_", 51234))

        ' The built-in file and doc text types are found by their original uid, so new fields can
        ' target them from within the image.
        Dim img_etFile As CElementTypeImg = img.FindElementTypeImgFromOriginalUid(store.p_etFile.m_uid)
        Dim img_etDocText As CElementTypeImg = img.FindElementTypeImgFromOriginalUid(store.p_etDocText.m_uid)

        Dim root As CElementTypeImg = img.p_ElementTypeDefImg(modNodes.k_uidEt_UserObjectRoot)
        ' The root gets one collection per new type with field numbers 100 to 103;
        ' MakeTestTypes_Clause passes 100 to add A elements and 102 to add C elements under the
        ' root.
        root.AddFieldDefImg(New CFieldDefImg(New CFieldDescImg("RootListOf_A", EDataType.CompRefCol, etA), 100))
        root.AddFieldDefImg(New CFieldDefImg(New CFieldDescImg("RootListOf_B", EDataType.CompRefCol, etB), 101))
        root.AddFieldDefImg(New CFieldDefImg(New CFieldDescImg("RootListOf_C", EDataType.CompRefCol, etC), 102))
        root.AddFieldDefImg(New CFieldDefImg(New CFieldDescImg("RootListOf_D", EDataType.CompRefCol, etD), 103))

        etA.AddNullTag(modNodes.k_stag_UserRoot)
        etC.AddNullTag(modNodes.k_stag_UserRoot)

        ' Five values are defined, and MakeTestTypes_Clause later sets enumTest to "ValueThree".
        Dim img_etEnum As CEnumTypeId_Img = img.AddEnumTypeImg(New CEnumTypeId_Img("TestEnumType", 0))
        img_etEnum.AddVal("ValueOne", "")
        img_etEnum.AddVal("ValueTwo", "")
        img_etEnum.AddVal("ValueThree", "")
        img_etEnum.AddVal("ValueFour", "")
        img_etEnum.AddVal("ValueFive", "")

        ' A, B and C each get a key field, and MakeTestTypes_Clause writes B's key through
        ' p_fval_Key.
        etA.AddKeyFieldDefImg("")
        etA.AddFieldDefImg(New CFieldDefImg(New CFieldDescImg("dateTest", EDataType.D8), 0))
        etA.AddFieldDefImg(New CFieldDefImg(New CFieldDescImg("durationTest", EDataType.Duration), 0))
        etA.AddFieldDefImg(New CFieldDefImg(New CFieldDescImg("enumTest", EDataType.Enumeration, img_etEnum), 0))
        ' An aggregate reference to B holds a B element's eiid rather than owning a child element.
        etA.AddFieldDefImg(New CFieldDefImg(New CFieldDescImg("agrTest_B", EDataType.AggReference, etB), 0))
        etA.AddFieldDefImg(New CFieldDefImg(New CFieldDescImg("boolTest", EDataType.Bool), 0))
        etA.AddFieldDefImg(New CFieldDefImg(New CFieldDescImg("floatTest", EDataType.Float), 0))
        etA.AddFieldDefImg(New CFieldDefImg(New CFieldDescImg("intTest", EDataType.Int), 0))
        etA.AddFieldDefImg(New CFieldDefImg(New CFieldDescImg("strTest", EDataType.Str, 16), 0))
        etA.AddFieldDefImg(New CFieldDefImg(New CFieldDescImg("fileTest", EDataType.CompRefSolo, img_etFile), 0))
        etA.AddFieldDefImg(New CFieldDefImg(New CFieldDescImg("ListOf_A", EDataType.CompRefCol, etA), 0))
        etA.AddFieldDefImg(New CFieldDefImg(New CFieldDescImg("ListOf_C", EDataType.CompRefCol, etC), 0))
        etA.AddFieldDefImg(New CFieldDefImg(New CFieldDescImg("ListOf_B", EDataType.CompRefCol, etB), 0))
        etA.AddFieldDefImg(New CFieldDefImg(New CFieldDescImg("ListOf_DocText", EDataType.CompRefCol, img_etDocText), 0))
        etA.AddFieldDefImg(New CFieldDefImg(New CFieldDescImg("ListOf_File", EDataType.CompRefCol, img_etFile), 0))
        ' Passing 0L instead of a type image leaves ListOf_Any with no single target type, and
        ' MakeTestTypes_Clause stores D, doc text and file elements in it.
        etA.AddFieldDefImg(New CFieldDefImg(New CFieldDescImg("ListOf_Any", EDataType.CompRefCol, 0L), 0))

        etB.AddKeyFieldDefImg("")
        etB.AddFieldDefImg(New CFieldDefImg(New CFieldDescImg("SoloOf_D", EDataType.CompRefSolo, etD), 0))     ' A solo of something which contains a loop.
        etB.AddFieldDefImg(New CFieldDefImg(New CFieldDescImg("SoloOf_B", EDataType.CompRefSolo, etB), 0))    ' A solo of itself - loop

        etC.AddKeyFieldDefImg("")
        etC.AddFieldDefImg(New CFieldDefImg(New CFieldDescImg("ListOf_A", EDataType.CompRefCol, etA), 0))
        etC.AddFieldDefImg(New CFieldDefImg(New CFieldDescImg("ListOf_DocText", EDataType.CompRefCol, img_etDocText), 0))
        etC.AddFieldDefImg(New CFieldDefImg(New CFieldDescImg("ListOf_File", EDataType.CompRefCol, img_etFile), 0))

        ' D's reference back to B closes the loop reached through B's SoloOf_D.
        etD.AddFieldDefImg(New CFieldDefImg(New CFieldDescImg("agrTest_B", EDataType.AggReference, etB), 0))

        ' Commits the image to the store with errors not displayed to the user;
        ' MakeTestTypes_Clause reads the types back by name only after this call.
        img.ApplyChanges_Att_Vali(store, dcd, 1, EErrorDisplayedToUser.No)
    End Sub

    Friend Sub MakeTestTypes_Clause(ByVal store As CStore)
        Dim dbs As CDataBase = store.m_dbs
        Dim dcd As CDataDictionary = dbs.m_DataDictionary

        MakeTestDataTypes_Clause(store)

        ' Every element creation and field write below runs inside this one session, which
        ' EndWriteSession(nTrans) closes at the end.
        Dim nTrans As Integer = dbs.StartWriteSession(True)

        ' The live types are fetched by name from the dictionary, because the image objects built
        ' earlier are not the committed types.
        Dim etA As CElementType = dcd.GetElementType("etNT_A_")
        Dim etB As CElementType = dcd.GetElementType("etNT_B_")
        Dim etC As CElementType = dcd.GetElementType("etNT_C_")
        Dim etD As CElementType = dcd.GetElementType("etNT_D_")

        ' Field 100 selects RootListOf_A and field 102 selects RootListOf_C, whatever the variable
        ' names say.
        Dim fld_Title As Integer = 100
        Dim fld_File As Integer = 102
        Dim eC1 As CElement = store.p_eUserObjectRoot.CreateNewChildElement_AW(etC, fld_File, -999)
        Dim eC2 As CElement = store.p_eUserObjectRoot.CreateNewChildElement_AW(etC, fld_File, -999)

        ' eC1 receives three files and three doc texts, while eC2 is left empty.
        eC1.CreateNewChildElement_AW(store.p_etFile, "ListOf_File", -999)
        eC1.CreateNewChildElement_AW(store.p_etFile, "ListOf_File", -999)
        eC1.CreateNewChildElement_AW(store.p_etFile, "ListOf_File", -999)
        eC1.CreateNewChildElement_AW(store.p_etDocText, "ListOf_DocText", -999)
        eC1.CreateNewChildElement_AW(store.p_etDocText, "ListOf_DocText", -999)
        eC1.CreateNewChildElement_AW(store.p_etDocText, "ListOf_DocText", -999)

        Dim eA1 As CElement = store.p_eUserObjectRoot.CreateNewChildElement_AW(etA, fld_Title, -999)
        Dim eA_Lst_A1 As CElement = eA1.CreateNewChildElement_AW(etA, "ListOf_A", -999)
        Dim eA_Lst_A2 As CElement = eA1.CreateNewChildElement_AW(etA, "ListOf_A", -999)
        Dim eB1 As CElement = eA1.CreateNewChildElement_AW(etB, "ListOf_B", -999)
        eB1.p_fval_Key = "Smith"
        Dim eB2 As CElement = eA1.CreateNewChildElement_AW(etB, "ListOf_B", -999)
        eB2.p_fval_Key = "Jones"
        ' Aggregate references are set by storing the target's eiid: eA1 and its first A child
        ' point to "Smith", and the second A child points to "Jones".
        eA1.p_field("agrTest_B").p_eiidRef = eB1.p_Eiid
        eA_Lst_A1.p_field("agrTest_B").p_eiidRef = eB1.p_Eiid
        eA_Lst_A2.p_field("agrTest_B").p_eiidRef = eB2.p_Eiid

        ' One more child of each kind, plus one each of D, doc text and file in the untyped
        ' ListOf_Any.
        eA1.CreateNewChildElement_AW(etA, "ListOf_A", -999)
        eA1.CreateNewChildElement_AW(etB, "ListOf_B", -999)
        eA1.CreateNewChildElement_AW(etC, "ListOf_C", -999)
        eA1.CreateNewChildElement_AW(etD, "ListOf_Any", -999)
        eA1.CreateNewChildElement_AW(store.p_etDocText, "ListOf_Any", -999)
        eA1.CreateNewChildElement_AW(store.p_etFile, "ListOf_Any", -999)

        ' fileTest is a solo field, so it takes a single file element, whereas ListOf_File gets
        ' three.
        eA1.CreateNewChildElement_AW(store.p_etFile, "fileTest", -999)
        eA1.CreateNewChildElement_AW(store.p_etFile, "ListOf_File", -999)
        eA1.CreateNewChildElement_AW(store.p_etFile, "ListOf_File", -999)
        eA1.CreateNewChildElement_AW(store.p_etFile, "ListOf_File", -999)
        eA1.CreateNewChildElement_AW(store.p_etDocText, "ListOf_DocText", -999)
        eA1.CreateNewChildElement_AW(store.p_etDocText, "ListOf_DocText", -999)
        eA1.CreateNewChildElement_AW(store.p_etDocText, "ListOf_DocText", -999)

        ' 15 A children, each with 5 C children, each with 3 files, give 75 C and 225 file
        ' elements; eA1's ListOf_A then holds 2 + 1 + 15 = 18 A elements.
        For iA As Integer = 1 To 15
            Dim eA As CElement = eA1.CreateNewChildElement_AW(etA, "ListOf_A", -999)
            For iC As Integer = 1 To 5
                Dim eC As CElement = eA.CreateNewChildElement_AW(etC, "ListOf_C", -999)
                For iFile As Integer = 1 To 3
                    Dim eF As CElement = eC.CreateNewChildElement_AW(store.p_etFile, "ListOf_File", -999)
                Next
            Next
        Next

        ' Each scalar field on eA1 is written once through the accessor matching its declared data
        ' type.
        eA1.p_fval_date("dateTest") = CDate("#1/Feb/1903 4:5:6#")
        eA1.p_fval_duration("durationTest") = 7886456789000
        eA1.p_fval_enum("enumTest") = "ValueThree"
        eA1.p_fval_bool("boolTest") = True
        eA1.p_fval_float("floatTest") = 1234.56789
        eA1.p_fval_int64("intTest") = 123456789L
        eA1.p_fval_str("strTest") = "test string one"

        dbs.EndWriteSession(nTrans)
    End Sub

    ''' <summary>
    ''' Applies a second schema change to the types made by MakeTestDataTypes_Clause, looked up by
    ''' name in a fresh image: B is deleted, and A loses several fields and gains a solo field of D.
    ''' </summary>
    Friend Sub Change_Clause_DataDesign_one(ByVal store As CStore)
        Dim dbs As CDataBase = store.m_dbs
        Dim dcd As CDataDictionary = dbs.m_DataDictionary
        Dim img As New CDataDictionaryImg(dcd, store.m_dbs)

        img.DeleteElementTypeImg("etNT_B_")
        Dim etA As CElementTypeImg = img.p_ElementTypeDefImg("etNT_A_")
        Dim etC As CElementTypeImg = img.p_ElementTypeDefImg("etNT_C_")
        Dim etD As CElementTypeImg = img.p_ElementTypeDefImg("etNT_D_")
        etA.RemoveFieldDefImg("Title")
        etA.RemoveFieldDefImg("fileTest")
        etA.RemoveFieldDefImg("ListOf_C")
        etA.RemoveFieldDefImg("ListOf_Any")
        etA.AddFieldDefImg(New CFieldDefImg(New CFieldDescImg("SoloOf_D", EDataType.CompRefSolo, etD), 0))
        etA.RemoveFieldDefImg("agrTest_B")

        ' As in MakeTestDataTypes_Clause, nothing changes in the store until this call commits the
        ' image.
        img.ApplyChanges_Att_Vali(store, dcd, 1, EErrorDisplayedToUser.No)
    End Sub

End Module
End Namespace
