' Builds a small test schema and a populated instance tree for the calculation code, then reshapes
' that schema. MakeTestInstnces_Calc_One is the entry point for the first two steps. It calls
' MakeTestDataTypes_Calc, which edits a CDataDictionaryImg working copy of the data dictionary and
' persists it with ApplyChanges_Att_Vali. Only then does it open a write session, look the new
' element types up by name and create elements under the store's user object root.
' Change_Calc_DataDesign_one uses the same image-then-apply path on types looked up by name, so it
' needs the types made by MakeTestDataTypes_Calc.
Imports IXTETO.calc
Imports IXTETO.Element

Namespace UI_calc
    Module modUiCalc_test

        ''' <summary>
        ''' Adds four element types (etNT_A_ to etNT_D_) and one enumeration to the dictionary
        ''' image, links them with composition, aggregation and solo fields, and applies the whole
        ''' batch in one call at the end; nothing reaches the stored dictionary before
        ''' ApplyChanges_Att_Vali runs.
        ''' </summary>
        Private Sub MakeTestDataTypes_Calc(ByVal store As Store.CStore)
            With store.m_dbs

                Dim dd = .m_DataDictionary
                ' All edits below go to this image, built from the live dictionary and database;
                ' the image also supplies the existing File and DocText types so the new fields
                ' can point at them.
                Dim ddimg As New IXTETO.UI_DataDesign.CDataDictionaryImg(dd, store.m_dbs)

                ' Each new type image is registered and the returned reference is kept, because
                ' later field definitions take the type image itself as their target, including
                ' self-references such as ListOf_A on etNT_A_.
                Dim etANtol_B__img As UI_DataDesign.CElementTypeImg = ddimg.AddElementTypeDefImg(New UI_DataDesign.CElementTypeImg("etNT_A_", 51231))
                Dim etNTol_B__img As UI_DataDesign.CElementTypeImg = ddimg.AddElementTypeDefImg(New UI_DataDesign.CElementTypeImg("etNT_B_", 51232))
                Dim etNTol_C__img As UI_DataDesign.CElementTypeImg = ddimg.AddElementTypeDefImg(New UI_DataDesign.CElementTypeImg("etNT_C_", 51233))
                Dim etNTol_D__img As UI_DataDesign.CElementTypeImg = ddimg.AddElementTypeDefImg(New UI_DataDesign.CElementTypeImg("etNT_D_", 51234))
                ' The built-in File and DocText types are found through the uid of the store's own
                ' element types rather than by name.
                Dim etFile_img As UI_DataDesign.CElementTypeImg = ddimg.FindElementTypeImgFromOriginalUid(store.p_etFile.m_uid)
                Dim etDocImg As UI_DataDesign.CElementTypeImg = ddimg.FindElementTypeImgFromOriginalUid(store.p_etDocText.m_uid)

                'Define the ElementDef Tag root:
                Dim etRootImg As UI_DataDesign.CElementTypeImg = ddimg.p_ElementTypeDefImg(IXTETO.Store.modNodes.k_uidEt_UserObjectRoot)
                ' The root gets one collection field per new type; the second CFieldDefImg
                ' argument here (100 to 103) reappears as fdiArrow (100) and fdiIdie (102) when
                ' the instance builder creates children of the root, while every other field
                ' definition in this method passes 0.
                etRootImg.AddFieldDefImg(New UI_DataDesign.CFieldDefImg(New UI_DataDesign.CFieldDescImg("RootListOf_A", EDataType.CompRefCol, etANtol_B__img), 100))
                etRootImg.AddFieldDefImg(New UI_DataDesign.CFieldDefImg(New UI_DataDesign.CFieldDescImg("RootListOf_B", EDataType.CompRefCol, etNTol_B__img), 101))
                etRootImg.AddFieldDefImg(New UI_DataDesign.CFieldDefImg(New UI_DataDesign.CFieldDescImg("RootListOf_C", EDataType.CompRefCol, etNTol_C__img), 102))
                etRootImg.AddFieldDefImg(New UI_DataDesign.CFieldDefImg(New UI_DataDesign.CFieldDescImg("RootListOf_D", EDataType.CompRefCol, etNTol_D__img), 103))

                'add tags
                etANtol_B__img.AddNullTag(IXTETO.Store.modNodes.k_stag_UserRoot)

                ' etNT_A_ and etNT_C_ both receive the k_stag_UserRoot null tag; they are also the
                ' only two types the instance builder creates directly under the user object root.
                etNTol_C__img.AddNullTag(IXTETO.Store.modNodes.k_stag_UserRoot)

                'Data types
                Dim testEnumType As UI_DataDesign.CEnumTypeId_Img
                ' The enumeration is created before the fields that use it, since the enumTest
                ' field definition takes this image as its value type; its five values are added
                ' in order with an empty second argument.
                testEnumType = ddimg.AddEnumTypeImg(New UI_DataDesign.CEnumTypeId_Img("TestEnumType", 0))
                testEnumType.AddVal("ValueOne", "")
                testEnumType.AddVal("ValueTwo", "")
                testEnumType.AddVal("ValueThree", "")
                testEnumType.AddVal("ValueFour", "")
                testEnumType.AddVal("ValueFive", "")


                ' etNT_A_, etNT_B_ and etNT_C_ each get a key field and etNT_D_ gets none; the
                ' instance builder sets p_fval_Key only on etNT_B_ elements.
                etANtol_B__img.AddKeyFieldDefImg("")
                ' etNT_A_ carries one field per scalar data type (d8, duration, Enumeration, Bool,
                ' Float, Int, Str) so the instance builder can fill each with a typed value.
                etANtol_B__img.AddFieldDefImg(New UI_DataDesign.CFieldDefImg(New UI_DataDesign.CFieldDescImg("dateTest", EDataType.d8), 0))
                etANtol_B__img.AddFieldDefImg(New UI_DataDesign.CFieldDefImg(New UI_DataDesign.CFieldDescImg("durationTest", EDataType.duration), 0))
                etANtol_B__img.AddFieldDefImg(New UI_DataDesign.CFieldDefImg(New UI_DataDesign.CFieldDescImg("enumTest", EDataType.Enumeration, testEnumType), 0))
                ' agrTest_B is an aggregation reference to etNT_B_, filled later by assigning
                ' another element's Eiid rather than by creating a child; etNT_D_ declares a field
                ' with the same name and target.
                etANtol_B__img.AddFieldDefImg(New UI_DataDesign.CFieldDefImg(New UI_DataDesign.CFieldDescImg("agrTest_B", EDataType.AggReference, etNTol_B__img), 0))
                etANtol_B__img.AddFieldDefImg(New UI_DataDesign.CFieldDefImg(New UI_DataDesign.CFieldDescImg("boolTest", EDataType.Bool), 0))
                etANtol_B__img.AddFieldDefImg(New UI_DataDesign.CFieldDefImg(New UI_DataDesign.CFieldDescImg("floatTest", EDataType.Float), 0))
                etANtol_B__img.AddFieldDefImg(New UI_DataDesign.CFieldDefImg(New UI_DataDesign.CFieldDescImg("intTest", EDataType.Int), 0))
                etANtol_B__img.AddFieldDefImg(New UI_DataDesign.CFieldDefImg(New UI_DataDesign.CFieldDescImg("strTest", EDataType.Str, 16), 0))

                ' These CompRefSolo fields hold one File and one DocText child; the instance
                ' builder creates those children by passing these field names.
                etANtol_B__img.AddFieldDefImg(New UI_DataDesign.CFieldDefImg(New UI_DataDesign.CFieldDescImg("fileTest", EDataType.CompRefSolo, etFile_img), 0))
                etANtol_B__img.AddFieldDefImg(New UI_DataDesign.CFieldDefImg(New UI_DataDesign.CFieldDescImg("doctextTest", EDataType.CompRefSolo, etDocImg), 0))

                etANtol_B__img.AddFieldDefImg(New UI_DataDesign.CFieldDefImg(New UI_DataDesign.CFieldDescImg("ListOf_A", EDataType.CompRefCol, etANtol_B__img), 0))
                etANtol_B__img.AddFieldDefImg(New UI_DataDesign.CFieldDefImg(New UI_DataDesign.CFieldDescImg("ListOf_C", EDataType.CompRefCol, etNTol_C__img), 0))
                etANtol_B__img.AddFieldDefImg(New UI_DataDesign.CFieldDefImg(New UI_DataDesign.CFieldDescImg("ListOf_B", EDataType.CompRefCol, etNTol_B__img), 0))
                etANtol_B__img.AddFieldDefImg(New UI_DataDesign.CFieldDefImg(New UI_DataDesign.CFieldDescImg("ListOf_DocText", EDataType.CompRefCol, etDocImg), 0))
                etANtol_B__img.AddFieldDefImg(New UI_DataDesign.CFieldDefImg(New UI_DataDesign.CFieldDescImg("ListOf_File", EDataType.CompRefCol, etFile_img), 0))
                ' ListOf_Any passes 0L where the other collection fields pass a target type image;
                ' the instance builder puts etNT_D_, DocText and File elements into this one
                ' field.
                etANtol_B__img.AddFieldDefImg(New UI_DataDesign.CFieldDefImg(New UI_DataDesign.CFieldDescImg("ListOf_Any", EDataType.CompRefCol, 0L), 0))

                etNTol_B__img.AddKeyFieldDefImg("")
                ' etNT_B_ has a solo child of etNT_D_ and a solo child of its own type.
                etNTol_B__img.AddFieldDefImg(New UI_DataDesign.CFieldDefImg(New UI_DataDesign.CFieldDescImg("SoloOf_D", EDataType.CompRefSolo, etNTol_D__img), 0))
                etNTol_B__img.AddFieldDefImg(New UI_DataDesign.CFieldDefImg(New UI_DataDesign.CFieldDescImg("SoloOf_B", EDataType.CompRefSolo, etNTol_B__img), 0))

                etNTol_C__img.AddKeyFieldDefImg("")
                etNTol_C__img.AddFieldDefImg(New UI_DataDesign.CFieldDefImg(New UI_DataDesign.CFieldDescImg("ListOf_A", EDataType.CompRefCol, etANtol_B__img), 0))
                etNTol_C__img.AddFieldDefImg(New UI_DataDesign.CFieldDefImg(New UI_DataDesign.CFieldDescImg("ListOf_DocText", EDataType.CompRefCol, etDocImg), 0))
                etNTol_C__img.AddFieldDefImg(New UI_DataDesign.CFieldDefImg(New UI_DataDesign.CFieldDescImg("ListOf_File", EDataType.CompRefCol, etFile_img), 0))

                ' etNT_D_ holds only an aggregation reference back to etNT_B_.
                etNTol_D__img.AddFieldDefImg(New UI_DataDesign.CFieldDefImg(New UI_DataDesign.CFieldDescImg("agrTest_B", EDataType.AggReference, etNTol_B__img), 0))

                'persist the change 
                ddimg.ApplyChanges_Att_Vali(store, dd, EVolume.Quiet, general.EErrorDisplayedToUser.No)
            End With

        End Sub
        ''' <summary>
        ''' Creates the test schema, then fills it inside one write session that is opened after the
        ''' schema is applied and closed only after the last typed value is set.
        ''' </summary>
        Friend Sub MakeTestInstnces_Calc_One(ByVal store As Store.CStore)

            With store.m_dbs
                Dim id = .m_DataDictionary
                MakeTestDataTypes_Calc(store)
                ' The schema call above must come before this session and before the
                ' GetElementType lookups by name, because the four types are added to the
                ' dictionary only when MakeTestDataTypes_Calc applies its changes.
                Dim idd = .StartWriteSession(True)

                Dim etANtol_B_ = id.GetElementType("etNT_A_")
                Dim etNTol_B_ = id.GetElementType("etNT_B_")
                Dim etNTol_C_ = id.GetElementType("etNT_C_")
                Dim etNTol_D_ = id.GetElementType("etNT_D_")

                ' These match the second CFieldDefImg argument given to RootListOf_A (100) and
                ' RootListOf_C (102) on the root type, so children of the root are addressed by
                ' that number, whereas children of other elements are addressed by field name.
                Dim fdiArrow As Int32 = 100
                Dim fdiIdie As Int32 = 102
                ' Two etNT_C_ elements under the root through fdiIdie; only the first gets
                ' children, three File and three DocText elements in its ListOf_File and
                ' ListOf_DocText fields, and the second stays empty.
                Dim efXListOfTolA_2 = store.p_eUserObjectRoot.CreateNewChildElement_AW(etNTol_C_, fdiIdie, -999)
                Dim efXListOfTolA_3 = store.p_eUserObjectRoot.CreateNewChildElement_AW(etNTol_C_, fdiIdie, -999)

                efXListOfTolA_2.CreateNewChildElement_AW(store.p_etFile, "ListOf_File", -999)
                efXListOfTolA_2.CreateNewChildElement_AW(store.p_etFile, "ListOf_File", -999)
                efXListOfTolA_2.CreateNewChildElement_AW(store.p_etFile, "ListOf_File", -999)
                efXListOfTolA_2.CreateNewChildElement_AW(store.p_etDocText, "ListOf_DocText", -999)
                efXListOfTolA_2.CreateNewChildElement_AW(store.p_etDocText, "ListOf_DocText", -999)
                efXListOfTolA_2.CreateNewChildElement_AW(store.p_etDocText, "ListOf_DocText", -999)

                ' The main etNT_A_ element under the root, created through fdiArrow; most of the
                ' data below hangs from it.
                Dim efXTolA_B_1 = store.p_eUserObjectRoot.CreateNewChildElement_AW(etANtol_B_, fdiArrow, -999)

                Dim efANtolA_B_1 = efXTolA_B_1.CreateNewChildElement_AW(etANtol_B_, "ListOf_A", -999)
                Dim efANtolA_B_2 = efXTolA_B_1.CreateNewChildElement_AW(etANtol_B_, "ListOf_A", -999)
                ' Two etNT_B_ children keyed "Smith" and "Jones", so the agrTest_B references
                ' below point at distinguishable targets.
                Dim efNTolB_1 = efXTolA_B_1.CreateNewChildElement_AW(etNTol_B_, "ListOf_B", -999)
                efNTolB_1.p_fval_Key = "Smith"
                Dim efNTolB_2 = efXTolA_B_1.CreateNewChildElement_AW(etNTol_B_, "ListOf_B", -999)
                efNTolB_2.p_fval_Key = "Jones"

                ' Aggregation links are set by copying the target's Eiid into p_eiidRef: the main
                ' element and its first ListOf_A child both refer to "Smith", the second ListOf_A
                ' child to "Jones".
                efXTolA_B_1.p_field("agrTest_B").p_eiidRef = efNTolB_1.p_Eiid
                efANtolA_B_1.p_field("agrTest_B").p_eiidRef = efNTolB_1.p_Eiid
                efANtolA_B_2.p_field("agrTest_B").p_eiidRef = efNTolB_2.p_Eiid

                ' One more child for each composition field of etNT_A_, with three different types
                ' in ListOf_Any, so every such field holds at least one element.
                efXTolA_B_1.CreateNewChildElement_AW(etANtol_B_, "ListOf_A", -999)
                efXTolA_B_1.CreateNewChildElement_AW(etNTol_B_, "ListOf_B", -999)
                efXTolA_B_1.CreateNewChildElement_AW(etNTol_C_, "ListOf_C", -999)
                efXTolA_B_1.CreateNewChildElement_AW(etNTol_D_, "ListOf_Any", -999)
                efXTolA_B_1.CreateNewChildElement_AW(store.p_etDocText, "ListOf_Any", -999)
                efXTolA_B_1.CreateNewChildElement_AW(store.p_etFile, "ListOf_Any", -999)
                efXTolA_B_1.CreateNewChildElement_AW(store.p_etFile, "fileTest", -999)
                efXTolA_B_1.CreateNewChildElement_AW(store.p_etDocText, "doctextTest", -999)

                efXTolA_B_1.CreateNewChildElement_AW(store.p_etFile, "ListOf_File", -999)
                efXTolA_B_1.CreateNewChildElement_AW(store.p_etFile, "ListOf_File", -999)
                efXTolA_B_1.CreateNewChildElement_AW(store.p_etFile, "ListOf_File", -999)
                efXTolA_B_1.CreateNewChildElement_AW(store.p_etDocText, "ListOf_DocText", -999)
                efXTolA_B_1.CreateNewChildElement_AW(store.p_etDocText, "ListOf_DocText", -999)
                efXTolA_B_1.CreateNewChildElement_AW(store.p_etDocText, "ListOf_DocText", -999)

                ' Bulk data: 15 etNT_A_ children, each with 5 etNT_C_ children holding 3 File
                ' elements, for 15 + 75 + 225 = 315 new elements under the main element.
                For iElemantTol As Int32 = 1 To 15
                    Dim eANtol_B_ = efXTolA_B_1.CreateNewChildElement_AW(etANtol_B_, "ListOf_A", -999)
                    For iLin As Int32 = 1 To 5
                        Dim eTol_C_ = eANtol_B_.CreateNewChildElement_AW(etNTol_C_, "ListOf_C", -999)
                        For iFile As Int32 = 1 To 3
                            Dim efile = eTol_C_.CreateNewChildElement_AW(store.p_etFile, "ListOf_File", -999)
                        Next
                    Next

                Next
                'Typed Values

                'use dateTime#.. to test dates (localize to computer date & time options)
                efXTolA_B_1.p_fval_date("dateTest") = "#1/Feb/1903 4:5:6#"
                'durations are represented en ticks here (xml data limitation)
                efXTolA_B_1.p_fval_duration("durationTest") = 7886456789000
                ' The enumeration value is given by name, one of the five values added to
                ' TestEnumType.
                efXTolA_B_1.p_fval_enum("enumTest") = "ValueThree"
                efXTolA_B_1.p_fval_bool("boolTest") = True
                efXTolA_B_1.p_fval_float("floatTest") = 1234.56789
                ' p_fval_int64 writes the field declared with EDataType.Int.
                efXTolA_B_1.p_fval_int64("intTest") = 123456789
                efXTolA_B_1.p_fval_str("strTest") = "test string one"

                ' Every element and value above is created between StartWriteSession and this
                ' call, which receives the handle StartWriteSession returned.
                .EndWriteSession(idd)
            End With

        End Sub
        ''' <summary>
        ''' Reshapes the test schema through a fresh dictionary image: deletes etNT_B_, removes
        ''' fields from etNT_A_, gives it a solo etNT_D_ field, and applies everything in one
        ''' ApplyChanges_Att_Vali call.
        ''' </summary>
        Friend Sub Change_Calc_DataDesign_one(ByVal store As Store.CStore)
            With store.m_dbs
                Dim dd = .m_DataDictionary
                Dim ddimg As New IXTETO.UI_DataDesign.CDataDictionaryImg(dd, store.m_dbs)

                ' etNT_B_ is the target of etNT_A_'s ListOf_B and agrTest_B, etNT_D_'s agrTest_B
                ' and the root's RootListOf_B; of these only etNT_A_'s agrTest_B is removed below,
                ' and all edits reach the dictionary together when the changes are applied.
                ddimg.DeleteElementTypeImg("etNT_B_")
                Dim etNTol_A_img As UI_DataDesign.CElementTypeImg = ddimg.p_ElementTypeDefImg("etNT_A_")
                Dim etNTol_C_img As UI_DataDesign.CElementTypeImg = ddimg.p_ElementTypeDefImg("etNT_C_")
                Dim etNTol_D_img As UI_DataDesign.CElementTypeImg = ddimg.p_ElementTypeDefImg("etNT_D_")

                etNTol_A_img.RemoveFieldDefImg("Title")
                etNTol_A_img.RemoveFieldDefImg("fileTest")
                etNTol_A_img.RemoveFieldDefImg("ListOf_C")
                etNTol_A_img.RemoveFieldDefImg("ListOf_Any")

                ' SoloOf_D has the same name, kind and target that etNT_B_ declared.
                etNTol_A_img.AddFieldDefImg(New UI_DataDesign.CFieldDefImg(New UI_DataDesign.CFieldDescImg("SoloOf_D", EDataType.CompRefSolo, etNTol_D_img), 0))

                etNTol_A_img.RemoveFieldDefImg("agrTest_B")

                'persist the change 
                ddimg.ApplyChanges_Att_Vali(store, dd, EVolume.Quiet, general.EErrorDisplayedToUser.No)
            End With

        End Sub

    End Module

End Namespace
