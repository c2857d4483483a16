Imports IXTETO.calc
Imports IXTETO.general
Imports IXTETO.UI_calc
Imports Xunit

''' <summary>
''' An expression typed into a calculation editor: parsed by gMakeTermFromString, checked by
''' ReviewTermForError and resolved with Resolve_try, as UI_calc's editors do.
''' </summary>
Public Class CalcTests

    ''' <summary>
    ''' xUnit makes a new instance for each test, so every test first points the global application
    ''' data at a fresh temporary user folder, before any calc code runs.
    ''' </summary>
    Public Sub New()
        modTestApp.InitAppData()
    End Sub

    ''' <summary>
    ''' Builds a term the way the editors do. gMakeTermFromString parses against a Simple context
    ''' type in mathematical syntax. Only if parsing leaves sError empty does ReviewTermForError
    ''' check the term against dtRequired. sError ends up holding the message from the first step
    ''' that fails, or "" when both pass. zSymbols, when given, lets names in the expression reach
    ''' those terms.
    ''' </summary>
    Private Function MakeTerm(ByVal sExp As String, ByRef sError As String, Optional ByVal zSymbols As Collection = Nothing, Optional ByVal dtRequired As EDataType = EDataType.Simple) As CTerm
        Dim env As New CNullEnv
        Dim dtContext As New CDataType(EDataType.Simple)
        Dim term As CTerm = modUICalc.gMakeTermFromString(env, sExp, dtContext, IXTETO.Parser.ESyntaxType.Mathematical, sError, zSymbols, New CDataType(dtRequired), 0)
        If sError = "" Then sError = modUICalc.ReviewTermForError(env, term, New CDataType(dtRequired), True, dtContext)
        Return term
    End Function

    ''' <summary>
    ''' Parses and resolves sExp, asserting that parsing, review and resolution report no error and
    ''' that Resolve_try returns OK. The value comes back as a boxed Object, so each test writes its
    ''' expected value as the Double, Integer, Long, String, Date, TimeSpan or Boolean it looks for.
    ''' </summary>
    Private Function Calc(ByVal sExp As String, Optional ByVal zSymbols As Collection = Nothing) As Object
        Dim sError As String = ""
        Dim term As CTerm = MakeTerm(sExp, sError, zSymbols)
        Assert.Equal("", sError)
        Dim value As Object = Nothing
        ' Resolution gets Nothing as its first argument and a CResAssist built on Nothing. Its
        ' update arguments carry a cycle id from modCalc.GetResolveCycleId and the
        ' OpAlloc_Calc_Bind flag. The value comes back through the last, ByRef, argument.
        Dim tor As ETryOpenResult = term.Resolve_try(Nothing, New CResAssist(Nothing), New CUpdateArgs(modCalc.GetResolveCycleId(), EUpdateFlags.OpAlloc_Calc_Bind, Nothing), sError, value)
        Assert.Equal(ETryOpenResult.OK, tor)
        Assert.Equal("", sError)
        Return value
    End Function

    ''' <summary>
    ''' Returns only the message from parsing and review, or "" if both pass; the term is discarded
    ''' and never resolved.
    ''' </summary>
    Private Function CalcError(ByVal sExp As String) As String
        Dim sError As String = ""
        MakeTerm(sExp, sError)
        Return sError
    End Function

    <Fact>
    Public Sub Arithmetic_FollowsOperatorPrecedenceAndBrackets()
        ' Multiplication binds tighter than addition: 2*3 + 4*5 = 6 + 20 = 26.
        Assert.Equal(26.0, Calc("2 * 3 + 4 * 5"))
        ' Power binds tighter than multiplication: 2 * (2^3) = 16, where (2*2)^3 would be 64.
        Assert.Equal(16.0, Calc("2 * 2 ^ 3"))
        Assert.Equal(3.0, Calc("2 * 3 -  6 / 2 "))
        ' Division groups left to right: (12/2)/3 = 2, where 12/(2/3) would be 18.
        Assert.Equal(2.0, Calc("12 / 2 / 3"))
        ' Trace: 2.3+3.7 = 6, 6*2.5 = 15, 15/3 = 5, 5 + -2.8 = 2.2, so a unary minus is accepted
        ' straight after an operator. The check runs to 10 decimal places because floating point
        ' does not hold 2.2 exactly.
        Assert.Equal(2.2, CDbl(Calc("(2.3 + 3.7)*2.5/3+-2.8")), 10)
        Assert.Equal(6.0, CDbl(Calc("((2.3 + 3.7)^2)^0.5")), 10)
    End Sub

    <Fact>
    Public Sub StringFunctions_GiveTheirText()
        Assert.Equal("Sam and Abb", Calc(" ""Sam"" + "" and "" + ""Abb"" "))
        ' Function names match without regard to case: Left, RIGHT, mid and Mid all resolve.
        Assert.Equal("Left", Calc("Left(""LeftRight"",4)"))
        ' A count past the end gives the whole string, not an error.
        Assert.Equal("LeftRight", Calc("RIGHT(""LeftRight"",40)"))
        ' Mid counts from 0: in "LeftRight" index 2 is 'f', so 4 characters from there give
        ' "ftRi".
        Assert.Equal("ftRi", Calc("mid(""LeftRight"",2,4)"))
        ' A start past the end gives an empty string.
        Assert.Equal("", Calc("Mid(""LeftRight"",40,2)"))
        Assert.Equal(3, Calc("Len(""sam"")"))
        Assert.Equal("ABCDEF", Calc("ToUpper(""abcDEF"")"))
        ' Inside a string literal, a doubled quote gives one quote character.
        Assert.Equal("jo""hn", Calc(" ""jo""""hn"" "))
    End Sub

    <Fact>
    Public Sub DatesAndDurations_AddSubtractAndConvert()
        ' A date literal plus a duration gives a Date: 2 July 2003 plus one day is 3 July 2003.
        Assert.Equal(New Date(2003, 7, 3), Calc("#2/July/03# + 1d"))
        Assert.Equal(New Date(2003, 6, 24), Calc("#1/July/03# - 1w"))
        ' Subtracting one date from another gives a TimeSpan, here 2 days.
        Assert.Equal(TimeSpan.FromDays(2), Calc("#3/July/03# - #1/July/03#"))
        ' Unit groups chain into one duration: 1w = 604800 s, 1.2d = 103680 s, 1h = 3600 s and 1m
        ' = 60 s, plus 1.5 s, for 712141.5 s. Fractional counts such as 1.2d and 1.5s are
        ' accepted.
        Assert.Equal(TimeSpan.FromSeconds(712141.5), Calc("1w1.2d1h1m1.5s"))
        ' A leading minus negates the whole chained duration, not only its first group.
        Assert.Equal(TimeSpan.FromSeconds(712141.5).Negate(), Calc("-1w1.2d1h1m1.5s"))
        ' 23h60m is 24 hours, so one day plus it is exactly two days.
        Assert.Equal(TimeSpan.FromDays(2), Calc("FromDays(1) + 23h60m"))
        ' A duration divided by a number stays a duration.
        Assert.Equal(TimeSpan.FromDays(1), Calc(" 2d/2"))
        ' Date parts come back as Integers.
        Assert.Equal(2006, Calc("Getyear(#6 dec 2006 09:05:00#)"))
        Assert.Equal(12, Calc("GetMonth(#6 dec 2006 09:05:00#)"))
    End Sub

    <Fact>
    Public Sub Comparisons_AndLogic_GiveBooleans()
        ' Both sides are worked out before they are compared: 6 = 6.
        Assert.Equal(True, Calc("2 * 3 =  3 + 3 "))
        Assert.Equal(True, Calc("-3<=0"))
        Assert.Equal(False, Calc("3.7<>3.7"))
        Assert.Equal(True, Calc("""B"" > ""A"" "))
        Assert.Equal(False, Calc("#1/July/03# > #2/July/03# "))
        ' Durations compare by length: 3d24h is 4 days, so 4d >= 3d24h holds.
        Assert.Equal(True, Calc("4d>=3d24h"))
        Assert.Equal(False, Calc("1d < 23h"))
        ' 25 hours < 1 day is False, and False nor False is True.
        Assert.Equal(True, Calc(" false nor (fromhours(25) < fromdays(1) ) "))
        Assert.Equal(False, Calc(" true and false and (2=2) "))
        ' Strings compare by content, so "sam"="sam" is True, and False xor True is True.
        Assert.Equal(True, Calc(" false xor(""sam""=""sam"") "))
    End Sub

    ''' <summary>
    ''' The Calculation dialog parses against its named pairs (p_zSymbols).
    ''' </summary>
    <Fact>
    Public Sub NamedTerms_AreResolvedBySymbol()
        ' The named term is a CTermLiteral whose m_sSymbol and collection key are both "Rate". The
        ' expression's lowercase "rate" still finds it, and 4.5 * 2 gives 9.
        Dim env As New CNullEnv
        Dim z As New Collection
        Dim t As New CTermLiteral(env, 4.5)
        t.m_sSymbol = "Rate"
        z.Add(t, "Rate")
        Assert.Equal(9.0, Calc("rate * 2", z))
    End Sub

    <Fact>
    Public Sub BadExpression_GivesAnError()
        ' The messages are compared as exact text, so any change of wording in the parser or
        ' review breaks these lines. A blank expression gives "Value is empty.".
        Assert.Equal("Expression expected after operator.", CalcError("1 +"))
        Assert.Equal("Function not recognized - 'func'", CalcError("func(1,2)"))
        Assert.Equal("Expecting '""' at end of string.", CalcError("""abc"))
        Assert.Equal("Expecting close bracket.", CalcError("(1+2"))
        Assert.Equal("Operator not recognized", CalcError("1 +* 2"))
        Assert.Equal("Value is empty.", CalcError("  "))
    End Sub

    <Fact>
    Public Sub EmptyBracketsBeforeAnOperator_GiveASyntaxError()
        ' Empty brackets followed by an operator give the general "Syntax error!" rather than one
        ' of the specific messages.
        Assert.Equal("Syntax error!", CalcError("() + 1"))
    End Sub

    <Fact>
    Public Sub DecimalPoint_IsReadAlikeInACommaDecimalCulture()
        Dim ci As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        ' de-DE uses a comma as its decimal separator, so this checks that "2.5" and "1.5h" are
        ' still read with a point. The Finally restores the thread's original culture, so later
        ' tests on this thread are not parsed under de-DE.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            Assert.Equal(5.0, Calc("2.5 * 2"))
            Assert.Equal(TimeSpan.FromMinutes(90), Calc("1.5h"))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = ci
        End Try
    End Sub

    <Fact>
    Public Sub TypeMismatch_GivesAnError()
        ' Operands of the wrong type are rejected. Each message names the operator ('Add',
        ' 'Equal', 'Minus', 'Gr Than') and either the operand that follows it or the type that
        ' comes before it.
        Assert.Equal("Operator 'Add' can not be followed by 'TRUE' in this situation.", CalcError("1 + true"))
        Assert.Equal("Operator 'Equal' can not be followed by '""a""' in this situation.", CalcError("1 = ""a"""))
        Assert.Equal("'Minus' can not be used after type 'String'", CalcError("""a"" - 1"))
        Assert.Equal("'Gr Than' can not be used after type 'Boolean'", CalcError("true > false"))
        Dim sError As String = ""
        ' Here a Boolean result is required; "1 + 2" is numeric, so the message lists the required
        ' type.
        MakeTerm("1 + 2", sError, Nothing, EDataType.Bool)
        Assert.Equal("Must resolve to type(s) : Boolean", sError)
    End Sub

    <Fact>
    Public Sub FunctionArguments_AreCheckedForCountAndType()
        Assert.Equal("Not enough arguments.", CalcError("Left(""a"")"))
        Assert.Equal("Function 'Left' has the wrong number of arguments.", CalcError("Left(""a"",1,2)"))
        Assert.Equal("Argument 1 of function 'Len' must be type(s) String", CalcError("Len(5)"))
        ' IF requires its second and third arguments to be exactly the same type, while Min only
        ' requires the same type and calls itself 'Lowest' in its message. Min also works on
        ' strings and on dates.
        Assert.Equal("Argument 2 and 3 of function 'IF' must return exactly the same type.", CalcError("If(true, 1, ""a"")"))
        Assert.Equal("Argument 1 and 2 of function 'Lowest' must return the same type.", CalcError("Min(""A"", 2.5)"))
        Assert.Equal("A", Calc("Min(""A"",""B"")"))
        Assert.Equal(New Date(2000, 6, 1), Calc("Min(#1/June/2000#,#2/June/2000#)"))
    End Sub

    ' With no context row type there is nothing to edit against, so the button leaves the term be.
    <Fact>
    Public Sub ExpressionEditorButton_WithoutAContext_LeavesTheTerm()
        Dim w As New IXTETO.GenericUI.WMain
        ' The editor gets the main window's store as both of its store arguments, and Nothing as
        ' its context row type.
        Dim ed As New WDualExpEditor(w.g_store, w.g_store, Nothing, BorderStyle.None)
        ' Control.OnClick is protected, so reflection reaches it to run the button's Click
        ' handlers on controls that are never shown.
        GetType(Control).GetMethod("OnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(ed.c_btnExpressionEditor, {EventArgs.Empty})
        ' p_term is still Nothing, so the handler built no term.
        Assert.Null(ed.p_term)
        ed.Dispose()
        w.Dispose()
    End Sub

    ''' <summary>
    ''' The pair editor (CPara_TermPair) wraps a lone left value in a one-operand calculation; a
    ''' calculated table unwraps it to the term inside (Table_Calculated, MakeBackAdderFieldTermList).
    ''' </summary>
    <Fact>
    Public Sub OneOperandCalculation_DropsThruToTheTermInside()
        Dim env As New CNullEnv
        Dim literal As New CTermLiteral(env, 5.0)
        Dim term As New CTermCalc(env)
        ' A calculation holding one operand and no operator is the shape the pair editor makes.
        term.AddOpTerm(EMathsOp.None, literal)
        ' Assert.Same checks identity: the very literal instance comes back.
        Assert.Same(literal, modUICalc.GetDropThruTerm(term))
    End Sub

    <Fact>
    Public Sub FunctionCall_WithAnEmptyArgument_Clones()
        Dim env As New CNullEnv
        Dim zArgs As New System.Collections.ObjectModel.Collection(Of CTerm)
        zArgs.Add(New CTermLiteral(env, "abc"))
        zArgs.Add(Nothing)
        ' Clone returns a less specific type, hence the CType back to CTermFunction.
        Dim tf As CTermFunction = CType(New CTermFunction(env, New functions.CFunc_Left, zArgs).Clone, CTermFunction)
        Assert.Equal(2, tf.m_ztermArguments.Count)
        ' The clone keeps the empty argument as Nothing in its own slot; it neither drops the slot
        ' nor fails.
        Assert.Null(tf.m_ztermArguments(1))
    End Sub

    <Fact>
    Public Sub Factorial_OfZeroIsOne()
        ' 0! is 1.
        Assert.Equal(1, Calc("Factorial(0)"))
        Assert.Equal(6, Calc("Factorial(3)"))
        ' 13! = 6227020800 is more than Integer's largest value, 2147483647, so the expected
        ' result is written as a Long.
        Assert.Equal(6227020800L, Calc("Factorial(13)"))
    End Sub

    ''' <summary>
    ''' A row of the grid cell type whose every field holds m_value; with no value, reading it fails.
    ''' </summary>
    Private Class CRow
        Implements IObj
        ''' <summary>
        ''' Every field read returns this one value; when it is Nothing the read throws instead.
        ''' </summary>
        Private ReadOnly m_value As Object
        Public Sub New(ByVal value As Object)
            m_value = value
        End Sub
        ''' <summary>
        ''' idPropDef is ignored, so any field reference reads m_value. A failing row makes itself
        ''' known by throwing Exception_TermResolutionError, not by returning a result code.
        ''' </summary>
        Public Function GetPropertyValue_try(ByVal idPropDef As Integer, ByVal ua As CUpdateArgs, ByRef value As Object) As ETryOpenResult Implements IObj.GetPropertyValue_try
            If m_value Is Nothing Then Throw New Exception_TermResolutionError("No value.")
            value = m_value
            Return ETryOpenResult.OK
        End Function
        Public Function EnsureOpen_try() As ETryOpenResult Implements IObj.EnsureOpen_try
            Return ETryOpenResult.OK
        End Function
        Public Sub MarkAsNonGarbage(ByVal ua As CUpdateArgs) Implements IObj.MarkAsNonGarbage
        End Sub
        Public Function p_IsFlagSet(ByVal ObjFlags As EObjFlags) As Boolean Implements IObj.p_IsFlagSet
            Return False
        End Function
        Public ReadOnly Property p_ObjDef As IObjDef Implements IObj.p_ObjDef
            Get
                ' A new object definition, built on a CNullEnv, is made on every read.
                Return New IXTETO.UI_Sparse.CCalcGridContextObjDef(Nothing, New CNullEnv, Nothing, Nothing)
            End Get
        End Property
        Public ReadOnly Property p_objGhost As IObj Implements IObj.p_objGhost
            Get
                ' The row serves as its own ghost.
                Return Me
            End Get
        End Property
        Public ReadOnly Property p_sInstanceTitle As String Implements IObj.p_sInstanceTitle
            Get
                Return ""
            End Get
        End Property
        Public ReadOnly Property p_sUniqueKey As String Implements IObj.p_sUniqueKey
            Get
                Return ""
            End Get
        End Property
        Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
            ' Every row compares as equal to any object.
            Return 0
        End Function
    End Class

    ''' <summary>
    ''' A row whose expression fails is passed over: the row picked before it stays picked.
    ''' </summary>
    <Fact>
    Public Sub MemberHighest_PassesOverARowThatFails()
        Dim env As New CNullEnv
        ' ZObj is built with the same number that the CFieldRef below carries as its second
        ' argument.
        Dim zRows As New ZObj(120020006)
        Dim rowHighest As New CRow(5.0)
        zRows.Add(rowHighest)
        zRows.Add(New CRow(Nothing))
        zRows.Add(New CRow(3.0))
        Dim zArgs As New System.Collections.ObjectModel.Collection(Of CTerm)
        zArgs.Add(New CTermLiteral(env, zRows))
        ' A dot field over a pass-through term is the expression worked out for each row: field 1
        ' of that row.
        zArgs.Add(New CTermDotField(env, New CTermPassThru(env), New CFieldRef(1, 120020006)))
        Dim term As New CTermFunction(env, New functions.CFunc_MemberHighest, zArgs)
        Dim value As Object = Nothing
        ' Trace: row 1 gives 5.0 and is picked; row 2 throws and is passed over; row 3 gives 3.0,
        ' which is below 5.0, so row 1 stays. The result is the row itself, checked by identity.
        Assert.Equal(ETryOpenResult.OK, term.Resolve_try(Nothing, New CResAssist(Nothing), New CUpdateArgs(modCalc.GetResolveCycleId(), EUpdateFlags.OpAlloc_Calc_Bind, Nothing), "", value))
        Assert.Same(rowHighest, value)
    End Sub

    <Fact>
    Public Sub DataType_CastRules()
        Dim dtInt As New CDataType(EDataType.Int)
        ' Int can be cast to Float.
        Assert.True(dtInt.CanBeCastToAnyOf(New CDataType(EDataType.Float)))
        ' none as a target accepts Int, while none as a source fits nothing (see below).
        Assert.True(dtInt.CanBeCastToAnyOf(New CDataType(EDataType.none)))
        ' One type can combine flags; Int matches neither part of Str Or D8.
        Assert.False(dtInt.CanBeCastToAnyOf(New CDataType(EDataType.Str Or EDataType.D8)))
        Assert.True(New CDataType(EDataType.Str).CanBeCastToAnyOf(New CDataType(EDataType.Simple)))
        ' A type built from the string "bad" casts to nothing, not even to Any.
        Assert.False(New CDataType("bad").CanBeCastToAnyOf(New CDataType(EDataType.Any)))
        Assert.False(New CDataType(EDataType.none).CanBeCastToAnyOf(New CDataType(EDataType.Simple)))
        ' A solo composite reference with id 7 casts to an object type with id 7.
        Assert.True(New CDataType(EDataType.CompRefSolo, 7).CanBeCastToAnyOf(New CDataType(EDataType.Obj, 7)))
        ' Object ids must match, except that an object target with id 0 accepts id 7.
        Assert.False(New CDataType(EDataType.Obj, 7).CanBeCastToAnyOf(New CDataType(EDataType.Obj, 8)))
        Assert.True(New CDataType(EDataType.Obj, 7).CanBeCastToAnyOf(New CDataType(EDataType.Obj, 0)))
        ' Enumerations with different ids do not cast to each other.
        Assert.False(New CDataType(EDataType.Enumeration, 3).CanBeCastToAnyOf(New CDataType(EDataType.Enumeration, 4)))
    End Sub

End Class
