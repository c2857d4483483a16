' Holds the calculation engine's shared tables and its operator type rules. It keeps a registry of
' built-in functions keyed by lowercase display name, filled in the constructor, and two indexes
' of constant enumerations: one by negative ID and one by lowercase name. GetResultTypeTOT works
' out which result types an operator can give for a pair of operand types. GetReqDtForOp works out
' which types may stand on the other side once the first operand and the operator are known. Both
' build an EDataType bit set plus an element or tag ID, treat enumeration operands as Float, and
' check object collection rules against env's object definitions through their ghost definitions.
' GetEtd resolves enumeration types by looking in env first and then in the constant enumerations.
Option Explicit On
Option Strict On

Imports IXTETO.general
Imports IXTETO.calc.functions


Namespace calc

Friend Class CCalcSngtn
    ''' <summary>
    ''' Keyed by lowercase m_sDisplay through AddFunction, so GetFunction lookups ignore case, and a
    ''' second function with the same display name makes Collection.Add throw.
    ''' </summary>
    Friend m_zFunctions As New Collection 'name -> CFunction
    ''' <summary>
    ''' Holds CConstEnum entries keyed by the decimal text of their negative m_uid, such as "-2";
    ''' GetEtd reads it only for IDs below -1.
    ''' </summary>
    Friend m_zConstEnums As New Collection 'ID -> CEnumTypeDefId
    ''' <summary>
    ''' Holds the same CConstEnum objects as m_zConstEnums, keyed by lowercase name for
    ''' GetConstEnum.
    ''' </summary>
    Friend m_zConstEnumsByName As New Collection 'enum name -> CEnumTypeDefId
    ''' <summary>
    ''' Next ID for AddNewConstEnum. It starts at -2 and counts down, so constant enums get -2, -3
    ''' and so on. GetEtd sends every ID above -1 to env, so these never clash with env IDs, and -1
    ''' itself resolves to nothing.
    ''' </summary>
    Friend m_i16NextCeID As Int16 = -2


    ''' <summary>
    ''' Combines two operand types and an operator into the set of possible result types. Each
    ''' matching rule ORs in one EDataType bit, so several bits can be set at once, and none set
    ''' means the pair does not suit op. eid starts at -1 and is replaced by the value-collection
    ''' tag or the shared object definition ID when those rules match. Example with Subtract: D8 and
    ''' D8 gives Duration, and D8 then Duration gives D8. Duration then D8 misses both D8 rules,
    ''' because OneThenOther checks order.
    ''' </summary>
    Friend Function GetResultTypeTOT(ByVal env As IEnv, ByVal dtIn As CDataType, ByVal op As EMathsOp, ByVal dtIn2 As CDataType) As calc.CDataType
        ' Both operand types are required, since the enumeration substitution below reads m_dt
        ' from each.
        gAssert(dtIn Is Nothing = False, "")
        gAssert(dtIn2 Is Nothing = False, "")
        Dim r As EDataType = EDataType.none
        Dim d1 As CDataType
        Dim d2 As CDataType
        Dim eid As Long = -1

        d1 = dtIn
        ' An enumeration operand is swapped for a plain Float type, so the rules below treat it as
        ' a number; the caller's CDataType objects are not modified.
        If dtIn.m_dt = EDataType.Enumeration Then
            d1 = New CDataType(EDataType.Float)
        End If
        d2 = dtIn2
        If dtIn2.m_dt = EDataType.Enumeration Then
            d2 = New CDataType(EDataType.Float)
        End If

        Select Case op
            Case EMathsOp.Add
                ' Text concatenation applies only when both sides are strings.
                If Both(d1, d2, EDataType.Str) Then
                    r = r Or EDataType.Str
                End If

                ' Value collections add only when they share both the collection type and the tag,
                ' and that tag becomes the result's eid.
                If Both(d1, d2, EDataType.ValueCollection) AndAlso d1.p_ValueCollectionType = d2.p_ValueCollectionType AndAlso d1.p_TagValue64 = d2.p_TagValue64 Then
                    r = r Or EDataType.ValueCollection
                    eid = d1.p_TagValue64
                End If

                ' A date plus a duration, in either order, is a date.
                If EitherOr(d1, d2, EDataType.D8, EDataType.Duration) Then
                    r = r Or EDataType.D8
                End If
                If (Both(d1, d2, EDataType.Int)) Then r = r Or EDataType.Int
                If EitherOr(d1, d2, EDataType.Float, EDataType.Number) Then r = r Or EDataType.Float
                If Both(d1, d2, EDataType.Duration) Then r = r Or EDataType.Duration

                ' Any mix of objects and object collections goes to the helper, which adds
                ' ObjCollection only when both sides resolve to the same ghost object definition.
                If Both(d1, d2, EDataType.ObjCollection) _
                    Or Both(d1, d2, EDataType.Obj) _
                    Or EitherOr(d1, d2, EDataType.ObjCollection, EDataType.Obj) Then
                    GetReturnTypeForObjCollectionCombinations(env, d1, d2, r, eid)
                End If

                If OneThenOther(d1, d2, EDataType.D8, EDataType.Duration) Then
                    r = r Or EDataType.D8
                End If

            ' Order matters here: OneThenOther only accepts the date on the left, so a duration
            ' minus a date gets no D8 bit.
            Case EMathsOp.Subtract
                'date - 1 week is a date and not a duration
                If OneThenOther(d1, d2, EDataType.D8, EDataType.Duration) Then
                    r = r Or EDataType.D8
                End If

                If (Both(d1, d2, EDataType.Int)) Then r = r Or EDataType.Int
                If EitherOr(d1, d2, EDataType.Float, EDataType.Number) Then r = r Or EDataType.Float

                'date - date is a duration also
                If Both(d1, d2, EDataType.D8) Then r = r Or EDataType.Duration

                If Both(d1, d2, EDataType.Duration) Then r = r Or EDataType.Duration

                If OneThenOther(d1, d2, EDataType.D8, EDataType.Duration) Then
                    r = r Or EDataType.D8
                End If

            ' Duration divided by duration is a plain Float ratio. Only duration divided by a
            ' number keeps the Duration bit; a number divided by a duration matches neither
            ' duration rule.
            Case EMathsOp.Devide
                If Both(d1, d2, EDataType.Number) Then r = r Or EDataType.Float
                If Both(d1, d2, EDataType.Duration) Then r = r Or EDataType.Float
                If OneThenOther(d1, d2, EDataType.Duration, EDataType.Number) Then r = r Or EDataType.Duration 'duration / number

            ' Unlike division, the duration rule here uses EitherOr, so the number may stand on
            ' either side, as in 6 * 15 minutes.
            Case EMathsOp.Multiply
                '5 * 7 = 35
                If Both(d1, d2, EDataType.Int) Then r = r Or EDataType.Int
                '4.5 * 6 = 27, 6.25 * 4.4 = 27.5
                If EitherOr(d1, d2, EDataType.Float, EDataType.Number) Then r = r Or EDataType.Float
                '15 minutes * 6 = 15 x 6 minute 
                If EitherOr(d1, d2, EDataType.Duration, EDataType.Number) Then r = r Or EDataType.Duration


            Case EMathsOp.ToThePower
                If Both(d1, d2, EDataType.Int) Then r = r Or EDataType.Int
                If EitherOr(d1, d2, EDataType.Float, EDataType.Number) Then r = r Or EDataType.Float

            ' Two identical types compare when their shared bits fall inside the fixed mask.
            ' Numbers, an object against Nothing, text kinds, enums with the same uid and value
            ' collections of the same collection type also give Bool.
            Case EMathsOp.Equal, EMathsOp.NotEqual
                If d1.m_dt = d2.m_dt Then
                    Dim t As Integer = (d1.m_dt And d2.m_dt) And 2335
                    If t <> 0 Then
                        r = r Or EDataType.Bool
                    End If
                End If
                If Both(d1, d2, EDataType.Number) Then r = r Or EDataType.Bool
                If EitherOr(d1, d2, EDataType.Obj, EDataType.Nothing) Then r = r Or EDataType.Bool
                If EitherOr(d1, d2, EDataType.Obj, EDataType.Nothing) Then r = r Or EDataType.Bool

                If Both(d1, d2, EDataType.Str Or EDataType.Text) Then r = r Or EDataType.Bool
                'if the enumeration are the same tytpe the returnt ype is bool
                If Both(d1, d2, EDataType.Enumeration) And d1.p_uidEnum = d2.p_uidEnum Then
                    r = r Or EDataType.Bool
                End If
                If Both(d1, d2, EDataType.ValueCollection) Then
                    If d1.p_ValueCollectionType = d2.p_ValueCollectionType Then
                        r = r Or EDataType.Bool
                    End If
                End If


            ' Ordering comparisons need either the same type with bits inside OnlyOrderables, or
            ' two numbers.
            Case EMathsOp.GrThan, EMathsOp.LssThan, EMathsOp.GrEquThan, EMathsOp.LssEquThan
                If d1.m_dt = d2.m_dt Then
                    Dim t As Integer = (d1.m_dt And d2.m_dt) And EDataType.OnlyOrderables
                    If t <> 0 Then
                        r = r Or EDataType.Bool
                    End If
                End If
                If Both(d1, d2, EDataType.Number) Then r = r Or EDataType.Bool

            Case EMathsOp.LogicalNor, EMathsOp.LogicalNand
                If Both(d1, d2, EDataType.Bool) Then
                    r = r Or EDataType.Bool
                End If

            ' And, Xor and Or work on two Bools, or as set operations on two object collections of
            ' one ghost definition. Because of the ElseIf, Bool is chosen when both could apply.
            Case EMathsOp.LogicalAnd, EMathsOp.LogicalXor, EMathsOp.LogicalOr
                If Both(d1, d2, EDataType.Bool) Then
                    r = r Or EDataType.Bool
                ElseIf Both(d1, d2, EDataType.ObjCollection) Then
                    GetReturnTypeForObjCollectionCombinations(env, d1, d2, r, eid)
                End If
        End Select
        ' eid stays -1 unless a value-collection or object-collection rule set it.
        Return New CDataType(r, eid)
    End Function


    ''' <summary>
    ''' Adds the ObjCollection bit to d and sets eid to the definition ID, but only if all of these
    ''' hold: both element types are non-zero, both resolve in env with EGhost.No, both have a ghost
    ''' definition, the two ghosts are one instance, and its p_id is non-zero. If any check fails, d
    ''' and eid stay as the caller had them. Both are ByRef, so the bit joins whatever the caller
    ''' has already ORed in.
    ''' </summary>
    Public Sub GetReturnTypeForObjCollectionCombinations(ByVal env As IEnv, ByVal dt As CDataType, ByVal dt2 As CDataType, ByRef d As EDataType, ByRef eid As Long)
        'they have to be for the same element type and they have to be a for
        'a speific obj collection
        If (dt.p_uidElementType <> 0) And (dt2.p_uidElementType <> 0) Then
            Dim od As IObjDef = env.GetObjDef(dt.p_uidElementType, EGhost.No)
            Dim od2 As IObjDef = env.GetObjDef(dt2.p_uidElementType, EGhost.No)
            If Not (od Is Nothing) And Not (od2 Is Nothing) Then
                ' The comparison is made on the ghost definitions, so two element types sharing
                ' one ghost count as the same.
                od = od.p_odGhost
                od2 = od2.p_odGhost
                If Not (od Is Nothing) And Not (od2 Is Nothing) Then
                    If (od Is od2) AndAlso (od.p_id <> 0) Then
                        d = d Or EDataType.ObjCollection
                        eid = od.p_id
                    End If
                End If
            End If
        End If
    End Sub


    ''' <summary>
    ''' Gives the set of types the other operand of op may have, given the first operand dtIn, in
    ''' the same bit-set form as GetResultTypeTOT; an empty set means op does not apply. eid 0 marks
    ''' a general match with no particular element, and -1 remains when no rule set it. Example: a
    ''' D8 on the left of Subtract accepts Duration or D8, matching the D8 - Duration and D8 - D8
    ''' rules in GetResultTypeTOT.
    ''' </summary>
    Public Function GetReqDtForOp(ByVal env As IEnv, ByVal dtIn As CDataType, ByVal op As EMathsOp) As CDataType
        Dim r As EDataType = EDataType.none
        Dim d1 As CDataType
        Dim eid As Long = -1

        d1 = dtIn
        If dtIn.m_dt = EDataType.Enumeration Then
            d1 = New CDataType(EDataType.Float)
        End If

        Select Case op
            Case EMathsOp.Add
                If d1.bIs(EDataType.Str) Then
                    r = r Or EDataType.Str
                End If
                If d1.bIs(EDataType.ValueCollection) Then
                    r = r Or EDataType.ValueCollection
                    eid = d1.p_ValueCollectionType
                End If

                ' Numbers and enums accept each other, because GetResultTypeTOT treats
                ' enumerations as Float; the colon keeps eid = 0 inside the single-line If.
                If d1.bIs(EDataType.Number) Or d1.bIs(EDataType.Enumeration) Then r = r Or EDataType.Number Or EDataType.Enumeration : eid = 0

                ' A duration can be added to a duration or a date, but a date only to a duration.
                If d1.bIs(EDataType.Duration) Then r = r Or EDataType.Duration Or EDataType.D8
                If d1.bIs(EDataType.D8) Then r = r Or EDataType.Duration


                ' An object or object collection whose element type has a ghost definition accepts
                ' either kind with eid 0. The element type is not pinned here; the same-definition
                ' check is left to GetResultTypeTOT.
                If d1.bIs(EDataType.Obj Or EDataType.ObjCollection) Then
                    If d1.p_uidElementType <> 0 Then
                        Dim od As IObjDef = env.GetObjDef(d1.p_uidElementType, EGhost.No)
                        If Not od Is Nothing Then
                            od = od.p_odGhost
                            If Not od Is Nothing Then
                                r = r Or EDataType.ObjCollection Or EDataType.Obj
                                eid = 0 'objcollection or a obj that points to the god object
                            End If
                        End If
                    End If

                End If

            Case EMathsOp.Subtract
                If d1.bIs(EDataType.D8) Then r = r Or EDataType.Duration Or EDataType.D8
                If d1.bIs(EDataType.Number) Or d1.bIs(EDataType.Enumeration) Then r = r Or EDataType.Number Or EDataType.Enumeration : eid = 0

                If d1.bIs(EDataType.Duration) Then r = r Or EDataType.Duration 'duration to subsrtact from duration


            ' A numeric left side accepts a number, a duration or an enum. A duration left side
            ' adds numbers and enums.
            Case EMathsOp.Multiply
                '5 * 0.5 = 2.5
                If d1.bIs(EDataType.IntFloaOrNumberT) Then r = r Or EDataType.Number Or EDataType.Duration Or EDataType.Enumeration : eid = 0
                'sensible 5 minutes * 5 minutes
                If d1.bIs(EDataType.Duration) Then r = r Or EDataType.Number Or EDataType.Enumeration : eid = 0

            ' A number, duration or enum on the left accepts a number or enum divisor, and a
            ' duration also accepts a duration divisor. This mirrors the Float and Duration
            ' results in GetResultTypeTOT.
            Case EMathsOp.Devide
                If d1.bIs(EDataType.Number Or EDataType.Duration Or EDataType.Enumeration) Then r = r Or EDataType.Number Or EDataType.Enumeration : eid = 0
                'duration / duration
                If d1.bIs(EDataType.Duration) Then r = r Or EDataType.Duration

            Case EMathsOp.ToThePower
                If d1.bIs(EDataType.IntFloaOrNumberT) Then r = r Or EDataType.Number Or EDataType.Enumeration : eid = 0

            Case EMathsOp.Equal, EMathsOp.NotEqual
                ' Equality starts from the left type's own bits, masked to non-object kinds plus
                ' ObjCollection. It then widens to pair numbers with enums and Obj with Nothing in
                ' both directions, and a value collection carries its tag as eid.
                r = d1.m_dt And (EDataType.NotObjBits Or EDataType.ObjCollection)

                If d1.bIs(EDataType.Number Or EDataType.Enumeration) Then r = r Or EDataType.Number Or EDataType.Enumeration : eid = 0
                If d1.bIs(EDataType.ValueCollection) Then
                    eid = d1.p_TagValue64
                End If
                If d1.bIs(EDataType.Obj) Then r = r Or EDataType.Nothing : eid = 0
                If d1.bIs(EDataType.Nothing) Then r = r Or EDataType.Obj : eid = 0

            Case EMathsOp.GrThan, EMathsOp.LssThan, EMathsOp.GrEquThan, EMathsOp.LssEquThan
                ' Ordering accepts only the orderable bits of the left type, plus numbers and
                ' enums for each other; eid is left at -1.
                r = d1.m_dt And EDataType.OnlyOrderables
                If d1.bIs(EDataType.Number Or EDataType.Enumeration) Then r = r Or EDataType.Number Or EDataType.Enumeration

            Case EMathsOp.LogicalNor, EMathsOp.LogicalNand
                If d1.bIs(EDataType.Bool) Then r = r Or EDataType.Bool

            Case EMathsOp.LogicalAnd, EMathsOp.LogicalXor, EMathsOp.LogicalOr
                If d1.bIs(EDataType.Bool) Then
                    r = r Or EDataType.Bool
                ElseIf d1.bIs(EDataType.ObjCollection) Then
                    If d1.p_uidElementType <> 0 Then
                        Dim od As IObjDef = env.GetObjDef(d1.p_uidElementType, EGhost.No)
                        If Not od Is Nothing Then
                            od = od.p_odGhost
                            If Not od Is Nothing Then
                                r = r Or EDataType.ObjCollection
                                eid = 0
                            End If
                        End If
                    End If

                End If

        End Select
        Return New CDataType(r, eid)
    End Function


    ''' <summary>
    ''' Returns the method-style functions whose first argument can take dtPrime, in registration
    ''' order. A dtPrime of Nothing returns every method, and a method with no arguments is left out
    ''' when a type is given. The result is a new unkeyed collection, so it cannot be searched by
    ''' name.
    ''' </summary>
    Friend Function GetMethods(ByVal dtPrime As CDataType) As Collection
        Dim f As CFunction
        Dim zret As New Collection
        Dim b As Boolean
        For Each f In m_zFunctions
            'Is a method and there is a prime arg, so make sure the prime arg 
            'can be cast into the DT of the prime arg of the function.
            If f.m_bMethod Then
                b = False
                If dtPrime Is Nothing Then
                    'no prime data type constraint so alway ok!
                    b = True
                ElseIf f.p_NumArgs > 0 Then
                    b = dtPrime.CanBeCastToAnyOf(f.p_PrimeArg.m_dtRequired)
                End If
                If b Then
                    zret.Add(f)
                End If
            End If
        Next

        Return zret

    End Function
    ''' <summary>
    ''' Returns a new unkeyed collection holding every registered function, methods included, in
    ''' registration order; adding to or removing from it leaves m_zFunctions as it is.
    ''' </summary>
    Friend Function GetFunctions() As Collection
        Dim f As CFunction
        Dim zret As New Collection
        Dim b As Boolean
        For Each f In m_zFunctions
            b = False
            zret.Add(f)
        Next
        Return zret
    End Function

    ''' <summary>
    ''' Keys by lowercase display name; a duplicate name makes Collection.Add raise an
    ''' ArgumentException.
    ''' </summary>
    Public Sub AddFunction(ByVal f As CFunction)
        m_zFunctions.Add(f, f.m_sDisplay.ToLower)
    End Sub


    ''' <summary>
    ''' Registers the built-in functions; the order here is the order in which GetMethods and
    ''' GetFunctions return them.
    ''' </summary>
    Public Sub New()

        AddFunction(New CFunc_ListCount)
        AddFunction(New CFunc_Filter)
        AddFunction(New CFunc_Member)
        AddFunction(New CFunc_Mean)
        AddFunction(New CFunc_Median)
        AddFunction(New CFunc_ListHighest)
        AddFunction(New CFunc_ListLowest)
        AddFunction(New CFunc_RootMeanSquare)
        AddFunction(New CFunc_Total)

        AddFunction(New CFunc_Seconds)
        AddFunction(New CFunc_Minutes)
        AddFunction(New CFunc_Hours)
        AddFunction(New CFunc_Days)
        AddFunction(New CFunc_Weeks)

        AddFunction(New CFunc_ACos)
        AddFunction(New CFunc_ACosh)
        AddFunction(New CFunc_ASin)
        AddFunction(New CFunc_ASinh)
        AddFunction(New CFunc_ATan)
        AddFunction(New CFunc_ATanh)
        AddFunction(New CFunc_ATan2)
        AddFunction(New CFunc_Cos)
        AddFunction(New CFunc_Cosh)
        AddFunction(New CFunc_Degrees)
        AddFunction(New CFunc_Radions)
        AddFunction(New CFunc_Sin)
        AddFunction(New CFunc_Sinh)
        AddFunction(New CFunc_Tan)
        AddFunction(New CFunc_Tanh)

        AddFunction(New CFunc_Abs)
        AddFunction(New CFunc_Exp)
        AddFunction(New CFunc_Factorial)
        AddFunction(New CFunc_If)
        AddFunction(New CFunc_Int)
        AddFunction(New CFunc_IsPositive)
        AddFunction(New CFunc_Ln)
        AddFunction(New CFunc_Log)
        AddFunction(New CFunc_Log10)
        AddFunction(New CFunc_Mod)

        AddFunction(New CFunc_Not)
        AddFunction(New CFunc_Now)

        AddFunction(New CFunc_RoundUp)
        AddFunction(New CFunc_RoundDown)
        AddFunction(New CFunc_Sign)
        AddFunction(New CFunc_SqrRoot)
        AddFunction(New CFunc_Truncate)
        AddFunction(New CFunc_Unique)

        AddFunction(New CFunc_Contains)
        AddFunction(New CFunc_MemberLowest)
        AddFunction(New CFunc_MemberHighest)

        AddFunction(New CFunc_FormatNumber)
        AddFunction(New CFunc_FormatDateTime)
        AddFunction(New CFunc_FormatDuration)
        AddFunction(New CFunc_FormatFlag)
        AddFunction(New CFunc_ToText)
        AddFunction(New CFunc_Left)
        AddFunction(New CFunc_Right)
        AddFunction(New CFunc_Mid)

        AddFunction(New CFunc_TextLen)

        AddFunction(New CFunc_ToUpper)
        AddFunction(New CFunc_ToLower)

        AddFunction(New CFunc_WeekDay)
        AddFunction(New CFunc_Date)
        AddFunction(New CFunc_Month)
        AddFunction(New CFunc_Year)

        AddFunction(New CFunc_MonthDay)

        AddFunction(New CFunc_Heigest)
        AddFunction(New CFunc_Lowest)


    End Sub


    ''' <summary>
    ''' Creates a constant enum with the next negative ID, then indexes it both by the ID text and
    ''' by the lowercase name.
    ''' </summary>
    Private Function AddNewConstEnum(ByVal sName As String) As CConstEnum
        Dim ce As New CConstEnum(sName, m_i16NextCeID)
        ' Moves the counter down so the next constant enum gets a lower, unused ID.
        m_i16NextCeID -= CType(1, Int16)
        m_zConstEnums.Add(ce, ce.m_uid.ToString)
        m_zConstEnumsByName.Add(ce, sName.ToLower)
        Return ce
    End Function

    ''' <summary>
    ''' Case-insensitive lookup by name; returns Nothing when the name is absent.
    ''' </summary>
    Friend Function GetConstEnum(ByVal sConstEnum As String) As CConstEnum
        If m_zConstEnumsByName.Contains(sConstEnum.ToLower) Then
            Return CType(m_zConstEnumsByName.Item(sConstEnum.ToLower), CConstEnum)
        End If
        Return Nothing
    End Function


    ''' <summary>
    ''' Env enum types take precedence. Constant enums are checked only when env has no type with
    ''' that name, and CConstEnum is assignable to CEnumTypeDefId.
    ''' </summary>
    Friend Function GetEtd(ByVal env As IEnv, ByVal sEnum As String) As CEnumTypeDefId
        Dim td As CEnumTypeDefId

        td = env.p_EnumType(sEnum)
        If td Is Nothing Then
            td = GetConstEnum(sEnum)
        End If
        Return td
    End Function


    ''' <summary>
    ''' IDs of 0 and above belong to env, IDs below -1 belong to the constant enums from
    ''' AddNewConstEnum, and -1 gives Nothing. For a negative ID with no entry, Collection.Item
    ''' throws; the exception is caught, so that case also returns Nothing.
    ''' </summary>
    Friend Function GetEtd(ByVal env As IEnv, ByVal euid As Long) As CEnumTypeDefId
        If euid > -1 Then
            Return env.p_EnumType(euid)
        ElseIf euid < -1 Then
            Try
                Return CType(m_zConstEnums.Item(euid.ToString), CEnumTypeDefId)
            Catch ex As Exception

            End Try
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' True when at least one operand passes bIs for r.
    ''' </summary>
    Private Function Either(ByVal d1 As CDataType, ByVal d2 As CDataType, ByVal r As EDataType) As Boolean
        If d1.bIs(r) Or d2.bIs(r) Then Return True
        Return False
    End Function


    ''' <summary>
    ''' Both operands must pass; And evaluates both calls.
    ''' </summary>
    Private Function Both(ByVal d1 As CDataType, ByVal d2 As CDataType, ByVal r As EDataType) As Boolean
        If d1.bIs(r) And d2.bIs(r) Then Return True
        Return False
    End Function


    ''' <summary>
    ''' Symmetric check: one operand is r1 and the other r2, in either order, as in date + duration
    ''' or duration + date.
    ''' </summary>
    Private Function EitherOr(ByVal d1 As CDataType, ByVal d2 As CDataType, ByVal r1 As EDataType, ByVal r2 As EDataType) As Boolean
        If d1.bIs(r1) And d2.bIs(r2) Then
            Return True
        End If
        If d1.bIs(r2) And d2.bIs(r1) Then
            Return True
        End If
        Return False
    End Function


    ''' <summary>
    ''' Order-sensitive form of EitherOr: d1 must pass r1 and d2 must pass r2. This lets Subtract
    ''' and Devide tell date - duration apart from duration - date.
    ''' </summary>
    Private Function OneThenOther(ByVal d1 As CDataType, ByVal d2 As CDataType, ByVal r1 As EDataType, ByVal r2 As EDataType) As Boolean
        If d1.bIs(r1) And d2.bIs(r2) Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Case-insensitive lookup by display name; returns Nothing when no such function is
    ''' registered.
    ''' </summary>
    Friend Function GetFunction(ByVal sFunction As String) As CFunction
        If m_zFunctions.Contains(sFunction.ToLower) Then
            Return CType(m_zFunctions.Item(sFunction.ToLower), CFunction)
        End If
        Return Nothing
    End Function

End Class

End Namespace
