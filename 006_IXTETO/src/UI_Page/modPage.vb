' Macro-support routines that build and then reshape a small test data design in a store.
' MakeTestTypes_Page creates four element types, an enumeration with five values, one field of
' each scalar kind, and a web of composition references. It hands all of this to
' ApplyChanges_Att_Vali in quiet mode. Change_Page_DataDesign_one then looks those types up by
' name and deletes one, removes and adds fields, and applies again. That makes it depend on
' MakeTestTypes_Page having run first. Both routines make their edits on a CDataDictionaryImg
' built from the store's dictionary, and the changes reach the store only through the closing
' apply call.
Option Strict Off
Option Explicit On 
Imports System.Reflection
Imports IXTETO.general
Imports IXTETO.Store
Imports IXTETO.Element
Imports IXTETO.UI_DataDesign
Imports IXTETO.calc
Imports IXTETO.UI_General
Imports CmdMessaging
Namespace UI_Page
Module modPage
#Region "Macro Support"
    Friend Sub MakeTestTypes_Page(ByVal store As CStore)
        Dim res As EErrorDisplayedToUser
        With store.m_dbs.m_DataDictionary
            Dim design As New CDataDictionaryImg(store.m_dbs.m_DataDictionary, store)
            ' The type names given here are the keys that Change_Page_DataDesign_one later passes
            ' to p_ElementTypeDefImg, so renaming them breaks that routine.
            Dim etA As CElementTypeImg = design.AddElementTypeDefImg(New CElementTypeImg("etNT_A_", 51231))
            Dim etB As CElementTypeImg = design.AddElementTypeDefImg(New CElementTypeImg("etNT_B_", 51232))
            Dim etC As CElementTypeImg = design.AddElementTypeDefImg(New CElementTypeImg("etNT_C_", 51233))
            Dim etD As CElementTypeImg = design.AddElementTypeDefImg(New CElementTypeImg("etNT_D_", 51234))

            ' Only A and C get the k_stag_UserRoot null tag; B and D are left without it.
            etA.AddNullTag(k_stag_UserRoot)
            etC.AddNullTag(k_stag_UserRoot)

            Dim etEnum As CEnumTypeId_Img = design.AddEnumTypeImg(New CEnumTypeId_Img("TestEnumType", 0))
            etEnum.AddVal("ValueOne", "")
            etEnum.AddVal("ValueTwo", "")
            etEnum.AddVal("ValueThree", "")
            etEnum.AddVal("ValueFour", "")
            etEnum.AddVal("ValueFive", "")


            ' A, B and C each get a key field with an empty argument; D gets none until
            ' Change_Page_DataDesign_one adds it.
            etA.AddKeyFieldDefImg("")
            etA.AddFieldDefImg(New CFieldDefImg(New CFieldDescImg("dateTest", EDataType.D8), 0))
            etA.AddFieldDefImg(New CFieldDefImg(New CFieldDescImg("durationTest", EDataType.Duration), 0))
            etA.AddFieldDefImg(New CFieldDefImg(New CFieldDescImg("enumTest", EDataType.Enumeration, etEnum), 0))
            ' The only AggReference in the design; it targets etC, while every other link is a
            ' composition reference.
            etA.AddFieldDefImg(New CFieldDefImg(New CFieldDescImg("agrTest", EDataType.AggReference, etC), 0))
            etA.AddFieldDefImg(New CFieldDefImg(New CFieldDescImg("boolTest", EDataType.Bool), 0))
            etA.AddFieldDefImg(New CFieldDefImg(New CFieldDescImg("floatTest", EDataType.Float), 0))
            etA.AddFieldDefImg(New CFieldDefImg(New CFieldDescImg("intTest", EDataType.Int), 0))
            etA.AddFieldDefImg(New CFieldDefImg(New CFieldDescImg("strTest", EDataType.Str, 16), 0))
            ' A lists itself, so element type A is recursive through ListOf_A.
            etA.AddFieldDefImg(New CFieldDefImg(New CFieldDescImg("ListOf_A", EDataType.CompRefCol, etA), 0))
            etA.AddFieldDefImg(New CFieldDefImg(New CFieldDescImg("ListOf_C", EDataType.CompRefCol, etC), 0))
            etA.AddFieldDefImg(New CFieldDefImg(New CFieldDescImg("ListOf_B", EDataType.CompRefCol, etB), 0))
            ' Passes 0 where the other collections pass a type image, so this list is not bound to
            ' one element type.
            etA.AddFieldDefImg(New CFieldDefImg(New CFieldDescImg("ListOf_Any", EDataType.CompRefCol, 0), 0))

            etB.AddKeyFieldDefImg("")
            ' B holds a single D and a single B, which gives a self-referencing solo link
            ' alongside A's self-referencing list.
            etB.AddFieldDefImg(New CFieldDefImg(New CFieldDescImg("SoloOf_D", EDataType.CompRefSolo, etD), 0))
            etB.AddFieldDefImg(New CFieldDefImg(New CFieldDescImg("SoloOf_B", EDataType.CompRefSolo, etB), 0))

            etC.AddKeyFieldDefImg("")
            etC.AddFieldDefImg(New CFieldDefImg(New CFieldDescImg("ListOf_D", EDataType.CompRefCol, etD), 0))
            etC.AddFieldDefImg(New CFieldDefImg(New CFieldDescImg("SoloOf_B", EDataType.CompRefSolo, etB), 0))
            etC.AddFieldDefImg(New CFieldDefImg(New CFieldDescImg("SoloOf_C", EDataType.CompRefSolo, etC), 0))

            ' D refers back to A, closing the chain A to C to D to A.
            etD.AddFieldDefImg(New CFieldDefImg(New CFieldDescImg("ListOf_A", EDataType.CompRefCol, etA), 0))
            ' Quiet volume is requested, and the outcome lands in res.
            design.ApplyChanges_Att_Vali(store, store.m_dbs.m_DataDictionary, EVolume.Quiet, res)
        End With
    End Sub
    'test that item removing works well for changing columns
    Friend Sub Change_Page_DataDesign_one(ByVal store As CStore)
        Dim res As EErrorDisplayedToUser
        With store.m_dbs.m_DataDictionary
            Dim design As New CDataDictionaryImg(store.m_dbs.m_DataDictionary, store)
            ' B is deleted first, while etA.ListOf_B and etC.SoloOf_B still name it; neither field
            ' is removed here, so the apply step meets references to a deleted type.
            design.DeleteElementTypeImg("etNT_B_")

            ' These lookups use the names created in MakeTestTypes_Page, which must already have
            ' been applied to this store.
            Dim etA As CElementTypeImg = design.p_ElementTypeDefImg("etNT_A_")
            Dim etC As CElementTypeImg = design.p_ElementTypeDefImg("etNT_C_")
            Dim etD As CElementTypeImg = design.p_ElementTypeDefImg("etNT_D_")

            'test field remove ...not needed if element is deleted
            etA.RemoveFieldDefImg("Title")
            ' Removes A's self-reference and its untyped list; ListOf_C and ListOf_B stay.
            etA.RemoveFieldDefImg("ListOf_A")
            etA.RemoveFieldDefImg("ListOf_Any")

            ' A gains a solo link to D, reversing the direction of D's old ListOf_A.
            etA.AddFieldDefImg(New CFieldDefImg(New CFieldDescImg("SoloOf_D", EDataType.CompRefSolo, etD), 0))
            etC.RemoveFieldDefImg("SoloOf_C")

            'test that field descriptor gets updated when removing/adding element
            etC.AddFieldDefImg(New CFieldDefImg(New CFieldDescImg("ListOf_C", EDataType.CompRefCol, etC), 0))
            ' C now holds a list of A as well as the list of itself added just above.
            etC.AddFieldDefImg(New CFieldDefImg(New CFieldDescImg("ListOf_A", EDataType.CompRefCol, etA), 0))

            ' D gets its key field only now, and its two new solo links both target A.
            etD.AddKeyFieldDefImg("")
            etD.AddFieldDefImg(New CFieldDefImg(New CFieldDescImg("SoloOf_A", EDataType.CompRefSolo, etA), 0))
            etD.AddFieldDefImg(New CFieldDefImg(New CFieldDescImg("SoloOf_A2", EDataType.CompRefSolo, etA), 0))

            ' Applies every edit above in a single quiet call.
            design.ApplyChanges_Att_Vali(store, store.m_dbs.m_DataDictionary, EVolume.Quiet, res)
        End With
    End Sub


#End Region
End Module
End Namespace
