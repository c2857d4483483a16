' Builds a test schema around doc text. MakeTestDataTypes_DocText adds four element types, A to D.
' It gives the user object root a list of A, adds an enum, and wires fields between A to D and the
' existing doc text and file types, then applies the whole image to the data dictionary.
' MakeTestTypes_DocText must run that schema step first, because it then opens a write session and
' looks the new types up by the names given here.
Namespace UI_DocText
    Module modDocText_test

        Private Sub MakeTestDataTypes_DocText(ByVal store As Store.CStore)
            With store.m_dbs
                Dim DD As Element.CDataDictionary = .m_DataDictionary
                ' All additions below are gathered on this image and handed to
                ' ApplyChanges_Att_Vali at the end.
                Dim ddi As UI_DataDesign.CDataDictionaryImg = New UI_DataDesign.CDataDictionaryImg(DD, store)
                Dim etiA As UI_DataDesign.CElementTypeImg
                Dim etiB As UI_DataDesign.CElementTypeImg
                Dim etiC As UI_DataDesign.CElementTypeImg
                Dim etiD As UI_DataDesign.CElementTypeImg
                Dim njti As UI_DataDesign.CEnumTypeId_Img

                ' The names etNT_A_ to etNT_D_ are the ones MakeTestTypes_DocText looks up, so
                ' they must match exactly. The uids run consecutively from 51231 to 51234.
                etiA = ddi.AddElementTypeDefImg(New UI_DataDesign.CElementTypeImg("etNT_A_", 51231))
                etiB = ddi.AddElementTypeDefImg(New UI_DataDesign.CElementTypeImg("etNT_B_", 51232))
                etiC = ddi.AddElementTypeDefImg(New UI_DataDesign.CElementTypeImg("etNT_C_", 51233))
                etiD = ddi.AddElementTypeDefImg(New UI_DataDesign.CElementTypeImg("etNT_D_", 51234))

                ' The existing file and doc text types are found by their original uids so the
                ' test fields can reference them.
                Dim etiFile As UI_DataDesign.CElementTypeImg = ddi.FindElementTypeImgFromOriginalUid(store.p_etFile.m_uid)
                Dim etiDocText As UI_DataDesign.CElementTypeImg = ddi.FindElementTypeImgFromOriginalUid(store.p_etDocText.m_uid)

                With ddi.p_ElementTypeDefImg(IXTETO.Store.k_uidEt_UserObjectRoot)
                    ' Despite its name, RootListOf_DocText is a collection of etiA elements, added
                    ' at position 100.
                    .AddFieldDefImg(New UI_DataDesign.CFieldDefImg(New UI_DataDesign.CFieldDescImg("RootListOf_DocText", calc.EDataType.CompRefCol, etiA), 100))
                End With

                ' etiA has been added to the table but we need to have its null tag added (we can't set null tags using .SetImageProperties):
                etiA.AddNullTag(IXTETO.Store.k_stag_UserRoot)
                ' C is also given the user root tag, alongside A.
                etiC.AddNullTag(IXTETO.Store.k_stag_UserRoot)

                ' The enum gets five values, each with an empty second argument.
                njti = ddi.AddEnumTypeImg(New UI_DataDesign.CEnumTypeId_Img("TestEnumType"))
                njti.AddVal("ValueOne", "")
                njti.AddVal("ValueTwo", "")
                njti.AddVal("ValueThree", "")
                njti.AddVal("ValueFour", "")
                njti.AddVal("ValueFive", "")

                ' Create fields using field creation with UI_Img functions:
                etiA.AddKeyFieldDefImg("")
                ' A holds a solo doc text, a list of A and a list of doc texts. This covers both
                ' the CompRefSolo and CompRefCol paths to doc text.
                etiA.AddFieldDefImg(New UI_DataDesign.CFieldDefImg(New UI_DataDesign.CFieldDescImg("doctextTest", calc.EDataType.CompRefSolo, etiDocText), 0))
                etiA.AddFieldDefImg(New UI_DataDesign.CFieldDefImg(New UI_DataDesign.CFieldDescImg("ListOf_A", calc.EDataType.CompRefCol, etiA), 0))
                etiA.AddFieldDefImg(New UI_DataDesign.CFieldDefImg(New UI_DataDesign.CFieldDescImg("ListOf_DocText", calc.EDataType.CompRefCol, etiDocText), 0))

                etiB.AddKeyFieldDefImg("")
                ' B refers to a solo D and to a solo B of its own type.
                etiB.AddFieldDefImg(New UI_DataDesign.CFieldDefImg(New UI_DataDesign.CFieldDescImg("SoloOf_D", calc.EDataType.CompRefSolo, etiD), 0))
                etiB.AddFieldDefImg(New UI_DataDesign.CFieldDefImg(New UI_DataDesign.CFieldDescImg("SoloOf_B", calc.EDataType.CompRefSolo, etiB), 0))

                etiC.AddKeyFieldDefImg("")
                ' C lists A, doc text and file elements.
                etiC.AddFieldDefImg(New UI_DataDesign.CFieldDefImg(New UI_DataDesign.CFieldDescImg("ListOf_A", calc.EDataType.CompRefCol, etiA), 0))
                etiC.AddFieldDefImg(New UI_DataDesign.CFieldDefImg(New UI_DataDesign.CFieldDescImg("ListOf_DocText", calc.EDataType.CompRefCol, etiDocText), 0))
                etiC.AddFieldDefImg(New UI_DataDesign.CFieldDefImg(New UI_DataDesign.CFieldDescImg("ListOf_File", calc.EDataType.CompRefCol, etiFile), 0))

                ' D gets no key field, unlike A to C. Its only field is an aggregate reference to
                ' B.
                etiD.AddFieldDefImg(New UI_DataDesign.CFieldDefImg(New UI_DataDesign.CFieldDescImg("agrTest_B", calc.EDataType.AggReference, etiB), 0))

                ' Errors are not displayed to the user for this apply step.
                ddi.ApplyChanges_Att_Vali(store, DD, 1, general.EErrorDisplayedToUser.No)
            End With
        End Sub

        Friend Sub MakeTestTypes_DocText(ByVal store As Store.CStore)
            With store.m_dbs
                Dim DD As Element.CDataDictionary = .m_DataDictionary
                Dim etA As Element.CElementType
                Dim etB As Element.CElementType
                Dim etC As Element.CElementType
                Dim etD As Element.CElementType

                MakeTestDataTypes_DocText(store)

                ' The volume number returned here must be handed back to EndWriteSession, so the
                ' two calls bracket the lookups.
                Dim nVolume As Integer = .StartWriteSession(True)

                ' The lookups succeed only after MakeTestDataTypes_DocText has applied the types
                ' under these names.
                etA = DD.GetElementType("etNT_A_")
                etB = DD.GetElementType("etNT_B_")
                etC = DD.GetElementType("etNT_C_")
                etD = DD.GetElementType("etNT_D_")

                .EndWriteSession(nVolume)

            End With
        End Sub
    End Module
End Namespace
