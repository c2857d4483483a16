Namespace calc
    ''' <summary>
    ''' The Int32 tag a saved term starts with. WriteToBw writes CInt(p_type), so each value is the
    ''' ETermType of the term class gBrGetTerm builds for it.
    ''' </summary>
    Friend Enum ESerializedObjectType
        CTermFieldVal = ETermType.Literal
        CTermFlatList = ETermType.FlatList
        CTermDotField = ETermType.DotField
        CTermCalc = ETermType.Calc
        Cf_s_nl = ETermType.PassThru
        CTermFunc = ETermType.Func
        CTermThis = ETermType.This
        ObjectIsNothing = ETermType.None
        CTermNull = ETermType.Null
        CTermEnvVal = ETermType.EnvVariable
        CTerm_ObjRef = ETermType.ObjRef
        CTermError = ETermType.Err
        CFx_EnumRef = ETermType.EnumRef
    End Enum
End Namespace
