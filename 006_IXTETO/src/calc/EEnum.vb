' Core calc enums: maths operators, runtime value kinds, update actions and flags,
' value-collection kinds, and the EDataType bit set, whose composite members Or base bits
' together. A second block in UI_calc adds dot-reference kinds and image identifiers.
' EUpdateFlags, EValueCollectionType and EDataType set All or Any to -1, which sets every bit.
Imports IXTETO.general
Namespace calc
    ''' <summary>
    ''' None is last (16), so an uninitialised EMathsOp is Add, not None.
    ''' </summary>
    Public Enum EMathsOp
        Add
        Subtract
        Devide
        Multiply
        GrThan
        LssThan
        GrEquThan
        LssEquThan
        Equal
        NotEqual
        LogicalAnd
        LogicalXor
        LogicalNor
        LogicalOr
        LogicalNand
        ToThePower
        None
    End Enum

    Friend Enum EValueType ' these value types correspont the pheramations of primative types flaged in CDataType
        Float
        Int
        Text
        DateTime
        Timespan
        [Boolean]
        Obj
        ObjList
        ValueList
        [Nothing]
    End Enum
    Friend Enum EUpdateAction
        None
        Recalculat
        Update
    End Enum
    ''' <summary>
    ''' CalcAndBind and OpAlloc_Calc_Bind both equal 3 (Calculate Or Bind), and Recalc equals
    ''' Calculate (1), so a value cannot reveal which alias was used.
    ''' </summary>
    <System.FlagsAttribute()> _
    Friend Enum EUpdateFlags
        none = &H0
        Calculate = &H1
        Bind = &H2
        Initial = &H4
        Refresh = &H8
        ForcedRecalc = &H10
        CalcAndBind = Calculate Or Bind
        Recalc = Calculate
        OpAlloc_Calc_Bind = Calculate Or Bind
        Update = &H20
        RefreshDependentProps = &H40
        ActivateSystemActivities = &H80
        ValueWrite = &H100
        StringWrite = &H200
        ReferenceWrite = &H400
        uflCurrent = &H800
        uflDerived = &H1000
        uflSticky = &H2000
        ''' <summary>
        ''' -1 sets every bit, so (flags And All) returns flags unchanged.
        ''' </summary>
        All = -1
    End Enum
    <System.FlagsAttribute()> _
    Friend Enum EValueCollectionType
        None = &H0
        Number = &H1
        DateTime = &H2
        Duration = &H4
        [String] = &H8
        All = -1
    End Enum


    <System.FlagsAttribute()> _
    Friend Enum EDataType
        none = &H0
        Float = &H1
        Int = &H2
        Str = &H4
        D8 = &H8
        Bool = &H10
        Enumeration = &H20
        CompRefCol = &H40
        AggReference = &H80
        Duration = &H100
        Blob = &H200
        CompRefSolo = &H400
        Obj = &H800
        ObjCollection = &H1000
        Err = &H4000
        ValueCollection = &H8000
        [Nothing] = &H10000
        ''' <summary>
        ''' &amp;H993F = Float, Int, Str, D8, Bool, Enumeration, Duration, Obj, ObjCollection and
        ''' ValueCollection; CompRefCol, AggReference, Blob, CompRefSolo, [Variant], Err, [Nothing]
        ''' and [Select] fall outside it.
        ''' </summary>
        AnyCalcType = &H993F
        Any = -1
        Number = Float Or Int
        ''' <summary>
        ''' &amp;H7FF covers every bit from Float (&amp;H1) to CompRefSolo (&amp;H400) but not Obj
        ''' (&amp;H800).
        ''' </summary>
        AnyField = &H7FF
        ''' <summary>
        ''' Works out to &amp;H13F; Mathematical below Ors the same seven bits, so the two are
        ''' equal.
        ''' </summary>
        Simple = Number Or D8 Or Str Or Bool Or Enumeration Or Duration
        Mathematical = Duration Or D8 Or Float Or Int Or Str Or Bool Or Enumeration
        [Variant] = &H2000
        [Select] = &H20000
        Text = Str
        IntFloaOrNumberT = Number
        ''' <summary>
        ''' &amp;H3 Or &amp;H8 Or &amp;H100 Or &amp;H20 = &amp;H12B, which leaves out Str.
        ''' </summary>
        GenericNumber = Number Or D8 Or Duration Or Enumeration
        ''' <summary>
        ''' Evaluates to &amp;H10F, the same as CalcableCollection.
        ''' </summary>
        OnlyOrderables = Number Or Str Or D8 Or Duration
        NotObjBits = Simple Or ValueCollection
        AnyCalcOrNothingType = AnyCalcType Or [Nothing]
        List = ObjCollection Or ValueCollection
        CalcableCollection = Number Or Str Or D8 Or Duration
    End Enum

End Namespace

Namespace UI_calc
    Friend Enum EDotRefType
        CompCol
        Mathematical
        All
    End Enum

    ''' <summary>
    ''' Twenty sequential members, from None (0) to ObjectShortcut_Committed (19).
    ''' </summary>
    Friend Enum EUICalcImgs
        None
        Softmember
        Member_SubList
        SoftMember_SubList
        Member_ObjRef
        SoftMember_ObjRef
        Parent
        ObjectListExtender
        ObjectListMembers
        Member_SubValueList
        SoftMember_SubValueList
        ObjectInstance
        Element_List_Folder
        ObjectShortcut
        ParentList
        Member_None
        SoftMember_none
        Member
        CommittedElement
        ObjectShortcut_Committed
    End Enum
End Namespace
