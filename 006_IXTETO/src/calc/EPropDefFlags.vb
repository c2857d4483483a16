Namespace calc
    ''' <summary>
    ''' Flags attribute, so combined values print as member names.
    ''' </summary>
    <System.FlagsAttribute()> _
    Friend Enum EPropDefFlags
        None = &H0
        OnlyRead = &H2
        Hidden = &H4
        NotBindableToGridColumn = &H8
        NotInObjectList = &H10
        RecalcType = &H20
        UserHiddenFromview = &H40
        UserHiddenFromCalcs = &H80
        ''' <summary>
        ''' &amp;HC0 is &amp;H40 Or &amp;H80; And with it is nonzero if either bit is set, and
        ''' equals it only when both are.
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
        ''' <summary>
        ''' &amp;H20000 still fits in the Int32 base type.
        ''' </summary>
        RestrictedEdit = &H20000
    End Enum
End Namespace
