' Parses formula text into a syntax tree and then turns that tree into calculation terms.
' SExpression's constructor moves an SText cursor through a small state machine that alternates
' operand terms and operators, and it recurses for bracketed sub-expressions. Every node derives
' from SSyntax, which keeps a start position and at most one error message with its position; a
' parent copies a child's error upward and stops parsing. MakeTerm on the root then converts the
' nodes into calc.CTerm objects. It passes a CParseContext whose context and required data types
' are swapped in and restored around each child. Bracketed literal references and a dot after a
' bracketed expression become SRefPart nodes that build their terms as a chain.
Namespace Parser
Class SExpression
  Inherits STerm
  ''' <summary>
  ''' The two collections are filled alternately by the constructor, so there is one more term than
  ''' operators unless the text ends on an operator; VB Collection indexing starts at 1.
  ''' </summary>
  Friend m_zTerms As New Collection ' Of STerm
  Friend m_zOps As New Collection ' Of SOperator

  ''' <summary>
  ''' Rebuilds the text by interleaving terms and operators with single spaces, for example terms a
  ''' and b with operator + give "a + b". A trailing operator with no following term gives "a + ".
  ''' </summary>
  Friend Overrides Function p_text() As String
    Dim ieTerms As System.Collections.IEnumerator = m_zTerms.GetEnumerator
    Dim ieOps As System.Collections.IEnumerator = m_zOps.GetEnumerator
    Dim sText As String = ""

    While ieTerms.MoveNext
      sText &= DirectCast(ieTerms.Current, STerm).p_text
      If Not ieOps.MoveNext Then Exit While
      sText = sText & " " & DirectCast(ieOps.Current, SOperator).p_text & " "

    End While
    Return sText
  End Function
  ''' <summary>
  ''' Builds a CTermCalc from the operands left to right and applies precedence only at the end.
  ''' Each operand is type-checked only against the operand just before it, not against a running
  ''' result: in "1 + 2 * 3" the '*' check uses the type of 2.
  ''' </summary>
  Friend Overrides Function Do_MakeTerm(pc As CParseContext) As IXTETO.calc.CTerm
    If p_bEmpty Then
      Return Nothing
    End If
    If m_zTerms.Count = 0 Then
      SyntaxError(0, "Expression expected.")
      Return Nothing
    End If

    Dim dtContext As IXTETO.calc.CDataType
    Dim sOpsError As String = ""
    If m_zOps.Count > 0 Then
      Dim termCalc As New calc.CTermCalc(pc.m_env)
      Dim ieTerms As System.Collections.IEnumerator = m_zTerms.GetEnumerator
      Dim ieOps As System.Collections.IEnumerator = m_zOps.GetEnumerator
      If ieTerms.MoveNext Then
        Dim term As STerm = DirectCast(ieTerms.Current, STerm)

        Dim tc As calc.CTerm = term.MakeTerm(pc)
        If term.p_bIsSyntaxError Then SetSyntaxError(term) : Return Nothing
        If tc Is Nothing Then SyntaxError(Me.m_iStart, "Syntax error!") : Return Nothing
        ' The first operand has no operator in front of it, so it is stored with EMathsOp.None.
        termCalc.AddOpTerm(IXTETO.calc.EMathsOp.None, tc)
        While ieOps.MoveNext
          ieTerms.MoveNext()
          Dim iOp As calc.EMathsOp = DirectCast(ieOps.Current, SOperator).m_Op
          ' dtContext here is the type returned by the previous operand, which GetReqDtForOp then
          ' maps to the type the operator needs on its right-hand side.
          dtContext = tc.GetReturnType(pc.m_dtContext, sOpsError)
          If sOpsError <> "" Then
            SyntaxError(term.m_iStart, sOpsError)
            Return Nothing
          End If
          dtContext = calc.modCalc.g_CalcSngtn.GetReqDtForOp(pc.m_env, dtContext, iOp)
          If dtContext Is Nothing Then
            SyntaxError(term.m_iStart, "Operand the wrong type for operator '" & calc.modCalcNames.p_OpDisplay(iOp) & "'")
            Return Nothing
          End If
          ' The required type applies only while the right-hand operand is built, so the caller's
          ' value is saved and restored straight after.
          Dim dtLast As calc.CDataType = pc.m_tdRequired
          pc.m_tdRequired = dtContext
          term = DirectCast(ieTerms.Current, STerm)
          tc = term.MakeTerm(pc)
          pc.m_tdRequired = dtLast
          If term.p_bIsSyntaxError Then SetSyntaxError(term) : Return Nothing
          If tc Is Nothing Then SyntaxError(Me.m_iStart, "Syntax error!") : Return Nothing
          If Not tc.IsTypePossible(pc.m_dtContext, dtContext, sOpsError) Then
            SyntaxError(m_iStart, "Operator '" & iOp.ToString & "' can not be followed by '" & tc.p_syntax & "' in this situation.")
            Return Nothing
          End If
          termCalc.AddOpTerm(iOp, tc)
        End While
      End If
      ' The terms were added strictly left to right, so precedence has to be applied after the
      ' loop, before the CTermCalc is returned.
      termCalc.EnsureOperatorPrecedence()
      Return termCalc
    Else
      ' With no operators there is exactly one term, so the expression is returned as that term's
      ' own result instead of being wrapped in a CTermCalc.
      Dim ter As calc.CTerm = DirectCast(m_zTerms(1), STerm).MakeTerm(pc)
      If ter Is Nothing Then
        SetSyntaxError(DirectCast(m_zTerms(1), STerm))
      End If
      Return ter
    End If




  End Function
  Enum EExopressionSubState
    InitialWhiteSpace
    PostOpWhiteSpace
    PostTermWhiteSpace
  End Enum
  Enum EExpectingExpression
    yes
    no
  End Enum
  ''' <summary>
  ''' A bracket pair with nothing inside gives an expression with no terms, and an expression whose
  ''' only term is such an empty one counts as empty too, so "(( ))" is empty.
  ''' </summary>
  Public Overrides ReadOnly Property p_bEmpty As Boolean
    Get
      If m_zTerms.Count = 0 Then Return True
      If m_zTerms.Count = 1 Then
        Dim t As STerm = DirectCast(m_zTerms(1), STerm)
        Return (t.p_bEmpty)
      End If
      Return False
    End Get
  End Property
  ''' <summary>
  ''' Because terms and operators alternate, having as many operators as terms (and at least one
  ''' term) means the last item parsed was an operator with no operand after it.
  ''' </summary>
  Public ReadOnly Property p_bIsHangingOp As Boolean
    Get
      Return (m_zTerms.Count <= m_zOps.Count And m_zTerms.Count > 0)
    End Get
  End Property
  Public Shared Function CharacterizeASNumberPart(c As Char) As ENumberPart
    If c = "."c Then Return ENumberPart.point
    If SText.CharacterizeAsSimple(c) = SText.ESimType.digit Then
      Return ENumberPart.digit
    End If
    Return ENumberPart.none
  End Function
  ''' <summary>
  ''' Looks ahead with a local index so the cursor does not move. It skips an optional leading
  ''' minus, then digits and dots, and stops at the first other character. A following s, m, h, d or
  ''' w (any case) selects SDuration, so "-1.5h" gives a duration and "12.3" or "3x" give a number.
  ''' Both constructors receive the cursor at its original position and parse from there.
  ''' </summary>
  Public Function GetTermStartingWithDigitOrMinus(env As IXTETO.calc.IEnv, st As SText) As STerm
    Dim bIsDate As Boolean = False
    Dim c As Char = st.Char(st.m_at)
    Dim i As Integer = st.m_at
    If c = "-"c Then i += 1
    Dim bEndFound As Boolean = False
    While Not bEndFound
      c = st.Char(i)
      If c = "."c Then
        i += 1
      ElseIf SText.CharacterizeAsSimple(c) = SText.ESimType.digit Then
        i += 1
      ElseIf System.Char.ToLower(c) = "s"c Or System.Char.ToLower(c) = "m"c Or _
             System.Char.ToLower(c) = "h"c Or System.Char.ToLower(c) = "d"c Or _
             System.Char.ToLower(c) = "w"c Then
        bIsDate = True
        i += 1 : Exit While
      Else
        bEndFound = True
      End If
    End While
    If bIsDate Then
      Return New SDuration(env, st)
    End If
    Return New SNumber(env, st)
  End Function
  ''' <summary>
  ''' The operand states (initial and after an operator) expect a term, and the post-term state
  ''' expects an operator or a terminator. A close bracket, comma or end of line is left unconsumed
  ''' for the enclosing parser. Parsing stops on the first error, because AddTerm and AddOp return
  ''' True only when the child failed.
  ''' </summary>
  Public Sub New(env As IXTETO.calc.IEnv, st As SText, Optional ExpectingExpression As EExpectingExpression = EExpectingExpression.no)
    MyBase.new(env, st.m_at)
    Dim SS As EExopressionSubState = EExopressionSubState.InitialWhiteSpace
    Dim bEndFound As Boolean = False
    While Not bEndFound
      Select Case SS
        Case EExopressionSubState.InitialWhiteSpace, EExopressionSubState.PostOpWhiteSpace
          st.SkipWhiteSpace()
          Dim c As SText.ESimType = st.p_CharacterizeAt
          Select Case c
            Case SText.ESimType.EOL
              bEndFound = True
              ' The hanging-operator error is raised only when the current character is NUL, that
              ' is, at the true end of the text.
              If st.p_At = ChrW(0) Then
                If p_bIsHangingOp Then
                  SyntaxError(st, "Expression expected after operator.")
                End If
              End If
            Case SText.ESimType.AlphaUnderscore, SText.ESimType.OpenSqrBracket
              bEndFound = AddTerm(New SReference(m_env, st))
              SS = EExopressionSubState.PostTermWhiteSpace
            Case SText.ESimType.digit
              bEndFound = AddTerm(GetTermStartingWithDigitOrMinus(m_env, st))
              SS = EExopressionSubState.PostTermWhiteSpace
            Case SText.ESimType.Hash
              st.Advance()
              bEndFound = AddTerm(New SDate(m_env, st))
              SS = EExopressionSubState.PostTermWhiteSpace
            Case SText.ESimType.OpChar
              ' In operand position only a minus can start a term, as the sign of a number or
              ' duration; any other operator character is an error.
              If st.p_At = "-"c Then
                bEndFound = AddTerm(GetTermStartingWithDigitOrMinus(m_env, st))
                SS = EExopressionSubState.PostTermWhiteSpace
              Else
                bEndFound = True
                SyntaxError(st, "Expression expected")
              End If
            Case SText.ESimType.OpenBracket
              st.Advance()
              ' The inner expression consumes up to, but not including, its close bracket, and it
              ' inherits the same ExpectingExpression setting.
              Dim x As SExpression = New SExpression(m_env, st, ExpectingExpression)
              Dim y As STerm = x
              st.SkipWhiteSpace()
              If st.p_At <> ")"c Then
                SyntaxError(st, "Expecting close bracket.")
                bEndFound = True
              Else
                st.Advance()
                ' A dot straight after ")" turns the bracketed expression into the first part of a
                ' dotted reference, but only if the inner parse succeeded. For example "(a + b).x"
                ' references x on the result of a + b.
                If st.p_At = "."c And Not x.p_bIsSyntaxError Then
                  st.Advance()
                  y = New SReference(env, New SRefPart_Expression(env, x.m_iStart, x), st)
                End If
              End If
              ' When the close bracket is missing, the bracket message is recorded and the inner
              ' expression is not added, so any error inside it is not copied up.
              If Not bEndFound Then
                bEndFound = AddTerm(y)
              End If
              SS = EExopressionSubState.PostTermWhiteSpace
            Case SText.ESimType.Quote
              st.Advance()
              bEndFound = AddTerm(New SString(m_env, st))
              SS = EExopressionSubState.PostTermWhiteSpace
            Case SText.ESimType.CloseBracket
              If p_bIsHangingOp Then
                SyntaxError(st, "Expression expected after operator.")
              End If
              bEndFound = True
            Case SText.ESimType.Comma
              ' A comma before any term ends an empty expression without error, while a comma
              ' right after an operator is reported as a missing operand.
              If SS = EExopressionSubState.InitialWhiteSpace Then
                bEndFound = True
              Else
                SyntaxError(st, "Expression expected after operator.")
                bEndFound = True
              End If
            Case Else
              SyntaxError_CharacterUnexpected(st)
              bEndFound = True
          End Select
        Case EExopressionSubState.PostTermWhiteSpace
          st.SkipWhiteSpace()
          Dim c As SText.ESimType = st.p_CharacterizeAt
          Select Case c
            Case SText.ESimType.OpChar
              bEndFound = AddOp(New SOperator(m_env, st))
              SS = EExopressionSubState.PostOpWhiteSpace
            ' Word operators start with a letter, so alphabetic text after a term is parsed as an
            ' operator and not as a new term.
            Case SText.ESimType.AlphaUnderscore
              bEndFound = AddOp(New SOperator(m_env, st))
              SS = EExopressionSubState.PostOpWhiteSpace
            Case SText.ESimType.CloseBracket
              bEndFound = True
            Case SText.ESimType.Comma
              bEndFound = True
            Case SText.ESimType.EOL
              bEndFound = True
            Case Else
              SyntaxError_CharacterUnexpected(st)
              bEndFound = True
          End Select
      End Select
    End While

    ' Checked only after a clean parse, so an earlier error message is not replaced by this
    ' generic one.
    If Not p_bIsSyntaxError And ExpectingExpression = EExpectingExpression.yes And _
       m_zTerms.Count = 0 Then
      SyntaxError(st, "Expression expected.")
    End If
  End Sub
  ''' <summary>
  ''' The function returns True only when the term carries an error; otherwise it falls through to
  ''' VB's default of False, and parsing continues.
  ''' </summary>
  Friend Function AddTerm(ByVal t As STerm) As Boolean
    m_zTerms.Add(t)
    If t.p_bIsSyntaxError Then
      SetSyntaxError(t)
      Return True
    End If
  End Function
  Friend Function AddOp(ByVal op As SOperator) As Boolean
    m_zOps.Add(op)
    If op.p_bIsSyntaxError Then
      SetSyntaxError(op)
      Return True
    End If
  End Function
End Class

''' <summary>
''' Base for all syntax nodes. It holds a single error slot, and each call to SyntaxError overwrites
''' the previous message and position.
''' </summary>
Class SSyntax
  Friend m_env As IXTETO.calc.IEnv
  Friend m_sSyntaxError As String = ""
  ''' <summary>
  ''' Stays at -1 until an error is recorded.
  ''' </summary>
  Friend m_iSyntaxErrorAt As Integer = -1
  Friend m_iStart As Integer
  Friend Overridable Function p_text() As String
    Return ""
  End Function
  Friend Sub SyntaxError(ByVal st As SText, ByVal sError As String)
    SyntaxError(st.m_at, sError)
  End Sub
  Friend Sub SyntaxError_CharacterUnexpected(ByVal st As SText)
    SyntaxError(st.m_at, "Character '" & st.p_At & "' not expected.")
  End Sub
  Public Sub New(env As IXTETO.calc.IEnv, iStart As Integer)
    m_env = env
    m_iStart = iStart
  End Sub
  Friend Sub SyntaxError(ByVal iAt As Integer, ByVal sError As String)
    m_iSyntaxErrorAt = iAt
    m_sSyntaxError = sError
  End Sub
  ''' <summary>
  ''' Copies another node's error, including its original position, so errors bubble up from
  ''' children to parents.
  ''' </summary>
  Friend Sub SetSyntaxError(ByVal syntax As SSyntax)
    SyntaxError(syntax.m_iSyntaxErrorAt, syntax.m_sSyntaxError)
  End Sub
  Friend ReadOnly Property p_bIsSyntaxError As Boolean
    Get
      ' An error exists only when there is a non-empty message, so an error recorded with an empty
      ' message would not count.
      Return m_sSyntaxError <> ""
    End Get
  End Property
End Class
Class STerm
  Inherits SSyntax
  Public Overridable ReadOnly Property p_bEmpty As Boolean
    Get
      Return False
    End Get
  End Property
  ''' <summary>
  ''' Non-overridable entry point that dispatches to the subclass's Do_MakeTerm.
  ''' </summary>
  Friend Function MakeTerm(ByVal pc As CParseContext) As IXTETO.calc.CTerm
    Return Do_MakeTerm(pc)
  End Function
  ''' <summary>
  ''' The base version calls general.gStop and returns Nothing, so any term subclass that builds
  ''' calculation terms overrides it.
  ''' </summary>
  Friend Overridable Function Do_MakeTerm(ByVal pc As CParseContext) As IXTETO.calc.CTerm
    IXTETO.general.gStop()
    Return Nothing
  End Function
  Public Sub New(env As IXTETO.calc.IEnv, iStart As Integer)
    MyBase.new(env, iStart)
  End Sub
End Class
Class SSymbol
  Inherits SSyntax
  Friend m_sWord As String
  Friend Overrides Function p_text() As String
    Return m_sWord
  End Function
  Public Sub New(env As IXTETO.calc.IEnv, sWord As String, iAt As Integer)
    MyBase.new(env, iAt)
    m_sWord = sWord
  End Sub
  ''' <summary>
  ''' The first character must be a letter or underscore. After it, letters, digits, underscores and
  ''' Accepted characters are consumed. Listed delimiters end the symbol without being consumed, and
  ''' any other character class is an error.
  ''' </summary>
  Public Sub New(env As IXTETO.calc.IEnv, st As SText)
    MyBase.new(env, st.m_at)
    If st.p_CharacterizeAt <> SText.ESimType.AlphaUnderscore Then
      SyntaxError(st, "Symbol must start with a letter, an underscore or an ampersand(&).")
    Else
      Dim iStart As Integer = st.m_at
      Dim bEndFound As Boolean = False
      While Not bEndFound
        st.Advance()
        Select Case st.p_CharacterizeAt
          Case SText.ESimType.Accepted, SText.ESimType.AlphaUnderscore, SText.ESimType.digit
          Case SText.ESimType.dot : bEndFound = True
          Case SText.ESimType.Colon : bEndFound = True
          Case SText.ESimType.CloseBracket : bEndFound = True
          Case SText.ESimType.OpenBracket : bEndFound = True
          Case SText.ESimType.WhiteSpace : bEndFound = True
          Case SText.ESimType.EOL : bEndFound = True
          Case SText.ESimType.Comma : bEndFound = True
          Case SText.ESimType.OpChar : bEndFound = True
          Case Else
            SyntaxError(st, "Character not recognized.")
            bEndFound = True
        End Select
      End While
      If Not p_bIsSyntaxError Then
        m_sWord = st.GetSubString(iStart)
        If m_sWord = "" Then SyntaxError(st, "symbol expected")
      End If
    End If
  End Sub
End Class
Class SAlphaNumericGroup
  Inherits SSyntax
  Friend m_sWord As String
  Friend Overrides Function p_text() As String
    Return m_sWord
  End Function
  ''' <summary>
  ''' Leading white space is skipped first; an empty run of alphanumerics is an error and leaves
  ''' m_sWord unset.
  ''' </summary>
  Public Sub New(env As IXTETO.calc.IEnv, st As SText)
    MyBase.new(env, st.m_at)
    st.SkipWhiteSpace()
    Dim iStart As Integer = st.m_at
    st.AdvancePast(SText.ESimType.AlphaNumerics)
    If st.m_at = iStart Then
      SyntaxError(st, "Alpha numeric symbol expected")
    Else
      m_sWord = st.GetSubString(iStart)
    End If
  End Sub
End Class

''' <summary>
''' Parses a bracketed literal reference such as "[Task, 12, 40]", with element type, low and high
''' parts. A form with no second comma, such as "[Colour, Red]", is treated as an enum value whose
''' key is the low part.
''' </summary>
Class SRefPart_Reference
  Inherits SRefPart
  Public Overrides ReadOnly Property p_sPart As String
    Get
      If m_symbol IsNot Nothing Then Return m_symbol.m_sWord
      Return Nothing
    End Get
  End Property
  Dim m_sElementType As String = ""
  Dim m_sLo As String = ""
  Dim m_sHi As String = ""
  Dim m_bIsEnum As Boolean = False
  Dim m_symbol As SSymbol

  Public Sub New(env As IXTETO.calc.IEnv, st As SText)
    MyBase.new(env, st.m_at)
    st.SkipWhiteSpace()
    Dim iStart As Integer = st.m_at
    ' Scans to ']' only to capture the whole bracketed text as the display symbol, then rewinds
    ' the cursor to parse the parts one by one.
    st.AdvanceTo("]"c)
    m_symbol = New SSymbol(env, "[" & st.GetSubString(iStart) & "]", iStart)
    Dim bIsAtEnd As Boolean = st.p_bIsAtEnd
    st.m_at = iStart
    If bIsAtEnd Then
      SyntaxError(st.m_at, "Square bracket expected at end of literal row reference.") : Exit Sub
    End If
    Dim sElementType As New SSymbol(env, st)
    If sElementType.p_bIsSyntaxError Then SetSyntaxError(sElementType) : Exit Sub
    m_sElementType = sElementType.m_sWord

    st.SkipWhiteSpace()
    If st.p_At <> ","c Then SyntaxError(st.m_at, "Comma expected after literal reference row type.") : Exit Sub
    st.Advance()
    Dim sLo As New SAlphaNumericGroup(env, st)
    If sLo.p_bIsSyntaxError Then SetSyntaxError(sLo) : Exit Sub
    m_sLo = sLo.m_sWord

    st.SkipWhiteSpace()
    If st.p_At = ","c Then
      st.Advance()
      Dim shi As New SAlphaNumericGroup(env, st)
      If shi.p_bIsSyntaxError Then SetSyntaxError(shi) : Exit Sub
      m_sHi = shi.m_sWord
      st.SkipWhiteSpace()
    Else
      m_bIsEnum = True
    End If
    ' The closing bracket is checked here but not consumed.
    If st.p_CharacterizeAt <> SText.ESimType.CloseSqrBracket Then SyntaxError(st.m_at, "Square bracket expected at end of literal row reference.") : Exit Sub
  End Sub
  Friend Overrides Function MakeTerm(ByVal termRolling As IXTETO.calc.CTerm, _
                                     ByVal dtRollingStartContext As IXTETO.calc.CDataType, _
                                     ByVal pc As CParseContext, _
                                     ByVal ieRefParts As System.Collections.IEnumerator, _
                                     ByVal RefPartLocation As ERefPartLocation, _
                                     ByVal syntaxError As SSyntax) As IXTETO.calc.CTerm
    ' Moving the enumerator first shows whether this is the last part; if it is not,
    ' ContinueReferencing reads the next part from Current.
    Dim bAtEnd As Boolean = Not ieRefParts.MoveNext
    If m_bIsEnum Then
      Dim objDef As calc.IObjDef
      Dim sError As String = ""
      objDef = m_env.GetObjDef(m_sElementType)
      If objDef IsNot Nothing Then
        Dim iEnumId As Integer = 0
        Dim sEnumKey As String = ""
        ' If the object definition or the enum key is not found, no enum term is built and the
        ' incoming termRolling is passed on unchanged.
        If m_env.GetEnumRefFromEnumKey_try_tr(m_sElementType, m_sLo, iEnumId, sEnumKey) = IXTETO.general.ETryOpenResult.OK Then
          termRolling = New IXTETO.calc.CTerm_EnumRef(m_env, objDef.p_id, iEnumId, sEnumKey)
        End If
      End If
    Else
      termRolling = New IXTETO.calc.CTerm_ObjRef(m_env, IXTETO.calc.modCalc.CombineElementTypeLoAndHiIntoRefAddress(m_sElementType, m_sLo, m_sHi))
    End If
    If bAtEnd Then Return termRolling
    Return ContinueReferencing(termRolling, dtRollingStartContext, ieRefParts, pc, syntaxError)
  End Function
End Class
''' <summary>
''' Wraps a bracketed expression that has already been parsed, so that it can serve as the first
''' part of a dotted reference.
''' </summary>
Class SRefPart_Expression
  Inherits SRefPart
  Public Overrides ReadOnly Property p_sPart As String
    Get
      Return "Expression"
    End Get
  End Property
  Private m_expression As SExpression
  Public Sub New(env As IXTETO.calc.IEnv, iStart As Integer, expression As SExpression)
    MyBase.new(env, iStart)
    m_expression = expression
  End Sub
  Friend Overrides Function MakeTerm(ByVal termRolling As IXTETO.calc.CTerm, _
                                     ByVal dtRollingStartContext As IXTETO.calc.CDataType, _
                                     ByVal pc As CParseContext, _
                                     ByVal ieRefParts As System.Collections.IEnumerator, _
                                     ByVal RefPartLocation As ERefPartLocation, _
                                     ByVal syntaxError As SSyntax) As IXTETO.calc.CTerm
    Dim bAtEnd As Boolean = Not ieRefParts.MoveNext
    ' The incoming rolling term is ignored, because this part starts the chain with the
    ' expression's own term; a failed build returns Nothing at once.
    termRolling = m_expression.MakeTerm(pc)
    If termRolling Is Nothing Then Return Nothing
    If bAtEnd Then Return termRolling
    Return ContinueReferencing(termRolling, dtRollingStartContext, ieRefParts, pc, syntaxError)
  End Function
End Class
End Namespace
