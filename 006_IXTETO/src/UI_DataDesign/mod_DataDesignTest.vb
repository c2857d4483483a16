' Builds a fixed set of test types in a store's data dictionary. Everything is first staged on a
' CDataDictionaryImg that wraps the database's dictionary: four element types, two enumeration
' types and their fields are added as image objects. Only the final ApplyChanges_Att_Vali call
' pushes them into the store. The types refer to each other: A holds a list of A, and C and D each
' hold a list of A, so the set covers both recursive and cross-type references.
Imports IXTETO.UI_DataDesign
Imports IXTETO.UI_FieldList
Imports IXTETO.General
Imports IXTETO.UI_CommonControls
Imports IXTETO.UI_TreeList
Imports IXTETO.UI_SplitterPanel
Imports IXTETO.Calc
Imports IXTETO.Store
Imports IXTETO.Element
Imports IXTETO.UI_General
Imports IXTETO.UI_Commands
Imports IXTETO.UI_Page
Namespace UI_DataDesign
    Module mod_DataDesignTest
        Friend Sub MakeDataDesignTestTypes(store As CStore)
            Dim db As CDataBase = store.m_dbs
            Dim dd As CDataDictionary = db.m_DataDictionary
            Dim ddImg As New CDataDictionaryImg(dd, db)
            ' Each element type gets a fixed name and id. AddElementTypeDefImg returns the image
            ' that the later field definitions are added to.
            Dim eti_A As CElementTypeImg = ddImg.AddElementTypeDefImg(New CElementTypeImg("AAA", 51231))
            Dim eti_B As CElementTypeImg = ddImg.AddElementTypeDefImg(New CElementTypeImg("BBB", 51232))
            Dim eti_C As CElementTypeImg = ddImg.AddElementTypeDefImg(New CElementTypeImg("CCC", 51233))
            Dim eti_D As CElementTypeImg = ddImg.AddElementTypeDefImg(New CElementTypeImg("DDD", 51234))

            Dim etidTestEnumType As CEnumTypeId_Img = ddImg.AddEnumTypeImg(New CEnumTypeId_Img("TestEnumType", 0))
            etidTestEnumType.AddVal("ValueOne", "")
            etidTestEnumType.AddVal("ValueTwo", "")
            etidTestEnumType.AddVal("ValueThree", "")
            etidTestEnumType.AddVal("ValueFour", "")
            etidTestEnumType.AddVal("ValueFive", "")
            Dim etidTestEnumType_2 As CEnumTypeId_Img = ddImg.AddEnumTypeImg(New CEnumTypeId_Img("TestEnumType_2", 0))
            etidTestEnumType_2.AddVal("ValueOne", "")
            etidTestEnumType_2.AddVal("ValueTwo", "")
            etidTestEnumType_2.AddVal("ValueThree", "")
            etidTestEnumType_2.AddVal("ValueFour", "")
            etidTestEnumType_2.AddVal("ValueFive", "")

            ' A, B and C each get a key field definition; D does not.
            eti_A.AddKeyFieldDefImg("")

            ' A carries one field of each listed data type. The enumeration and reference fields
            ' take the image they point to, so those images must already exist at this point.
            eti_A.AddFieldDefImg(New CFieldDefImg(New CFieldDescImg("dateTest", EDataType.D8), 0))
            eti_A.AddFieldDefImg(New CFieldDefImg(New CFieldDescImg("durationTest", EDataType.Duration), 0))
            eti_A.AddFieldDefImg(New CFieldDefImg(New CFieldDescImg("enumTest", EDataType.Enumeration, etidTestEnumType), 0))
            eti_A.AddFieldDefImg(New CFieldDefImg(New CFieldDescImg("agrTest_B", EDataType.AggReference, eti_B), 0))
            eti_A.AddFieldDefImg(New CFieldDefImg(New CFieldDescImg("boolTest", EDataType.Bool), 0))
            eti_A.AddFieldDefImg(New CFieldDefImg(New CFieldDescImg("floatTest", EDataType.Float), 0))
            eti_A.AddFieldDefImg(New CFieldDefImg(New CFieldDescImg("intTest", EDataType.Int), 0))
            eti_A.AddFieldDefImg(New CFieldDefImg(New CFieldDescImg("strTest", EDataType.Str, 16), 0))
            eti_A.AddFieldDefImg(New CFieldDefImg(New CFieldDescImg("ListOf_A", EDataType.CompRefCol, eti_A), 0))

            eti_B.AddKeyFieldDefImg("")

            eti_B.AddFieldDefImg(New CFieldDefImg(New CFieldDescImg("SoloOf_D", EDataType.CompRefSolo, eti_D), 0))

            eti_C.AddKeyFieldDefImg("")

            eti_C.AddFieldDefImg(New CFieldDefImg(New CFieldDescImg("ListOf_A", EDataType.CompRefCol, eti_A), 0))
            eti_C.AddFieldDefImg(New CFieldDefImg(New CFieldDescImg("SoloOf_B", EDataType.CompRefSolo, eti_B), 0))

            eti_D.AddFieldDefImg(New CFieldDefImg(New CFieldDescImg("ListOf_A", EDataType.CompRefCol, eti_A), 0))

            ' Applies all staged changes in one call, with quiet volume and no errors shown to the
            ' user.
            ddImg.ApplyChanges_Att_Vali(store, dd, EVolume.Quiet, EErrorDisplayedToUser.No)
        End Sub
    End Module
End Namespace
