' Flags for property definitions, backed by Long because members from Inheriting (&H80000000) up
' to xml (&H800000000000) do not fit in 32 bits; &H1 is unused.
Namespace calc
    <System.FlagsAttribute()> _
    Friend Enum EPropDefFlags As Long
        None = &H0
        OnlyRead = &H2
        Hidden = &H4
        NotBindableToGridColumn = &H8
        NotInObjectList = &H10
        RecalcType = &H20
        UserHiddenFromview = &H40
        UserHiddenFromCalcs = &H80
        ''' <summary>
        ''' &amp;H40 Or &amp;H80 = &amp;HC0, so (flags And UserHiddenAtAll) &lt;&gt; 0 is true when
        ''' either hidden bit is set, while equality with &amp;HC0 needs both.
        ''' </summary>
        UserHiddenAtAll = &HC0
        MetaRef = &H100
        Calculation = &H200
        NonDeletable = &H400
        InherentlyHiddenInCalcDropDown = &H800
        NonEditable = &H1000
        CompositeContainer = &H2000
        RelatedContext = &H4000
        ParentProp = &H8000
        BackAdder = &H10000
        RestrictedEdit = &H20000
        NonPersist = &H40000
        [WriteOnly] = &H80000
        CanApplyFilter = &H100000
        ListFilter = &H200000
        NoCopy = &H400000
        NoNewOnSave = &H800000
        Subtype = &H1000000
        InferSubtypeFromMetaref = &H2000000
        CommitNullValue = &H4000000
        ResultParamOnly = &H8000000
        PropDefFlag_Collections = &H10000000
        PropDefFlag_Lookup = &H20000000
        PropDefFlag_Obsolete = &H40000000
        ''' <summary>
        ''' The L suffix is needed: a bare &amp;H80000000 is an Integer literal of -2147483648,
        ''' which would sign-extend into every high bit of the Long.
        ''' </summary>
        Inheriting = &H80000000L
        PseudoWrite = &H100000000L
        OnList = &H200000000L
        LockedDesign = &H400000000L
        ViewVisible = &H800000000L
        CalcVisible = &H1000000000L
        UserVisible = &H2000000000L
        HardExpression = &H4000000000L
        SpecialAlium = &H8000000000L
        AffectOthers = &H10000000000L
        AffectsDynLabel = &H20000000000L
        StoredUpdateFirst = &H40000000000L
        Designer_Augmented = &H80000000000L
        IsInstSvc = &H100000000000L
        VBA = &H200000000000L
        weak = &H400000000000L
        xml = &H800000000000L
        ''' <summary>
        ''' These three names alias existing bits and add no new ones.
        ''' </summary>
        [ReadOnly] = OnlyRead
        Invisible = Hidden
        Not_Persistent = NonPersist
    End Enum
End Namespace
