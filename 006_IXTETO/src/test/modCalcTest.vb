' Builds a small test database and drives the calc engine's parser and term resolver against it,
' turning the results into test-script check states. MakeCalcTestDataBase must run first. It
' defines the TermTest, TermTest2, EnumOne and EnumTwo types and fills one TermTest element,
' eSoloOne, whose child rows all the expected results below are computed from. Each
' MakeSyntaxCheckState_* function opens a read session, finds eSoloOne as child 0 of the
' UserElements root field, and pushes expressions through CheckLine_One and CheckTerm. The
' operator and function checks sweep every combination of the eleven sample types held in the
' parallel tables m_aTestTypes, m_aTestTerms and m_zTypeSyntax.
Imports System.Collections.ObjectModel
Imports IXTETO.calc
Imports IXTETO.calc.functions
Imports IXTETO.general
Imports IXTETO.Parser
Imports IXTETO.Element
Imports IXTETO.Store
Imports IXTETO.UI_DataDesign
Imports IXTETO.UI_Format

Namespace test
''' <summary>
''' Being a module, its fields are shared, and Sub New runs once as the shared constructor to fill
''' the type tables before any routine reads them. m_aTestTerms is filled separately by
''' InitTestArray, and its contents persist between calls. The functions and operators builders
''' therefore call InitTestArray themselves before sweeping.
''' </summary>
Module modCalcTest

    Private Sub AddNamedStringTerm(ByVal env As calc.IEnv, ByVal z As Collection, ByVal sName As String)

        Dim t As New calc.CTermLiteral(env, sName)

        t.m_sSymbol = sName
        z.Add(t, sName)

    End Sub
    ''' <summary>
    ''' Adds a numeric literal under sName, used both as the term's m_sSymbol and as the Collection
    ''' key. Collection.Add raises an error on a duplicate key, so each name may appear once in z.
    ''' </summary>
    Private Sub AddNamedNumberTerm(ByVal env As calc.IEnv, ByVal z As Collection, ByVal sName As String, ByVal n As Double)

        Dim t As New calc.CTermLiteral(env, n)
        t.m_sSymbol = sName
        z.Add(t, sName)

    End Sub
    Private Sub AddNamedBoolTerm(ByVal env As calc.IEnv, ByVal z As Collection, ByVal sName As String, ByVal b As Boolean)

        Dim t As New calc.CTermLiteral(env, b)
        t.m_sSymbol = sName
        z.Add(t, sName)

    End Sub

    ''' <summary>
    ''' Builds the named-term list handed to the parser as zTerms, so that identifiers such as
    ''' numbera (-12.3) or booltrue in a test line resolve to these literals. Only CheckLine_One
    ''' calls that pass this list can use the names; CheckTerm always parses with Nothing for
    ''' zTerms.
    ''' </summary>
    Private Function MakeNamedTermList(ByVal env As calc.IEnv) As Collection

        Dim z As New Collection

        AddNamedNumberTerm(env, z, "numbera", -12.3)
        AddNamedNumberTerm(env, z, "numberb", +4.56)
        AddNamedNumberTerm(env, z, "numberc", +789)
        AddNamedBoolTerm(env, z, "booltrue", True)
        AddNamedBoolTerm(env, z, "boolfalse", False)

        MakeNamedTermList = z

    End Function

    ''' <summary>
    ''' Writes a fixed set of scalar and reference fields on e, then creates one new child under
    ''' each of the solo_test and solo_test2 fields, so every element passed through here gains two
    ''' solo children. TermTest and TermTest2 both define every field named here, so e may be of
    ''' either type. When ee is Nothing, AgrRef is left unset. Returns e.
    ''' </summary>
    Friend Function SetElementfields(ByVal e As Element.CElement, ByVal f As Double, ByVal i As Short, ByVal s As String, ByVal d8 As Date, ByVal b As Boolean, ByVal en As element.CEIID, ByVal t As Long, ByVal ee As Element.CElement) As Element.CElement

        Dim etSolo1 As element.CElementType
        Dim etSolo2 As element.CElementType

        e.p_field("Field_Int").p_int64 = i
        e.p_field("Field_Float").p_float = f
        e.p_field("Field_Str").p_flstr = s
        e.p_field("Field_Date").p_date = d8
        e.p_field("Field_Bool").p_bool = b
        ' TimeSpan(Long) counts ticks, not seconds, so a value of 3600 passed for a child is 3600
        ' ticks. The Mean, Median, Highest and Lowest expectations on Field_Time (12960, 12600,
        ' 28800 and 0) are computed in ticks from these arguments.
        e.p_field("Field_Time").p_duration = New TimeSpan(t)
        e.p_field("Field_enum").p_eiidRef = en
        ' AgrRefSelf always points back at the element itself. That is why
        ' AgrRefSelf.AgrRefSelf.CompRef_test2 reaches the same ten rows as CompRef_test2 does.
        e.p_field("AgrRefSelf").p_eiidRef = e.m_eiid
        If Not ee Is Nothing Then e.p_field("AgrRef").p_eiidRef = ee.m_eiid

        ' Types are looked up by name here, so the schema that MakeCalcTestDataBase applies must
        ' already be in place.
        etSolo1 = e.m_dbs.GetElememtType("TermTest")
        etSolo2 = e.m_dbs.GetElememtType("TermTest2")

        e.CreateNewChildElement_AW(etSolo1, "solo_test", -999)
        e.CreateNewChildElement_AW(etSolo2, "solo_test2", -999)

        Return e

    End Function

    ''' <summary>
    ''' AddTest2AltChild, AddTest2Child and AddTestChild differ only in the type and collection
    ''' field they target. They add, in order, TermTest2 under CompRef_test2_alt, TermTest2 under
    ''' CompRef_test2, and TermTest under CompRef_test. Each creates the child under eParent, fills
    ''' it through SetElementfields and returns it. The parent's type must define the named field,
    ''' and CompRef_test2_alt exists only on TermTest.
    ''' </summary>
    Private Function AddTest2AltChild(ByVal eParent As element.CElement, ByVal f As Double, ByVal i As Short, ByVal s As String, ByVal d8 As Date, ByVal b As Boolean, ByVal en As element.CEIID, ByVal t As Int32, ByVal e As element.CElement) As element.CElement

        Dim ele As element.CElement

        ele = eParent.CreateNewChildElement_AW(eParent.m_dbs.GetElememtType("TermTest2"), "CompRef_test2_alt", -999)
        SetElementfields(ele, f, i, s, d8, b, en, t, e)

        Return ele

    End Function

    Private Function AddTest2Child(ByVal eParent As element.CElement, ByVal f As Double, ByVal i As Short, ByVal s As String, ByVal d8 As Date, ByVal b As Boolean, ByVal en As element.CEIID, ByVal t As Int32, ByVal e As element.CElement) As element.CElement

        Dim ele As element.CElement

        ele = eParent.CreateNewChildElement_AW(eParent.m_dbs.GetElememtType("TermTest2"), "CompRef_test2", -999)
        SetElementfields(ele, f, i, s, d8, b, en, t, e)

        Return ele

    End Function

    Private Function AddTestChild(ByVal eParent As element.CElement, ByVal f As Double, ByVal i As Short, ByVal s As String, ByVal d8 As Date, ByVal b As Boolean, ByVal en As element.CEIID, ByVal t As Int32, ByVal e As element.CElement) As element.CElement

        Dim ele As element.CElement

        ele = eParent.CreateNewChildElement_AW(eParent.m_dbs.GetElememtType("TermTest"), "CompRef_test", -999)
        SetElementfields(ele, f, i, s, d8, b, en, t, e)

        Return ele

    End Function

    Friend Const k_sCheckStateType_Syntax As String = "SyntaxCheckState"
    ''' <summary>
    ''' Maps an EDataType name to a source snippet of that type, used to build expression text such
    ''' as 2 + 2.3 in the type sweeps. The none entry is an empty string, so the sweeps leave none
    ''' out of every text check.
    ''' </summary>
    Private m_zTypeSyntax As New Collection
    ''' <summary>
    ''' m_aTestTypes, m_aTestTerms and m_zTypeSyntax are parallel. Index i of m_aTestTypes names the
    ''' type of m_aTestTerms(i), and that type's name is the key into m_zTypeSyntax. Both arrays
    ''' have upper bound 10, giving eleven slots. A new sample type must be added to all three
    ''' tables at the same index.
    ''' </summary>
    Private m_aTestTypes(10) As calc.EDataType
    ''' <summary>
    ''' Filled by InitTestArray, not by Sub New, so its slots are Nothing until a builder has called
    ''' InitTestArray.
    ''' </summary>
    Private m_aTestTerms(10) As calc.CTerm

    ''' <summary>
    ''' Creates five enumeration rows with keys One to Five under the root's sEnumField collection,
    ''' using the enum type found by uidEnum. Returns their eiids in creation order, so index 0 is
    ''' One. The type and the field must already exist in the applied schema, and MakeCalcTestEnums
    ''' is called inside MakeCalcTestDataBase's write session.
    ''' </summary>
    Friend Function MakeCalcTestEnums(ByVal store As Store.CStore, ByVal sEnumField As String, ByVal uidEnum As Int64) As element.CEIID()

        Dim eRoot As element.CElement
        Dim dd As element.CDataDictionary
        Dim etEnum As element.CElementType
        ' An upper bound of 4 gives exactly five slots, one for each key created below.
        Dim aeiid(4) As element.CEIID
        Dim e As element.CElement

        eRoot = store.p_eUserObjectRoot
        dd = store.m_dbs.m_DataDictionary
        etEnum = dd.GetElementType(uidEnum)

        e = eRoot.CreateNewChildElement_AW(etEnum, sEnumField, -999)
        e.p_sKey = "One"
        ' Every row follows the same order: create it, set its key, call InitAsEnumVal, then store
        ' its eiid.
        e.InitAsEnumVal()
        aeiid(0) = e.p_eiid

        e = eRoot.CreateNewChildElement_AW(etEnum, sEnumField, -999)
        e.p_sKey = "Two"
        e.InitAsEnumVal()
        aeiid(1) = e.p_eiid

        e = eRoot.CreateNewChildElement_AW(etEnum, sEnumField, -999)
        e.p_sKey = "Three"
        e.InitAsEnumVal()
        aeiid(2) = e.p_eiid

        e = eRoot.CreateNewChildElement_AW(etEnum, sEnumField, -999)
        e.p_sKey = "Four"
        e.InitAsEnumVal()
        aeiid(3) = e.p_eiid

        e = eRoot.CreateNewChildElement_AW(etEnum, sEnumField, -999)
        e.p_sKey = "Five"
        e.InitAsEnumVal()
        aeiid(4) = e.p_eiid

        Return aeiid

    End Function

    ''' <summary>
    ''' Defines the test schema through a data-dictionary image, applies it, then opens a write
    ''' session and creates all the test data. The schema is applied before StartWriteSession, and
    ''' the data step then looks the types up by name. Field ids step by 1000 within each type. The
    ''' low-level term tests reuse these numbers: type 1000000000 with fid 1000 is
    ''' TermTest.CompRef_test2, 4000 is solo_test, 6000 Field_Int, 7000 Field_Float, 9000 Field_Date
    ''' and 11000 Field_Time.
    ''' </summary>
    Public Sub MakeCalcTestDataBase(ByVal store As Store.CStore)

        Dim db As element.CDataBase
        Dim dd As element.CDataDictionary
        Dim ddi As UI_DataDesign.CDataDictionaryImg
        Dim etSolo1 As UI_DataDesign.CElementTypeImg
        Dim etSolo2 As UI_DataDesign.CElementTypeImg
        Dim etUser As UI_DataDesign.CElementTypeImg
        Dim etTermTest As element.CElementType
        Dim etTermTest2 As element.CElementType
        Dim e1 As element.CElement
        Dim e2 As element.CElement
        Dim e3 As element.CElement
        Dim e4 As element.CElement
        Dim e5 As element.CElement
        Dim e6 As element.CElement
        Dim e7 As element.CElement
        Dim e8 As element.CElement
        Dim e9 As element.CElement
        Dim e10 As element.CElement
        Dim e11 As element.CElement
        Dim e12 As element.CElement
        Dim e13 As element.CElement
        Dim eSoloOne As element.CElement
        Dim eSoloTwo As element.CElement
        Dim eiidEnum2 As element.CEIID
        Dim aeiidEnum1() As element.CEIID
        Dim aeiidEnum2() As element.CEIID
        Dim etEnumOne As UI_DataDesign.CElementTypeImg
        Dim etEnumTwo As UI_DataDesign.CElementTypeImg
        Dim etRoot As UI_DataDesign.CElementTypeImg
        Dim fir As UI_DataDesign.CFieldDefImg
        Dim eiidEnumOne As element.CEIID
        Dim eiidEnumOne2 As element.CEIID
        Dim eiidEnumTwo As element.CEIID
        Dim eiidEnumTwo2 As element.CEIID
        Dim eiidEnumTwo3 As element.CEIID
        Dim eErrorShown As general.EErrorDisplayedToUser

        db = store.m_dbs
        dd = db.m_DataDictionary
        ' Edits go to an image of the dictionary and take effect only when ApplyChanges_Att_Vali
        ' runs below.
        ddi = New UI_DataDesign.CDataDictionaryImg(dd, store.m_dbs)

        ' TermTest and TermTest2 are created first, so that the field definitions below can name
        ' each other as target types, including the mutual CompRef_test and CompRef_test2
        ' collections.
        etSolo1 = ddi.AddElementTypeDefImg(New UI_DataDesign.CElementTypeImg("TermTest", 1000000000))
        etUser = ddi.p_ElementTypeDefImg("User")
        etSolo2 = ddi.AddElementTypeDefImg(New UI_DataDesign.CElementTypeImg("TermTest2", 2000000000))

        ' The enumeration types get the same uids that are later passed to MakeCalcTestEnums,
        ' which looks them up by uid.
        etEnumOne = ddi.AddEnumRefTypeDefImg("EnumOne", 5555501)
        etEnumTwo = ddi.AddEnumRefTypeDefImg("EnumTwo", 5555502)

        ' Each type gets a child collection, an aggregate reference to the other type, a self
        ' reference, two single-child (CompRefSolo) fields and one scalar field per tested data
        ' type. Every path used in the expressions, such as AgrRef.Field_Float or
        ' solo_test.CompRef_test2, therefore has a field behind it.
        etSolo1.AddFieldDefImg(New UI_DataDesign.CFieldDefImg(New UI_DataDesign.CFieldDescImg("CompRef_test2", calc.EDataType.CompRefCol, etSolo2), 1000))
        etSolo1.AddFieldDefImg(New UI_DataDesign.CFieldDefImg(New UI_DataDesign.CFieldDescImg("AgrRef", calc.EDataType.AggReference, etSolo2), 2000))
        etSolo1.AddFieldDefImg(New UI_DataDesign.CFieldDefImg(New UI_DataDesign.CFieldDescImg("AgrRefSelf", calc.EDataType.AggReference, etSolo1), 3000))
        etSolo1.AddFieldDefImg(New UI_DataDesign.CFieldDefImg(New UI_DataDesign.CFieldDescImg("solo_test", calc.EDataType.CompRefSolo, etSolo1), 4000))
        etSolo1.AddFieldDefImg(New UI_DataDesign.CFieldDefImg(New UI_DataDesign.CFieldDescImg("solo_test2", calc.EDataType.CompRefSolo, etSolo2), 5000))
        etSolo1.AddFieldDefImg(New UI_DataDesign.CFieldDefImg(New UI_DataDesign.CFieldDescImg("Field_Int", calc.EDataType.Int), 6000))
        etSolo1.AddFieldDefImg(New UI_DataDesign.CFieldDefImg(New UI_DataDesign.CFieldDescImg("Field_Float", calc.EDataType.Float), 7000))
        etSolo1.AddFieldDefImg(New UI_DataDesign.CFieldDefImg(New UI_DataDesign.CFieldDescImg("Field_Str", calc.EDataType.Str, 32), 8000))
        etSolo1.AddFieldDefImg(New UI_DataDesign.CFieldDefImg(New UI_DataDesign.CFieldDescImg("Field_Date", calc.EDataType.D8), 9000))
        etSolo1.AddFieldDefImg(New UI_DataDesign.CFieldDefImg(New UI_DataDesign.CFieldDescImg("Field_Bool", calc.EDataType.Bool), 10000))
        etSolo1.AddFieldDefImg(New UI_DataDesign.CFieldDefImg(New UI_DataDesign.CFieldDescImg("Field_Time", calc.EDataType.Duration), 11000))
        etSolo1.AddFieldDefImg(New UI_DataDesign.CFieldDefImg(New UI_DataDesign.CFieldDescImg("Field_Enum", calc.EDataType.AggReference, etEnumOne), 12000))

        ' Typeless is a child collection declared without a target type. CompRef_test2_alt gives
        ' TermTest a second TermTest2 collection, which the and, or and xor collection tests
        ' combine with CompRef_test2.
        etSolo1.AddFieldDefImg(New UI_DataDesign.CFieldDefImg(New UI_DataDesign.CFieldDescImg("Typeless", calc.EDataType.CompRefCol), 13000))
        etSolo1.AddFieldDefImg(New UI_DataDesign.CFieldDefImg(New UI_DataDesign.CFieldDescImg("CompRef_test2_alt", calc.EDataType.CompRefCol, etSolo2), 14000))

        ' TermTest2 mirrors TermTest with the targets swapped. The differences are that its
        ' Field_Enum points at EnumTwo and it has no CompRef_test2_alt field.
        etSolo2.AddFieldDefImg(New UI_DataDesign.CFieldDefImg(New UI_DataDesign.CFieldDescImg("CompRef_test", calc.EDataType.CompRefCol, etSolo1), 1000))
        etSolo2.AddFieldDefImg(New UI_DataDesign.CFieldDefImg(New UI_DataDesign.CFieldDescImg("AgrRef", calc.EDataType.AggReference, etSolo1), 2000))
        etSolo2.AddFieldDefImg(New UI_DataDesign.CFieldDefImg(New UI_DataDesign.CFieldDescImg("AgrRefSelf", calc.EDataType.AggReference, etSolo2), 3000))
        etSolo2.AddFieldDefImg(New UI_DataDesign.CFieldDefImg(New UI_DataDesign.CFieldDescImg("solo_test", calc.EDataType.CompRefSolo, etSolo1), 4000))
        etSolo2.AddFieldDefImg(New UI_DataDesign.CFieldDefImg(New UI_DataDesign.CFieldDescImg("solo_test2", calc.EDataType.CompRefSolo, etSolo2), 5000))
        etSolo2.AddFieldDefImg(New UI_DataDesign.CFieldDefImg(New UI_DataDesign.CFieldDescImg("Field_Int", calc.EDataType.Int), 6000))
        etSolo2.AddFieldDefImg(New UI_DataDesign.CFieldDefImg(New UI_DataDesign.CFieldDescImg("Field_Float", calc.EDataType.Float), 7000))
        etSolo2.AddFieldDefImg(New UI_DataDesign.CFieldDefImg(New UI_DataDesign.CFieldDescImg("Field_Str", calc.EDataType.Str, 32), 8000))
        etSolo2.AddFieldDefImg(New UI_DataDesign.CFieldDefImg(New UI_DataDesign.CFieldDescImg("Field_Date", calc.EDataType.D8), 9000))
        etSolo2.AddFieldDefImg(New UI_DataDesign.CFieldDefImg(New UI_DataDesign.CFieldDescImg("Field_Bool", calc.EDataType.Bool), 10000))
        etSolo2.AddFieldDefImg(New UI_DataDesign.CFieldDefImg(New UI_DataDesign.CFieldDescImg("Field_Time", calc.EDataType.Duration), 11000))
        etSolo2.AddFieldDefImg(New UI_DataDesign.CFieldDefImg(New UI_DataDesign.CFieldDescImg("Field_Enum", calc.EDataType.AggReference, etEnumTwo), 12000))

        etSolo2.AddFieldDefImg(New UI_DataDesign.CFieldDefImg(New UI_DataDesign.CFieldDescImg("Typeless", calc.EDataType.CompRefCol), 13000))

        ' The user object root gets the UserElements collection that holds eSoloOne. It also gets
        ' the EnumOne and EnumTwo collections that MakeCalcTestEnums fills, whose names must match
        ' the sEnumField values passed there.
        etRoot = ddi.p_ElementTypeDefImg(modNodes.k_sEtUserObjectRoot)
        fir = etRoot.AddFieldDefImg(New UI_DataDesign.CFieldDefImg(New UI_DataDesign.CFieldDescImg(k_sField_RootField, calc.EDataType.CompRefCol), k_fidField_RootField))

        etRoot.AddFieldDefImg(New UI_DataDesign.CFieldDefImg(New UI_DataDesign.CFieldDescImg("EnumOne", calc.EDataType.CompRefCol, etEnumOne), 444401))
        etRoot.AddFieldDefImg(New UI_DataDesign.CFieldDefImg(New UI_DataDesign.CFieldDescImg("EnumTwo", calc.EDataType.CompRefCol, etEnumTwo), 444402))

        eErrorShown = general.EErrorDisplayedToUser.No
        ' Applies every queued image change to dd. Nothing below can find TermTest, TermTest2 or
        ' the enum types until this has run.
        ddi.ApplyChanges_Att_Vali(store, dd, 1, eErrorShown)

        ' All element creation and field writes from here to EndWriteSession happen inside this
        ' one write session.
        db.StartWriteSession(True)

        aeiidEnum1 = MakeCalcTestEnums(store, "EnumOne", 5555501)
        aeiidEnum2 = MakeCalcTestEnums(store, "EnumTwo", 5555502)

        etTermTest = store.m_dbs.GetElememtType("TermTest")
        etTermTest2 = store.m_dbs.GetElememtType("TermTest2")
        ' eSoloOne is the first child of UserElements, which is why the check-state builders fetch
        ' it with index 0.
        eSoloOne = store.p_eUserObjectRoot.CreateNewChildElement_AW(etTermTest, k_sField_RootField, -999)

        ' These pick rows One, Two and Three of EnumOne and rows One, Two and Three of EnumTwo.
        ' Despite its name, eiidEnum2 holds EnumOne's third row, not an EnumTwo value.
        eiidEnumOne = aeiidEnum1(0)
        eiidEnumOne2 = aeiidEnum1(1)
        eiidEnum2 = aeiidEnum1(2)
        eiidEnumTwo = aeiidEnum2(0)
        eiidEnumTwo2 = aeiidEnum2(1)
        eiidEnumTwo3 = aeiidEnum2(2)

        ' Ten TermTest2 rows go under eSoloOne.CompRef_test2, each with AgrRef set to eSoloOne.
        ' Field_Int runs 0 to 9, so the sum is 45 and the mean 4.5. Field_Float is 0.0 then 1.1 to
        ' 1.9, giving sum 13.5, mean 1.35 and median (1.4 + 1.5) / 2 = 1.45. Field_Time ticks sum
        ' to 129600, so the mean is 12960 and the median (10800 + 14400) / 2 = 12600. e8 has
        ' Field_Int 7 and Field_Float 1.7.
        e1 = AddTest2Child(eSoloOne, 0.0, 0, "0", "#8/Dec/2000#", True, eiidEnumTwo, 0, eSoloOne)
        e2 = AddTest2Child(eSoloOne, 1.1, 1, "1", "#2/Dec/2000#", True, eiidEnumTwo, 0, eSoloOne)
        e3 = AddTest2Child(eSoloOne, 1.2, 2, "2", "#5/Dec/2000#", False, eiidEnumTwo, 3600, eSoloOne)
        e4 = AddTest2Child(eSoloOne, 1.3, 3, "3", "#9/Dec/2000#", True, eiidEnumTwo2, 7200, eSoloOne)
        e5 = AddTest2Child(eSoloOne, 1.4, 4, "4", "#3/Dec/2000#", False, eiidEnumTwo2, 10800, eSoloOne)
        e6 = AddTest2Child(eSoloOne, 1.5, 5, "5", "#6/Dec/2000#", True, eiidEnumTwo2, 14400, eSoloOne)
        e7 = AddTest2Child(eSoloOne, 1.6, 6, "6", "#7/Dec/2000#", False, eiidEnumTwo2, 18000, eSoloOne)
        e8 = AddTest2Child(eSoloOne, 1.7, 7, "7", "#1/Dec/2000#", True, eiidEnumTwo3, 21600, eSoloOne)
        e12 = AddTest2Child(eSoloOne, 1.8, 8, "8", "#4/Dec/2000#", False, eiidEnumTwo3, 25200, eSoloOne)
        e13 = AddTest2Child(eSoloOne, 1.9, 9, "9", "#20/Dec/2010#", True, eiidEnumTwo3, 28800, eSoloOne)

        ' eSoloOne itself gets Field_Int 5, Field_Float 3.4 and AgrRef = e8. Hence field_int + 3 =
        ' 8, agrref.field_int - 3 = 7 - 3 = 4, and ((5 + 3) + (6 * 2)) / 4 = 5. This call also
        ' gives eSoloOne its solo_test and solo_test2 children.
        SetElementfields(eSoloOne, 3.4, 5, "six", "#20/feb/2005#", True, eiidEnumOne, 604800, e8)

        ' Five TermTest rows go into e3's CompRef_test collection, so that paths such as
        ' CompRef_test2.CompRef_test.CompRef_test2 have rows to walk through.
        AddTestChild(e3, 2.1, 21, "sam", "#22/jan/2001#", False, eiidEnumOne, 86400, e8)
        AddTestChild(e3, 2.2, 22, "22", "#22/Feb/2001#", True, eiidEnumOne, 2 * 86400, e8)
        AddTestChild(e3, 2.3, 23, "23", "#22/March/2001#", False, eiidEnumOne, 3 * 86400, e8)
        AddTestChild(e3, 2.4, 24, "sam", "#22/apr/2001#", True, eiidEnumOne2, 4 * 86400, e2)
        AddTestChild(e3, 2.5, 25, "25", "#22/may/2001#", False, eiidEnumOne2, 5 * 86400, e2)

        ' e8 gets five TermTest rows. One of them, e10 (Field_Float 7.2), later becomes the AgrRef
        ' target of solo_test2. That gives solo_test2.AgrRef.Field_Float = 7.2, and adding
        ' AgrRef.Field_Float 1.7 gives the expected 8.9.
        e9 = AddTestChild(e8, 7.1, 26, "71", "#27/jun/2001#", False, eiidEnumOne2, 86400, e2)
        e10 = AddTestChild(e8, 7.2, 27, "sam", "#27/jul/2001#", True, eiidEnum2, 2 * 86400, e2)
        AddTestChild(e8, 7.3, 28, "73", "#27/aug/2001#", False, eiidEnum2, 3 * 86400, e2)
        AddTestChild(e8, 7.4, 29, "74", "#27/sep/2001#", True, eiidEnum2, 4 * 86400, e8)
        AddTestChild(e8, 7.5, 30, "sam", "#27/oct/2001#", False, eiidEnum2, 5 * 86400, e8)

        ' The solo children were created empty when SetElementfields ran on eSoloOne; here they
        ' are fetched back through the reference fields and filled. eSoloTwo is the solo_test
        ' child, of type TermTest.
        eSoloTwo = eSoloOne.p_field("solo_test").p_eiidRef.p_e
        SetElementfields(eSoloTwo, 1.234, 123, "eTest_SoloTest", "#1/Apr/06#", True, eiidEnumOne2, 1 * 86400, e6)

        ' e11 is the solo_test2 child, of type TermTest2, and its AgrRef is e10.
        e11 = eSoloOne.p_field("solo_test2").p_eiidRef.p_e
        SetElementfields(e11, 1.234, 123, "eTest_SoloTest2", "#1/Apr/06#", True, eiidEnumTwo2, 1 * 86400, e10)

        ' Ten TermTest2 rows go under solo_test.CompRef_test2 with Field_Int 10 to 19, for a sum
        ' of 145. Field_Float is shuffled so that the lowest value, 0.0, sits on the row whose
        ' Field_Str is "4" and the highest, 1.9, on the row with "7". MemberLowest and
        ' MemberHighest expect exactly these rows.
        AddTest2Child(eSoloTwo, 1.4, 10, "0", "#8/Dec/2000#", True, eiidEnumTwo, 0, eSoloOne)
        AddTest2Child(eSoloTwo, 1.1, 11, "1", "#2/Dec/2000#", True, eiidEnumTwo, 0, eSoloOne)
        AddTest2Child(eSoloTwo, 1.2, 12, "2", "#5/Dec/2000#", False, eiidEnumTwo, 3600, eSoloOne)
        AddTest2Child(eSoloTwo, 1.3, 13, "3", "#9/Dec/2000#", True, eiidEnumTwo2, 7200, eSoloOne)
        AddTest2Child(eSoloTwo, 0.0, 14, "4", "#3/Dec/2000#", False, eiidEnumTwo2, 10800, eSoloOne)
        AddTest2Child(eSoloTwo, 1.5, 15, "5", "#6/Dec/2000#", True, eiidEnumTwo2, 14400, eSoloOne)
        AddTest2Child(eSoloTwo, 1.6, 16, "6", "#7/Dec/2000#", False, eiidEnumTwo2, 18000, eSoloOne)
        AddTest2Child(eSoloTwo, 1.9, 17, "7", "#1/Dec/2000#", True, eiidEnumTwo3, 21600, eSoloOne)
        AddTest2Child(eSoloTwo, 1.8, 18, "8", "#4/Dec/2000#", False, eiidEnumTwo3, 25200, eSoloOne)
        AddTest2Child(eSoloTwo, 1.7, 19, "9", "#20/Dec/2010#", True, eiidEnumTwo3, 28800, eSoloOne)

        ' Five rows go into CompRef_test2_alt, none of them shared with CompRef_test2. The set
        ' operators therefore give 0 rows for and, 10 + 5 = 15 for or, and 15 for xor.
        AddTest2AltChild(eSoloOne, 0.0, 0, "0", "#1/Dec/2000#", True, eiidEnumTwo, 0, eSoloOne)
        AddTest2AltChild(eSoloOne, 0.0, 0, "0", "#2/Dec/2000#", True, eiidEnumTwo, 0, eSoloOne)
        AddTest2AltChild(eSoloOne, 0.0, 0, "0", "#3/Dec/2000#", True, eiidEnumTwo, 0, eSoloOne)
        AddTest2AltChild(eSoloOne, 0.0, 0, "0", "#4/Dec/2000#", True, eiidEnumTwo, 0, eSoloOne)
        AddTest2AltChild(eSoloOne, 0.0, 0, "0", "#5/Dec/2000#", True, eiidEnumTwo, 0, eSoloOne)

        db.EndWriteSession(-1)

    End Sub

    ''' <summary>
    ''' Name and fixed field id of the root's UserElements collection. MakeCalcTestDataBase defines
    ''' it and creates eSoloOne in it, and every builder looks eSoloOne up through this name.
    ''' </summary>
    Private Const k_sField_RootField As String = "UserElements"
    Private Const k_fidField_RootField As Int32 = 90909090

    ''' <summary>
    ''' Runs the general parser and calculator checks against eSoloOne in one read session and
    ''' collects the logged lines into a Syntax check state. It then exercises terms built directly
    ''' from the term classes. After EndReadSession_att, the remaining checks expect
    ''' NoReadableSession from terms that need unloaded data. Requires MakeCalcTestDataBase to have
    ''' run on the same store, which the first asserts check.
    ''' </summary>
    Friend Function MakeSyntaxCheckState_general(ByVal store As Store.CStore) As TestScript.CCheckState

        Dim etSolo1 As element.CElementType
        Dim etSolo2 As element.CElementType
        Dim fKidf As element.CField
        Dim dd As element.CDataDictionary
        Dim db As element.CDataBase
        Dim csSyntax_general As TestScript.CCheckState
        Dim sSub As String
        Dim fUserAttributeRoot2 As element.CField
        Dim iSessionToken As Int32
        Dim exp As parser.SExpression
        Dim sLine As String
        Dim zTerms As Collection
        Dim zOutput As Collection
        Dim eSoloOne As element.CElement
        Dim term As calc.CTerm
        Dim tl As calc.CTermLiteral
        Dim tlN As calc.CTermLiteral
        Dim tlTest As calc.CTermTest
        Dim tlTestL As calc.CTermTest

        etSolo1 = store.m_dbs.GetElememtType("TermTest")
        gAssert(Not etSolo1 Is Nothing, "")
        etSolo2 = store.m_dbs.GetElememtType("TermTest2")
        gAssert(Not etSolo2 Is Nothing, "")

        ' The token is checked through idSessionToEor, and the same token is passed to
        ' EndReadSession_att further down.
        iSessionToken = store.m_dbs.StartReadSessionNow()
        gAssert(modSession.idSessionToEor(iSessionToken) = EOpenResult.OK, "")

        ' The UserElements field is kept in fUserAttributeRoot2 so that the whole collection can
        ' be unloaded near the end.
        fUserAttributeRoot2 = store.p_eUserObjectRoot.p_field(k_sField_RootField)
        eSoloOne = store.p_eUserObjectRoot.p_Child_Unsafe(k_sField_RootField, 0)
        gAssert(Not eSoloOne Is Nothing, "")

        db = store.m_dbs
        dd = db.m_DataDictionary

        ' Three lines that must fail to parse: two adjacent identifiers, a dangling operator, and
        ' a leading operator. The error position and message only go to the log.
        sLine = " aaa aaa "
        exp = New parser.SExpression(store, New parser.SText(sLine), parser.SExpression.EExpectingExpression.no)
        gAssert(exp.p_bIsSyntaxError, "")
        g_Log.Log("General", ell.Info, "'" & sLine & "'   -  " & exp.m_iSyntaxErrorAt.ToString & " " & exp.m_sSyntaxError)
        sLine = "aaa and += "
        exp = New parser.SExpression(store, New parser.SText(sLine), parser.SExpression.EExpectingExpression.no)
        gAssert(exp.p_bIsSyntaxError, "")
        g_Log.Log("General", ell.Info, "'" & sLine & "'  - " & exp.m_iSyntaxErrorAt.ToString & " " & exp.m_sSyntaxError)
        sLine = "<> aaa"
        exp = New parser.SExpression(store, New parser.SText(sLine), parser.SExpression.EExpectingExpression.no)
        gAssert(exp.p_bIsSyntaxError, "")
        g_Log.Log("General", ell.Info, "'" & sLine & "'   -  " & exp.m_iSyntaxErrorAt.ToString & " " & exp.m_sSyntaxError)

        ' zOutput gathers one log line per CheckLine_One or CheckTerm call, and these lines later
        ' become the sub-states of the Syntax check state.
        zTerms = MakeNamedTermList(store)

        zOutput = New Collection

        ' parsing tests
        CheckLine_One(store, "1.2w3d4h5.6m7.8s", etSolo1, zTerms, True, zOutput)
        ' Duration literals chain the unit suffixes w, d, h, m and s. x is not one of them, so
        ' this line must fail.
        CheckLine_One(store, "1.2w3d4h5.6x7.8s", etSolo1, zTerms, False, zOutput)
        CheckLine_One(store, "-1.2w3d4h5.6m7.8s", etSolo1, zTerms, True, zOutput)
        CheckLine_One(store, "#1/July/03#+1.2w3.4h5.6m7.8s", etSolo1, zTerms, True, zOutput)
        ' Expected to parse even though NUMBERB and boolTRUE differ in case from the zTerms keys
        ' numberb and booltrue.
        CheckLine_One(store, "numbera + NUMBERB >= numberc", etSolo1, zTerms, True, zOutput)
        CheckLine_One(store, "boolTRUE aND (TRUE oR  FALSE )", etSolo1, zTerms, True, zOutput)
        CheckLine_One(store, "4 + -4 *( 3/-6.4 )", etSolo1, zTerms, True, zOutput)
        CheckLine_One(store, "#1/July/03# > #6/June/04#", etSolo1, zTerms, True, zOutput)
        ' In VB source a doubled quote is one quote, so the parser receives "sam" ="jo""hn", whose
        ' second literal holds an escaped quote.
        CheckLine_One(store, " ""sam"" =""jo""""hn"" ", etSolo1, zTerms, True, zOutput)
        CheckLine_One(store, " CompRef_test2.CompRef_test.CompRef_test2 ", etSolo1, zTerms, True, zOutput)
        ' Call syntax with the unknown name func is expected to be rejected.
        CheckLine_One(store, " func(1,2+3,FALSE)", etSolo1, zTerms, False, zOutput)

        ' Calculation tests
        CheckTerm(store, "2w", eSoloOne, TimeSpan.FromSeconds(1209600), zOutput)
        ' The unit checks imply 1w = 604800 s, 1d = 86400 s, 1h = 3600 s and 1m = 60 s, so 2w
        ' above is 1209600 s.
        CheckTerm(store, "2d", eSoloOne, TimeSpan.FromSeconds(86400 * 2), zOutput)
        CheckTerm(store, "2h", eSoloOne, TimeSpan.FromSeconds(3600 * 2), zOutput)
        CheckTerm(store, "2m", eSoloOne, TimeSpan.FromSeconds(60 * 2), zOutput)
        CheckTerm(store, "2s", eSoloOne, TimeSpan.FromSeconds(2), zOutput)

        ' Adding a collection to itself keeps duplicates, so each bracket lists Field_Int 0 to 9
        ' twice. Adding the two value lists gives forty values whose mean is still 4.5.
        CheckTerm(store, "Mean((CompRef_test2 + CompRef_test2).Field_int + (CompRef_test2+CompRef_test2).Field_int)", eSoloOne, 4.5, zOutput)

        ' 23.4w45.6h = 23.4 × 604800 + 45.6 × 3600 = 14152320 + 164160 = 14316480 seconds. A
        ' leading minus negates the whole duration.
        CheckTerm(store, "23.4w45.6h", eSoloOne, TimeSpan.FromSeconds(14316480), zOutput)
        CheckTerm(store, "-23.4w45.6h", eSoloOne, TimeSpan.FromSeconds(14316480).Negate(), zOutput)
        ' 1w1.2d1h1m1.5s = 604800 + 103680 + 3600 + 60 + 1.5 = 712141.5 s. The reversed order
        ' tested below gives the same value, so unit order does not matter.
        CheckTerm(store, "1w1.2d1h1m1.5s", eSoloOne, TimeSpan.FromSeconds(712141.5), zOutput)
        CheckTerm(store, "-1w1.2d1h1m1.5s", eSoloOne, TimeSpan.FromSeconds(712141.5).Negate(), zOutput)
        CheckTerm(store, "1.5s1m1h1.2d1w", eSoloOne, TimeSpan.FromSeconds(712141.5), zOutput)

        CheckTerm(store, "field_int + 3", eSoloOne, 8, zOutput)
        CheckTerm(store, "(agrref.field_int - 3)", eSoloOne, 4, zOutput)
        CheckTerm(store, "((field_int + 3) + (6 * 2))", eSoloOne, 20, zOutput)
        ' The trailing unmatched ) is part of the tested text. The line is still expected to parse
        ' and give 20 / 4 = 5.
        CheckTerm(store, "((field_int + 3) + (6 * 2)) / (agrref.field_int - 3))", eSoloOne, 5.0, zOutput)

        CheckTerm(store, "-3=-3", eSoloOne, True, zOutput)
        CheckTerm(store, "-3<=0", eSoloOne, True, zOutput)
        CheckTerm(store, "-3<>0", eSoloOne, True, zOutput)
        CheckTerm(store, "0<>0", eSoloOne, False, zOutput)
        CheckTerm(store, "0+-4=-4", eSoloOne, True, zOutput)
        CheckTerm(store, "0+-4>-5", eSoloOne, True, zOutput)
        CheckTerm(store, "0+-4<-3", eSoloOne, True, zOutput)

        CheckTerm(store, "field_int = 5", eSoloOne, True, zOutput)
        CheckTerm(store, "field_int", eSoloOne, 5, zOutput)


        ' String + concatenates. The next line expects - to refuse strings, and it passes Nothing
        ' as zTerms straight into the parse context.
        CheckTerm(store, " ""Sam"" + "" and "" + ""Abb"" ", eSoloOne, "Sam and Abb", zOutput)
        CheckLine_One(store, " ""Sam"" - "" and "" + ""Abb"" ", etSolo1, Nothing, False, zOutput)

        CheckTerm(store, " true and false and (2=2) ", eSoloOne, False, zOutput)
        CheckTerm(store, " true and (4>3.0) and (2=2) ", eSoloOne, True, zOutput)
        CheckTerm(store, " false or false or(""sam""=""sam"") ", eSoloOne, True, zOutput)
        CheckTerm(store, " false or(""sam""<>""sam"") ", eSoloOne, False, zOutput)

        CheckTerm(store, " true xor(""sam""=""sam"") ", eSoloOne, False, zOutput)
        CheckTerm(store, " false xor(""sam""=""sam"") ", eSoloOne, True, zOutput)
        CheckTerm(store, " true nand (#2/July/03# < #3/July/03#) ", eSoloOne, False, zOutput)
        CheckTerm(store, " false nand (#2/July/03# < #3/July/03#) ", eSoloOne, True, zOutput)
        ' fromhours(25) is 25 h against fromdays(1) = 24 h, so the comparison is true, and false
        ' nor true is false.
        CheckTerm(store, " falSE nor (fromhours(25) > fromdays(1) ) ", eSoloOne, False, zOutput)
        CheckTerm(store, " false nor (fromhours(25) < fromdays(1) ) ", eSoloOne, True, zOutput)
        ' false nor (25 h < 24 h) is false nor false, which is true. not turns that into false,
        ' and false or false is false.
        CheckTerm(store, " false or not(false nor (fromhours(25) < fromdays(1)) ) ", eSoloOne, False, zOutput)

        CheckTerm(store, "Field_Float", eSoloOne, 3.4, zOutput)

        ' AgrRefSelf twice lands back on eSoloOne. Each of its ten CompRef_test2 rows owns one
        ' solo_test child, hence a count of 10.
        CheckTerm(store, "Count(AgrRefSelf.AgrRefSelf.CompRef_test2.solo_test)", eSoloOne, 10.0, zOutput)
        CheckTerm(store, "AgrRef.Field_Float", eSoloOne, 1.7, zOutput)
        ' solo_test2 is e11, whose AgrRef is e10 with Field_Float 7.2.
        CheckTerm(store, "solo_test2.AgrRef.Field_Float ", eSoloOne, 7.2, zOutput)

        ' solo_test is eSoloTwo, whose ten CompRef_test2 rows hold Field_Int 10 to 19: 10 + 11 +
        ' ... + 19 = 145.
        CheckTerm(store, "Sum(solo_test.CompRef_test2.Field_int)", eSoloOne, 145.0, zOutput)
        CheckTerm(store, "Sum(CompRef_test2.Field_int)", eSoloOne, 45.0, zOutput)
        ' The solo_test children of the ten rows came from SetElementfields and never had
        ' Field_Int written. The expected sum is 0, while Count on the next line still sees all
        ' 10.
        CheckTerm(store, "Sum(CompRef_test2.solo_test.Field_int)", eSoloOne, 0.0, zOutput)
        CheckTerm(store, "Count(CompRef_test2.solo_test)", eSoloOne, 10.0, zOutput)

        CheckTerm(store, "this.AgrRef.Field_FLOAT ", eSoloOne, 1.7, zOutput)
        CheckTerm(store, "this.AgrRef.Field_Float + solo_test2.AgrRef.Field_Float ", eSoloOne, 8.9, zOutput)
        ' (2.3 + 3.7) * 2.5 / 3 + -2.8 = 6 * 2.5 / 3 - 2.8 = 5 - 2.8 = 2.2. The result is compared
        ' as text, so the Double must print as 2.2.
        CheckTerm(store, "(2.3 + 3.7)*2.5/3+-2.8", eSoloOne, 2.2, zOutput)
        CheckTerm(store, "(2.3 + 3.7)^2", eSoloOne, 36.0, zOutput)
        CheckTerm(store, "((2.3 + 3.7)^2)^0.5", eSoloOne, 6.0, zOutput)

        ' These test duration equality across units: 1h60m = 7200 s = 60m3600s, and 1w2d1h60m =
        ' 784800 s = 9d60m3600s.
        CheckTerm(store, "1d=24h", eSoloOne, True, zOutput)
        CheckTerm(store, "1h60m = 60m3600s )", eSoloOne, True, zOutput)
        CheckTerm(store, "1w2d1h60m = 9d60m3600s )", eSoloOne, True, zOutput)

        ' Each collected log line becomes one sub-state of the Syntax check state returned at the
        ' end. The direct term tests below add nothing to it.
        csSyntax_general = New TestScript.CCheckState("Syntax", Nothing)

        For Each sSub In zOutput
            csSyntax_general.AddSubState(sSub, 0)
        Next

        ' new tests
        tlTest = New CTermTest(store)
        ' tl is one literal reused as the source of several dot terms, so changing it with
        ' SetValue changes what every term built on it resolves to.
        tl = New calc.CTermLiteral(store, eSoloOne.p_Eiid)
        ' Type uid 678 and field id 555 are not defined in the test schema, and TestTerm expects
        ' status OK with no value. The following cases keep the TermTest uid 1000000000 but vary
        ' the field id and the source, which is eSoloOne, then the local user element (another
        ' type), then Nothing.
        term = New calc.CTermDotField(store, tl, 678, 555)

        ' Dot types
        TestTerm(store, term, Nothing, eSoloOne)

        term = New calc.CTermDotField(store, tl, 1000000000, 555)
        TestTerm(store, term, Nothing, eSoloOne)

        tl.SetValue(store.p_eiidLocalUser)
        TestTerm(store, term, Nothing, eSoloOne)

        tl.SetValue(Nothing)
        TestTerm(store, term, Nothing, eSoloOne)

        ' fid 1000 is CompRef_test2, but with the source set to Nothing no value is expected.
        term = New calc.CTermDotField(store, tl, 1000000000, 1000)
        tl.SetValue(Nothing)
        TestTerm(store, term, Nothing, eSoloOne)

        tl.SetValue(eSoloOne.p_Eiid)
        Dim dfl As calc.CFlatListDef
        ' A flat list walks a chain of field ids starting from type 1000000000 (TermTest). A list
        ' with the unknown fid 555, or 1000 followed by the unknown 980, is expected to give no
        ' value whatever the source.
        dfl = New CFlatListDef(store, 1000000000)
        dfl.AddField(555)

        term = New calc.CTermDotFlatList(store, tl, dfl)
        TestTerm(store, term, Nothing, eSoloOne)

        tl.SetValue(store.p_eiidLocalUser)
        TestTerm(store, term, Nothing, eSoloOne)

        tl.SetValue(Nothing)
        TestTerm(store, term, Nothing, eSoloOne)

        dfl = New CFlatListDef(store, 1000000000)
        dfl.AddField(1000)
        dfl.AddField(980)

        tl.SetValue(eSoloOne.p_Eiid)
        term = New calc.CTermDotFlatList(store, tl, dfl)
        TestTerm(store, term, Nothing, eSoloOne)

        tl.SetValue(store.p_eiidLocalUser)
        TestTerm(store, term, Nothing, eSoloOne)

        tl.SetValue(Nothing)
        TestTerm(store, term, Nothing, eSoloOne)

        ' dot term types
        dfl = New CFlatListDef(store, 2000000000)
        dfl.AddField(567)

        ' CTermTest forwards to the term in its m_term. Here the inner dot field has no source
        ' term, and the flat list starts on TermTest2 (uid 2000000000) with the unknown fid 567.
        ' The expected text is empty.
        tlTest.m_term = New CTermDotField(store, 1000000000, 1000)
        term = New CTermDotFlatList(store, tlTest, dfl)
        TestTerm(store, term, "", eSoloOne)
        dfl = New CFlatListDef(store, 1000000000)
        dfl.AddField(1000)

        ' With the local user or Nothing as source, the list over CompRef_test2 must give a value
        ' whose ToString is "IXTETO.calc.ZObj". With fid 7000, 9000 or 11000 (Field_Float,
        ' Field_Date or Field_Time) appended, it must be "IXTETO.calc.ZValues".
        tl.SetValue(store.p_eiidLocalUser)
        term = New calc.CTermDotFlatList(store, tl, dfl)
        TestTerm(store, term, "IXTETO.calc.ZObj", eSoloOne)

        tl.SetValue(Nothing)
        TestTerm(store, term, "IXTETO.calc.ZObj", eSoloOne)

        dfl = New CFlatListDef(store, 1000000000)
        dfl.AddField(1000)
        dfl.AddField(7000)

        tl.SetValue(store.p_eiidLocalUser)
        term = New calc.CTermDotFlatList(store, tl, dfl)
        TestTerm(store, term, "IXTETO.calc.ZValues", eSoloOne)

        tl.SetValue(Nothing)
        TestTerm(store, term, "IXTETO.calc.ZValues", eSoloOne)

        dfl = New CFlatListDef(store, 1000000000)
        dfl.AddField(1000)
        dfl.AddField(9000)

        tl.SetValue(store.p_eiidLocalUser)
        term = New calc.CTermDotFlatList(store, tl, dfl)
        TestTerm(store, term, "IXTETO.calc.ZValues", eSoloOne)

        tl.SetValue(Nothing)
        TestTerm(store, term, "IXTETO.calc.ZValues", eSoloOne)

        dfl = New CFlatListDef(store, 1000000000)
        dfl.AddField(1000)
        dfl.AddField(11000)

        tl.SetValue(store.p_eiidLocalUser)
        term = New calc.CTermDotFlatList(store, tl, dfl)
        TestTerm(store, term, "IXTETO.calc.ZValues", eSoloOne)

        tl.SetValue(Nothing)
        TestTerm(store, term, "IXTETO.calc.ZValues", eSoloOne)

        ' Object references given a type uid and an instance id. Neither the unknown type 234 nor
        ' TermTest with instance 456 is expected to produce a value.
        TestTerm(store, New calc.CTerm_ObjRef(store, 234, 456), Nothing, eSoloOne)
        TestTerm(store, New calc.CTerm_ObjRef(store, 1000000000, 456), Nothing, eSoloOne)

        ' element CTor tests
        Dim eiidTest As element.CEIID
        Dim eiid As element.CEIID

        ' Picks an element two levels below eSoloOne while data is still readable: item 1 of
        ' CompRef_test2's eiid list, then that row's solo_test reference (fid 4000).
        eiidTest = eSoloOne.p_Eiid
        fKidf = eSoloOne.p_field(1000)
        fKidf.EnsureOpen_try(True)
        eiid = CType(fKidf.m_zeiidList.item(1), element.CEIID)
        eiid = eiid.p_e.p_field(4000).p_eiidRef

        ' From here on no read session is open, and every following TestForTor and TestFunctForTor
        ' call expects NoReadableSession.
        db.EndReadSession_att(iSessionToken)

        ' Unloads the container that holds that solo child, with all its descendants, before the
        ' flat list over CompRef_test2 and then solo_test is resolved.
        eiid.p_e.p_fContainer.Unload(EUnloadDepth.AllDescendants, 123)
        dfl = New CFlatListDef(store, 1000000000)
        dfl.AddField(1000)
        dfl.AddField(4000)
        tl.SetValue(eiidTest)

        term = New calc.CTermDotFlatList(store, tl, dfl)
        TestForTor(store, eiidTest, term, ETryOpenResult.NoReadableSession)

        Dim tldf As CTermDotField
        Dim tlcT As CTermCalc
        Dim tldfL As CTermDotField

        ' tldf is eSoloOne.CompRef_test2. tldfL reads solo_test then Field_Int from whatever
        ' element the pass-through term supplies, and tlcT tests 5 = that value. Together they are
        ' the list and per-member arguments for Member, Filter, MemberLowest and MemberHighest.
        tldf = New CTermDotField(store, New CTermLiteral(store, eiidTest), 1000000000, 1000)
        tldfL = New CTermDotField(store, New CTermDotField(store, New CTermPassThru(store), 2000000000, 4000), 1000000000, 6000)
        tlcT = New CTermCalc(store, New CTermLiteral(store, 5), EMathsOp.Equal, tldfL)
        TestFunctForTor(store, eiidTest, New CFunc_Member, ETryOpenResult.NoReadableSession, tldf, tlcT)
        TestFunctForTor(store, eiidTest, New CFunc_Filter, ETryOpenResult.NoReadableSession, tldf, tlcT)
        TestFunctForTor(store, eiidTest, New CFunc_MemberLowest, ETryOpenResult.NoReadableSession, tldf, tldfL)
        TestFunctForTor(store, eiidTest, New CFunc_MemberHighest, ETryOpenResult.NoReadableSession, tldf, tldfL)

        ' After its children are unloaded, eSoloOne must still report itself loaded. Only
        ' unloading the whole UserElements field below makes p_bIsLoaded false.
        eSoloOne.UnloadChildren(EUnloadDepth.AllDescendants, 567)
        gAssert(eiidTest.p_bIsLoaded, "")

        dfl = New CFlatListDef(store, 1000000000)
        dfl.AddField(1000)
        tl.SetValue(eiidTest)
        term = New calc.CTermDotFlatList(store, tl, dfl)
        TestForTor(store, eiidTest, term, ETryOpenResult.NoReadableSession)

        fUserAttributeRoot2.Unload(EUnloadDepth.AllDescendants, 4056)
        gAssert(Not eiidTest.p_bIsLoaded, "")

        ' The same four list functions are tried again now that eSoloOne itself is unloaded.
        TestFunctForTor(store, eiidTest, New CFunc_Member, ETryOpenResult.NoReadableSession, tldf, tlcT)
        TestFunctForTor(store, eiidTest, New CFunc_Filter, ETryOpenResult.NoReadableSession, tldf, tlcT)
        TestFunctForTor(store, eiidTest, New CFunc_MemberLowest, ETryOpenResult.NoReadableSession, tldf, tldfL)
        TestFunctForTor(store, eiidTest, New CFunc_MemberHighest, ETryOpenResult.NoReadableSession, tldf, tldfL)

        ' An object reference built from eiidTest's MakeInstanceRefId and the TermTest uid. It
        ' points at eSoloOne, which the assert above confirmed is unloaded.
        TestForTor(store, eiidTest, New CTerm_ObjRef(store, 1000000000, eiidTest.MakeInstanceRefId), ETryOpenResult.NoReadableSession)

        tl.SetValue(eiidTest)
        term = New calc.CTermDotField(store, tl, 1000000000, 4000)
        TestForTor(store, eiidTest, term, ETryOpenResult.NoReadableSession)

        dfl = New CFlatListDef(store, 1000000000)
        dfl.AddField(1000)
        tl.SetValue(eiidTest)
        term = New calc.CTermDotFlatList(store, tl, dfl)
        TestForTor(store, eiidTest, term, ETryOpenResult.NoReadableSession)

        ' tlTestL wraps that reference to the unloaded eSoloOne. Using it as either operand of a
        ' calculation, or as any function argument below, is expected to surface NoReadableSession
        ' rather than a value.
        tlN = New CTermLiteral(store, 5)
        tlTestL = New CTermTest(store, New CTerm_ObjRef(store, 1000000000, eiidTest.MakeInstanceRefId))
        term = New CTermCalc(store, tlN, EMathsOp.Add, tlTestL)
        TestForTor(store, eiidTest, term, ETryOpenResult.NoReadableSession)

        term = New CTermCalc(store, tlTestL, EMathsOp.Add, tlN)
        TestForTor(store, eiidTest, term, ETryOpenResult.NoReadableSession)

        ' Every one-argument function gets tlTestL as its only argument.
        TestFunctForTor(store, eiidTest, New CFunc_Days, ETryOpenResult.NoReadableSession, tlTestL)
        TestFunctForTor(store, eiidTest, New CFunc_Hours, ETryOpenResult.NoReadableSession, tlTestL)
        TestFunctForTor(store, eiidTest, New CFunc_Minutes, ETryOpenResult.NoReadableSession, tlTestL)
        TestFunctForTor(store, eiidTest, New CFunc_Seconds, ETryOpenResult.NoReadableSession, tlTestL)
        TestFunctForTor(store, eiidTest, New CFunc_Weeks, ETryOpenResult.NoReadableSession, tlTestL)
        TestFunctForTor(store, eiidTest, New CFunc_Not, ETryOpenResult.NoReadableSession, tlTestL)
        TestFunctForTor(store, eiidTest, New CFunc_ListCount, ETryOpenResult.NoReadableSession, tlTestL)
        TestFunctForTor(store, eiidTest, New CFunc_Mean, ETryOpenResult.NoReadableSession, tlTestL)
        TestFunctForTor(store, eiidTest, New CFunc_ListHighest, ETryOpenResult.NoReadableSession, tlTestL)
        TestFunctForTor(store, eiidTest, New CFunc_ListLowest, ETryOpenResult.NoReadableSession, tlTestL)
        TestFunctForTor(store, eiidTest, New CFunc_Median, ETryOpenResult.NoReadableSession, tlTestL)
        TestFunctForTor(store, eiidTest, New CFunc_RootMeanSquare, ETryOpenResult.NoReadableSession, tlTestL)
        TestFunctForTor(store, eiidTest, New CFunc_Total, ETryOpenResult.NoReadableSession, tlTestL)
        TestFunctForTor(store, eiidTest, New CFunc_Sin, ETryOpenResult.NoReadableSession, tlTestL)
        TestFunctForTor(store, eiidTest, New CFunc_Cos, ETryOpenResult.NoReadableSession, tlTestL)
        TestFunctForTor(store, eiidTest, New CFunc_Tan, ETryOpenResult.NoReadableSession, tlTestL)
        TestFunctForTor(store, eiidTest, New CFunc_ASin, ETryOpenResult.NoReadableSession, tlTestL)
        TestFunctForTor(store, eiidTest, New CFunc_ACos, ETryOpenResult.NoReadableSession, tlTestL)
        TestFunctForTor(store, eiidTest, New CFunc_ATan, ETryOpenResult.NoReadableSession, tlTestL)
        TestFunctForTor(store, eiidTest, New CFunc_Sinh, ETryOpenResult.NoReadableSession, tlTestL)
        TestFunctForTor(store, eiidTest, New CFunc_Cosh, ETryOpenResult.NoReadableSession, tlTestL)
        TestFunctForTor(store, eiidTest, New CFunc_Tanh, ETryOpenResult.NoReadableSession, tlTestL)
        TestFunctForTor(store, eiidTest, New CFunc_ASinh, ETryOpenResult.NoReadableSession, tlTestL)
        TestFunctForTor(store, eiidTest, New CFunc_ACosh, ETryOpenResult.NoReadableSession, tlTestL)
        TestFunctForTor(store, eiidTest, New CFunc_Abs, ETryOpenResult.NoReadableSession, tlTestL)
        TestFunctForTor(store, eiidTest, New CFunc_Degrees, ETryOpenResult.NoReadableSession, tlTestL)
        TestFunctForTor(store, eiidTest, New CFunc_Radions, ETryOpenResult.NoReadableSession, tlTestL)
        TestFunctForTor(store, eiidTest, New CFunc_Exp, ETryOpenResult.NoReadableSession, tlTestL)
        TestFunctForTor(store, eiidTest, New CFunc_Factorial, ETryOpenResult.NoReadableSession, tlTestL)
        TestFunctForTor(store, eiidTest, New CFunc_Int, ETryOpenResult.NoReadableSession, tlTestL)
        TestFunctForTor(store, eiidTest, New CFunc_Truncate, ETryOpenResult.NoReadableSession, tlTestL)
        TestFunctForTor(store, eiidTest, New CFunc_Sign, ETryOpenResult.NoReadableSession, tlTestL)
        TestFunctForTor(store, eiidTest, New CFunc_IsPositive, ETryOpenResult.NoReadableSession, tlTestL)
        TestFunctForTor(store, eiidTest, New CFunc_SqrRoot, ETryOpenResult.NoReadableSession, tlTestL)
        TestFunctForTor(store, eiidTest, New CFunc_Ln, ETryOpenResult.NoReadableSession, tlTestL)
        TestFunctForTor(store, eiidTest, New CFunc_Log10, ETryOpenResult.NoReadableSession, tlTestL)
        TestFunctForTor(store, eiidTest, New CFunc_Unique, ETryOpenResult.NoReadableSession, tlTestL)
        TestFunctForTor(store, eiidTest, New CFunc_ToText, ETryOpenResult.NoReadableSession, tlTestL)
        TestFunctForTor(store, eiidTest, New CFunc_TextLen, ETryOpenResult.NoReadableSession, tlTestL)
        TestFunctForTor(store, eiidTest, New CFunc_ToUpper, ETryOpenResult.NoReadableSession, tlTestL)
        TestFunctForTor(store, eiidTest, New CFunc_ToLower, ETryOpenResult.NoReadableSession, tlTestL)
        TestFunctForTor(store, eiidTest, New CFunc_WeekDay, ETryOpenResult.NoReadableSession, tlTestL)
        TestFunctForTor(store, eiidTest, New CFunc_Date, ETryOpenResult.NoReadableSession, tlTestL)
        TestFunctForTor(store, eiidTest, New CFunc_Month, ETryOpenResult.NoReadableSession, tlTestL)
        TestFunctForTor(store, eiidTest, New CFunc_Year, ETryOpenResult.NoReadableSession, tlTestL)
        TestFunctForTor(store, eiidTest, New CFunc_MonthDay, ETryOpenResult.NoReadableSession, tlTestL)

        ' Two-argument functions get the unloadable term in both positions, and three-argument
        ' ones in all six orders. The session failure is therefore expected whichever argument is
        ' evaluated first.
        Test2ArgFunc(store, eiidTest, New CFunc_Left, tlTestL, tlN)
        Test2ArgFunc(store, eiidTest, New CFunc_Right, tlTestL, tlN)
        Test2ArgFunc(store, eiidTest, New CFunc_RoundUp, tlTestL, tlN)
        Test2ArgFunc(store, eiidTest, New CFunc_RoundDown, tlTestL, tlN)
        Test2ArgFunc(store, eiidTest, New CFunc_Mod, tlTestL, tlN)
        Test2ArgFunc(store, eiidTest, New CFunc_ATan2, tlTestL, tlN)
        Test2ArgFunc(store, eiidTest, New CFunc_Log, tlTestL, tlN)
        Test2ArgFunc(store, eiidTest, New CFunc_Contains, tlTestL, tlN)
        Test2ArgFunc(store, eiidTest, New CFunc_FormatNumber, tlTestL, tlN)
        Test2ArgFunc(store, eiidTest, New CFunc_FormatDateTime, tlTestL, tlN)
        Test2ArgFunc(store, eiidTest, New CFunc_FormatDuration, tlTestL, tlN)
        Test2ArgFunc(store, eiidTest, New CFunc_FormatFlag, tlTestL, tlN)
        Test2ArgFunc(store, eiidTest, New CFunc_Heigest, tlTestL, tlN)
        Test2ArgFunc(store, eiidTest, New CFunc_Lowest, tlTestL, tlN)

        Test3ArgFunc(store, eiidTest, New CFunc_Mid, tlTestL, tlN, tlN)
        Test3ArgFunc(store, eiidTest, New CFunc_If, tlTestL, tlN, tlN)

        Return csSyntax_general

    End Function

    ''' <summary>
    ''' Calls TestFunctForTor once for each of the six orderings of t1, t2 and t3. When two of the
    ''' arguments are the same term, some orderings repeat.
    ''' </summary>
    Private Sub Test3ArgFunc(ByVal store As Store.CStore, ByVal eiidTest As element.CEIID, ByVal f As CFunction, ByVal t1 As CTerm, ByVal t2 As CTerm, ByVal t3 As CTerm)

        TestFunctForTor(store, eiidTest, f, ETryOpenResult.NoReadableSession, t1, t2, t3)
        TestFunctForTor(store, eiidTest, f, ETryOpenResult.NoReadableSession, t3, t1, t2)
        TestFunctForTor(store, eiidTest, f, ETryOpenResult.NoReadableSession, t2, t3, t1)
        TestFunctForTor(store, eiidTest, f, ETryOpenResult.NoReadableSession, t3, t2, t1)
        TestFunctForTor(store, eiidTest, f, ETryOpenResult.NoReadableSession, t1, t3, t2)
        TestFunctForTor(store, eiidTest, f, ETryOpenResult.NoReadableSession, t2, t1, t3)

    End Sub
    ''' <summary>
    ''' Tries a two-argument function with its arguments in both orders.
    ''' </summary>
    Private Sub Test2ArgFunc(ByVal store As Store.CStore, ByVal eiidTest As element.CEIID, ByVal f As CFunction, ByVal t1 As CTerm, ByVal t2 As CTerm)

        TestFunctForTor(store, eiidTest, f, ETryOpenResult.NoReadableSession, t1, t2)
        TestFunctForTor(store, eiidTest, f, ETryOpenResult.NoReadableSession, t2, t1)

    End Sub

    ''' <summary>
    ''' Builds a function term from the non-Nothing arguments, taken in t1, t2, t3 order, and checks
    ''' its resolve status. A Nothing argument is skipped rather than passed, so supplying only t1
    ''' makes a one-argument call. The function's own argument count is not consulted here.
    ''' </summary>
    Private Sub TestFunctForTor(ByVal store As Store.CStore, ByVal eiidTest As element.CEIID, ByVal f As CFunction, ByVal tor As general.ETryOpenResult, Optional ByVal t1 As CTerm = Nothing, Optional ByVal t2 As CTerm = Nothing, Optional ByVal t3 As CTerm = Nothing)

        Dim aTerms As New Collection(Of CTerm)
        Dim tf As CTermFunction

        If Not t1 Is Nothing Then aTerms.Add(t1)
        If Not t2 Is Nothing Then aTerms.Add(t2)
        If Not t3 Is Nothing Then aTerms.Add(t3)

        tf = New CTermFunction(store, f, aTerms)
        TestForTor(store, eiidTest, tf, tor)

    End Sub

    Private Sub TestForTor(ByVal env As calc.IEnv, ByVal eiidTest As element.CEIID, ByVal t As calc.CTerm, ByVal torExpected As general.ETryOpenResult)

        Dim value As Object
        Dim sError As String
        Dim tor As general.ETryOpenResult

        sError = ""
        ' Resolves with eiidTest both as context and in the resolve helper, using cycle id 1 and
        ' CalcAndBind. Only the returned status is compared; value and sError are ignored.
        tor = t.Resolve_try(eiidTest, New calc.CResAssist(eiidTest), New calc.CUpdateArgs(1, calc.EUpdateFlags.CalcAndBind, Nothing), sError, value)
        gAssert(tor = torExpected, "")

    End Sub

    ''' <summary>
    ''' Resolves t with no context element and compares value.ToString with ExpectedResult.ToString,
    ''' treating Nothing on either side as an empty string. It also requires status OK and an empty
    ''' error, so it suits only terms that resolve without failing. eTest only supplies the object
    ''' context type for GetReturnType.
    ''' </summary>
    Private Sub TestTerm(ByVal env As calc.IEnv, ByVal t As calc.CTerm, ByVal ExpectedResult As Object, ByVal eTest As element.CElement)

        Dim value As Object
        Dim sError As String
        Dim tor As general.ETryOpenResult
        Dim sRes As String
        Dim sResult As String

        sError = ""
        tor = t.Resolve_try(Nothing, New calc.CResAssist(Nothing), New calc.CUpdateArgs(1, calc.EUpdateFlags.CalcAndBind, Nothing), sError, value)

        sResult = ""
        If Not value Is Nothing Then sResult = value.ToString
        sRes = ""
        If Not ExpectedResult Is Nothing Then sRes = ExpectedResult.ToString

        gAssert(tor = general.ETryOpenResult.OK, "")
        gAssert(sError = "", "")
        gAssert(sResult = sRes, "")

        ' The return type is computed with eTest's element type as context, but the result is not
        ' compared.
        t.GetReturnType(New calc.CDataType(calc.EDataType.Obj, eTest.p_Eiid.p_et.m_uid), "")

    End Sub

    ''' <summary>
    ''' Module constructor. It fills the type-to-syntax map and the type list in the shared index
    ''' order. Index 9 (none) maps to empty text, and index 10 (Nothing) maps to the keyword
    ''' nothing.
    ''' </summary>
    Sub New()

        m_zTypeSyntax.Add("2", calc.EDataType.Int.ToString)
        m_zTypeSyntax.Add("2.3", calc.EDataType.Float.ToString)
        m_zTypeSyntax.Add("true", calc.EDataType.Bool.ToString)
        m_zTypeSyntax.Add("#2/July/03#", calc.EDataType.D8.ToString)
        m_zTypeSyntax.Add("solo_test", calc.EDataType.Obj.ToString)
        m_zTypeSyntax.Add("solo_test2.CompRef_test", calc.EDataType.ObjCollection.ToString)
        m_zTypeSyntax.Add("""sam""", calc.EDataType.Str.ToString)
        m_zTypeSyntax.Add("CompRef_test2.Field_Int", calc.EDataType.ValueCollection.ToString)
        m_zTypeSyntax.Add("FromWeeks(1)", calc.EDataType.Duration.ToString)
        m_zTypeSyntax.Add("", calc.EDataType.none.ToString)
        m_zTypeSyntax.Add("nothing", calc.EDataType.Nothing.ToString)

        m_aTestTypes(0) = calc.EDataType.Int
        m_aTestTypes(1) = calc.EDataType.Float
        m_aTestTypes(2) = calc.EDataType.Bool
        m_aTestTypes(3) = calc.EDataType.D8
        m_aTestTypes(4) = calc.EDataType.Obj
        m_aTestTypes(5) = calc.EDataType.ObjCollection
        m_aTestTypes(6) = calc.EDataType.Str
        m_aTestTypes(7) = calc.EDataType.ValueCollection
        m_aTestTypes(8) = calc.EDataType.Duration
        m_aTestTypes(9) = calc.EDataType.none
        m_aTestTypes(10) = calc.EDataType.Nothing

    End Sub

    ''' <summary>
    ''' Builds one term per sample type, at the same index as m_aTestTypes. In order: 5, 5.5, True,
    ''' 2 July 2003, the solo_test2 field (Obj), the CompRef_test2 collection (ObjCollection),
    ''' "sam", Field_Float over CompRef_test2 (ValueCollection), 2 minutes, a CTermTest_Fail set to
    ''' OK (none), and a literal with no value (Nothing). Field definitions are looked up by name,
    ''' so etTest and etTest2 must be TermTest and TermTest2.
    ''' </summary>
    Friend Sub InitTestArray(ByVal env As calc.IEnv, ByVal etTest As element.CElementType, ByVal etTest2 As element.CElementType)

        Dim dfl As calc.CFlatListDef
        Dim iEnumKey As Int32
        Dim sEnumKey As String

        iEnumKey = 0
        sEnumKey = ""
        env.GetEnumRefFromEnumKey_try_tr("EnumOne", "Two", iEnumKey, sEnumKey)

        m_aTestTerms(0) = New calc.CTermLiteral(env, 5)
        m_aTestTerms(1) = New calc.CTermLiteral(env, 5.5)
        m_aTestTerms(2) = New calc.CTermLiteral(env, True)
        m_aTestTerms(3) = New calc.CTermLiteral(env, CDate("#2/July/03 0:0:0#"))
        ' These dot fields are built from a type uid and a field id only, with no source term. The
        ' sweeps resolve them with eSoloOne as context, which is where expected values such as 10
        ' rows for the ObjCollection sample come from.
        m_aTestTerms(4) = New calc.CTermDotField(env, etTest.m_uid, etTest.p_FieldDef("solo_test2").m_fid)
        m_aTestTerms(5) = New calc.CTermDotField(env, etTest.m_uid, etTest.p_FieldDef("CompRef_test2").m_fid)
        m_aTestTerms(6) = New calc.CTermLiteral(env, "sam")

        dfl = New calc.CFlatListDef(env, etTest.m_uid)
        dfl.AddField(etTest.p_FieldDef("CompRef_test2").m_fid)
        dfl.AddField(etTest2.p_FieldDef("Field_Float").m_fid)
        m_aTestTerms(7) = New calc.CTermDotFlatList(env, dfl)
        m_aTestTerms(8) = New calc.CTermLiteral(env, TimeSpan.FromMinutes(2))
        m_aTestTerms(9) = New calc.CTermTest_Fail(env, general.ETryOpenResult.OK)
        ' A literal built with no value is the Nothing-type sample. Under Add, Int plus it is
        ' expected to give 5.0, and Duration plus it "2 Minutes".
        m_aTestTerms(10) = New calc.CTermLiteral(env)

    End Sub

    ''' <summary>
    ''' Whether the text form of a function call is expected to parse. AddExpOk turns it into
    ''' CDtExpected.m_bParseOK.
    ''' </summary>
    Public Enum EParseOK
        Yes
        No
    End Enum

    ''' <summary>
    ''' Resolves t with eContext as context, cycle 3 and OpAlloc_Calc_Bind. The asserts before the
    ''' If run on every call, so a type pair outside the OK set must also resolve with status OK and
    ''' an empty error. bCorrect only repeats those same asserts.
    ''' </summary>
    Friend Sub CheckTermResolution(ByVal t As calc.CTerm, ByVal eContext As element.CElement, ByVal bCorrect As Boolean)

        Dim value As Object
        Dim sError As String
        Dim tor As general.ETryOpenResult

        sError = ""
        tor = ETryOpenResult.OK
        sError = ""
        tor = t.Resolve_try(eContext.p_Eiid, New calc.CResAssist(eContext.p_Eiid), New calc.CUpdateArgs(3, calc.EUpdateFlags.OpAlloc_Calc_Bind, Nothing), sError, value)
        gAssert(tor = general.ETryOpenResult.OK, "")
        gAssert(sError = "", "")
        If bCorrect Then
            gAssert(tor = general.ETryOpenResult.OK, "")
            gAssert(sError = "", "")
        End If

    End Sub

    Friend Const k_sCheckStateType_Syntax_Operators As String = "SyntacCheckState_Operators"
    ''' <summary>
    ''' Tries all 11 × 11 = 121 ordered sample-type pairs for one operator. For each pair without
    ''' none, it parses text built from m_zTypeSyntax and expects success exactly when the key, such
    ''' as "Int Float", is in zTypePairs_OK; allowed pairs also get their parsed return type
    ''' checked. Every pair additionally resolves a CTermCalc built from m_aTestTerms. When
    ''' zExpRight is given, each left type's required right-hand type is compared with the union
    ''' recorded there. Failure lines go to cs.
    ''' </summary>
    Friend Sub CheckOpTypeCompliance(ByVal store As Store.CStore, ByVal eContext As element.CElement, ByVal op As calc.EMathsOp,
                                     ByVal zTypePairs_OK As Collection, ByVal cs As TestScript.CCheckState,
                                     Optional ByVal zExpRight As Collection = Nothing)

        Dim bOK As Boolean
        Dim zOutput As New Collection
        ' col of log strings for test failures.
        Dim zOutputFails As New Collection
        Dim dtExpT As calc.CDataType
        Dim dt1 As calc.EDataType
        Dim dt2 As calc.EDataType
        Dim dtExpected As calc.EDataType
        Dim eTest As element.CElementType
        Dim i1 As Int32
        Dim i2 As Int32
        Dim sKey As String
        Dim s As String

        sKey = ""
        eTest = eContext.p_et

        For i1 = 0 To m_aTestTypes.Length - 1

            For i2 = 0 To m_aTestTypes.Length - 1

                dt1 = m_aTestTypes(i1)
                dt2 = m_aTestTypes(i2)
                ' Keys are EDataType names joined by one space, the same format that AddTypedOk
                ' and AddOk write.
                sKey = dt1.ToString & " " & dt2.ToString
                bOK = zTypePairs_OK.Contains(sKey)

                If dt1 <> calc.EDataType.none And dt2 <> calc.EDataType.none And
                    dt1 <> calc.EDataType.Any And dt2 <> calc.EDataType.Any Then


                    ' Example: Int and Float under Add give the text "2", then the operator's
                    ' display form, then "2.3", joined by spaces.
                    s = CStr(m_zTypeSyntax.Item(dt1.ToString)) & " " & calc.modCalcNames.p_OpDisplay(op) & " " & CStr(m_zTypeSyntax.Item(dt2.ToString))

                    ' dtExpected changes only for allowed pairs. For a refused pair it keeps its
                    ' previous value, which CheckLine_One ignores when bExpected is False.
                    If bOK Then
                        dtExpected = CType(zTypePairs_OK.Item(sKey), CDtExpected).m_dt
                    End If

                    ' The empty zOutput is passed as the named-term list, and zOutputFails
                    ' receives the log lines.
                    CheckLine_One(store, s, eTest, zOutput, bOK, zOutputFails, dtExpected)

                End If

                ' new term stuff
                Dim term As New calc.CTermCalc(store, m_aTestTerms(i1), op, m_aTestTerms(i2))
                ' Term resolution runs for every pair, including those with none, which have no
                ' text form.
                CheckTermResolution(term, eContext, bOK)

            Next i2

            ' Checked once per left type, after the inner loop. For Add, AddTypedOk recorded Int
            ' with rights Int and Float, so zExpRight("Int") is Int Or Float. The required type
            ' for Int under Add, with its Select flag cleared, must equal that union.
            If Not zExpRight Is Nothing And
                dt1 <> calc.EDataType.none And
                dt1 <> calc.EDataType.Any Then

                If zExpRight.Contains(dt1.ToString) Then
                    dtExpT = modCalc.g_CalcSngtn.GetReqDtForOp(store, New calc.CDataType(dt1, 1), op)
                    gAssert(Not dtExpT Is Nothing, "")
                    dt2 = CType(zExpRight.Item(dt1.ToString), EDataType)
                    gAssert((dtExpT.m_dt And (Not EDataType.Select)) = dt2, "")
                Else
                    dtExpT = modCalc.g_CalcSngtn.GetReqDtForOp(store, New calc.CDataType(dt1, 1), op)
                    dtExpT.m_dt = EDataType.none
                End If
            End If

        Next

        ' Moves the failure lines into cs as sub-states and replaces zOutputFails with a fresh
        ' empty collection.
        PutOutputToCheckstateAndClear(zOutputFails, cs)

    End Sub

    ''' <summary>
    ''' Evaluates one operator over every sample type pair except those with none. Instead of
    ''' parsing text, it swaps the inner terms of two CTermTest wrappers under one CTermCalc. Every
    ''' pair must resolve OK with no error, and pairs in zTypePairs_OK must also pass
    ''' IsExpectedValueOk. This is where the Nothing pairs, added after CheckOpTypeCompliance, get
    ''' checked; for example, Int minus Nothing should give 5.0 and Nothing minus Int -5.0.
    ''' </summary>
    Friend Sub CheckOpReturnValues(ByVal store As Store.CStore, ByVal eContext As element.CElement, ByVal op As calc.EMathsOp,
                                   ByVal zTypePairs_OK As Collection)

        Dim bOK As Boolean
        Dim dtExp As calc.EDataType
        Dim dt1 As calc.EDataType
        Dim dt2 As calc.EDataType
        Dim eTest As element.CElementType
        Dim i1 As Int32
        Dim i2 As Int32
        Dim sKey As String
        Dim ctTerm1 As calc.CTermTest
        Dim ctTerm2 As calc.CTermTest
        Dim ctc As calc.CTermCalc
        Dim sError As String
        Dim tor As general.ETryOpenResult
        Dim value As Object
        Dim zOutputFails As New Collection
        Dim zOutput As New Collection

        sKey = ""
        eTest = eContext.p_et

        ctTerm1 = New calc.CTermTest(store)
        ctTerm2 = New calc.CTermTest(store)
        ' One calc term serves the whole sweep. Only ctTerm1.m_term and ctTerm2.m_term change per
        ' pair, and no parsing is involved.
        ctc = New calc.CTermCalc(store, ctTerm1, op, ctTerm2)

        sError = ""
        tor = ETryOpenResult.OK

        For i1 = 0 To m_aTestTypes.Length - 1

            For i2 = 0 To m_aTestTypes.Length - 1

                dt1 = m_aTestTypes(i1)
                dt2 = m_aTestTypes(i2)
                sKey = dt1.ToString & " " & dt2.ToString
                bOK = zTypePairs_OK.Contains(sKey)

                If dt1 <> calc.EDataType.none And dt2 <> calc.EDataType.none And
                    dt1 <> calc.EDataType.Any And dt2 <> calc.EDataType.Any Then

                    If bOK Then
                        dtExp = CType(zTypePairs_OK.Item(sKey), CDtExpected).m_dt
                    End If

                    ctTerm1.m_term = m_aTestTerms(i1)
                    ctTerm2.m_term = m_aTestTerms(i2)

                    sError = ""
                    value = Nothing
                    ' value is reset before each resolve, so a result left over from the previous
                    ' pair cannot be compared by mistake.
                    tor = ctc.Resolve_try(eContext.p_Eiid, New calc.CResAssist(eContext.p_Eiid), New calc.CUpdateArgs(1, calc.EUpdateFlags.CalcAndBind, Nothing), sError, value)

                    gAssert(sError = "", "")
                    gAssert(tor = general.ETryOpenResult.OK, "")

                    If bOK Then
                        gAssert(CType(zTypePairs_OK.Item(sKey), CDtExpected).IsExpectedValueOk(store, value), "")
                    End If

                End If

            Next i2

        Next i1

    End Sub

    ''' <summary>
    ''' Stores an expectation keyed by one type name, for one-argument function sweeps. EParseOK.No
    ''' marks a combination whose text form must be rejected, although the term built straight from
    ''' m_aTestTerms must still resolve to ExpectedValue. For example, GetMonth(nothing) must not
    ''' parse but must still resolve to Float 0.
    ''' </summary>
    Private Sub AddExpOk(ByVal dtLeft As calc.EDataType,
                         ByVal zOK As Collection,
                         ByVal dtExpected As calc.EDataType,
                         ByVal ExpectedValue As Object,
                         ByVal ParseOK As modCalcTest.EParseOK)

        Dim d As CDtExpected

        d = New CDtExpected(dtExpected, ExpectedValue)
        ' VB reads the first = as an assignment and the second as a comparison, so m_bParseOK
        ' becomes True only for EParseOK.Yes.
        d.m_bParseOK = ParseOK = EParseOK.Yes
        ' Collection.Add raises an error on a key already present, so each key may be added only
        ' once per collection.
        zOK.Add(d, dtLeft.ToString)

    End Sub
    ''' <summary>
    ''' Two-type key form, such as "Str Int". The order of the types is part of the key.
    ''' </summary>
    Private Sub AddExpOk(ByVal dtLeft As calc.EDataType,
                         ByVal dtRight As calc.EDataType,
                         ByVal zOK As Collection,
                         ByVal dtExpected As calc.EDataType,
                         ByVal ExpectedValue As Object,
                         ByVal ParseOK As modCalcTest.EParseOK)

        Dim d As CDtExpected

        d = New CDtExpected(dtExpected, ExpectedValue)
        d.m_bParseOK = ParseOK = EParseOK.Yes
        zOK.Add(d, dtLeft.ToString & " " & dtRight.ToString)

    End Sub
    Private Sub AddExpOk_NothingPair(ByVal zOK As Collection,
                                 ByVal dtLeft As calc.EDataType,
                                 ByVal dtExpected As calc.EDataType,
                                 ByVal ExpectedValue As Object,
                                 ByVal ExpectedValue2 As Object,
                                 ByVal ParseOK As modCalcTest.EParseOK)

        AddExpOk(dtLeft, calc.EDataType.Nothing, zOK, dtExpected, ExpectedValue, ParseOK)
        AddExpOk(calc.EDataType.Nothing, dtLeft, zOK, dtExpected, ExpectedValue2, ParseOK)

    End Sub

    ''' <summary>
    ''' Three-type key form, used for the Mid and If sweeps.
    ''' </summary>
    Private Sub AddExpOk(ByVal dtLeft As calc.EDataType,
                         ByVal dtRight As calc.EDataType,
                         ByVal dtThree As calc.EDataType,
                         ByVal zOK As Collection,
                         ByVal dtExpected As calc.EDataType,
                         ByVal ExpectedValue As Object,
                         ByVal ParseOK As modCalcTest.EParseOK)


        Dim d As CDtExpected

        d = New CDtExpected(dtExpected, ExpectedValue)
        d.m_bParseOK = ParseOK = EParseOK.Yes
        zOK.Add(d, dtLeft.ToString & " " & dtRight.ToString & " " & dtThree.ToString)

    End Sub

    ''' <summary>
    ''' Stores a CDtExpected built from none alone and leaves m_bParseOK as that class sets it.
    ''' AddExpOk is the variant that sets the parse flag and the value explicitly.
    ''' </summary>
    Private Sub AddOk(ByVal zOK As Collection, ByVal dtLeft As calc.EDataType)
        zOK.Add(New CDtExpected(calc.EDataType.none), dtLeft.ToString)
    End Sub
    Private Sub AddOk(ByVal zOK As Collection, ByVal dtLeft As calc.EDataType, ByVal dtRight As calc.EDataType)
        zOK.Add(New CDtExpected(calc.EDataType.none), dtLeft.ToString & " " & dtRight.ToString)
    End Sub

    Private Sub AddOk(ByVal zOK As Collection, ByVal dtLeft As calc.EDataType, ByVal dtRight As calc.EDataType, ByVal dtThree As calc.EDataType)
        zOK.Add(New CDtExpected(calc.EDataType.none), dtLeft.ToString & " " & dtRight.ToString & " " & dtThree.ToString)
    End Sub

    ''' <summary>
    ''' Records an allowed operand pair and ORs dtRight into zExp under the left type's name,
    ''' building for each left type the set of accepted right types. Example: adding Int-Int and
    ''' then Int-Float leaves zExp("Int") = Int Or Float. An item of a VB Collection cannot be
    ''' replaced in place, hence the remove-then-add.
    ''' </summary>
    Private Sub AddTypedOk(ByVal zOK As Collection, ByVal zExp As Collection, ByVal dtLeft As calc.EDataType, ByVal dtRight As calc.EDataType, ByVal dtExpected As calc.EDataType)

        Dim i As EDataType
        Dim sKey As String

        zOK.Add(New CDtExpected(dtExpected), dtLeft.ToString & " " & dtRight.ToString)

        sKey = dtLeft.ToString
        If zExp.Contains(sKey) Then
            i = CType(zExp.Item(sKey), EDataType)
            zExp.Remove(sKey)
            zExp.Add(i Or dtRight, sKey)
        Else
            zExp.Add(dtRight, sKey)
        End If

    End Sub

    ''' <summary>
    ''' Adds the pair with dt on the left and Nothing on the right, expecting ev1, then the mirrored
    ''' pair, expecting ev2. The builders call this after CheckOpTypeCompliance, so these pairs
    ''' affect only CheckOpReturnValues. The Nothing rights they fold into zExp are not compared.
    ''' </summary>
    Private Sub AddTypedOk_NothingPairs(ByVal zOK As Collection, ByVal zExp As Collection, ByVal dt As calc.EDataType, ByVal dtExpected As calc.EDataType,
                                            ByVal ev1 As Object, ByVal ev2 As Object)

        AddTypedOk(zOK, zExp, dt, calc.EDataType.Nothing, dtExpected, ev1)
        AddTypedOk(zOK, zExp, calc.EDataType.Nothing, dt, dtExpected, ev2)

    End Sub

    Private Sub AddTypedOk(ByVal zOK As Collection, ByVal zExp As Collection, ByVal dtLeft As calc.EDataType, ByVal dtRight As calc.EDataType, ByVal dtExpected As calc.EDataType, ByVal ExpectedValue As Object)

        Dim i As calc.EDataType
        Dim sKey As String

        zOK.Add(New CDtExpected(dtExpected, ExpectedValue), dtLeft.ToString & " " & dtRight.ToString)

        sKey = dtLeft.ToString
        If zExp.Contains(sKey) Then
            i = CType(zExp.Item(sKey), calc.EDataType)
            zExp.Remove(sKey)
            zExp.Add(i Or dtRight, sKey)
        Else
            zExp.Add(dtRight, sKey)
        End If

    End Sub

    ''' <summary>
    ''' Takes zOutput ByRef, so after each line is added to cs as a sub-state, the caller's variable
    ''' is replaced with a fresh collection.
    ''' </summary>
    Private Sub PutOutputToCheckstateAndClear(ByRef zOutput As Collection, ByVal cs As TestScript.CCheckState)

        Dim s As String

        For Each s In zOutput
            cs.AddSubState(s, 0)
        Next s
        zOutput = New Collection

    End Sub
    Friend Const k_sCheckStateType_Syntax_functions As String = "SyntacCheckState_functions"

    Public Enum ECheckDirectTermResult
        Yes
        No
    End Enum

    ''' <summary>
    ''' Checks the built-in functions. First, individual expressions with expected values go through
    ''' CheckTerm. Then each function gets an argument-type sweep through
    ''' CheckFunctionArgTypeCompliance with its own expectation collection. It opens and ends its
    ''' own read session and opens the UserElements list before taking eSoloOne. InitTestArray must
    ''' run before the sweeps, which read m_aTestTerms. The returned check state holds the CheckTerm
    ''' log lines.
    ''' </summary>
    Friend Function MakeSyntaxCheckState_functions(ByVal store As Store.CStore) As TestScript.CCheckState

        Dim etSolo1 As element.CElementType
        Dim etSolo2 As element.CElementType
        Dim dd As element.CDataDictionary
        Dim db As element.CDataBase
        Dim eSoloOne As element.CElement
        Dim iSessionToken As Int32
        Dim tor As general.ETryOpenResult
        Dim zTerms As Collection
        Dim zOutput As Collection

        Dim csSyntax_functionTorT As New TestScript.CCheckState("Syntax operators.", Nothing)


        etSolo1 = store.m_dbs.GetElememtType("TermTest")
        etSolo2 = store.m_dbs.GetElememtType("TermTest2")

        iSessionToken = store.m_dbs.StartReadSessionNow()
        gAssert(modSession.idSessionToEor(iSessionToken) = EOpenResult.OK, "")
        ' open test obj list.
        tor = store.p_eUserObjectRoot.p_field(k_sField_RootField).EnsureOpen_try(True)
        ' The UserElements list is opened before p_Child_Unsafe takes child 0 from it.
        gAssert(tor = ETryOpenResult.OK, "")
        eSoloOne = store.p_eUserObjectRoot.p_Child_Unsafe(k_sField_RootField, 0)
        gAssert(Not eSoloOne Is Nothing, "")

        db = store.m_dbs
        dd = db.m_DataDictionary

        ' parsing tests
        zTerms = MakeNamedTermList(store)
        zOutput = New Collection

        ' Fills m_aTestTerms for the argument sweeps further down.
        InitTestArray(store, etSolo1, etSolo2)

        ' returns results as Terms
        CheckTerm(store, "Not(4=4)", eSoloOne, False, zOutput)
        CheckTerm(store, "Not(2=3)", eSoloOne, True, zOutput)
        ' Expected values are compared as text. A number here must equal the runtime's default
        ' ToString of the Double, not merely be close to it.
        CheckTerm(store, "Pi", eSoloOne, 3.14159265358979, zOutput)
        CheckTerm(store, "Sin(Pi/3)", eSoloOne, 0.8660254037844382, zOutput)
        CheckTerm(store, "Cos(Pi/3)", eSoloOne, 0.5000000000000009, zOutput)
        CheckTerm(store, "Tan(Pi/3)", eSoloOne, 1.7320508075688732, zOutput)
        CheckTerm(store, "Asin(Sin(Pi/3)) =(Pi/3) ", eSoloOne, True, zOutput)
        CheckTerm(store, "Acos(cos(Pi/3)) =(Pi/3) ", eSoloOne, True, zOutput)
        CheckTerm(store, "atan2(2,1) ", eSoloOne, 1.1071487177940904, zOutput)
        CheckTerm(store, "atan2(10*sin(1),10*cos(1)) ", eSoloOne, 1.0, zOutput)
        CheckTerm(store, " (2 * sinh(Pi/3) * cosh(Pi/3))", eSoloOne, 3.998691342799813, zOutput)
        CheckTerm(store, " sinh(2 * Pi/3)", eSoloOne, 3.9986913427998134, zOutput)
        CheckTerm(store, " asinh(1.2493670505239736)", eSoloOne, 1.0471975511965945, zOutput)
        CheckTerm(store, " cosh(Pi/3)", eSoloOne, 1.600286857702385, zOutput)
        CheckTerm(store, " acosh(1.600286857702385)", eSoloOne, 1.0471975511965945, zOutput)
        CheckTerm(store, " tanh(Pi/3)", eSoloOne, 0.7807144353592673, zOutput)
        CheckTerm(store, " atanh(0.78071443535926732)", eSoloOne, 1.047197551196596, zOutput)
        CheckTerm(store, "((tanh(1) + tanh(2)) /  (1 + ( tanh(1) * tanh(2) )) )  ", eSoloOne, 0.9950547536867304, zOutput)
        CheckTerm(store, " tanh(1 + 2) ", eSoloOne, 0.9950547536867305, zOutput)
        CheckTerm(store, "((tanh(1) + tanh(2)) /  (1 + ( tanh(1) * tanh(2) )) )  ", eSoloOne, 0.9950547536867304, zOutput)

        ' deg(2*pi) = 360 and rad(180) = pi, with the sign carried through in the negative cases.
        CheckTerm(store, "deg(2*pi)", eSoloOne, 360, zOutput)
        CheckTerm(store, "rad(180)", eSoloOne, 3.14159265358979, zOutput)
        CheckTerm(store, "deg(-2*pi)", eSoloOne, -360, zOutput)
        CheckTerm(store, "rad(-180)", eSoloOne, -3.14159265358979, zOutput)
        CheckTerm(store, "abs(5)", eSoloOne, 5.0, zOutput)
        CheckTerm(store, "abs(-5)", eSoloOne, 5.0, zOutput)
        CheckTerm(store, "abs(-5.2)", eSoloOne, 5.2, zOutput)
        CheckTerm(store, "sqrt(4)", eSoloOne, 2.0, zOutput)
        ' Passing Nothing as the expected result makes CheckTerm skip every value comparison for
        ' this line. Only parsing is required.
        CheckTerm(store, "sqrt(-4)", eSoloOne, Nothing, zOutput)
        CheckTerm(store, "factorial(2)", eSoloOne, 2.0, zOutput)
        CheckTerm(store, "factorial(3)", eSoloOne, 6.0, zOutput)
        CheckTerm(store, "factorial(-3)", eSoloOne, -6.0, zOutput)
        CheckTerm(store, "exp(2)", eSoloOne, 7.3890560989306495, zOutput)
        CheckTerm(store, "e", eSoloOne, 2.71828182845905, zOutput)

        ' The expectations round to a multiple of the second argument, upward for roundup and
        ' downward for rounddown. So roundup(7,5) = 10, rounddown(7,5) = 5, roundup(-2.6,2.5) =
        ' -2.5 and rounddown(-1.5,2.5) = -2.5.
        CheckTerm(store, "roundup(7,5)", eSoloOne, 10.0, zOutput)
        CheckTerm(store, "roundup(-2.5,5)", eSoloOne, 0.0, zOutput)
        CheckTerm(store, "roundup(-2.5,2.5)", eSoloOne, -2.5, zOutput)
        CheckTerm(store, "roundup(-2.6,2.5)", eSoloOne, -2.5, zOutput)
        CheckTerm(store, "roundup(2.6,2.5)", eSoloOne, 5.0, zOutput)
        CheckTerm(store, "rounddown(7,5)", eSoloOne, 5.0, zOutput)
        CheckTerm(store, "rounddown(2.5,5)", eSoloOne, 0.0, zOutput)
        CheckTerm(store, "rounddown(-2.5,5)", eSoloOne, -5.0, zOutput)
        CheckTerm(store, "rounddown(-2.5,2.5)", eSoloOne, -2.5, zOutput)
        CheckTerm(store, "rounddown(-1.5,2.5)", eSoloOne, -2.5, zOutput)

        CheckTerm(store, "int(3.5)", eSoloOne, CDbl(Int(3.5)), zOutput)
        CheckTerm(store, "int(-2.5)", eSoloOne, CDbl(Int(-2.5)), zOutput)
        CheckTerm(store, "truncate(-2.5)", eSoloOne, CDbl(System.Math.Truncate(-2.5)), zOutput)
        CheckTerm(store, "truncate(1.5)", eSoloOne, CDbl(System.Math.Truncate(1.5)), zOutput)

        ' In these expectations, mod keeps the sign of the first argument: -7 mod 5 = -2.
        CheckTerm(store, "mod( 7,5)", eSoloOne, 2.0, zOutput)
        CheckTerm(store, "mod( -7,5)", eSoloOne, -2.0, zOutput)

        ' sign is expected to give 0 for a negative number and 1 for zero or a positive one.
        ' IsPositive counts 0 as positive.
        CheckTerm(store, "sign( -7.5)", eSoloOne, 0.0, zOutput)
        CheckTerm(store, "sign( 3)", eSoloOne, 1.0, zOutput)
        CheckTerm(store, "sign( 0)", eSoloOne, 1.0, zOutput)

        CheckTerm(store, "IsPositive( 0)", eSoloOne, True, zOutput)
        CheckTerm(store, "IsPositive( -1)", eSoloOne, False, zOutput)
        CheckTerm(store, "IsPositive( 1)", eSoloOne, True, zOutput)

        CheckTerm(store, "ln(45)", eSoloOne, CDbl(System.Math.Log(45)), zOutput)
        CheckTerm(store, "log(45,5)", eSoloOne, CDbl(System.Math.Log(45, 5)), zOutput)
        CheckTerm(store, "log10(45)", eSoloOne, CDbl(System.Math.Log10(45)), zOutput)

        ' Durations are compared through TimeSpan.ToString, so one day prints as 1.00:00:00 and
        ' three seconds as 00:00:03.
        CheckTerm(store, "Fromdays(1)", eSoloOne, "1.00:00:00", zOutput)
        CheckTerm(store, "Fromdays(-1)", eSoloOne, "-1.00:00:00", zOutput)
        CheckTerm(store, "Fromweeks(2)", eSoloOne, "14.00:00:00", zOutput)
        CheckTerm(store, "FromSeconds(3)", eSoloOne, "00:00:03", zOutput)
        CheckTerm(store, "FromMinutes(4)", eSoloOne, "00:04:00", zOutput)

        ' Field_Time holds ticks (see SetElementfields). The mean is 129600 / 10 = 12960, and the
        ' median of the ten sorted values is (10800 + 14400) / 2 = 12600.
        CheckTerm(store, "Mean(CompRef_test2.Field_Time)", eSoloOne, New TimeSpan(12960), zOutput)
        CheckTerm(store, "Highest(CompRef_test2.Field_Time)", eSoloOne, New TimeSpan(28800), zOutput)
        CheckTerm(store, "Lowest(CompRef_test2.Field_Time)", eSoloOne, New TimeSpan(0), zOutput)
        CheckTerm(store, "Median(CompRef_test2.Field_Time)", eSoloOne, New TimeSpan(12600), zOutput)
        CheckTerm(store, "Count(CompRef_test2.Field_Time)", eSoloOne, 10.0, zOutput)

        ' Date expectations are written day first; in 6/12/2001, 12 is the month. This block
        ' therefore assumes a day-first culture, both for CDate and for the value's ToString.
        CheckTerm(store, "Mean(CompRef_test2.Field_date)", eSoloOne, CDate("#6/12/2001 4:48:00 PM#"), zOutput)
        CheckTerm(store, "Highest(CompRef_test2.Field_date)", eSoloOne, CDate("20/12/2010"), zOutput)
        CheckTerm(store, "Lowest(CompRef_test2.Field_date)", eSoloOne, CDate("1/12/2000"), zOutput)
        CheckTerm(store, "Median(CompRef_test2.Field_date)", eSoloOne, CDate("#5/12/2000 12:00:00 PM#"), zOutput)
        CheckTerm(store, "Count(CompRef_test2.Field_date)", eSoloOne, 10.0, zOutput)
        CheckTerm(store, "Rms(CompRef_test2.Field_date)", eSoloOne, CDate("#7/12/2001 12:40:17 PM#"), zOutput)

        ' Dates can be averaged, ranked and counted, but summing them is expected to be rejected.
        CheckLine_One(store, "Sum(CompRef_test2.Field_date)", etSolo1, zTerms, False, zOutput)

        ' Field_Float over eSoloOne's ten rows is 0.0 plus 1.1 to 1.9. That sums to 13.5, with
        ' mean 1.35 and median (1.4 + 1.5) / 2 = 1.45.
        CheckTerm(store, "Mean(CompRef_test2.Field_Float)", eSoloOne, 1.35, zOutput)
        CheckTerm(store, "Highest(CompRef_test2.Field_Float)", eSoloOne, 1.9, zOutput)
        CheckTerm(store, "Lowest(CompRef_test2.Field_Float)", eSoloOne, 0.0, zOutput)
        CheckTerm(store, "Median(CompRef_test2.Field_Float)", eSoloOne, 1.45, zOutput)
        CheckTerm(store, "Rms(CompRef_test2.Field_Float)", eSoloOne, 1.4439529078193651, zOutput)
        CheckTerm(store, "Sum(CompRef_test2.Field_Float)", eSoloOne, 13.5, zOutput)
        CheckTerm(store, "Count(CompRef_test2.Field_Float)", eSoloOne, 10.0, zOutput)

        ' If needs compatible branch types. An Int with a Float is accepted, but an Int with a
        ' date is expected to fail.
        CheckLine_One(store, "If(false,int(2),2.3)", etSolo1, zTerms, True, zOutput)
        CheckLine_One(store, "If(false,2,#Jan/1/2003#)", etSolo1, zTerms, False, zOutput)

        CheckTerm(store, "If(false,""True"",""False"")", eSoloOne, "False", zOutput)
        CheckTerm(store, "If(true,""True"",""False"")", eSoloOne, "True", zOutput)

        CheckTerm(store, "now() = now()", eSoloOne, "True", zOutput)
        CheckTerm(store, "now() > #6/12/2005#", eSoloOne, "True", zOutput)

        ' Unique drops the duplicates created by adding the collection to itself, leaving 10 rows.
        ' Filtering with false leaves 0.
        CheckTerm(store, "Unique(CompRef_test2 + CompRef_test2)", eSoloOne, "List of 10 'TermTest2' rows.", zOutput)
        CheckTerm(store, "Unique(CompRef_test2)", eSoloOne, "List of 10 'TermTest2' rows.", zOutput)
        CheckTerm(store, "Unique(Filter(CompRef_test2 , false))", eSoloOne, "List of 0 'TermTest2' rows.", zOutput)
        ' eSoloOne's AgrRef is e8, one of its CompRef_test2 rows, so Contains is true. solo_test2
        ' is a separate child and not in that list.
        CheckTerm(store, "Contains(CompRef_test2 , AgrRef ) ", eSoloOne, True, zOutput)
        CheckTerm(store, "Contains(CompRef_test2 , solo_test2) ", eSoloOne, False, zOutput)

        ' Among solo_test.CompRef_test2, the lowest Field_Float, 0.0, is on the row with Field_Str
        ' "4", and the highest, 1.9, on "7". On an empty filtered list there is no member, and the
        ' field text is empty.
        CheckTerm(store, "MemberLowest(solo_test.CompRef_test2 , Field_Float ).field_str", eSoloOne, "4", zOutput)
        CheckTerm(store, "MemberHighest(solo_test.CompRef_test2 , Field_Float ).field_str", eSoloOne, "7", zOutput)
        CheckTerm(store, "MemberLowest(Filter(solo_test.CompRef_test2,false) , Field_Float ).field_str", eSoloOne, "", zOutput)
        CheckTerm(store, "MemberHighest(Filter(solo_test.CompRef_test2,false) , Field_Float ).field_str", eSoloOne, "", zOutput)

        ' Quoted parts of the .NET custom format are copied literally, and 000.000 pads to three
        ' digits on each side, so 12 becomes pre012.000post.
        CheckTerm(store, "FormatNumber(12,""'pre'000.000'post'"")", eSoloOne, "pre012.000post", zOutput)
        CheckTerm(store, "FormatDatetime(#4 June 1094#, ""ddMMMyyyy"" )", eSoloOne, "04Jun1094", zOutput)
        CheckTerm(store, "FormatDuration(fromweeks(1), ""d"" )", eSoloOne, "7 Days", zOutput)
        CheckTerm(store, "FormatFLAG(true, ""YES No"" )", eSoloOne, "YES", zOutput)

        CheckTerm(store, "ToText(10)", eSoloOne, "10", zOutput)
        CheckTerm(store, "ToText(#3/June/06#)", eSoloOne, "03/06/2006", zOutput)
        CheckTerm(store, "ToText(fromdays(1))", eSoloOne, "1 Day", zOutput)
        CheckTerm(store, "ToText(true)", eSoloOne, "TRUE", zOutput)
        CheckTerm(store, "ToText(CompRef_test2)", eSoloOne, "List of 10 'TermTest2' rows.", zOutput)
        CheckTerm(store, "ToText(solo_test)", eSoloOne, "TermTest.11", zOutput)
        ' An enum value is written as [enum type, key].
        CheckTerm(store, "ToText([EnumTwo,Two])", eSoloOne, "Two", zOutput)
        CheckTerm(store, "ToText(""Sam"")", eSoloOne, "Sam", zOutput)
        CheckTerm(store, "ToText(CompRef_test2.Field_Float)", eSoloOne, "List of 10 numbers", zOutput)
        CheckTerm(store, "ToText(CompRef_test2.Field_Date)", eSoloOne, "List of 10 dates", zOutput)
        CheckTerm(store, "ToText(CompRef_test2.Field_Time)", eSoloOne, "List of 10 durations", zOutput)

        ' Left and Right clamp the count. A count past the end returns the whole text, and 0 or a
        ' negative count returns an empty string.
        CheckTerm(store, "Left(""LeftRight"",4)", eSoloOne, "Left", zOutput)
        CheckTerm(store, "Left(""LeftRight"",40)", eSoloOne, "LeftRight", zOutput)
        CheckTerm(store, "Left(""LeftRight"",0)", eSoloOne, "", zOutput)
        CheckTerm(store, "Left(""LeftRight"",-1)", eSoloOne, "", zOutput)
        CheckTerm(store, "Left("""",0)", eSoloOne, "", zOutput)
        CheckTerm(store, "right(""LeftRight"",5)", eSoloOne, "Right", zOutput)
        CheckTerm(store, "RIGHT(""LeftRight"",40)", eSoloOne, "LeftRight", zOutput)
        CheckTerm(store, "Right(""LeftRight"",0)", eSoloOne, "", zOutput)
        CheckTerm(store, "Right(""LeftRight"",-1)", eSoloOne, "", zOutput)
        CheckTerm(store, "Right("""",0)", eSoloOne, "", zOutput)

        ' mid takes a start and a length, and the start is zero-based: in LeftRight, positions 2
        ' to 5 are ftRi. A start past the end gives empty text.
        CheckTerm(store, "mid(""LeftRight"",2,4)", eSoloOne, "ftRi", zOutput)
        CheckTerm(store, "mid(""LeftRight"",2,40)", eSoloOne, "ftRight", zOutput)
        CheckTerm(store, "MID(""LeftRight"",0,0)", eSoloOne, "", zOutput)
        CheckTerm(store, "Mid(""LeftRight"",-1,0)", eSoloOne, "", zOutput)
        CheckTerm(store, "Mid(""LeftRight"",40,2)", eSoloOne, "", zOutput)
        CheckTerm(store, "mid("""",0,0)", eSoloOne, "", zOutput)

        CheckTerm(store, "Len(""sam"")", eSoloOne, 3, zOutput)
        CheckTerm(store, "Len("""")", eSoloOne, 0, zOutput)
        CheckTerm(store, "ToUpper(""abcDEF"")", eSoloOne, "ABCDEF", zOutput)
        CheckTerm(store, "ToLower(""abcDEF"")", eSoloOne, "abcdef", zOutput)
        CheckTerm(store, "ToUpper("""")", eSoloOne, "", zOutput)
        CheckTerm(store, "ToLower("""")", eSoloOne, "", zOutput)

        ' GetDate drops the time of day, so 09:05 becomes 00:00:00 in the expected text.
        CheckTerm(store, "GetWeekday(#6 dec 2006 09:05:00#)", eSoloOne, "Wednesday", zOutput)
        CheckTerm(store, "GetDate(#6 dec 2006 09:05:00#)", eSoloOne, "06/12/2006 00:00:00", zOutput)
        CheckTerm(store, "GetMonth(#6 dec 2006 09:05:00#)", eSoloOne, 12, zOutput)
        CheckTerm(store, "GetMonthday(#6 dec 2006 09:05:00#)", eSoloOne, 6, zOutput)
        CheckTerm(store, "Getyear(#6 dec 2006 09:05:00#)", eSoloOne, 2006, zOutput)

        ' Max and Min are checked for each sample kind, including dates, durations and strings.
        CheckTerm(store, "Max(5,6)", eSoloOne, 6, zOutput)
        CheckTerm(store, "Max(1.2,3.4)", eSoloOne, 3.4, zOutput)
        CheckTerm(store, "Max(#1/June/2000#,#2/June/2000#)", eSoloOne, CDate("#2/June/2000#"), zOutput)
        CheckTerm(store, "Max(1d,2d)", eSoloOne, TimeSpan.FromSeconds(86400 * 2), zOutput)
        CheckTerm(store, "Max(""A"",""B"")", eSoloOne, "B", zOutput)
        CheckTerm(store, "Min(5,6)", eSoloOne, 5, zOutput)
        CheckTerm(store, "Min(1.2,3.4)", eSoloOne, 1.2, zOutput)
        CheckTerm(store, "Min(#1/June/2000#,#2/June/2000#)", eSoloOne, CDate("#1/June/2000#"), zOutput)
        CheckTerm(store, "Min(1d,2d)", eSoloOne, TimeSpan.FromSeconds(86400 * 1), zOutput)
        CheckTerm(store, "Min(""A"",""B"")", eSoloOne, "A", zOutput)

        ' Each zOK below lists the accepted argument-type keys for a group of functions, and every
        ' other combination is expected to fail as text. Entries added with EParseOK.No are
        ' combinations, mostly with Nothing arguments, whose text must fail but whose directly
        ' built term must still resolve to the given value.
        Dim zOK As Collection

        zOK = New Collection
        AddOk(zOK, calc.EDataType.D8)
        ' Example: GetMonth(nothing) must not parse, yet the function term given the value-less
        ' literal must resolve to Float 0.
        AddExpOk(calc.EDataType.Nothing, zOK, calc.EDataType.Float, 0, EParseOK.No)
        CheckFunctionArgTypeCompliance(store, eSoloOne, "GetMonth", zOK)
        CheckFunctionArgTypeCompliance(store, eSoloOne, "GetMonthDay", zOK)
        CheckFunctionArgTypeCompliance(store, eSoloOne, "GetYear", zOK)

        zOK = New Collection
        AddOk(zOK, calc.EDataType.D8)
        AddExpOk(calc.EDataType.Nothing, zOK, calc.EDataType.D8, #12:00:00 AM#, EParseOK.No)
        CheckFunctionArgTypeCompliance(store, eSoloOne, "GetDate", zOK)

        zOK = New Collection
        AddOk(zOK, calc.EDataType.D8)
        AddExpOk(calc.EDataType.Nothing, zOK, calc.EDataType.Str, "", EParseOK.No)
        CheckFunctionArgTypeCompliance(store, eSoloOne, "GetWeekday", zOK)

        zOK = New Collection
        AddOk(zOK, calc.EDataType.Str)
        AddExpOk(calc.EDataType.Nothing, zOK, calc.EDataType.Float, 0, EParseOK.No)
        CheckFunctionArgTypeCompliance(store, eSoloOne, "Len", zOK)
        zOK = New Collection
        AddOk(zOK, calc.EDataType.Str)
        AddExpOk(calc.EDataType.Nothing, zOK, calc.EDataType.Str, "", EParseOK.No)
        CheckFunctionArgTypeCompliance(store, eSoloOne, "ToUpper", zOK)
        CheckFunctionArgTypeCompliance(store, eSoloOne, "ToLower", zOK)

        zOK = New Collection
        AddOk(zOK, calc.EDataType.Str, calc.EDataType.Int)
        AddOk(zOK, calc.EDataType.Str, calc.EDataType.Float)
        ' Key order matters. "Nothing Int" and "Str Nothing" are separate entries, one for each
        ' argument position.
        AddExpOk(calc.EDataType.Nothing, calc.EDataType.Int, zOK, calc.EDataType.Str, "", EParseOK.No)
        AddExpOk(calc.EDataType.Nothing, calc.EDataType.Float, zOK, calc.EDataType.Str, "", EParseOK.No)
        AddExpOk(calc.EDataType.Nothing, calc.EDataType.Nothing, zOK, calc.EDataType.Str, "", EParseOK.No)
        AddExpOk(calc.EDataType.Str, calc.EDataType.Nothing, zOK, calc.EDataType.Str, "", EParseOK.No)

        CheckFunctionArgTypeCompliance(store, eSoloOne, "Left", zOK)
        CheckFunctionArgTypeCompliance(store, eSoloOne, "Right", zOK)

        ' Mid accepts either numeric type for its start and its length, so all four Int/Float
        ' combinations after Str are listed.
        zOK = New Collection
        AddOk(zOK, calc.EDataType.Str, calc.EDataType.Int, calc.EDataType.Float)
        AddOk(zOK, calc.EDataType.Str, calc.EDataType.Int, calc.EDataType.Int)
        AddOk(zOK, calc.EDataType.Str, calc.EDataType.Float, calc.EDataType.Float)
        AddOk(zOK, calc.EDataType.Str, calc.EDataType.Float, calc.EDataType.Int)
        AddExpOk(calc.EDataType.Nothing, calc.EDataType.Int, calc.EDataType.Float, zOK, calc.EDataType.Str, "", EParseOK.No)
        AddExpOk(calc.EDataType.Str, calc.EDataType.Nothing, calc.EDataType.Float, zOK, calc.EDataType.Str, "", EParseOK.No)
        CheckFunctionArgTypeCompliance(store, eSoloOne, "Mid", zOK)

        zOK = New Collection
        AddOk(zOK, calc.EDataType.Int, calc.EDataType.Str)
        AddOk(zOK, calc.EDataType.Float, calc.EDataType.Str)
        AddExpOk(calc.EDataType.Nothing, calc.EDataType.Str, zOK, calc.EDataType.Str, "sam", EParseOK.No)
        AddExpOk(calc.EDataType.Int, calc.EDataType.Nothing, zOK, calc.EDataType.Str, "5", EParseOK.No)
        AddExpOk(calc.EDataType.Float, calc.EDataType.Nothing, zOK, calc.EDataType.Str, "5.5", EParseOK.No)

        ' With both arguments Nothing, FormatNumber is expected to produce "0".
        AddExpOk(calc.EDataType.Nothing, calc.EDataType.Nothing, zOK, calc.EDataType.Str, "0", EParseOK.No)
        CheckFunctionArgTypeCompliance(store, eSoloOne, "FormatNumber", zOK)

        zOK = New Collection
        AddOk(zOK, calc.EDataType.D8, calc.EDataType.Str)
        AddExpOk(calc.EDataType.Nothing, calc.EDataType.Str, zOK, calc.EDataType.Str, "", EParseOK.No)
        AddExpOk(calc.EDataType.D8, calc.EDataType.Nothing, zOK, calc.EDataType.Str, "02/07/2003", EParseOK.No)
        AddExpOk(calc.EDataType.Nothing, calc.EDataType.Nothing, zOK, calc.EDataType.Str, "", EParseOK.No)
        CheckFunctionArgTypeCompliance(store, eSoloOne, "FormatDatetime", zOK)

        zOK = New Collection
        AddOk(zOK, calc.EDataType.Duration, calc.EDataType.Str)
        AddExpOk(calc.EDataType.Nothing, calc.EDataType.Str, zOK, calc.EDataType.Str, "0 Days", EParseOK.No)
        AddExpOk(calc.EDataType.Duration, calc.EDataType.Nothing, zOK, calc.EDataType.Str, "2 Minutes", EParseOK.No)
        AddExpOk(calc.EDataType.Nothing, calc.EDataType.Nothing, zOK, calc.EDataType.Str, "0 Seconds", EParseOK.No)
        CheckFunctionArgTypeCompliance(store, eSoloOne, "FormatDuration", zOK)

        zOK = New Collection
        AddOk(zOK, calc.EDataType.Bool, calc.EDataType.Str)
        AddExpOk(calc.EDataType.Nothing, calc.EDataType.Str, zOK, calc.EDataType.Str, "FALSE", EParseOK.No)
        AddExpOk(calc.EDataType.Bool, calc.EDataType.Nothing, zOK, calc.EDataType.Str, "TRUE", EParseOK.No)
        AddExpOk(calc.EDataType.Nothing, calc.EDataType.Nothing, zOK, calc.EDataType.Str, "FALSE", EParseOK.No)
        CheckFunctionArgTypeCompliance(store, eSoloOne, "FormatFLAg", zOK)

        ' ToText accepts every sample type except none, and a Nothing argument gives an empty
        ' string.
        zOK = New Collection
        AddOk(zOK, calc.EDataType.Obj)
        AddOk(zOK, calc.EDataType.Bool)
        AddOk(zOK, calc.EDataType.ObjCollection)
        AddOk(zOK, calc.EDataType.D8)
        AddOk(zOK, calc.EDataType.Duration)
        AddOk(zOK, calc.EDataType.Float)
        AddOk(zOK, calc.EDataType.Int)
        AddOk(zOK, calc.EDataType.Str)
        AddOk(zOK, calc.EDataType.ValueCollection)
        AddExpOk(calc.EDataType.Nothing, zOK, calc.EDataType.Str, "", EParseOK.No)
        CheckFunctionArgTypeCompliance(store, eSoloOne, "ToText", zOK)

        zOK = New Collection
        AddOk(zOK, calc.EDataType.ObjCollection, calc.EDataType.Int)
        AddOk(zOK, calc.EDataType.ObjCollection, calc.EDataType.Float)
        AddExpOk(calc.EDataType.ObjCollection, calc.EDataType.Nothing, zOK, calc.EDataType.Obj, Nothing, EParseOK.No)
        AddExpOk(calc.EDataType.Nothing, calc.EDataType.Int, zOK, calc.EDataType.Obj, Nothing, EParseOK.No)
        AddExpOk(calc.EDataType.Nothing, calc.EDataType.Float, zOK, calc.EDataType.Obj, Nothing, EParseOK.No)
        CheckFunctionArgTypeCompliance(store, eSoloOne, "MemberLowest", zOK)
        CheckFunctionArgTypeCompliance(store, eSoloOne, "MemberHighest", zOK)

        zOK = New Collection
        AddOk(zOK, calc.EDataType.ObjCollection, calc.EDataType.Obj)
        AddExpOk(calc.EDataType.ObjCollection, calc.EDataType.Nothing, zOK, calc.EDataType.Bool, False, EParseOK.No)
        AddExpOk(calc.EDataType.Nothing, calc.EDataType.Obj, zOK, calc.EDataType.Bool, False, EParseOK.No)
        CheckFunctionArgTypeCompliance(store, eSoloOne, "Contains", zOK)

        ' zOK is rebuilt for each group. Reusing it would carry one group's keys into the next
        ' function's sweep.
        zOK = New Collection
        AddOk(zOK, calc.EDataType.Bool)
        CheckFunctionArgTypeCompliance(store, eSoloOne, "not", zOK)

        ' One list is shared by all the numeric one-argument functions, including the From*
        ' duration builders, which take Int or Float.
        zOK = New Collection
        AddOk(zOK, calc.EDataType.Float)
        AddOk(zOK, calc.EDataType.Int)

        CheckFunctionArgTypeCompliance(store, eSoloOne, "sin", zOK)
        CheckFunctionArgTypeCompliance(store, eSoloOne, "cos", zOK)
        CheckFunctionArgTypeCompliance(store, eSoloOne, "tan", zOK)
        CheckFunctionArgTypeCompliance(store, eSoloOne, "asin", zOK)
        CheckFunctionArgTypeCompliance(store, eSoloOne, "acos", zOK)
        CheckFunctionArgTypeCompliance(store, eSoloOne, "atan", zOK)
        CheckFunctionArgTypeCompliance(store, eSoloOne, "cosh", zOK)
        CheckFunctionArgTypeCompliance(store, eSoloOne, "sinh", zOK)
        CheckFunctionArgTypeCompliance(store, eSoloOne, "tanh", zOK)
        CheckFunctionArgTypeCompliance(store, eSoloOne, "acosh", zOK)
        CheckFunctionArgTypeCompliance(store, eSoloOne, "asinh", zOK)
        CheckFunctionArgTypeCompliance(store, eSoloOne, "atanh", zOK)
        CheckFunctionArgTypeCompliance(store, eSoloOne, "sqrt", zOK)
        CheckFunctionArgTypeCompliance(store, eSoloOne, "exp", zOK)
        CheckFunctionArgTypeCompliance(store, eSoloOne, "truncate", zOK)
        CheckFunctionArgTypeCompliance(store, eSoloOne, "sign", zOK)
        CheckFunctionArgTypeCompliance(store, eSoloOne, "ispositive", zOK)
        CheckFunctionArgTypeCompliance(store, eSoloOne, "Ln", zOK)
        CheckFunctionArgTypeCompliance(store, eSoloOne, "log10", zOK)
        CheckFunctionArgTypeCompliance(store, eSoloOne, "fromseconds", zOK)
        CheckFunctionArgTypeCompliance(store, eSoloOne, "fromweeks", zOK)
        CheckFunctionArgTypeCompliance(store, eSoloOne, "fromdays", zOK)
        CheckFunctionArgTypeCompliance(store, eSoloOne, "fromminutes", zOK)
        CheckFunctionArgTypeCompliance(store, eSoloOne, "fromhours", zOK)

        zOK = New Collection
        AddOk(zOK, calc.EDataType.Float, calc.EDataType.Int)
        AddOk(zOK, calc.EDataType.Int, calc.EDataType.Int)
        AddOk(zOK, calc.EDataType.Float, calc.EDataType.Float)
        AddOk(zOK, calc.EDataType.Int, calc.EDataType.Float)
        AddOk(zOK, calc.EDataType.Enumeration, calc.EDataType.Int)
        AddOk(zOK, calc.EDataType.Enumeration, calc.EDataType.Float)
        CheckFunctionArgTypeCompliance(store, eSoloOne, "atan2", zOK)
        CheckFunctionArgTypeCompliance(store, eSoloOne, "roundup", zOK)
        CheckFunctionArgTypeCompliance(store, eSoloOne, "rounddown", zOK)
        CheckFunctionArgTypeCompliance(store, eSoloOne, "log", zOK)

        zOK = New Collection
        AddOk(zOK, calc.EDataType.Int)
        AddOk(zOK, calc.EDataType.Float)
        CheckFunctionArgTypeCompliance(store, eSoloOne, "factorial", zOK)

        ' The aggregates take a ValueCollection only; Count also accepts an ObjCollection.
        zOK = New Collection
        AddOk(zOK, calc.EDataType.ValueCollection)
        AddExpOk(calc.EDataType.Nothing, zOK, calc.EDataType.Float, 0, EParseOK.No)
        CheckFunctionArgTypeCompliance(store, eSoloOne, "Mean", zOK)
        CheckFunctionArgTypeCompliance(store, eSoloOne, "Highest", zOK)
        CheckFunctionArgTypeCompliance(store, eSoloOne, "Lowest", zOK)
        CheckFunctionArgTypeCompliance(store, eSoloOne, "Median", zOK)
        CheckFunctionArgTypeCompliance(store, eSoloOne, "Rms", zOK)
        CheckFunctionArgTypeCompliance(store, eSoloOne, "Sum", zOK)

        zOK = New Collection
        AddOk(zOK, calc.EDataType.ValueCollection)
        AddOk(zOK, calc.EDataType.ObjCollection)
        AddExpOk(calc.EDataType.Nothing, zOK, calc.EDataType.Float, 0, EParseOK.No)
        CheckFunctionArgTypeCompliance(store, eSoloOne, "Count", zOK)

        zOK = New Collection
        AddOk(zOK, calc.EDataType.ObjCollection)
        AddExpOk(calc.EDataType.Nothing, zOK, calc.EDataType.ObjCollection, "", EParseOK.No)
        CheckFunctionArgTypeCompliance(store, eSoloOne, "Unique", zOK)

        zOK = New Collection
        AddOk(zOK, calc.EDataType.ObjCollection, calc.EDataType.Bool)
        AddExpOk(calc.EDataType.ObjCollection, calc.EDataType.Nothing, zOK, calc.EDataType.Float, Nothing, EParseOK.No)
        AddExpOk(calc.EDataType.Nothing, calc.EDataType.Bool, zOK, calc.EDataType.Float, Nothing, EParseOK.No)
        CheckFunctionArgTypeCompliance(store, eSoloOne, "Member", zOK)

        zOK = New Collection
        AddOk(zOK, calc.EDataType.ObjCollection, calc.EDataType.Bool)
        AddExpOk(calc.EDataType.ObjCollection, calc.EDataType.Nothing, zOK, calc.EDataType.ObjCollection, "List of 0 'TermTest2' rows.", EParseOK.No)
        AddExpOk(calc.EDataType.Nothing, calc.EDataType.Bool, zOK, calc.EDataType.Float, Nothing, EParseOK.No)
        CheckFunctionArgTypeCompliance(store, eSoloOne, "Filter", zOK)

        ' For If, the first argument is Bool and the other two must have matching types, with
        ' Nothing allowed in either branch; numeric branches may mix Int and Float. Bool with two
        ' Nothing branches is the only entry flagged to parse, and it expects Float with no value.
        zOK = New Collection
        AddOk(zOK, calc.EDataType.Bool, calc.EDataType.Int, calc.EDataType.Float)
        AddOk(zOK, calc.EDataType.Bool, calc.EDataType.Float, calc.EDataType.Int)
        AddOk(zOK, calc.EDataType.Bool, calc.EDataType.Float, calc.EDataType.Float)
        AddOk(zOK, calc.EDataType.Bool, calc.EDataType.Int, calc.EDataType.Int)
        AddOk(zOK, calc.EDataType.Bool, calc.EDataType.Enumeration, calc.EDataType.Float)
        AddOk(zOK, calc.EDataType.Bool, calc.EDataType.Enumeration, calc.EDataType.Int)
        AddOk(zOK, calc.EDataType.Bool, calc.EDataType.Str, calc.EDataType.Str)
        AddOk(zOK, calc.EDataType.Bool, calc.EDataType.Bool, calc.EDataType.Bool)
        AddOk(zOK, calc.EDataType.Bool, calc.EDataType.D8, calc.EDataType.D8)
        AddOk(zOK, calc.EDataType.Bool, calc.EDataType.Duration, calc.EDataType.Duration)
        AddOk(zOK, calc.EDataType.Bool, calc.EDataType.ObjCollection, calc.EDataType.ObjCollection)
        AddOk(zOK, calc.EDataType.Bool, calc.EDataType.Obj, calc.EDataType.Obj)
        AddOk(zOK, calc.EDataType.Bool, calc.EDataType.ValueCollection, calc.EDataType.ValueCollection)

        AddOk(zOK, calc.EDataType.Bool, calc.EDataType.Int, calc.EDataType.Nothing)
        AddOk(zOK, calc.EDataType.Bool, calc.EDataType.Float, calc.EDataType.Nothing)
        AddOk(zOK, calc.EDataType.Bool, calc.EDataType.Str, calc.EDataType.Nothing)
        AddOk(zOK, calc.EDataType.Bool, calc.EDataType.Bool, calc.EDataType.Nothing)
        AddOk(zOK, calc.EDataType.Bool, calc.EDataType.D8, calc.EDataType.Nothing)
        AddOk(zOK, calc.EDataType.Bool, calc.EDataType.Duration, calc.EDataType.Nothing)
        AddOk(zOK, calc.EDataType.Bool, calc.EDataType.ObjCollection, calc.EDataType.Nothing)
        AddOk(zOK, calc.EDataType.Bool, calc.EDataType.Obj, calc.EDataType.Nothing)
        AddOk(zOK, calc.EDataType.Bool, calc.EDataType.ValueCollection, calc.EDataType.Nothing)

        AddOk(zOK, calc.EDataType.Bool, calc.EDataType.Nothing, calc.EDataType.Int)
        AddOk(zOK, calc.EDataType.Bool, calc.EDataType.Nothing, calc.EDataType.Float)
        AddOk(zOK, calc.EDataType.Bool, calc.EDataType.Nothing, calc.EDataType.Str)
        AddOk(zOK, calc.EDataType.Bool, calc.EDataType.Nothing, calc.EDataType.Bool)
        AddOk(zOK, calc.EDataType.Bool, calc.EDataType.Nothing, calc.EDataType.D8)
        AddOk(zOK, calc.EDataType.Bool, calc.EDataType.Nothing, calc.EDataType.Duration)
        AddOk(zOK, calc.EDataType.Bool, calc.EDataType.Nothing, calc.EDataType.ObjCollection)
        AddOk(zOK, calc.EDataType.Bool, calc.EDataType.Nothing, calc.EDataType.Obj)
        AddOk(zOK, calc.EDataType.Bool, calc.EDataType.Nothing, calc.EDataType.ValueCollection)

        AddExpOk(calc.EDataType.Bool, calc.EDataType.Nothing, calc.EDataType.Nothing, zOK, calc.EDataType.Float, Nothing, EParseOK.Yes)
        CheckFunctionArgTypeCompliance(store, eSoloOne, "If", zOK)

        ' The If entries stay in zOK. Max and Min build two-part keys, so the three-part If keys
        ' are never looked up by their sweep.
        AddOk(zOK, calc.EDataType.Str, calc.EDataType.Str)
        AddOk(zOK, calc.EDataType.Int, calc.EDataType.Int)
        AddOk(zOK, calc.EDataType.Float, calc.EDataType.Float)
        AddOk(zOK, calc.EDataType.Int, calc.EDataType.Float)
        AddOk(zOK, calc.EDataType.Float, calc.EDataType.Int)
        AddOk(zOK, calc.EDataType.D8, calc.EDataType.D8)
        AddOk(zOK, calc.EDataType.Duration, calc.EDataType.Duration)
        CheckFunctionArgTypeCompliance(store, eSoloOne, "Max", zOK)
        CheckFunctionArgTypeCompliance(store, eSoloOne, "Min", zOK)

        CheckTerm(store, "sqrt(9)", eSoloOne, 3.0, zOutput)
        CheckTerm(store, "sqrt(16)", eSoloOne, 4.0, zOutput)
        CheckTerm(store, "sqrt(-4)", eSoloOne, Nothing, zOutput)

        ' Output from TestTermCalcs put in CheckState
        PutOutputToCheckstateAndClear(zOutput, csSyntax_functionTorT)

        ' Ends the read session opened at the start, using the same token.
        store.m_dbs.EndReadSession_att(iSessionToken)

        Return csSyntax_functionTorT

    End Function

    ''' <summary>
    ''' Parses sLine with etTest as context and checks that acceptance matches bExpected. An
    ''' accepted line must pass IsOkToExecute and survive a round trip through p_syntax and another
    ''' through WriteToBw and gBrGetTerm, with its syntax unchanged; the deserialized term is
    ''' returned. A rejected line may fail to parse, come back as an Err term, or fail IsOkToExecute
    ''' with a message. Each case is logged, and Nothing is returned. A dtExpected of none skips the
    ''' return-type check.
    ''' </summary>
    Friend Function CheckLine_One(ByVal env As calc.IEnv, ByVal sLine As String, ByVal etTest As element.CElementType, ByVal zTerms As Collection, ByVal bExpected As Boolean, ByVal zOutput As Collection, Optional ByVal dtExpected As calc.EDataType = calc.EDataType.none) As calc.CTerm

        Dim exp As parser.SExpression
        Dim dtEnv As calc.CDataType
        Dim term As calc.CTerm
        Dim sSyntax As String
        Dim sError As String
        Dim br As IO.BinaryReader
        Dim bw As IO.BinaryWriter
        Dim ms As IO.MemoryStream

        ' zOutput is ByVal, so a collection created here keeps the log lines only for this call.
        ' Callers pass Nothing when they do not need the log.
        If zOutput Is Nothing Then
            zOutput = New Collection
        End If
        exp = New parser.SExpression(env, New parser.SText(sLine), parser.SExpression.EExpectingExpression.no)

        If exp.p_bIsSyntaxError Then
            zOutput.Add("'" & sLine & "'  -  " & "Syntax Error at " & exp.m_iSyntaxErrorAt.ToString & " '" & exp.m_sSyntaxError & "'")
            gAssert(Not bExpected, "")
        Else

            ' The context type is an object of etTest, so bare field names in the text resolve
            ' against that type.
            dtEnv = New calc.CDataType(calc.EDataType.Obj, etTest.p_id)
            term = exp.MakeTerm(New CParseContext(dtEnv, zTerms, ESyntaxType.Mathematical, env, New calc.CDataType(EDataType.none), etTest.p_id))

            If bExpected Then

                gAssert(Not exp.p_bIsSyntaxError, "")
                sError = ""
                gAssert(term.IsOkToExecute(dtEnv, sError), "")
                gAssert(sError = "", "")
                ' Logs the input next to the syntax regenerated by MakeSyntax. The p_syntax read
                ' next is the text that gets reparsed.
                zOutput.Add(sLine & "  ::  " & term.MakeSyntax(env, Nothing, calc.EExpType.Exp, calc.CTerm.ERecursiveCall.No))
                sSyntax = term.p_syntax

                ' Reparsing the generated syntax checks that the parser accepts its own output.
                ' The return-type check runs on this second term.
                exp = New parser.SExpression(env, New parser.SText(sSyntax), parser.SExpression.EExpectingExpression.no)
                term = exp.MakeTerm(New CParseContext(dtEnv, zTerms, ESyntaxType.Mathematical, env, New calc.CDataType(EDataType.none), etTest.p_id))
                ' Check parsed ret type
                If Not (dtExpected = EDataType.none) Then
                    gAssert(term.GetReturnType(dtEnv, sError).m_dt = dtExpected, "")
                    gAssert(sError = "", "")
                End If

                ' Test write / read
                ms = New IO.MemoryStream
                ' Writes the term to memory and reads it back. The read term must print the same
                ' syntax as the parsed one.
                bw = New IO.BinaryWriter(ms)
                term.WriteToBw(bw)

                ms.Seek(0, IO.SeekOrigin.Begin)
                br = New IO.BinaryReader(ms)
                term = modCalc.gBrGetTerm(env, br)
                gAssert(sSyntax = term.p_syntax, "")

                Return term

            Else

                ' Expected errors
                If exp.p_bIsSyntaxError Then
                    zOutput.Add("'" & sLine & "'  -  " & "Error at " & exp.m_iSyntaxErrorAt.ToString & " '" & exp.m_sSyntaxError & "'")

                Else

                    gAssert(Not term Is Nothing, "")

                    ' An Err term is logged with its syntax text. Otherwise the term parsed, but
                    ' IsOkToExecute must refuse it with a non-empty message.
                    If term.p_type = calc.ETermType.Err Then

                        zOutput.Add("'" & sLine & "' - Error - " & term.p_syntax)

                    Else

                        sError = ""
                        gAssert(Not term.IsOkToExecute(dtEnv, sError), "")
                        gAssert(Not sError = "", "")
                        zOutput.Add("'" & sLine & "' - Error - " & sError)

                    End If
                End If


            End If
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Parses sLine with eContext's type, resolves it with eContext as context, and compares the
    ''' result with Result. The comparison is repeated on a term reparsed from its own syntax and
    ''' again after a binary round trip, each time with a fresh cycle id from GetResolveCycleId. A
    ''' Result of Nothing skips every comparison and both repeats, and also relaxes the first status
    ''' check.
    ''' </summary>
    Friend Function CheckTerm(ByVal env As calc.IEnv, ByVal sLine As String, ByVal eContext As element.CElement, ByVal Result As Object, ByVal zOutput As Collection) As general.ETryOpenResult

        Dim tor As general.ETryOpenResult
        Dim value As Object
        Dim sError As String
        Dim dteT As calc.CDataType
        Dim term As calc.CTerm

        sError = ""
        ' Tests that a calc can be correctly Resolved (Calculated and bound)

        dteT = New calc.CDataType(calc.EDataType.Obj, eContext.p_et.m_uid)

        ' CheckLine_One returns the deserialized term, so even this first resolve runs on a term
        ' that has already been through the text and binary round trips.
        term = CheckLine_One(env, sLine, eContext.p_et, Nothing, True, zOutput)
        gAssert(Not term Is Nothing, "")
        value = Nothing
        tor = term.Resolve_try(eContext.p_Eiid, New calc.CResAssist(eContext.p_Eiid), New calc.CUpdateArgs(modCalc.GetResolveCycleId(), calc.EUpdateFlags.OpAlloc_Calc_Bind, Nothing), sError, value)
        ' In general.
        gAssert((sError = "") And (tor = general.ETryOpenResult.OK) Or (Result Is Nothing), "")


        ' Because And binds tighter than Or, the assert above reads as (no error And OK) Or Result
        ' Is Nothing. The checks below run only when sError is empty and a Result was given.
        If (sError = "") And Not Result Is Nothing Then

            Dim dt As EDataType
            Dim sFormat As String
            Dim sFormat2 As String

            dt = term.GetReturnType(dteT, sError).m_dt
            gAssert(sError = "", "")

            ' Collections, objects and enum values are compared through Format_ObjectToString,
            ' which gives text such as List of 10 'TermTest2' rows. All other values are compared
            ' through ToString.
            If dt = calc.EDataType.ValueCollection Or dt = calc.EDataType.ObjCollection Or dt = calc.EDataType.Obj Or dt = calc.EDataType.Enumeration Then
                sFormat = modFormat.Format_ObjectToString(env, value, "")
                gAssert(sFormat = Result.ToString, "")
            Else
                sFormat = ""
                If Not value Is Nothing Then sFormat = value.ToString
                sFormat2 = Result.ToString
                gAssert(sFormat = sFormat2, "")
            End If

            ' Test resolve init sets corret syntax
            Dim sSyntax As String

            sSyntax = term.p_syntax
            ' Reparses from the generated syntax and passes Nothing for the log, so these lines
            ' are not recorded.
            term = CheckLine_One(env, sSyntax, eContext.p_et, Nothing, True, Nothing)

            tor = term.Resolve_try(eContext.p_Eiid, New calc.CResAssist(eContext.p_Eiid), New calc.CUpdateArgs(modCalc.GetResolveCycleId(), calc.EUpdateFlags.OpAlloc_Calc_Bind, Nothing), sError, value)
            ' On the repeats, NoReadableSession is the only status rejected; other non-OK results
            ' pass this assert.
            gAssert(Not tor = general.ETryOpenResult.NoReadableSession, "")
            gAssert(sError = "", "")

            If dt = calc.EDataType.ValueCollection Or dt = calc.EDataType.ObjCollection Or dt = calc.EDataType.Obj Or dt = calc.EDataType.Enumeration Then
                sFormat = modFormat.Format_ObjectToString(env, value, "")
                gAssert(sFormat = Result.ToString, "")
            Else
                sFormat = ""
                If Not value Is Nothing Then sFormat = value.ToString
                gAssert(sFormat = Result.ToString, "")
            End If

            Dim ms As IO.MemoryStream
            Dim bw As System.IO.BinaryWriter
            Dim br As IO.BinaryReader

            ms = New IO.MemoryStream
            bw = New IO.BinaryWriter(ms)
            term.WriteToBw(bw)
            ms.Seek(0, IO.SeekOrigin.Begin)
            br = New IO.BinaryReader(ms)
            ' Binary round trip of the reparsed term, followed by a third resolve and comparison.
            term = modCalc.gBrGetTerm(env, br)

            tor = term.Resolve_try(eContext.p_Eiid, New calc.CResAssist(eContext.p_Eiid), New calc.CUpdateArgs(modCalc.GetResolveCycleId(), calc.EUpdateFlags.OpAlloc_Calc_Bind, Nothing), sError, value)
            gAssert(Not tor = general.ETryOpenResult.NoReadableSession, "")
            gAssert(sError = "", "")

            If dt = calc.EDataType.ValueCollection Or dt = calc.EDataType.ObjCollection Or dt = calc.EDataType.Obj Or dt = calc.EDataType.Enumeration Then
                sFormat = modFormat.Format_ObjectToString(env, value, "")
                gAssert(sFormat = Result.ToString, "")
            Else
                sFormat = ""
                If Not value Is Nothing Then sFormat = value.ToString
                gAssert(sFormat = Result.ToString, "")
            End If

        End If

    End Function

    ''' <summary>
    ''' Runs the same sequence for each operator. A few CheckTerm expressions are logged as a
    ''' Resolve sub-state, then an Operand Types sweep runs through CheckOpTypeCompliance. Next,
    ''' Nothing pairs are added to the same collection and a value sweep runs through
    ''' CheckOpReturnValues. The order matters, because the Nothing pairs must come after the type
    ''' sweep has used the collection. Each operator starts with new collections. Needs
    ''' InitTestArray before the sweeps.
    ''' </summary>
    Friend Function MakeSyntaxCheckState_operators(ByVal store As Store.CStore) As TestScript.CCheckState

        Dim etSolo1 As element.CElementType
        Dim etSolo2 As element.CElementType
        Dim db As element.CDataBase
        Dim dd As element.CDataDictionary
        Dim csSyntaxOps As New TestScript.CCheckState("Syntax operators.", Nothing)
        Dim csSyntax_operators_solo As TestScript.CCheckState
        Dim eSoloOne As element.CElement
        Dim iSessionToken As Int32
        Dim tor As general.ETryOpenResult
        Dim zTerms As Collection
        Dim zOutput As Collection


        etSolo1 = store.m_dbs.GetElememtType("TermTest")
        etSolo2 = store.m_dbs.GetElememtType("TermTest2")

        iSessionToken = store.m_dbs.StartReadSessionNow()
        gAssert(modSession.idSessionToEor(iSessionToken) = EOpenResult.OK, "")
        ' open test obj list.
        tor = store.p_eUserObjectRoot.p_field(k_sField_RootField).EnsureOpen_try(True)
        gAssert(tor = ETryOpenResult.OK, "")
        eSoloOne = store.p_eUserObjectRoot.p_Child_Unsafe(k_sField_RootField, 0)
        gAssert(Not eSoloOne Is Nothing, "")

        db = store.m_dbs
        dd = db.m_DataDictionary

        ' parsing tests
        zTerms = MakeNamedTermList(store)
        zOutput = New Collection

        InitTestArray(store, etSolo1, etSolo2)

        ' Setup. Main test Resolve is later.

        ' Calculation tests
        CheckTerm(store, "2 * 3 + 4 * 5", eSoloOne, 26.0, zOutput)
        ' Precedence: ^ binds tighter than *, which binds tighter than + and -, and division
        ' groups left to right. So 2 * 2 ^ 3 = 16, 2 * 3 + 2 ^ 3 = 14 and 12 / 2 / 3 = 2.
        CheckTerm(store, "2 * 2 ^ 3", eSoloOne, 16.0, zOutput)
        CheckTerm(store, "2 * 3 +  2 ^ 3", eSoloOne, 14.0, zOutput)
        CheckTerm(store, "2 * 3 =  3 + 3 ", eSoloOne, True, zOutput)
        CheckTerm(store, "2 * 3 + 6 / 2 ", eSoloOne, 9.0, zOutput)
        CheckTerm(store, "2 * 3 -  6 / 2 ", eSoloOne, 3.0, zOutput)
        CheckTerm(store, "12 / 2 / 3 ", eSoloOne, 2.0, zOutput)
        ' A chained comparison is expected to be rejected, since the Equal sweep below lists no
        ' Bool-Int pair.
        CheckLine_One(store, "2 = 2 = 2 ", etSolo1, zTerms, False, zOutput)

        ' Power
        csSyntax_operators_solo = csSyntaxOps.AddSubState("Power", 0)
        CheckTerm(store, "3^2", eSoloOne, 9.0, zOutput)
        CheckTerm(store, "2^2.0", eSoloOne, 4.0, zOutput)
        CheckTerm(store, "3^2.0", eSoloOne, 9.0, zOutput)
        CheckTerm(store, "3.0^2.0", eSoloOne, 9.0, zOutput)
        ' Log lines for the power checks go under Power, Resolve, and zOutput is emptied for the
        ' next operator.
        PutOutputToCheckstateAndClear(zOutput, csSyntax_operators_solo.AddSubState("Resolve", 0))

        ' Not complete.
        Dim zTypePairs_OK As Collection
        Dim zExpectedRight_OK As Collection

        zTypePairs_OK = New Collection
        zExpectedRight_OK = New Collection
        AddTypedOk(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Int, calc.EDataType.Int, calc.EDataType.Float)
        AddTypedOk(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Float, calc.EDataType.Float, calc.EDataType.Float)
        AddTypedOk(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Int, calc.EDataType.Float, calc.EDataType.Float)
        AddTypedOk(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Float, calc.EDataType.Int, calc.EDataType.Float)
        AddTypedOk(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Int, calc.EDataType.Any, calc.EDataType.Float)

        ' No zExpRight is passed for power, so the per-left-type right-hand check is skipped.
        CheckOpTypeCompliance(store, eSoloOne, calc.EMathsOp.ToThePower, zTypePairs_OK, csSyntax_operators_solo.AddSubState("Operand Types", 0))

        AddTypedOk_NothingPairs(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Int, calc.EDataType.Float, 1.0, 0.0)
        AddTypedOk_NothingPairs(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Float, calc.EDataType.Float, 1.0, 0.0)

        ' Add
        csSyntax_operators_solo = csSyntaxOps.AddSubState("Add", 0)
        ' simple Resolve test.
        CheckTerm(store, "3+2", eSoloOne, 5, zOutput)
        CheckTerm(store, "3.7+2.3", eSoloOne, 6.0, zOutput)
        CheckTerm(store, "3+2.5", eSoloOne, 5.5, zOutput)
        CheckTerm(store, "3.5+2", eSoloOne, 5.5, zOutput)

        CheckTerm(store, " ""Sam"" + "" Baker"" ", eSoloOne, "Sam Baker", zOutput)

        ' Adding a single object to an object collection gives a collection: 10 + 1 = 11 rows. Two
        ' single objects give 2, and a collection added to itself gives 20, since duplicates are
        ' kept.
        CheckTerm(store, "compref_test2 + solo_test2", eSoloOne, "List of 11 'TermTest2' rows.", zOutput)
        CheckTerm(store, "solo_test2 + compref_test2", eSoloOne, "List of 11 'TermTest2' rows.", zOutput)
        CheckTerm(store, "solo_test2 + solo_test2", eSoloOne, "List of 2 'TermTest2' rows.", zOutput)
        CheckTerm(store, "compref_test2 + compref_test2", eSoloOne, "List of 20 'TermTest2' rows.", zOutput)
        ' A date plus a duration is a date, and 1d + 23h60m is two days. Field lists added
        ' together concatenate, giving 10 + 10 = 20 values.
        CheckTerm(store, "#2/July/03# + 1d", eSoloOne, CDate("#3/July/03#"), zOutput)
        CheckTerm(store, "FromDays(1) + 23h60m", eSoloOne, "2.00:00:00", zOutput)

        CheckTerm(store, "compref_test2.Field_Date + compref_test2.Field_Date ", eSoloOne, "List of 20 dates", zOutput)
        CheckTerm(store, "compref_test2.Field_Time + compref_test2.Field_Time ", eSoloOne, "List of 20 durations", zOutput)
        CheckTerm(store, "compref_test2.Field_Int + compref_test2.Field_Int ", eSoloOne, "List of 20 numbers", zOutput)
        CheckTerm(store, "compref_test2.Field_Float + compref_test2.Field_Float ", eSoloOne, "List of 20 numbers", zOutput)
        CheckTerm(store, "compref_test2.Field_Float + compref_test2.Field_Int ", eSoloOne, "List of 20 numbers", zOutput)

        PutOutputToCheckstateAndClear(zOutput, csSyntax_operators_solo.AddSubState("Resolve", 0))

        ' With Nothing as Result, these lines only have to parse; their values are not compared.
        CheckTerm(store, "solo_test2.solo_test2.solo_test2 + solo_test2", eSoloOne, Nothing, zOutput)
        CheckTerm(store, "solo_test2 + solo_test2.solo_test2.solo_test2", eSoloOne, Nothing, zOutput)

        ' Mixing TermTest2 rows with TermTest rows in one collection, through
        ' solo_test2.compref_test or solo_test, is expected to be rejected, as is adding value
        ' lists of different kinds.
        CheckLine_One(store, "compref_test2 + solo_test2.compref_test ", etSolo1, zTerms, False, zOutput)
        CheckLine_One(store, "solo_test + solo_test2 ", etSolo1, zTerms, False, zOutput)
        CheckLine_One(store, "solo_test2.compref_test + solo_test2", etSolo1, zTerms, False, zOutput)
        CheckLine_One(store, "compref_test2 + solo_test ", etSolo1, zTerms, False, zOutput)

        CheckLine_One(store, "compref_test2.Field_time + compref_test2.Field_Float ", etSolo1, zTerms, False, zOutput)
        CheckLine_One(store, "compref_test2.Field_Date + compref_test2.Field_Time", etSolo1, zTerms, False, zOutput)
        CheckLine_One(store, "compref_test2.Field_Float + compref_test2.Field_Date", etSolo1, zTerms, False, zOutput)

        ' Allowed pairs for Add. Each call also widens zExpectedRight_OK for the left type; for
        ' example, ObjCollection accepts ObjCollection Or Obj, and D8 accepts Duration.
        zTypePairs_OK = New Collection
        zExpectedRight_OK = New Collection
        AddTypedOk(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Int, calc.EDataType.Int, calc.EDataType.Float)
        AddTypedOk(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Int, calc.EDataType.Float, calc.EDataType.Float)
        AddTypedOk(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Float, calc.EDataType.Float, calc.EDataType.Float)
        AddTypedOk(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Float, calc.EDataType.Int, calc.EDataType.Float)
        AddTypedOk(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Duration, calc.EDataType.Duration, calc.EDataType.Duration)
        AddTypedOk(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Str, calc.EDataType.Str, calc.EDataType.Str)

        AddTypedOk(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.ObjCollection, calc.EDataType.ObjCollection, calc.EDataType.ObjCollection)
        AddTypedOk(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.ObjCollection, calc.EDataType.Obj, calc.EDataType.ObjCollection)
        AddTypedOk(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Obj, calc.EDataType.ObjCollection, calc.EDataType.ObjCollection)
        AddTypedOk(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Obj, calc.EDataType.Obj, calc.EDataType.ObjCollection)

        AddTypedOk(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.D8, calc.EDataType.Duration, calc.EDataType.D8)
        AddTypedOk(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Duration, calc.EDataType.D8, calc.EDataType.D8)

        AddTypedOk(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.ValueCollection, calc.EDataType.ValueCollection, calc.EDataType.ValueCollection)

        CheckOpTypeCompliance(store, eSoloOne, calc.EMathsOp.Add, zTypePairs_OK, csSyntax_operators_solo.AddSubState("Operand Types", 0), zExpectedRight_OK)
        ' Nothing on either side of Add is expected to leave the other operand unchanged. That
        ' gives 5.0, 5.5, the full 10-row CompRef_test2, one row for the Obj sample, "sam" and "2
        ' Minutes".
        AddTypedOk_NothingPairs(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Int, calc.EDataType.Float, 5.0, 5.0)
        AddTypedOk_NothingPairs(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Float, calc.EDataType.Float, 5.5, 5.5)

        AddTypedOk_NothingPairs(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.ObjCollection, calc.EDataType.ObjCollection, "List of 10 'TermTest2' rows.", "List of 10 'TermTest2' rows.")
        AddTypedOk_NothingPairs(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Obj, calc.EDataType.ObjCollection, "List of 1 'TermTest2' rows.", "List of 1 'TermTest2' rows.")

        AddTypedOk_NothingPairs(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.ValueCollection, calc.EDataType.ValueCollection, "List of 10 numbers", "List of 10 numbers")
        AddTypedOk_NothingPairs(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Str, calc.EDataType.Str, "sam", "sam")
        AddTypedOk_NothingPairs(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Duration, calc.EDataType.Duration, "2 Minutes", "2 Minutes")
        ' D8 is paired with Nothing only on the right, and the date sample 2 July 2003 comes back
        ' unchanged.
        AddTypedOk(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.D8, calc.EDataType.Nothing, calc.EDataType.D8, CDate("#2/July/03#"))

        CheckOpReturnValues(store, eSoloOne, calc.EMathsOp.Add, zTypePairs_OK)

        ' Subtract
        csSyntax_operators_solo = csSyntaxOps.AddSubState("Subtract", 0)
        ' Int minus Int is typed Float below, yet the expectation here is written as 1. Since the
        ' Double 1.0 also prints as "1", the text comparison still matches.
        CheckTerm(store, "3-2", eSoloOne, 1, zOutput)
        CheckTerm(store, "3.7-2.3", eSoloOne, 1.4, zOutput)
        CheckTerm(store, "3-2.5", eSoloOne, 0.5, zOutput)
        CheckTerm(store, "3.5-2", eSoloOne, 1.5, zOutput)

        CheckTerm(store, "#2/July/03# - 1d", eSoloOne, CDate("#1/July/03#"), zOutput)
        ' A date minus a date is a duration, so 3 July minus 1 July is 2.00:00:00.
        CheckTerm(store, "#3/July/03# - #1/July/03#", eSoloOne, "2.00:00:00", zOutput)
        CheckTerm(store, "FromDays(2) - 23h59m60s", eSoloOne, "1.00:00:00", zOutput)
        PutOutputToCheckstateAndClear(zOutput, csSyntax_operators_solo.AddSubState("Resolve", 0))

        zTypePairs_OK = New Collection
        zExpectedRight_OK = New Collection

        AddTypedOk(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Int, calc.EDataType.Int, calc.EDataType.Float)
        AddTypedOk(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Float, calc.EDataType.Float, calc.EDataType.Float)
        AddTypedOk(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Int, calc.EDataType.Float, calc.EDataType.Float)
        AddTypedOk(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Float, calc.EDataType.Int, calc.EDataType.Float)
        AddTypedOk(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Duration, calc.EDataType.Duration, calc.EDataType.Duration)
        AddTypedOk(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.D8, calc.EDataType.D8, calc.EDataType.Duration)
        AddTypedOk(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.D8, calc.EDataType.Duration, calc.EDataType.D8)

        CheckOpTypeCompliance(store, eSoloOne, calc.EMathsOp.Subtract, zTypePairs_OK, csSyntax_operators_solo.AddSubState("Operand Types", 0), zExpectedRight_OK)
        ' Subtracting from Nothing negates the operand: Nothing - 5 gives -5.0, and Nothing - 2
        ' minutes prints as "- 2 Minutes".
        AddTypedOk_NothingPairs(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Int, calc.EDataType.Float, 5.0, -5.0)
        AddTypedOk_NothingPairs(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Float, calc.EDataType.Float, 5.5, -5.5)
        AddTypedOk_NothingPairs(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Duration, calc.EDataType.Duration, "2 Minutes", "- 2 Minutes")
        AddTypedOk(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.D8, calc.EDataType.Nothing, calc.EDataType.D8, CDate("#2/July/03#"))

        CheckOpReturnValues(store, eSoloOne, calc.EMathsOp.Subtract, zTypePairs_OK)

        ' Multiply
        csSyntax_operators_solo = csSyntaxOps.AddSubState("Multiply", 0)
        CheckTerm(store, "3*2", eSoloOne, 6, zOutput)
        CheckTerm(store, "3.7*2.3", eSoloOne, 8.51, zOutput)
        CheckTerm(store, "3*2.5", eSoloOne, 7.5, zOutput)
        CheckTerm(store, "3.5*2", eSoloOne, 7.0, zOutput)
        ' A duration can be scaled by a number on either side, but two durations cannot be
        ' multiplied.
        CheckTerm(store, "2 * 1d", eSoloOne, "2.00:00:00", zOutput)
        CheckTerm(store, " 1d*2", eSoloOne, "2.00:00:00", zOutput)
        CheckTerm(store, " 1d*2", eSoloOne, "2.00:00:00", zOutput)
        PutOutputToCheckstateAndClear(zOutput, csSyntax_operators_solo.AddSubState("Resolve", 0))

        zTypePairs_OK = New Collection
        zExpectedRight_OK = New Collection

        AddTypedOk(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Int, calc.EDataType.Int, calc.EDataType.Float)
        AddTypedOk(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Float, calc.EDataType.Float, calc.EDataType.Float)
        AddTypedOk(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Int, calc.EDataType.Float, calc.EDataType.Float)
        AddTypedOk(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Float, calc.EDataType.Int, calc.EDataType.Float)

        AddTypedOk(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Duration, calc.EDataType.Int, calc.EDataType.Duration)
        AddTypedOk(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Duration, calc.EDataType.Float, calc.EDataType.Duration)
        AddTypedOk(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Int, calc.EDataType.Duration, calc.EDataType.Duration)
        AddTypedOk(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Float, calc.EDataType.Duration, calc.EDataType.Duration)

        CheckOpTypeCompliance(store, eSoloOne, calc.EMathsOp.Multiply, zTypePairs_OK, csSyntax_operators_solo.AddSubState("Operand Types", 0), zExpectedRight_OK)
        ' Anything multiplied by Nothing is expected to be zero: 0.0, or "0 Seconds" for a
        ' duration.
        AddTypedOk_NothingPairs(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Int, calc.EDataType.Float, 0.0, 0.0)
        AddTypedOk_NothingPairs(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Float, calc.EDataType.Float, 0.0, 0.0)
        AddTypedOk_NothingPairs(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Duration, calc.EDataType.Duration, "0 Seconds", "0 Seconds")

        CheckOpReturnValues(store, eSoloOne, calc.EMathsOp.Multiply, zTypePairs_OK)

        ' Divide
        csSyntax_operators_solo = csSyntaxOps.AddSubState("Devide", 0)
        CheckTerm(store, "3/2", eSoloOne, 1.5, zOutput)
        CheckTerm(store, "2.2/1.1", eSoloOne, 2.0, zOutput)
        CheckTerm(store, "3/1.5", eSoloOne, 2.0, zOutput)
        CheckTerm(store, "2.5/2", eSoloOne, 1.25, zOutput)
        CheckTerm(store, " 2d/2", eSoloOne, "1.00:00:00", zOutput)
        PutOutputToCheckstateAndClear(zOutput, csSyntax_operators_solo.AddSubState("Resolve", 0))

        zTypePairs_OK = New Collection
        zExpectedRight_OK = New Collection
        AddTypedOk(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Int, calc.EDataType.Int, calc.EDataType.Float)
        AddTypedOk(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Float, calc.EDataType.Float, calc.EDataType.Float)
        AddTypedOk(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Int, calc.EDataType.Float, calc.EDataType.Float)
        AddTypedOk(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Float, calc.EDataType.Int, calc.EDataType.Float)
        AddTypedOk(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Duration, calc.EDataType.Int, calc.EDataType.Duration)
        AddTypedOk(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Duration, calc.EDataType.Float, calc.EDataType.Duration)
        ' A duration divided by a duration is a plain Float ratio.
        AddTypedOk(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Duration, calc.EDataType.Duration, calc.EDataType.Float)

        CheckOpTypeCompliance(store, eSoloOne, calc.EMathsOp.Devide, zTypePairs_OK, csSyntax_operators_solo.AddSubState("Operand Types", 0), zExpectedRight_OK)
        AddTypedOk_NothingPairs(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Int, calc.EDataType.Float, 0.0, 0.0)
        AddTypedOk_NothingPairs(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Float, calc.EDataType.Float, 0.0, 0.0)
        AddTypedOk_NothingPairs(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Duration, calc.EDataType.Duration, "0 Seconds", "0 Seconds")

        CheckOpReturnValues(store, eSoloOne, calc.EMathsOp.Devide, zTypePairs_OK)

        ' Equals
        csSyntax_operators_solo = csSyntaxOps.AddSubState("Equals", 0)
        CheckTerm(store, "3=2", eSoloOne, False, zOutput)
        CheckTerm(store, "3.7=3.7", eSoloOne, True, zOutput)
        CheckTerm(store, "3=2.5", eSoloOne, False, zOutput)
        CheckTerm(store, "3.5=2", eSoloOne, False, zOutput)
        CheckTerm(store, """sam"" = ""sam"" ", eSoloOne, True, zOutput)
        CheckTerm(store, """sam"" = ""baker"" ", eSoloOne, False, zOutput)
        CheckTerm(store, "true = true ", eSoloOne, True, zOutput)
        CheckTerm(store, "true = false ", eSoloOne, False, zOutput)
        CheckTerm(store, "#2/July/03# = #2/July/03# ", eSoloOne, True, zOutput)
        CheckTerm(store, "#2/July/03# = #1/July/03# ", eSoloOne, False, zOutput)
        ' Enum values are equal only when both the type and the key match, so [EnumOne,One]
        ' differs from [EnumTwo,One].
        CheckTerm(store, "[EnumOne,One]=[EnumOne,One]", eSoloOne, True, zOutput)
        CheckTerm(store, "[EnumOne,One]=[EnumTwo,One]", eSoloOne, False, zOutput)
        CheckTerm(store, "[EnumOne,One]=[EnumOne,Two]", eSoloOne, False, zOutput)

        ' solo_test.solo_test is a different element from solo_test, and nothing never equals an
        ' existing element.
        CheckTerm(store, "solo_test = solo_test ", eSoloOne, True, zOutput)
        CheckTerm(store, "solo_test = solo_test.solo_test ", eSoloOne, False, zOutput)
        CheckTerm(store, "solo_test = solo_test2 ", eSoloOne, False, zOutput)
        CheckTerm(store, "solo_test = nothing ", eSoloOne, False, zOutput)
        CheckTerm(store, "nothing = solo_test  ", eSoloOne, False, zOutput)
        PutOutputToCheckstateAndClear(zOutput, csSyntax_operators_solo.AddSubState("Resolve", 0))


        ' Comparing collections or value lists of different kinds is expected to be rejected.
        CheckLine_One(store, "compref_test2 = solo_test2.compref_test ", etSolo1, zTerms, False, zOutput)
        CheckLine_One(store, "compref_test2.Field_time = compref_test2.Field_Float ", etSolo1, zTerms, False, zOutput)
        CheckLine_One(store, "compref_test2.Field_Date = compref_test2.Field_Time", etSolo1, zTerms, False, zOutput)
        CheckLine_One(store, "compref_test2.Field_Float = compref_test2.Field_Date", etSolo1, zTerms, False, zOutput)


        zTypePairs_OK = New Collection
        zExpectedRight_OK = New Collection
        AddTypedOk(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Int, calc.EDataType.Int, calc.EDataType.Bool)
        AddTypedOk(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Float, calc.EDataType.Float, calc.EDataType.Bool)
        AddTypedOk(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Int, calc.EDataType.Float, calc.EDataType.Bool)
        AddTypedOk(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Float, calc.EDataType.Int, calc.EDataType.Bool)

        AddTypedOk(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Str, calc.EDataType.Str, calc.EDataType.Bool)
        AddTypedOk(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Bool, calc.EDataType.Bool, calc.EDataType.Bool)
        AddTypedOk(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.D8, calc.EDataType.D8, calc.EDataType.Bool)
        AddTypedOk(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Obj, calc.EDataType.Obj, calc.EDataType.Bool)
        AddTypedOk(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.ValueCollection, calc.EDataType.ValueCollection, calc.EDataType.Bool)
        AddTypedOk(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Duration, calc.EDataType.Duration, calc.EDataType.Bool)
        'Add "arg2 anything", but expect obj anyway
        AddTypedOk(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Obj, calc.EDataType.Nothing, calc.EDataType.Bool)
        AddTypedOk(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Nothing, calc.EDataType.Obj, calc.EDataType.Bool)

        CheckOpTypeCompliance(store, eSoloOne, calc.EMathsOp.Equal, zTypePairs_OK, csSyntax_operators_solo.AddSubState("Operand Types", 0), zExpectedRight_OK)

        ' Nothing = Nothing is true, and every other sample compared with Nothing is false, in
        ' either order.
        AddTypedOk(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Nothing, calc.EDataType.Nothing, calc.EDataType.Bool, True)
        AddTypedOk_NothingPairs(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Int, calc.EDataType.Bool, False, False)
        AddTypedOk_NothingPairs(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Float, calc.EDataType.Bool, False, False)
        AddTypedOk_NothingPairs(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Duration, calc.EDataType.Bool, False, False)
        AddTypedOk_NothingPairs(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.D8, calc.EDataType.Bool, False, False)
        AddTypedOk_NothingPairs(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Bool, calc.EDataType.Bool, False, False)
        AddTypedOk_NothingPairs(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Str, calc.EDataType.Bool, False, False)

        CheckOpReturnValues(store, eSoloOne, calc.EMathsOp.Equal, zTypePairs_OK)

        ' Not Equal
        csSyntax_operators_solo = csSyntaxOps.AddSubState("Not Equal", 0)
        CheckTerm(store, "3<>2", eSoloOne, True, zOutput)
        CheckTerm(store, "3.7<>3.7", eSoloOne, False, zOutput)
        ' Negative durations are allowed. -4.56d and -2.6w differ, while 4d and 3d24h are both 96
        ' hours.
        CheckTerm(store, "-4.56d<>-2.6w", eSoloOne, True, zOutput)
        CheckTerm(store, "-4.56d<>2.6w", eSoloOne, True, zOutput)
        CheckTerm(store, "4d<>3d24h", eSoloOne, False, zOutput)
        CheckTerm(store, "3<>2.5", eSoloOne, True, zOutput)
        CheckTerm(store, "3.5<>2", eSoloOne, True, zOutput)
        CheckTerm(store, """sam""<> ""sam"" ", eSoloOne, False, zOutput)
        CheckTerm(store, """sam"" <> ""baker"" ", eSoloOne, True, zOutput)
        CheckTerm(store, "true <> true ", eSoloOne, False, zOutput)
        CheckTerm(store, "true <> false ", eSoloOne, True, zOutput)
        CheckTerm(store, "#2/July/03# <> #2/July/03# ", eSoloOne, False, zOutput)
        CheckTerm(store, "#2/July/03# <> #1/July/03# ", eSoloOne, True, zOutput)

        CheckTerm(store, "[EnumOne,One]<>[EnumOne,One]", eSoloOne, False, zOutput)
        CheckTerm(store, "[EnumOne,One]<>[EnumOne,Two]", eSoloOne, True, zOutput)
        CheckTerm(store, "[EnumOne,One]<>[EnumTwo,One]", eSoloOne, True, zOutput)

        CheckTerm(store, "solo_test <> solo_test ", eSoloOne, False, zOutput)
        CheckTerm(store, "solo_test <> solo_test.solo_test ", eSoloOne, True, zOutput)
        CheckTerm(store, "solo_test <> nothing ", eSoloOne, True, zOutput)
        CheckTerm(store, "nothing <> solo_test  ", eSoloOne, True, zOutput)
        CheckTerm(store, "solo_test <> solo_test2  ", eSoloOne, True, zOutput)
        PutOutputToCheckstateAndClear(zOutput, csSyntax_operators_solo.AddSubState("Resolve", 0))

        CheckLine_One(store, "compref_test2 <> solo_test2.compref_test ", etSolo1, zTerms, False, zOutput)
        CheckLine_One(store, "compref_test2.Field_time <> compref_test2.Field_Float ", etSolo1, zTerms, False, zOutput)
        CheckLine_One(store, "compref_test2.Field_Date <> compref_test2.Field_Time", etSolo1, zTerms, False, zOutput)
        CheckLine_One(store, "compref_test2.Field_Float <> compref_test2.Field_Date", etSolo1, zTerms, False, zOutput)

        ' Not Equal
        zTypePairs_OK = New Collection
        zExpectedRight_OK = New Collection

        AddTypedOk(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Int, calc.EDataType.Int, calc.EDataType.Bool)
        AddTypedOk(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Float, calc.EDataType.Float, calc.EDataType.Bool)
        AddTypedOk(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Int, calc.EDataType.Float, calc.EDataType.Bool)
        AddTypedOk(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Float, calc.EDataType.Int, calc.EDataType.Bool)

        AddTypedOk(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Str, calc.EDataType.Str, calc.EDataType.Bool)
        AddTypedOk(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Bool, calc.EDataType.Bool, calc.EDataType.Bool)
        AddTypedOk(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.D8, calc.EDataType.D8, calc.EDataType.Bool)
        AddTypedOk(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Obj, calc.EDataType.Obj, calc.EDataType.Bool)
        AddTypedOk(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.ValueCollection, calc.EDataType.ValueCollection, calc.EDataType.Bool)
        AddTypedOk(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Duration, calc.EDataType.Duration, calc.EDataType.Bool)
        'Add "arg2 anything", but expect obj anyway
        AddTypedOk(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Obj, calc.EDataType.Nothing, calc.EDataType.Bool)
        AddTypedOk(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Nothing, calc.EDataType.Obj, calc.EDataType.Bool)
        CheckOpTypeCompliance(store, eSoloOne, calc.EMathsOp.NotEqual, zTypePairs_OK, csSyntax_operators_solo.AddSubState("Operand Types", 0), zExpectedRight_OK)

        ' Not Equal mirrors Equal: Nothing <> Nothing is False, and any sample against Nothing is
        ' True.
        AddTypedOk(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Nothing, calc.EDataType.Nothing, calc.EDataType.Bool, False)
        AddTypedOk_NothingPairs(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Int, calc.EDataType.Bool, True, True)
        AddTypedOk_NothingPairs(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Float, calc.EDataType.Bool, True, True)
        AddTypedOk_NothingPairs(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Duration, calc.EDataType.Bool, True, True)
        AddTypedOk_NothingPairs(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.D8, calc.EDataType.Bool, True, True)
        AddTypedOk_NothingPairs(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Bool, calc.EDataType.Bool, True, True)
        AddTypedOk_NothingPairs(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Str, calc.EDataType.Bool, True, True)

        CheckOpReturnValues(store, eSoloOne, calc.EMathsOp.NotEqual, zTypePairs_OK)

        ' Greater than
        csSyntax_operators_solo = csSyntaxOps.AddSubState("Greater than", 0)
        CheckTerm(store, "3>2", eSoloOne, True, zOutput)
        CheckTerm(store, "3.7>3.7", eSoloOne, False, zOutput)
        CheckTerm(store, "3>2.5", eSoloOne, True, zOutput)
        CheckTerm(store, "3.5>2", eSoloOne, True, zOutput)
        CheckTerm(store, """sam""> ""sam"" ", eSoloOne, False, zOutput)
        CheckTerm(store, """B"" > ""A"" ", eSoloOne, True, zOutput)
        CheckTerm(store, "#3/July/03# > #2/July/03# ", eSoloOne, True, zOutput)
        CheckTerm(store, "#1/July/03# > #2/July/03# ", eSoloOne, False, zOutput)
        CheckTerm(store, "#1/July/03# > #1/July/03# ", eSoloOne, False, zOutput)
        CheckTerm(store, "-4.56d>-2.6d", eSoloOne, False, zOutput)
        CheckTerm(store, "4.56d>-2.6d", eSoloOne, True, zOutput)
        CheckTerm(store, "4d>3d24h", eSoloOne, False, zOutput)
        PutOutputToCheckstateAndClear(zOutput, csSyntax_operators_solo.AddSubState("Resolve", 0))

        zTypePairs_OK = New Collection
        zExpectedRight_OK = New Collection

        AddTypedOk(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Int, calc.EDataType.Int, calc.EDataType.Bool)
        AddTypedOk(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Float, calc.EDataType.Float, calc.EDataType.Bool)
        AddTypedOk(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Int, calc.EDataType.Float, calc.EDataType.Bool)
        AddTypedOk(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Float, calc.EDataType.Int, calc.EDataType.Bool)
        AddTypedOk(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Str, calc.EDataType.Str, calc.EDataType.Bool)
        AddTypedOk(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.D8, calc.EDataType.D8, calc.EDataType.Bool)
        AddTypedOk(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Duration, calc.EDataType.Duration, calc.EDataType.Bool)

        CheckOpTypeCompliance(store, eSoloOne, calc.EMathsOp.GrThan, zTypePairs_OK, csSyntax_operators_solo.AddSubState("Operand Types", 0), zExpectedRight_OK)

        ' In these expectations Nothing orders below every sample, so X > Nothing is True and
        ' Nothing > X is False.
        AddTypedOk_NothingPairs(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Int, calc.EDataType.Bool, True, False)
        AddTypedOk_NothingPairs(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Float, calc.EDataType.Bool, True, False)
        AddTypedOk_NothingPairs(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Str, calc.EDataType.Bool, True, False)
        AddTypedOk_NothingPairs(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Duration, calc.EDataType.Bool, True, False)
        AddTypedOk_NothingPairs(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.D8, calc.EDataType.Bool, True, False)

        CheckOpReturnValues(store, eSoloOne, calc.EMathsOp.GrThan, zTypePairs_OK)

        ' Less than
        csSyntax_operators_solo = csSyntaxOps.AddSubState("Less than", 0)
        CheckTerm(store, "3 < 2", eSoloOne, False, zOutput)
        CheckTerm(store, "3.7 < 3.7", eSoloOne, False, zOutput)
        CheckTerm(store, "1 < 2.5", eSoloOne, True, zOutput)
        CheckTerm(store, "3.5 < 4", eSoloOne, True, zOutput)
        CheckTerm(store, """sam"" < ""sam"" ", eSoloOne, False, zOutput)
        CheckTerm(store, """B"" < ""A"" ", eSoloOne, False, zOutput)
        CheckTerm(store, "#3/July/03# < #5/July/03# ", eSoloOne, True, zOutput)
        CheckTerm(store, "#5/July/03# < #3/July/03# ", eSoloOne, False, zOutput)
        CheckTerm(store, "#1/July/03# < #1/July/03# ", eSoloOne, False, zOutput)
        CheckTerm(store, "-4.56d<-2.6d", eSoloOne, True, zOutput)
        CheckTerm(store, "-4.56d<2.6d", eSoloOne, True, zOutput)
        CheckTerm(store, "4d<3d24h", eSoloOne, False, zOutput)
        PutOutputToCheckstateAndClear(zOutput, csSyntax_operators_solo.AddSubState("Resolve", 0))

        zTypePairs_OK = New Collection
        zExpectedRight_OK = New Collection
        AddTypedOk(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Int, calc.EDataType.Int, calc.EDataType.Bool)
        AddTypedOk(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Float, calc.EDataType.Float, calc.EDataType.Bool)
        AddTypedOk(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Int, calc.EDataType.Float, calc.EDataType.Bool)
        AddTypedOk(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Float, calc.EDataType.Int, calc.EDataType.Bool)
        AddTypedOk(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Str, calc.EDataType.Str, calc.EDataType.Bool)
        AddTypedOk(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.D8, calc.EDataType.D8, calc.EDataType.Bool)
        AddTypedOk(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Duration, calc.EDataType.Duration, calc.EDataType.Bool)

        CheckOpTypeCompliance(store, eSoloOne, calc.EMathsOp.LssThan, zTypePairs_OK, csSyntax_operators_solo.AddSubState("Operand Types", 0), zExpectedRight_OK)

        ' The mirror of the greater-than rule: X < Nothing is False and Nothing < X is True.
        AddTypedOk_NothingPairs(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Int, calc.EDataType.Bool, False, True)
        AddTypedOk_NothingPairs(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Float, calc.EDataType.Bool, False, True)
        AddTypedOk_NothingPairs(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Str, calc.EDataType.Bool, False, True)
        AddTypedOk_NothingPairs(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Duration, calc.EDataType.Bool, False, True)
        AddTypedOk_NothingPairs(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.D8, calc.EDataType.Bool, False, True)

        CheckOpReturnValues(store, eSoloOne, calc.EMathsOp.LssThan, zTypePairs_OK)

        ' Greater or Equal
        csSyntax_operators_solo = csSyntaxOps.AddSubState("Greater or  Equal", 0)
        CheckTerm(store, "3>=2", eSoloOne, True, zOutput)
        CheckTerm(store, "3.7>=3.7", eSoloOne, True, zOutput)
        CheckTerm(store, "3>=2.5", eSoloOne, True, zOutput)
        CheckTerm(store, "3.5>=2", eSoloOne, True, zOutput)
        CheckTerm(store, """sam"">= ""sam"" ", eSoloOne, True, zOutput)
        CheckTerm(store, """B"" >= ""A"" ", eSoloOne, True, zOutput)
        CheckTerm(store, "#3/July/03# >= #2/July/03# ", eSoloOne, True, zOutput)
        CheckTerm(store, "#1/July/03# >= #2/July/03# ", eSoloOne, False, zOutput)
        CheckTerm(store, "#1/July/03# >= #1/July/03# ", eSoloOne, True, zOutput)
        CheckTerm(store, "-4.56d>=-2.6d", eSoloOne, False, zOutput)
        CheckTerm(store, "-4.56d>=2.6d", eSoloOne, False, zOutput)
        CheckTerm(store, "4d>=3d24h", eSoloOne, True, zOutput)
        CheckTerm(store, "2.2>=2.2", eSoloOne, True, zOutput)
        PutOutputToCheckstateAndClear(zOutput, csSyntax_operators_solo.AddSubState("Resolve", 0))

        zTypePairs_OK = New Collection
        zExpectedRight_OK = New Collection

        AddTypedOk(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Int, calc.EDataType.Int, calc.EDataType.Bool)
        AddTypedOk(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Float, calc.EDataType.Float, calc.EDataType.Bool)
        AddTypedOk(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Int, calc.EDataType.Float, calc.EDataType.Bool)
        AddTypedOk(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Float, calc.EDataType.Int, calc.EDataType.Bool)
        AddTypedOk(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Str, calc.EDataType.Str, calc.EDataType.Bool)
        AddTypedOk(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.D8, calc.EDataType.D8, calc.EDataType.Bool)
        AddTypedOk(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Duration, calc.EDataType.Duration, calc.EDataType.Bool)
        CheckOpTypeCompliance(store, eSoloOne, calc.EMathsOp.GrEquThan, zTypePairs_OK, csSyntax_operators_solo.AddSubState("Operand Types", 0), zExpectedRight_OK)

        ' >= with Nothing is True when the sample is on the left and False when it is on the
        ' right.
        AddTypedOk_NothingPairs(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Int, calc.EDataType.Bool, True, False)
        AddTypedOk_NothingPairs(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Float, calc.EDataType.Bool, True, False)
        AddTypedOk_NothingPairs(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Str, calc.EDataType.Bool, True, False)
        AddTypedOk_NothingPairs(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Duration, calc.EDataType.Bool, True, False)
        AddTypedOk_NothingPairs(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.D8, calc.EDataType.Bool, True, False)

        CheckOpReturnValues(store, eSoloOne, calc.EMathsOp.GrEquThan, zTypePairs_OK)

        ' Less or Equal
        csSyntax_operators_solo = csSyntaxOps.AddSubState("Less or Equal", 0)
        CheckTerm(store, "3 <= 2", eSoloOne, False, zOutput)
        CheckTerm(store, "3.7 <= 3.7", eSoloOne, True, zOutput)
        CheckTerm(store, "1 <= 2.5", eSoloOne, True, zOutput)
        CheckTerm(store, "3.5 <= 4", eSoloOne, True, zOutput)
        CheckTerm(store, """sam"" <= ""sam"" ", eSoloOne, True, zOutput)
        CheckTerm(store, """B"" <= ""A"" ", eSoloOne, False, zOutput)
        CheckTerm(store, "#3/July/03# <= #5/July/03# ", eSoloOne, True, zOutput)
        CheckTerm(store, "#5/July/03# <= #3/July/03# ", eSoloOne, False, zOutput)
        CheckTerm(store, "#1/July/03# <= #1/July/03# ", eSoloOne, True, zOutput)
        CheckTerm(store, "-4.56d<=-2.6d", eSoloOne, True, zOutput)
        CheckTerm(store, "-4.56d<=2.6d", eSoloOne, True, zOutput)
        ' 4d and 3d24h are the same 96 hours, so <= and >= hold while < and > do not.
        CheckTerm(store, "4d<=3d24h", eSoloOne, True, zOutput)
        CheckTerm(store, "2.2<=2.2", eSoloOne, True, zOutput)
        PutOutputToCheckstateAndClear(zOutput, csSyntax_operators_solo.AddSubState("Resolve", 0))

        zTypePairs_OK = New Collection
        zExpectedRight_OK = New Collection

        AddTypedOk(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Int, calc.EDataType.Int, calc.EDataType.Bool)
        AddTypedOk(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Float, calc.EDataType.Float, calc.EDataType.Bool)
        AddTypedOk(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Int, calc.EDataType.Float, calc.EDataType.Bool)
        AddTypedOk(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Float, calc.EDataType.Int, calc.EDataType.Bool)
        AddTypedOk(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Str, calc.EDataType.Str, calc.EDataType.Bool)
        AddTypedOk(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.D8, calc.EDataType.D8, calc.EDataType.Bool)
        AddTypedOk(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Duration, calc.EDataType.Duration, calc.EDataType.Bool)

        CheckOpTypeCompliance(store, eSoloOne, calc.EMathsOp.LssEquThan, zTypePairs_OK, csSyntax_operators_solo.AddSubState("Operand Types", 0), zExpectedRight_OK)

        AddTypedOk_NothingPairs(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Int, calc.EDataType.Bool, False, True)
        AddTypedOk_NothingPairs(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Float, calc.EDataType.Bool, False, True)

        AddTypedOk_NothingPairs(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Str, calc.EDataType.Bool, False, True)
        AddTypedOk_NothingPairs(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Duration, calc.EDataType.Bool, False, True)
        AddTypedOk_NothingPairs(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.D8, calc.EDataType.Bool, False, True)

        CheckOpReturnValues(store, eSoloOne, calc.EMathsOp.LssEquThan, zTypePairs_OK)

        ' AND
        csSyntax_operators_solo = csSyntaxOps.AddSubState("AND", 0)
        CheckTerm(store, "true and true", eSoloOne, True, zOutput)
        CheckTerm(store, "false and true", eSoloOne, False, zOutput)
        CheckTerm(store, "true and false", eSoloOne, False, zOutput)
        CheckTerm(store, "false and false", eSoloOne, False, zOutput)

        ' And on collections keeps the shared rows. A collection with itself keeps all 10, and
        ' with the disjoint alt list it keeps 0.
        CheckTerm(store, "compref_test2", eSoloOne, "List of 10 'TermTest2' rows.", zOutput)
        CheckTerm(store, "compref_test2 and compref_test2", eSoloOne, "List of 10 'TermTest2' rows.", zOutput)
        CheckTerm(store, "compref_test2 and compref_test2_alt", eSoloOne, "List of 0 'TermTest2' rows.", zOutput)

        PutOutputToCheckstateAndClear(zOutput, csSyntax_operators_solo.AddSubState("Resolve", 0))
        zTypePairs_OK = New Collection
        zExpectedRight_OK = New Collection

        AddTypedOk(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Bool, calc.EDataType.Bool, calc.EDataType.Bool)
        AddTypedOk(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.ObjCollection, calc.EDataType.ObjCollection, calc.EDataType.ObjCollection)

        CheckOpTypeCompliance(store, eSoloOne, calc.EMathsOp.LogicalAnd, zTypePairs_OK, csSyntax_operators_solo.AddSubState("Operand Types", 0), zExpectedRight_OK)

        AddTypedOk_NothingPairs(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Bool, calc.EDataType.Bool, False, False)
        ' Bool and Nothing gives False, and an object collection and Nothing gives an empty list.
        AddTypedOk_NothingPairs(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.ObjCollection, calc.EDataType.ObjCollection, "List of 0 'TermTest2' rows.", "List of 0 'TermTest2' rows.")

        CheckOpReturnValues(store, eSoloOne, calc.EMathsOp.LogicalAnd, zTypePairs_OK)

        ' OR
        csSyntax_operators_solo = csSyntaxOps.AddSubState("OR", 0)
        CheckTerm(store, "true or true", eSoloOne, True, zOutput)
        CheckTerm(store, "false or true", eSoloOne, True, zOutput)
        CheckTerm(store, "true or false", eSoloOne, True, zOutput)
        CheckTerm(store, "false or false", eSoloOne, False, zOutput)

        CheckTerm(store, "compref_test2 or compref_test2", eSoloOne, "List of 10 'TermTest2' rows.", zOutput)
        ' Or merges without duplicates: 10 rows with itself, and 10 + 5 = 15 with the alt list. Or
        ' with Nothing returns the original 10 rows.
        CheckTerm(store, "compref_test2 or compref_test2_alt", eSoloOne, "List of 15 'TermTest2' rows.", zOutput)
        PutOutputToCheckstateAndClear(zOutput, csSyntax_operators_solo.AddSubState("Resolve", 0))

        zTypePairs_OK = New Collection
        zExpectedRight_OK = New Collection

        AddTypedOk(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Bool, calc.EDataType.Bool, calc.EDataType.Bool)
        AddTypedOk(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.ObjCollection, calc.EDataType.ObjCollection, calc.EDataType.ObjCollection)

        CheckOpTypeCompliance(store, eSoloOne, calc.EMathsOp.LogicalOr, zTypePairs_OK, csSyntax_operators_solo.AddSubState("Operand Types", 0), zExpectedRight_OK)
        AddTypedOk_NothingPairs(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.ObjCollection, calc.EDataType.ObjCollection, "List of 10 'TermTest2' rows.", "List of 10 'TermTest2' rows.")
        CheckOpReturnValues(store, eSoloOne, calc.EMathsOp.LogicalOr, zTypePairs_OK)

        ' NAND
        csSyntax_operators_solo = csSyntaxOps.AddSubState("NAND", 0)
        CheckTerm(store, "true nand true", eSoloOne, False, zOutput)
        CheckTerm(store, "false nand true", eSoloOne, True, zOutput)
        CheckTerm(store, "true nand false", eSoloOne, True, zOutput)
        CheckTerm(store, "false nand false", eSoloOne, True, zOutput)

        PutOutputToCheckstateAndClear(zOutput, csSyntax_operators_solo.AddSubState("Resolve", 0))

        zTypePairs_OK = New Collection
        zExpectedRight_OK = New Collection

        AddTypedOk(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Bool, calc.EDataType.Bool, calc.EDataType.Bool)
        CheckOpTypeCompliance(store, eSoloOne, calc.EMathsOp.LogicalNand, zTypePairs_OK, csSyntax_operators_solo.AddSubState("Operand Types", 0), zExpectedRight_OK)
        AddTypedOk_NothingPairs(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Bool, calc.EDataType.Bool, True, True)

        CheckOpReturnValues(store, eSoloOne, calc.EMathsOp.LogicalNand, zTypePairs_OK)

        ' NOR
        csSyntax_operators_solo = csSyntaxOps.AddSubState("NOR", 0)
        CheckTerm(store, "true nor true", eSoloOne, False, zOutput)
        CheckTerm(store, "false nor true", eSoloOne, False, zOutput)
        CheckTerm(store, "true nor false", eSoloOne, False, zOutput)
        CheckTerm(store, "false nor false", eSoloOne, True, zOutput)
        PutOutputToCheckstateAndClear(zOutput, csSyntax_operators_solo.AddSubState("Resolve", 0))

        zTypePairs_OK = New Collection
        zExpectedRight_OK = New Collection

        AddTypedOk(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Bool, calc.EDataType.Bool, calc.EDataType.Bool)
        CheckOpTypeCompliance(store, eSoloOne, calc.EMathsOp.LogicalNor, zTypePairs_OK, csSyntax_operators_solo.AddSubState("Operand Types", 0), zExpectedRight_OK)
        AddTypedOk_NothingPairs(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Bool, calc.EDataType.Bool, False, False)

        CheckOpReturnValues(store, eSoloOne, calc.EMathsOp.LogicalNor, zTypePairs_OK)

        ' XOR
        csSyntax_operators_solo = csSyntaxOps.AddSubState("XOR", 0)
        CheckTerm(store, "true xor true", eSoloOne, False, zOutput)
        CheckTerm(store, "false xor true", eSoloOne, True, zOutput)
        CheckTerm(store, "true xor false", eSoloOne, True, zOutput)
        CheckTerm(store, "false xor false", eSoloOne, False, zOutput)

        ' Xor keeps rows found on exactly one side, so a list with itself gives none and the two
        ' disjoint lists give all 15.
        CheckTerm(store, "compref_test2 xor compref_test2", eSoloOne, "List of 0 'TermTest2' rows.", zOutput)
        CheckTerm(store, "compref_test2 xor compref_test2_alt", eSoloOne, "List of 15 'TermTest2' rows.", zOutput)
        PutOutputToCheckstateAndClear(zOutput, csSyntax_operators_solo.AddSubState("Resolve", 0))


        zTypePairs_OK = New Collection
        zExpectedRight_OK = New Collection

        AddTypedOk(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Bool, calc.EDataType.Bool, calc.EDataType.Bool)
        AddTypedOk(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.ObjCollection, calc.EDataType.ObjCollection, calc.EDataType.ObjCollection)
        CheckOpTypeCompliance(store, eSoloOne, calc.EMathsOp.LogicalXor, zTypePairs_OK, csSyntax_operators_solo.AddSubState("Operand Types", 0), zExpectedRight_OK)
        AddTypedOk_NothingPairs(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.Bool, calc.EDataType.Bool, False, False)
        AddTypedOk_NothingPairs(zTypePairs_OK, zExpectedRight_OK, calc.EDataType.ObjCollection, calc.EDataType.ObjCollection, "List of 10 'TermTest2' rows.", "List of 10 'TermTest2' rows.")

        CheckOpReturnValues(store, eSoloOne, calc.EMathsOp.LogicalXor, zTypePairs_OK)

        ' End of Maths tests.
        ' ======================

        store.m_dbs.EndReadSession_att(iSessionToken)

        ' Holds one sub-state per operator, each with its Resolve and Operand Types children.
        Return csSyntaxOps

    End Function

    ''' <summary>
    ''' Checks one argument-type combination for f. The argument count comes from f.m_zArguments,
    ''' and the indices pick the type, syntax snippet and sample term from the parallel tables;
    ''' indices beyond the count are ignored. The text form must parse only if its key is in
    ''' zTypePairs_OK with m_bParseOK set. A CTermFunction built straight from the sample terms must
    ''' resolve OK in every case, and its value must pass IsExpectedValueOk when an entry exists.
    ''' </summary>
    Private Sub CheckFunction(ByVal store As Store.CStore, ByVal eContext As element.CElement, ByVal f As calc.CFunction, ByVal iarg1 As Int32, ByVal iarg2 As Int32, ByVal iarg3 As Int32, ByVal zTypePairs_OK As Collection)

        Dim bOK As Boolean
        Dim dt1 As calc.EDataType
        Dim dt2 As calc.EDataType
        Dim dt3 As calc.EDataType
        Dim cdt As CDtExpected
        Dim eTest As element.CElementType
        Dim sKey As String
        Dim s As String
        Dim bArgSyntaxError As Boolean
        Dim value As Object
        Dim sError As String
        Dim tor As general.ETryOpenResult
        Dim term As calc.CTerm
        ' col of log strings for test failures.
        Dim zOutputFails As New Collection
        Dim zOutput As New Collection
        Dim aTerms As Collection(Of calc.CTerm)

        sKey = ""
        eTest = eContext.p_et
        bArgSyntaxError = False
        dt1 = m_aTestTypes(iarg1)
        dt2 = m_aTestTypes(iarg2)
        dt3 = m_aTestTypes(iarg3)
        aTerms = New Collection(Of calc.CTerm)

        ' Example: Left with Str and Int gives the key "Str Int" and the text Left("sam",2), using
        ' the function's display name.
        s = f.m_sDisplay & "("

        sKey = ""
        Select Case f.m_zArguments.Count
            Case 1
                sKey = dt1.ToString
                s = s & CStr(m_zTypeSyntax.Item(dt1.ToString))
                aTerms.Add(m_aTestTerms(iarg1))
                ' An empty none snippet in the final argument would leave a gap in the text, so
                ' only the term check runs for such a combination.
                If dt1 = calc.EDataType.none Or dt1 = calc.EDataType.Any Then bArgSyntaxError = True
            Case 2
                sKey = dt1.ToString & " " & dt2.ToString
                s = s & CStr(m_zTypeSyntax.Item(dt1.ToString)) & "," & CStr(m_zTypeSyntax.Item(dt2.ToString))
                aTerms.Add(m_aTestTerms(iarg1))
                aTerms.Add(m_aTestTerms(iarg2))
                If dt2 = calc.EDataType.none Or dt2 = calc.EDataType.Any Then bArgSyntaxError = True
            Case 3
                sKey = dt1.ToString & " " & dt2.ToString & " " & dt3.ToString
                s = s & CStr(m_zTypeSyntax.Item(dt1.ToString)) & "," & CStr(m_zTypeSyntax.Item(dt2.ToString)) & "," & CStr(m_zTypeSyntax.Item(dt3.ToString))
                aTerms.Add(m_aTestTerms(iarg1))
                aTerms.Add(m_aTestTerms(iarg2))
                aTerms.Add(m_aTestTerms(iarg3))
                If dt3 = calc.EDataType.none Or dt3 = calc.EDataType.Any Then bArgSyntaxError = True
            Case Else
                ' Functions with no arguments or more than three are outside this sweep and stop
                ' here.
                gStop()
        End Select

        s = s & ")"
        bOK = zTypePairs_OK.Contains(sKey)
        If bOK Then
            cdt = CType(zTypePairs_OK.Item(sKey), CDtExpected)
            ' A key that is present but flagged not to parse still counts as a text form that must
            ' fail.
            bOK = cdt.m_bParseOK
        End If

        ' As in CheckOpTypeCompliance, the empty zOutput is passed as the named-term list and
        ' zOutputFails collects the lines. Neither is handed back to the caller.
        If Not bArgSyntaxError Then
            CheckLine_One(store, s, eTest, zOutput, bOK, zOutputFails)
        End If

        term = New calc.CTermFunction(store, f, aTerms)

        sError = ""
        value = Nothing
        tor = term.Resolve_try(eContext.p_Eiid, New calc.CResAssist(eContext.p_Eiid), New calc.CUpdateArgs(3, calc.EUpdateFlags.OpAlloc_Calc_Bind, Nothing), sError, value)
        gAssert(tor = general.ETryOpenResult.OK, "")
        gAssert(sError = "", "")
        ' cdt is Nothing when the key is absent, because the local starts without a value on each
        ' call. In that case the value is not checked.
        If Not cdt Is Nothing Then
            gAssert(cdt.IsExpectedValueOk(store, value), "")
        End If

    End Sub


    ''' <summary>
    ''' Runs CheckFunction for every combination of sample types across the function's argument
    ''' count: 11, 121 or 11 × 11 × 11 = 1331 calls. Indices for positions the function does not
    ''' take stay at 0 and are ignored by CheckFunction.
    ''' </summary>
    Friend Sub CheckFunctionArgTypeCompliance(ByVal store As Store.CStore, ByVal eContext As element.CElement, ByVal sFunction As String, ByVal zTypePairs_OK As Collection)
        ' Checks that going bade and added args to fn, is making correct syntax
        Dim f As calc.CFunction
        Dim iArgs As Int32
        Dim iArg3 As Int32
        Dim iArg2 As Int32
        Dim iArg1 As Int32

        ' The function is looked up by name through the calc singleton. Callers pass names in
        ' mixed case, such as FormatFLAg and not.
        f = modCalc.g_CalcSngtn.GetFunction(sFunction)
        iArgs = f.m_zArguments.Count

        For iArg1 = 0 To m_aTestTypes.Length - 1

            If iArgs > 1 Then

                For iArg2 = 0 To m_aTestTypes.Length - 1

                    If iArgs > 2 Then

                        For iArg3 = 0 To m_aTestTypes.Length - 1
                            ' 3
                            CheckFunction(store, eContext, f, iArg1, iArg2, iArg3, zTypePairs_OK)

                        Next iArg3

                    Else
                        ' 2
                        CheckFunction(store, eContext, f, iArg1, iArg2, iArg3, zTypePairs_OK)
                    End If

                Next iArg2

            Else
                ' 1
                CheckFunction(store, eContext, f, iArg1, iArg2, iArg3, zTypePairs_OK)

            End If

        Next iArg1

    End Sub

End Module
End Namespace
