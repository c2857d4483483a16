' Represents a calculation as an ordered list of operator/operand pairs and provides type
' checking, evaluation, syntax output, cloning, comparison and binary serialisation for it. The
' first pair's operator is normally None, so each later pair applies its operator to the value
' built up from the pairs before it. EnsureOperatorPrecedence rewrites the flat list into nested
' calculations until precedences never rise along the list. Because of this, a plain left-to-right
' pass is enough for DoGetReturnType, Do_IsOkToExecute and DoResolve_try_tr. The binary reader
' constructor and WriteToBw must handle fields in the same order.
Option Strict On
Option Explicit On

Imports IXTETO.general
Imports IXTETO.UI_calc

Namespace calc
    Friend Class CTermCalc
        Inherits CTerm
        ''' <summary>
        ''' A 1-based VB Collection of COpTerm, kept in source order. Most members loop over it in
        ''' that order, so reordering it changes both meaning and output.
        ''' </summary>
        Friend m_zOpTerms As Collection = New Collection
        ''' <summary>
        ''' Set on calculations that EnsureOperatorPrecedence creates, so that DoMakeSyntax adds no
        ''' parentheses for a grouping the user never typed.
        ''' </summary>
        Private m_bHideBrackets As Boolean = False

        Public Overrides Function DoContainsTermType(ByVal t As System.Type) As Boolean
            For Each Term As COpTerm In m_zOpTerms
                If Term.ContainsTermType(t) Then
                    Return True
                End If
            Next
            Return False
        End Function

        Friend Overrides Sub AssureAbsoluteRefs(ByVal zCreatedImgs As System.Collections.ObjectModel.Collection(Of IXTETO.Element.CCreatedImg))
            For Each opterm As COpTerm In m_zOpTerms
                opterm.AssureAbsoluteRefs(zCreatedImgs)
            Next
        End Sub


        Public Overrides Function DoContainsSymbol(ByVal sSymbol As String) As Boolean
            For Each Term As COpTerm In m_zOpTerms
                If Term.ContainsSymbol(sSymbol) = True Then
                    Return True
                End If
            Next
            Return False
        End Function

        ''' <summary>
        ''' Two calculations are equal only if they have the same number of op terms and each pair
        ''' matches in order. m_bHideBrackets is not compared.
        ''' </summary>
        Public Overrides Function IsSameAs(ByVal term As CTerm) As Boolean
            If IsType(term, GetType(CTermCalc)) = True Then
                Dim CalcTerm As CTermCalc = CType(term, CTermCalc)
                If m_zOpTerms.Count <> CalcTerm.m_zOpTerms.Count Then
                    Return False
                End If
                ' The count check above guarantees this enumerator never runs past the end while
                ' it walks in step with Me.m_zOpTerms.
                Dim zFromOtherTerm As IEnumerator = CalcTerm.m_zOpTerms.GetEnumerator
                For Each ThisOop As COpTerm In Me.m_zOpTerms
                    zFromOtherTerm.MoveNext()
                    Dim otherOpTerm As COpTerm = CType(zFromOtherTerm.Current, COpTerm)
                    If ThisOop.IsSameAs(otherOpTerm) = False Then
                        Return False
                    End If
                Next
                Return True
            End If
            Return False
        End Function

        ''' <summary>
        ''' After the base class updates m_env, each op term receives the new environment.
        ''' </summary>
        Public Overrides Sub Event_EnvChanged()
            MyBase.Event_EnvChanged()
            For Each opTerm As COpTerm In m_zOpTerms
                opTerm.SetNewEnv(m_env)
            Next
        End Sub

        ''' <summary>
        ''' A calculation that only wraps one operand, with operator None and no symbol, is replaced
        ''' by that operand's own unwrapped form. The wrapper's p_bSymbolRoot flag is copied onto
        ''' the replacement so the flag is kept.
        ''' </summary>
        Friend Overrides Function WithoutReduntantOuter() As CTerm
            WithoutReduntantOuter = Me
            If Me.p_iNumOpTerms = 1 And m_sSymbol Is Nothing Then
                Dim oterm As COpTerm = Me.p_OpTerm(1)
                If oterm.m_op = EMathsOp.None Then
                    WithoutReduntantOuter = Me.p_OpTerm(1).m_termOperand.WithoutReduntantOuter
                    WithoutReduntantOuter.p_bSymbolRoot = Me.p_bSymbolRoot
                End If
            End If
        End Function

        ''' <summary>
        ''' Builds a new collection of cloned op terms, so the copy does not share that list with
        ''' the original. The environment and the hide-brackets flag carry over.
        ''' </summary>
        Public Overrides Function DoClone() As CTerm
            Dim opterms As New Collection
            For Each opTerm As COpTerm In m_zOpTerms
                opterms.Add(opTerm.Clone)
            Next
            Return New CTermCalc(m_env, opterms, m_bHideBrackets)
        End Function

        Public Sub New(ByVal env As IEnv, ByVal zOpTerms As Collection, ByVal bHideBrackets As Boolean)
            MyBase.New(env)
            m_zOpTerms = zOpTerms
            m_bHideBrackets = bHideBrackets
        End Sub


        Public ReadOnly Property p_iNumOpTerms() As Integer
            Get
                Return m_zOpTerms.Count
            End Get
        End Property

        ''' <summary>
        ''' Repeatedly folds the op term with the highest precedence into the operand before it.
        ''' Example for a + b * c: the terms are [None a, + b, * c] with precedences 0, 50, 60.
        ''' Index 3 wins, giving [None a, + (b*c)], and with two terms the check passes. For
        ''' a*b+c*d, the first 60 (index 2) is folded first, and then the later one.
        ''' </summary>
        Friend Sub EnsureOperatorPrecedence()
            Do Until Me.IsOperatorPrecedenceCorrect
                Dim i As Integer = 1

                Dim iCurrOpPrec As Integer
                Dim iHighestOpi As Integer
                iHighestOpi = 1
                iCurrOpPrec = 0

                For Each Oterm As COpTerm In m_zOpTerms
                    Dim sot As COp = modCalcNames.p_Op(Oterm.m_op)
                    ' The strict < means that when precedences tie, the earliest op term wins, so
                    ' equal operators group left to right.
                    If iCurrOpPrec < sot.m_iPrecedence Then
                        iCurrOpPrec = sot.m_iPrecedence
                        iHighestOpi = i
                    End If
                    i = i + 1
                Next

                ' Only None (precedence 0) is below 2 in the modCalcNames table, so this branch
                ' means no real operator was found.
                If iCurrOpPrec < 2 Then
                    gStop()
                    Exit Sub
                End If

                ' The operand before the chosen operator and the chosen operand become a new
                ' two-term calculation. That calculation replaces the earlier operand, and the
                ' chosen op term is then removed, so each pass shortens the list by one.
                Dim OpTd As New CTermCalc(m_env, Me(iHighestOpi - 1), Me.p_Operator(iHighestOpi), Me(iHighestOpi))
                OpTd.m_bHideBrackets = True
                Me.p_OpTerm(iHighestOpi - 1).m_termOperand = OpTd
                Me.RemoveOpTerm(iHighestOpi)
            Loop
        End Sub


        ''' <summary>
        ''' Default property: Me(i) returns the operand of the i-th op term (1-based).
        ''' </summary>
        Default Public ReadOnly Property p_termOperand(ByVal index As Integer) As CTerm
            Get
                Return Me.p_OpTerm(index).m_termOperand
            End Get
        End Property

        Public ReadOnly Property p_OpTerm(ByVal index As Integer) As COpTerm
            Get
                Return CType(m_zOpTerms(index), COpTerm)
            End Get
        End Property

        Public ReadOnly Property p_Operator(ByVal index As Integer) As EMathsOp
            Get
                Return Me.p_OpTerm(index).m_op
            End Get
        End Property

        ''' <summary>
        ''' Removing an item shifts later indexes down by one.
        ''' </summary>
        Friend Sub RemoveOpTerm(ByVal index As Integer)
            m_zOpTerms.Remove(index)
        End Sub

        ''' <summary>
        ''' Correct means precedence never increases from one operator to the next, ignoring None.
        ''' Example: a*b+c gives 60 then 50 and passes. a+b*c gives 50 then 60 and fails. Lists of
        ''' fewer than three terms hold at most one operator, so they always pass.
        ''' </summary>
        Friend Function IsOperatorPrecedenceCorrect() As Boolean
            If m_zOpTerms.Count < 3 Then
                Return True
            End If

            Dim nOpPrecedence As Integer = 100000
            For Each Oterm As COpTerm In m_zOpTerms
                Dim Op As COp = modCalcNames.p_Op(Oterm.m_op)
                If nOpPrecedence < Op.m_iPrecedence Then
                    Return False
                End If
                If Op.m_op <> EMathsOp.None Then
                    nOpPrecedence = Op.m_iPrecedence
                End If
            Next
            Return True

        End Function

        Public Overrides ReadOnly Property p_type() As ETermType
            Get
                Return ETermType.Calc
            End Get
        End Property

        Friend Overrides Function Do_IsOkToExecute(ByVal dtContext As CDataType, ByRef sError As String) As Boolean
            ' The running data type starts as none and is passed through each op term, which
            ' returns the type so far or Nothing on failure.
            Dim dtCurr As New CDataType(EDataType.none)

            For Each oterm As COpTerm In m_zOpTerms
                dtCurr = oterm.IsOkToExecute(m_env, dtCurr, dtContext, sError)
                If dtCurr Is Nothing Then
                    Return False              'sError will already be set
                End If
            Next

            Return True

        End Function

        Public Sub New(ByVal env As IEnv)
            MyBase.New(env)
        End Sub

        ''' <summary>
        ''' Splits the calculation into left, operator and right when it has one or two op terms.
        ''' The first term must carry no operator. Longer calculations are returned whole as the
        ''' left side.
        ''' </summary>
        Friend Overrides Function GetTermOpTerm() As CTOpT
            Dim opTerm As New CTOpT

            If m_zOpTerms.Count = 2 Then
                Dim ot As COpTerm = CType(m_zOpTerms(1), COpTerm)
                Dim otOp As COpTerm = CType(m_zOpTerms(2), COpTerm)
                gAssert(ot.m_op = EMathsOp.None, "")
                opTerm.m_termLeft = ot.m_termOperand
                opTerm.m_op = otOp.m_op
                opTerm.m_termRight = otOp.m_termOperand
            ElseIf m_zOpTerms.Count = 1 Then
                Dim ot As COpTerm = CType(m_zOpTerms(1), COpTerm)
                gAssert(ot.m_op = EMathsOp.None, "")
                opTerm.m_termLeft = ot.m_termOperand
            Else

                opTerm.m_termLeft = Me
            End If

            Return opTerm

        End Function

        ''' <summary>
        ''' Parentheses appear only when this calculation is a sub-expression, has more than one op
        ''' term and was not created by EnsureOperatorPrecedence.
        ''' </summary>
        Friend Overrides Function DoMakeSyntax(ByVal env As IEnv, ByVal zNamedTerms As Collection, ByVal ExpType As EExpType) As String
            Dim oTerm As COpTerm

            Dim bNeedBrackets As Boolean = False
            bNeedBrackets = ExpType = EExpType.SubExp And m_zOpTerms.Count > 1 And m_bHideBrackets = False
            If bNeedBrackets Then
                DoMakeSyntax = DoMakeSyntax & "("
            End If
            For Each oTerm In m_zOpTerms
                DoMakeSyntax = DoMakeSyntax & oTerm.MakeSyntax(env, zNamedTerms)
            Next
            If bNeedBrackets Then
                DoMakeSyntax = DoMakeSyntax & ")"
            End If

        End Function

        ''' <summary>
        ''' Reads the base fields, then an Int32 count, then that many op terms, then the
        ''' hide-brackets flag. This is the same order WriteToBw writes them.
        ''' </summary>
        Friend Sub New(ByVal env As IEnv, ByVal br As System.IO.BinaryReader)
            MyBase.New(env, br)
            Dim lNumOps As Integer = br.ReadInt32
            Dim i As Integer
            For i = 1 To lNumOps
                Dim opTerm As New COpTerm(env, br)
                m_zOpTerms.Add(opTerm)
            Next
            m_bHideBrackets = br.ReadBoolean()
        End Sub

        Public Overrides Sub WriteToBw(ByVal Bw As System.IO.BinaryWriter)
            MyBase.WriteToBw(Bw)

            Dim lNumOps As Integer = m_zOpTerms.Count
            Bw.Write(lNumOps)
            Dim zOpTerm As COpTerm
            For Each zOpTerm In m_zOpTerms
                zOpTerm.WritetoBw(Bw)
            Next

            Bw.Write(m_bHideBrackets)
        End Sub


        Friend Function Error_TypeCanNotBeUsedWithOperator(ByVal dt As EDataType, ByVal op As EMathsOp) As String
            Return "'" & modCalcNames.p_OpDisplay(op) & "' can not be used with type '" & modCalcNames.p_DataTypeDisplay(dt) & "'"
        End Function


        ''' <summary>
        ''' Folds types from left to right. The first operand's type seeds the result. Each later op
        ''' term must have an operand that can take the type the operator requires, and its type is
        ''' then combined with the result so far by GetResultTypeTOT.
        ''' </summary>
        Friend Overrides Function DoGetReturnType(ByVal dtContext As CDataType, ByRef sError As String) As CDataType
            Dim dtResult As New CDataType(EDataType.none)

            Dim bFirstOp As Boolean = True

            For Each opTerm As COpTerm In m_zOpTerms

                If bFirstOp Then

                    'Get the type of the first operator term.
                    dtResult = opTerm.m_termOperand.GetReturnType(dtContext, sError)
                    If sError <> "" Then
                        DoGetReturnType = Nothing
                        Exit Function
                    End If

                    'If the type is nothing, then escape with type nothing
                    If dtResult.bIs(EDataType.none) Then
                        ' If the first operand has no type, the whole calculation has none, and
                        ' later operators are not checked.
                        Return New CDataType(EDataType.none)
                    End If
                    bFirstOp = False
                Else

                    'REACH HERE, We have already got a type for this operatorTerm to use as the context

                    'get the required type for the operator
                    Dim reqDt As CDataType = g_CalcSngtn.GetReqDtForOp(m_env, dtResult, opTerm.m_op)
                    If reqDt Is Nothing Then
                        sError = "Operator '" & modCalcNames.p_OpDisplay(opTerm.m_op) & "' can not be used with these data types."
                        Return Nothing
                    End If

                    If opTerm.m_termOperand.IsTypePossible(dtContext, reqDt, sError) = False Then
                        If sError = "" Then
                            sError = "Operator '" & modCalcNames.p_OpDisplay(opTerm.m_op) & "' can not be used with these data types."
                        End If
                        Return Nothing

                    End If

                    'get the data type of the next bit
                    Dim dtNext As CDataType = opTerm.m_termOperand.GetReturnType(dtContext, sError)
                    If sError <> "" Then
                        DoGetReturnType = Nothing
                        Exit Function
                    End If

                    If dtNext Is Nothing Then
                        sError = "Syntax Error - operand did not produce a return type"
                        Return Nothing
                    End If

                    'create data type and perform the operator
                    dtResult = g_CalcSngtn.GetResultTypeTOT(m_env, dtResult, opTerm.m_op, dtNext)
                    If sError <> "" Then
                        Return Nothing
                    End If


                End If
            Next

            Return dtResult

        End Function


        ''' <summary>
        ''' Builds the two-term form [first operand, op second operand]. EnsureOperatorPrecedence
        ''' uses this form to create each nested group.
        ''' </summary>
        Public Sub New(ByVal env As IEnv, ByVal term1 As CTerm, ByVal op As EMathsOp, ByVal term2 As CTerm)
            MyBase.New(env)
            m_zOpTerms.Add(New COpTerm(term1))
            m_zOpTerms.Add(New COpTerm(op, term2))
        End Sub

        ''' <summary>
        ''' Like WithoutReduntantOuter, but it does not check the symbol and does not copy
        ''' p_bSymbolRoot.
        ''' </summary>
        Friend Overrides Function GetUnwrappedTerm() As CTerm
            If m_zOpTerms.Count = 1 Then
                Dim ot As COpTerm = CType(m_zOpTerms(1), COpTerm)
                If ot.m_op = EMathsOp.None Then
                    Return ot.m_termOperand.GetUnwrappedTerm()
                End If
            End If
            Return Me
        End Function

        ''' <summary>
        ''' A missing operand is silently dropped, so the list never holds an op term without a
        ''' term.
        ''' </summary>
        Friend Sub AddOpTerm(ByVal op As EMathsOp, ByVal term As CTerm)
            If term Is Nothing = False Then
                m_zOpTerms.Add(New COpTerm(op, term))
            End If
        End Sub

        ''' <summary>
        ''' TempResult is passed both as the incoming value and as the result slot, starting as
        ''' Nothing. Each op term therefore works on what the earlier ones produced. The first
        ''' non-OK result stops the loop, and the caller's result is only set when every op term
        ''' succeeded.
        ''' </summary>
        Friend Overrides Function DoResolve_try_tr(ByVal valueContext As Object, ByVal valThis As CResAssist, ByVal ua As CUpdateArgs, ByRef result As Object, ByVal TransType As ETransType) As ETryOpenResult
            Dim tr As ETryOpenResult = ETryOpenResult.OK
            Dim TempResult As Object = Nothing
            For Each opTerm As COpTerm In m_zOpTerms
                tr = opTerm.Resolve_tr_try(m_env, _
                                           ua, _
                                           valThis, _
                                           TempResult, _
                                           valueContext, _
                                           TempResult, _
                                           TransType)
                If tr <> ETryOpenResult.OK Then
                    Exit For
                End If
            Next

            If tr = ETryOpenResult.OK Then
                result = TempResult
            End If

            Return tr

        End Function



        ''' <summary>
        ''' No op terms means empty, and more than one means not empty. A single op term is empty
        ''' only if its operand is.
        ''' </summary>
        Public Overrides Function bIsEmpty() As Boolean
            If m_zOpTerms.Count > 1 Then
                Return False
            End If

            If m_zOpTerms.Count = 0 Then
                Return True
            End If
            Dim opTerm As COpTerm = CType(m_zOpTerms(1), COpTerm)
            Return opTerm.m_termOperand.bIsEmpty
        End Function

    End Class
End Namespace
