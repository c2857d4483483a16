' COpTerm is one link in an expression chain: an operator together with the term on its right,
' while the value on the left is supplied by the caller. IsOkToExecute checks the operator against
' data types before anything runs. Resolve_tr_try resolves the operand at run time and passes both
' values to DoCalc_re. DoCalc_re picks a DoOp_* method by operator, and each one branches on a
' pair of type keys built by MakeTypeString. The binary constructor and WritetoBw must read and
' write fields in the same order, and MakeSyntax rebuilds the display text.
#Region " imports "

Imports IXTETO.general
Imports IXTETO.general.modGeneral

#End Region


Namespace calc


''' <summary>
''' Stores only the operator and right-hand term; the left operand is never a field and always
''' arrives as an argument (dtLeft when checking types, valueOperand_One when resolving), so the
''' same instance can be evaluated against different left values.
''' </summary>
Friend Class COpTerm
#Region " Members: "
    '********************************************
    'Members:
    Friend m_op As EMathsOp = EMathsOp.None
    ''' <summary>
    ''' Both term-taking constructors assert this is set. ContainsTermType, AssureAbsoluteRefs,
    ''' ContainsSymbol, IsSameAs, SetNewEnv, Clone and IsOkToExecute check for Nothing.
    ''' Resolve_tr_try, WritetoBw and MakeSyntax dereference it directly, so it must be set before
    ''' any of those three is called.
    ''' </summary>
    Friend m_termOperand As CTerm

    '********************************************
#End Region

#Region " Methods: "
    '********************************************
    'Methods:

    Public Function ContainsTermType(ByVal t As Type) As Boolean
        ' Only the operand is searched; the operator never counts as a term, so an instance
        ' without an operand reports False for every type.
        If Not m_termOperand Is Nothing Then
            Return m_termOperand.ContainsTermType(t)
        End If
        Return False
    End Function


    ''' <summary>
    ''' Forwards the shared image collection unchanged to the operand so it can fix up its own
    ''' references; with no operand nothing is touched.
    ''' </summary>
    Friend Sub AssureAbsoluteRefs(ByVal zCreatedImgs As System.Collections.ObjectModel.Collection(Of IXTETO.Element.CCreatedImg))
        If Not m_termOperand Is Nothing Then
            Me.m_termOperand.AssureAbsoluteRefs(zCreatedImgs)
        End If
    End Sub


    Public Function ContainsSymbol(ByVal sSymbol As String) As Boolean
        ' Symbol lookup is delegated entirely to the operand; with no operand the answer is False.
        If Not m_termOperand Is Nothing Then
            Return m_termOperand.ContainsSymbol(sSymbol)
        End If
        Return False
    End Function


    ''' <summary>
    ''' Structural comparison: operators must match, both or neither must have an operand, and
    ''' operands must match by their own IsSameAs. OpTerm itself must not be Nothing, because its
    ''' m_op is read first.
    ''' </summary>
    Friend Function IsSameAs(ByVal OpTerm As COpTerm) As Boolean
        If Me.m_op <> OpTerm.m_op Then
            Return False
        End If

        ' The Xor is True exactly when one side has an operand and the other does not, which rules
        ' out that mismatch before the next block calls IsSameAs on the operand.
        If (Not Me.m_termOperand Is Nothing) Xor (Not OpTerm.m_termOperand Is Nothing) Then
            Return False
        End If

        If Not Me.m_termOperand Is Nothing Then
            If Not (Me.m_termOperand.IsSameAs(OpTerm.m_termOperand)) Then
                Return False
            End If
        End If

        Return True
    End Function


    ''' <summary>
    ''' Pushes a new environment down to the operand; the operator itself holds no environment
    ''' reference.
    ''' </summary>
    Public Sub SetNewEnv(ByVal env As IEnv)
        If Not Me.m_termOperand Is Nothing Then
            Me.m_termOperand.SetNewEnv(env)
        End If
    End Sub


    Public Function Clone() As COpTerm
        ' The operand is copied through its own Clone, so the copy's term tree is not the same
        ' object as this one's; the operator enum is a value and is copied directly.
        If Not Me.m_termOperand Is Nothing Then
            Return New COpTerm(Me.m_op, Me.m_termOperand.Clone)
        End If
        Return New COpTerm(Me.m_op, Nothing)
    End Function


    ''' <summary>
    ''' Static type check for "left op operand". dtLeft is the type produced by what precedes this
    ''' term, and dtContext is passed through to the operand. Returns the resulting data type, or
    ''' Nothing with sError holding a user-facing message.
    ''' </summary>
    Friend Function IsOkToExecute(ByVal env As IEnv, _
            ByVal dtLeft As CDataType, _
            ByVal dtContext As CDataType, _
            ByRef sError As String) As CDataType
        Dim dtSecondTerm As CDataType
        Dim dtRight As CDataType
        Dim dtRet As CDataType

        ' An operator with nothing before it, such as an expression starting with "* 3", has a
        ' left type of none and is rejected. Without an operator a none left type is normal,
        ' because this term starts the chain.
        If dtLeft.m_dt = EDataType.none And Me.m_op <> EMathsOp.None Then
            'No operand
            sError = "Operand missing."
            Return Nothing
        End If

        If Me.m_termOperand Is Nothing Then
            sError = "operand missing"
            Return Nothing
        End If
        ' The operand may fail without setting a message; "Syntax error" is filled in so callers
        ' always receive non-empty text alongside Nothing.
        If Me.m_termOperand.IsOkToExecute(dtContext, sError) = False Then
            'Error msg should already be set.
            If sError = "" Then sError = "Syntax error"
            Return Nothing
        End If

        ' Failure here is detected from sError rather than from the returned type, so this relies
        ' on sError still being empty when GetReturnType succeeds.
        dtSecondTerm = Me.m_termOperand.GetReturnType(dtContext, sError)
        If sError <> "" Then
            Return Nothing
        End If

        ' With an operator, the check runs in two stages. First it asks whether the operator may
        ' follow the left type at all. Then it asks what type left op right produces. A returned
        ' type whose m_dt is none is treated as Nothing in both stages.
        If Me.m_op <> EMathsOp.None Then

            dtRet = g_CalcSngtn.GetReqDtForOp(env, dtLeft, Me.m_op)
            If dtRet IsNot Nothing AndAlso dtRet.m_dt = EDataType.none Then
                dtRet = Nothing
            End If
            If dtRet Is Nothing Then
                ' Produces, for example, "'<operator word>' can not be used after type '<left
                ' type>'", using the environment-aware display name of the left type.
                sError = "'" & p_OpWord(Me.m_op) & _
                    "' can not be used after type '" & _
                    GetDataTypeDisplay(env, dtLeft) & "'"
                Return Nothing
            End If

            dtRight = dtSecondTerm
            If dtRight Is Nothing Then
                sError = "Syntax error"
                Return Nothing
            End If

            ' The result type depends on both sides, so a left type that accepts the operator can
            ' still be rejected here for a particular right type.
            dtRet = g_CalcSngtn.GetResultTypeTOT(env, dtLeft, Me.m_op, dtRight)
            If Not dtRet Is Nothing Then
                If dtRet.m_dt = EDataType.none Then
                    dtRet = Nothing
                End If
            End If
            If dtRet Is Nothing Then
                sError = "'" & p_OpWord(Me.m_op) & _
                    "' can not be used with types '" & GetDataTypeDisplay(env, dtLeft) & _
                    "' and '" & GetDataTypeDisplay(env, dtRight) & "'"
                Return Nothing
            End If
        Else
            ' No operator: the term's type is simply the operand's type, and dtLeft is ignored.
            dtRet = dtSecondTerm
        End If

        Return dtRet
    End Function


    ''' <summary>
    ''' Deserialising constructor: reads an Int32 operator code, then the operand term through
    ''' gBrGetTerm. This order must mirror WritetoBw exactly, or every field after it in the stream
    ''' is misread.
    ''' </summary>
    Public Sub New(ByVal env As IEnv, ByVal br As System.IO.BinaryReader)
        Dim lOp As Int32

        lOp = br.ReadInt32
        Me.m_op = CType(lOp, EMathsOp)
        Me.m_termOperand = gBrGetTerm(env, br)
    End Sub


    ''' <summary>
    ''' Writes the operator as an Int32 followed by the operand's own serialisation, which is the
    ''' layout the BinaryReader constructor expects.
    ''' </summary>
    Public Sub WritetoBw(ByVal bw As System.IO.BinaryWriter)
        Dim lOp As Int32

        lOp = CType(Me.m_op, Int32)
        bw.Write(lOp)
        Me.m_termOperand.WriteToBw(bw)
    End Sub


    ''' <summary>
    ''' Builds a term without an operator; m_op keeps its None default, so this form is for the
    ''' first term in a chain.
    ''' </summary>
    Public Sub New(ByVal t As CTerm)
        gAssert(t IsNot Nothing, "")
        Me.m_termOperand = t
    End Sub


    ''' <summary>
    ''' Both constructors assert that the operand is present, so a term built this way always has
    ''' something to resolve.
    ''' </summary>
    Public Sub New(ByVal op As EMathsOp, ByVal t As CTerm)
        gAssert(Not t Is Nothing, "")
        Me.m_op = op
        Me.m_termOperand = t
    End Sub


    ''' <summary>
    ''' Both values are converted to strings first. Add concatenates, and the comparison operators
    ''' use Visual Basic string comparison, so "10" &lt; "9" is True because the characters are
    ''' compared from the left.
    ''' </summary>
    Private Function DoStringOp_re(ByVal val1 As Object, ByVal val2 As Object) As Object

        Dim s1 As String
        Dim s2 As String
        Dim ret As Object

        s1 = gCastToString_re(val1)
        s2 = gCastToString_re(val2)

        Select Case Me.m_op
            Case EMathsOp.Add
                ret = s1 + s2
            ' Arithmetic other than Add is rejected with a specific message instead of the generic
            ' incompatibility error.
            Case EMathsOp.Subtract, EMathsOp.Devide, EMathsOp.Multiply
                Throw New Exception_TermResolutionError("Can not divide, multiply or subtract strings with each other.")
            Case EMathsOp.Equal
                ret = (s1 = s2)
            Case EMathsOp.GrEquThan
                ret = (s1 >= s2)
            Case EMathsOp.GrThan
                ret = (s1 > s2)
            Case EMathsOp.LssEquThan
                ret = (s1 <= s2)
            Case EMathsOp.LssThan
                ret = (s1 < s2)
            Case EMathsOp.NotEqual
                ret = (s1 <> s2)
            Case Else
                ThrowOpIncompatibilityError_re(val1, val2)
        End Select

        Return ret
    End Function


    ''' <summary>
    ''' Both operands are cast to Int64. Devide converts to Double before dividing, so 7 / 2 gives
    ''' 3.5 instead of 3. ToThePower is computed as a Double and converted with CInt, so 2 ^ 3 gives
    ''' 8 as an Integer.
    ''' </summary>
    Private Function DoIntOp_re(ByVal val1 As Object, ByVal val2 As Object) As Object
        Dim dOperand1 As Int64
        Dim dOperand2 As Int64
        Dim ret As Object

        ' A null on either side is rejected before casting, so gCastToInt64_re is never handed
        ' Nothing here.
        If val1 Is Nothing Or val2 Is Nothing Then
            Throw New Exception_TermResolutionError("Null operand.")
        End If

        dOperand1 = gCastToInt64_re(val1)
        dOperand2 = gCastToInt64_re(val2)

        Select Case Me.m_op
            Case EMathsOp.Add
                ret = dOperand1 + dOperand2
            Case EMathsOp.Devide
                ret = CDbl(dOperand1) / CDbl(dOperand2)
            Case EMathsOp.Multiply
                ret = CDbl(dOperand1 * dOperand2)
            Case EMathsOp.Subtract
                ret = dOperand1 - dOperand2
            Case EMathsOp.ToThePower
                ret = CInt(dOperand1 ^ dOperand2)
            Case EMathsOp.Equal
                If dOperand1 = dOperand2 Then
                    ret = True
                Else
                    ret = False
                End If
            Case EMathsOp.GrEquThan
                ret = (dOperand1 >= dOperand2)
            Case EMathsOp.GrThan
                ret = (dOperand1 > dOperand2)
            Case EMathsOp.LssEquThan
                ret = (dOperand1 <= dOperand2)
            Case EMathsOp.LssThan
                ret = (dOperand1 < dOperand2)
            Case EMathsOp.NotEqual
                ret = (dOperand1 <> dOperand2)
            Case Else
                ThrowOpIncompatibilityError_re(val1, val2)
        End Select

        Return ret
    End Function


    ''' <summary>
    ''' Both operands go through gCastToFloat_re with the environment. Division follows Double
    ''' rules, so dividing by zero gives Infinity or NaN rather than an exception.
    ''' </summary>
    Private Function DoFloatOp_re(ByVal env As IEnv, _
            ByVal val1 As Object, _
            ByVal val2 As Object) As Object
        Dim dOperand1 As Double
        Dim dOperand2 As Double
        Dim ret As Object

        dOperand1 = gCastToFloat_re(val1, env)
        dOperand2 = gCastToFloat_re(val2, env)

        Select Case Me.m_op
            Case EMathsOp.Add
                ret = dOperand1 + dOperand2
            Case EMathsOp.Devide
                ret = dOperand1 / dOperand2
            Case EMathsOp.Multiply
                ret = dOperand1 * dOperand2
            Case EMathsOp.Subtract
                ret = dOperand1 - dOperand2
            Case EMathsOp.ToThePower
                ret = dOperand1 ^ dOperand2
            Case EMathsOp.Equal
                If dOperand1 = dOperand2 Then
                    ret = True
                Else
                    ret = False
                End If
            Case EMathsOp.GrEquThan
                ret = (dOperand1 >= dOperand2)
            Case EMathsOp.GrThan
                ret = (dOperand1 > dOperand2)
            Case EMathsOp.LssEquThan
                ret = (dOperand1 <= dOperand2)
            Case EMathsOp.LssThan
                ret = (dOperand1 < dOperand2)
            Case EMathsOp.NotEqual
                ret = (dOperand1 <> dOperand2)
            Case Else
                ThrowOpIncompatibilityError_re(val1, val2)
        End Select

        Return ret
    End Function


    ''' <summary>
    ''' Turns a runtime value into a name for error messages. The .NET type name is matched
    ''' case-insensitively against the known type constants, so a ZValues value shows as "Value
    ''' List". Unmatched types keep their .NET name, such as "Int64", and Nothing shows as "null".
    ''' </summary>
    Private Function GetObjectTypeDisplayName(ByVal val As Object) As String
        Dim sTypeName As String
        Dim s As String

        If val Is Nothing Then
            Return "null"
        End If

        'Get type of value:
        sTypeName = val.GetType.Name
        s = sTypeName.ToLower
        If s = k_sType_CEiid.ToLower Then
            sTypeName = "Row"
        ElseIf s = k_sType_ZElements.ToLower Then
            sTypeName = "Row List"
        ElseIf s = k_sType_ZValues.ToLower Then
            sTypeName = "Value List"
        ElseIf s = k_sType_Enum.ToLower Then
            sTypeName = "Enumeration"
        ElseIf s = k_sType_Duration.ToLower Then
            sTypeName = "Duration"
        End If
        Return sTypeName
    End Function


    ''' <summary>
    ''' Lets a helper that was called with its arguments swapped (for example row + list handled as
    ''' list + row) restore the original left-to-right order for error text and for operators where
    ''' order matters.
    ''' </summary>
    Public Enum EOperandsReversed
        Yes
        No
    End Enum
    ''' <summary>
    ''' Always throws Exception_TermResolutionError. When the operands were reversed they are
    ''' swapped back first, so the message reads in source order, for example "Operator incompatible
    ''' with types: 'Row' &lt;operator name&gt; 'Row List'".
    ''' </summary>
    Private Sub ThrowOpIncompatibilityError_re(ByVal val1 As Object, ByVal val2 As Object, _
            Optional ByVal OperandsReversed As EOperandsReversed = EOperandsReversed.No)
        Dim val As Object
        Dim s As String

        If OperandsReversed = EOperandsReversed.Yes Then
            val = val1
            val1 = val2
            val2 = val
        End If

        s = "Operator incompatible with types: '" & _
            GetObjectTypeDisplayName(val1) & "' " & _
            p_OpWordName(Me.m_op).ToString & " '" & _
            GetObjectTypeDisplayName(val2) & "'"
        Throw New Exception_TermResolutionError(s)
    End Sub


    ''' <summary>
    ''' Enumerations support only Equal and NotEqual, and only against another enumeration. The
    ''' check compares val2's exact .NET type name with k_sType_Enum, and unlike
    ''' GetObjectTypeDisplayName this comparison is case-sensitive. Values are compared by m_nValue.
    ''' </summary>
    Private Function DoEnumOp_re(ByVal val1 As Object, ByVal val2 As Object) As Object
        Dim enum1 As CEnum
        Dim enum2 As CEnum

        'Only equality operator works on enumerations, and they can only
        'be compared with each other:
        If val2.GetType.Name <> k_sType_Enum Then
            Throw New Exception_TermResolutionError("A non enum type can not be compared with an enum type.")
        End If
        enum1 = gCastToEnum_re(val1)
        enum2 = gCastToEnum_re(val2)

        Select Case Me.m_op
            Case EMathsOp.Equal
                If enum1.m_nValue = enum2.m_nValue Then
                    Return True
                Else
                    Return False
                End If

            Case EMathsOp.NotEqual
                If enum1.m_nValue <> enum2.m_nValue Then
                    Return True
                Else
                    Return False
                End If
            Case Else
                ThrowOpIncompatibilityError_re(val1, val2)
        End Select

        Return False
    End Function


    ''' <summary>
    ''' Two dates: Subtract returns the TimeSpan between them, and the comparison operators map
    ''' Date.Compare's sign onto the operator. Every other operator throws.
    ''' </summary>
    Private Function DoDateOp_re(ByVal val1 As Object, ByVal val2 As Object) As Object
        Dim dt1 As Date
        Dim dt2 As Date

        dt1 = gCastToDate_re(val1)
        dt2 = gCastToDate_re(val2)

        Select Case Me.m_op
            Case EMathsOp.Subtract
                Return dt1.Subtract(dt2)
            Case EMathsOp.Equal
                Return (Date.Compare(dt1, dt2) = 0)
            Case EMathsOp.NotEqual
                Return (Date.Compare(dt1, dt2) <> 0)
            Case EMathsOp.GrEquThan
                Return (Date.Compare(dt1, dt2) >= 0)
            Case EMathsOp.GrThan
                Return (Date.Compare(dt1, dt2) > 0)
            Case EMathsOp.LssThan
                Return (Date.Compare(dt1, dt2) < 0)
            Case EMathsOp.LssEquThan
                Return (Date.Compare(dt1, dt2) <= 0)
            Case Else
                ThrowOpIncompatibilityError_re(val1, val2)
        End Select

        Return Nothing
    End Function


    ''' <summary>
    ''' The number is used as the tick count of a TimeSpan, where one tick is 100 nanoseconds, so
    ''' 10,000,000 means one second. The work is then handed to DoDateOpDuration_re with the same
    ''' reversal flag.
    ''' </summary>
    Private Function DoDateOpNumber_re(ByVal val1 As Object, _
            ByVal val2 As Object, _
            ByVal OperandsReversed As EOperandsReversed) As Object
        Dim dt1 As Date
        Dim lNum As Int64

        dt1 = gCastToDate_re(val1)
        lNum = gCastToInt64_re(val2)

        Return Me.DoDateOpDuration_re(dt1, New TimeSpan(lNum), OperandsReversed)
    End Function


    ''' <summary>
    ''' Date + duration works in either order. Date − duration is allowed only when the date was on
    ''' the left, because "duration − date" has no meaning and is reported as incompatible in source
    ''' order.
    ''' </summary>
    Private Function DoDateOpDuration_re(ByVal val1 As Object, _
            ByVal val2 As Object, _
            ByVal OperandsReversed As EOperandsReversed) As Object
        Dim dt1 As Date
        Dim dur As System.TimeSpan

        dt1 = gCastToDate_re(val1)
        dur = gCastToDuration_re(val2)

        Select Case Me.m_op
            Case EMathsOp.Add
                Return dt1.Add(dur)
            Case EMathsOp.Subtract
                If OperandsReversed = EOperandsReversed.Yes Then
                    ThrowOpIncompatibilityError_re(val1, val2, OperandsReversed)
                Else
                    Return dt1.Subtract(dur)
                End If
            Case Else
                ThrowOpIncompatibilityError_re(val1, val2, OperandsReversed)
        End Select
        Return Nothing
    End Function


    ''' <summary>
    ''' Combines two row lists. Add builds a new list holding the first list's rows followed by the
    ''' second's. Equal and NotEqual use positional identity through AreListsTheSame.
    ''' </summary>
    Private Function DoZObjOp_re(ByVal val1 As Object, ByVal val2 As Object) As Object
        Dim o1 As IObj
        Dim result As Object = Nothing
        Dim zz1 As ZObj
        Dim zz2 As ZObj
        Dim lDefId As Int64
        Dim zres As ZObj

        'Row element list types:
        zz1 = gCastToZElements_re(val1, EThrowOnNothing.Yes)
        zz2 = gCastToZElements_re(val2, EThrowOnNothing.Yes)
        lDefId = 0

        Select Case Me.m_op
            Case EMathsOp.Add
                If zz1 Is Nothing And zz2 Is Nothing Then
                    Return Nothing
                End If

                If (zz1 Is Nothing) AndAlso (zz1.p_uidRefObj = 0) Then
                    Throw New Exception_SyntaxError("Error adding row lists. The type of one or more operand was non explicit.")
                End If
                If (zz2 Is Nothing) AndAlso (zz2.p_uidRefObj = 0) Then
                    Throw New Exception_SyntaxError("Error adding row lists. The type of one or more operand was non explicit.")
                End If

                ' When both lists exist they must reference the same row definition id, otherwise
                ' the concatenation is rejected as mixing types.
                If (Not zz1 Is Nothing) And (Not zz2 Is Nothing) Then
                    If zz1.p_uidRefObj <> zz2.p_uidRefObj Then
                        Throw New Exception_SyntaxError("Error adding row lists.  Row lists are different types.")
                    End If
                End If

                ' The result takes its definition id from whichever list is present, the first
                ' list taking priority.
                If Not zz1 Is Nothing Then
                    zres = New ZObj(zz1.p_uidRefObj)
                ElseIf Not zz2 Is Nothing Then
                    zres = New ZObj(zz2.p_uidRefObj)
                Else
                    gStop()
                    Return Nothing
                End If

                If zz1 IsNot Nothing Then
                    For Each o1 In zz1
                        zres.Add(o1)
                    Next
                End If

                If zz2 IsNot Nothing Then
                    For Each o1 In zz2
                        zres.Add(o1)
                    Next
                End If

                result = zres
            Case EMathsOp.Equal
                result = Me.AreListsTheSame(zz1, zz2)
            Case EMathsOp.NotEqual
                result = (AreListsTheSame(zz1, zz2) = False)
            Case Else
                ThrowOpIncompatibilityError_re(val1, val2)
        End Select

        Return result
    End Function


    ''' <summary>
    ''' Lists are equal when both are Nothing, or when both exist with the same definition id, the
    ''' same count, and the same object instances at every position. Order matters: [a, b] and [b,
    ''' a] are not equal.
    ''' </summary>
    Private Function AreListsTheSame(ByVal z1 As ZObj, ByVal z2 As ZObj) As Boolean
        Dim o1 As IObj
        Dim ret As Boolean

        ret = False
        If (z1 Is Nothing) And (z2 Is Nothing) Then
            ret = True
        ElseIf (Not z1 Is Nothing And z2 Is Nothing) Or _
                        (z1 Is Nothing And (Not z2 Is Nothing)) Then
            ret = False
        Else
            If z1.p_uidRefObj <> z2.p_uidRefObj Then Return False
            If z1.Count <> z2.Count Then Return False
            Dim e1 As System.Collections.IEnumerator
            ' z2 is enumerated by hand in step with the For Each over z1. The earlier count check
            ' guarantees MoveNext finds an element at every step.
            e1 = z2.GetEnumerator
            ret = True
            For Each o1 In z1
                e1.MoveNext()
                If o1 IsNot e1.Current Then
                    ret = False
                    Exit For
                End If
            Next
        End If

        Return ret
    End Function

    ''' <summary>
    ''' Appends a single row to a row list and supports only Add. The row's definition id must equal
    ''' the list's p_uidRefObj. A missing list produces a one-element list typed from the row, and
    ''' if both are missing the result is Nothing.
    ''' </summary>
    Private Function DoZObjOpObj_re(ByVal val1 As Object, ByVal val2 As Object, ByVal OperandsReversed As EOperandsReversed) As Object
        Dim o2 As IObj
        Dim o1 As IObj
        Dim result As Object = Nothing
        Dim zz1 As ZObj
        Dim lDefId As Int64
        Dim zres As ZObj

        'Row element list types:
        zz1 = gCastToZElements_re(val1, EThrowOnNothing.No)
        o2 = gCastToObj_re(val2, EThrowOnNothing.No)
        lDefId = 0

        ' With neither a list nor a row there is nothing to type a result by, so Nothing is
        ' returned before any checks run.
        If (zz1 Is Nothing) And (o2 Is Nothing) Then
            Return Nothing
        End If

        If (Not zz1 Is Nothing) AndAlso (zz1.p_uidRefObj = 0) Then
            Throw New Exception_SyntaxError("Error adding row to list. List type is non explicit.")
        End If

        If (Not o2 Is Nothing) AndAlso (o2.p_ObjDef Is Nothing) Then
            Throw New Exception_SyntaxError("Error adding row to list. Object type is non explicit.")
        End If

        If (Not zz1 Is Nothing) And (Not o2 Is Nothing) Then
            If zz1.p_uidRefObj <> o2.p_ObjDef.p_id Then
                Throw New Exception_SyntaxError("Error adding row to list.  Row is differnt type to list.")
            End If
        End If


        Select Case Me.m_op
            Case EMathsOp.Add
                If Not zz1 Is Nothing Then
                    zres = New ZObj(zz1.p_uidRefObj)
                ElseIf Not o2 Is Nothing Then
                    zres = New ZObj(o2.p_ObjDef.p_id)
                End If

                If Not zres Is Nothing Then
                    If Not zz1 Is Nothing Then
                        For Each o1 In zz1
                            zres.Add(o1)
                        Next
                    End If
                    If Not o2 Is Nothing Then
                        zres.Add(o2)
                    End If
                Else
                    gStop()
                    Throw New Exception_SyntaxError("Error adding row to list.  No type found for list.")
                End If

                result = zres
            Case Else
                ThrowOpIncompatibilityError_re(val1, val2, OperandsReversed)
        End Select

        Return result
    End Function


    ''' <summary>
    ''' Row + list is handled as list + row with the reversal flag set. Because the list is copied
    ''' first and the row appended afterwards, the row ends up last in either order: row + [a, b]
    ''' gives [a, b, row].
    ''' </summary>
    Private Function DoObjOpZObj_re(ByVal val1 As Object, ByVal val2 As Object) As Object
        Return Me.DoZObjOpObj_re(val2, val1, EOperandsReversed.Yes)
    End Function


    ''' <summary>
    ''' Adds or compares value lists. If only one list exists, that same instance is returned, not a
    ''' copy. When the value types differ, DateTime mixed with anything is an error, Duration mixed
    ''' with another type gives a Duration list, and any other mix gives a Number list.
    ''' </summary>
    Private Function DoZValuesOp_re(ByVal val1 As Object, ByVal val2 As Object) As Object
        Dim zz1 As ZValues
        Dim zz2 As ZValues
        Dim lDefId As Int64
        Dim value As Object
        Dim ValueType As EValueCollectionType
        Dim zres As ZValues
        Dim result As Object

        'Row element and lists types:
        zz1 = gCastToZValues_re(val1, EThrowOnNothing.No)
        zz2 = gCastToZValues_re(val2, EThrowOnNothing.No)
        lDefId = 0

        Select Case Me.m_op
            Case EMathsOp.Add
                ValueType = EValueCollectionType.None
                If (Not zz1 Is Nothing) And (Not zz2 Is Nothing) Then
                    If zz1.p_ValueType <> zz2.p_ValueType Then
                        If zz1.p_ValueType = EValueCollectionType.DateTime Or _
                                        zz2.p_ValueType = EValueCollectionType.DateTime Then
                            Throw New Exception_SyntaxError("Error adding value lists.  Lists have differnt types.")
                        ElseIf zz1.p_ValueType = EValueCollectionType.Duration Or _
                                        zz2.p_ValueType = EValueCollectionType.Duration Then
                            ValueType = EValueCollectionType.Duration
                        Else
                            ValueType = EValueCollectionType.Number
                        End If
                    Else
                        ValueType = zz1.p_ValueType
                    End If
                Else
                    If Not zz1 Is Nothing Then
                        Return zz1
                    ElseIf Not zz2 Is Nothing Then
                        Return zz2
                    Else
                        Return Nothing
                    End If
                End If

                ' Values are copied in order, first list then second, with no duplicate removal;
                ' [1, 2] + [2] gives [1, 2, 2].
                zres = New ZValues(ValueType)

                If zz1 IsNot Nothing Then
                    For Each value In zz1
                        zres.AddObject(value)
                    Next
                End If

                If zz2 IsNot Nothing Then
                    For Each value In zz2
                        zres.AddObject(value)
                    Next
                End If

                result = zres
            Case EMathsOp.Equal
                result = Me.AreValueListsTheSame(zz1, zz2)
            Case EMathsOp.NotEqual
                result = (Me.AreValueListsTheSame(zz1, zz2) = False)
            Case Else
                ThrowOpIncompatibilityError_re(val1, val2)
        End Select

        Return result
    End Function


    ''' <summary>
    ''' Equal when both are Nothing, or when counts match and each position holds the same value. A
    ''' DateTime list never equals a list of a different type. DateTime lists compare by
    ''' Date.Compare; all other lists compare element by element as Double.
    ''' </summary>
    Private Function AreValueListsTheSame(ByVal zv1 As ZValues, ByVal zv2 As ZValues) As Boolean

        If zv1 Is Nothing And zv2 Is Nothing Then Return True
        If (zv1 Is Nothing And (Not zv2 Is Nothing)) Or ((Not zv1 Is Nothing) And (zv2 Is Nothing)) Then Return False
        If zv1.Count <> zv2.Count Then Return False

        If zv1.Count <> zv2.Count Then Return False
        If zv1.p_ValueType <> zv2.p_ValueType Then
            If zv1.p_ValueType = EValueCollectionType.DateTime Or _
                                                zv2.p_ValueType = EValueCollectionType.DateTime Then
                Return False
            End If
        End If

        If zv1.p_ValueType = EValueCollectionType.DateTime Then
            Dim dtV1 As Date
            Dim dtV2 As Date
            With zv2.GetEnumerator
                For Each dtV1 In zv1
                    .MoveNext()
                    dtV2 = CDate(.Current)
                    If Date.Compare(dtV1, dtV2) <> 0 Then
                        Return False
                    End If
                Next
            End With
        Else
            Dim dV1 As Double
            Dim dV2 As Double
            With zv2.GetEnumerator
                For Each dV1 In zv1
                    .MoveNext()
                    dV2 = CDbl(.Current)
                    If dV1 <> dV2 Then
                        Return False
                    End If
                Next
            End With
        End If

        Return True
    End Function


    ''' <summary>
    ''' Defines the result when the value is Nothing: Add gives Nothing, Equal gives True, and
    ''' GrThan, GrEquThan and NotEqual give False. Any other operator, including LssThan, throws a
    ''' "Null value." syntax error.
    ''' </summary>
    Private Function DoNothingOp_re() As Object

        Select Case Me.m_op
            Case EMathsOp.Add
                Return Nothing
            Case EMathsOp.Equal
                Return True
            Case EMathsOp.GrThan, EMathsOp.GrEquThan, EMathsOp.NotEqual
                Return False
            Case Else
                Throw New Exception_SyntaxError("Null value.")
        End Select

    End Function


    ''' <summary>
    ''' Two single rows. Add makes a new list of both when their definition ids match, or of just
    ''' one when the other is missing. Equal and NotEqual compare object identity, so two distinct
    ''' rows with identical data are not equal.
    ''' </summary>
    Private Function DoObjOpObj_re(ByVal val1 As Object, ByVal val2 As Object) As Object
        Dim lDefId As Int64
        Dim o1 As IObj
        Dim o2 As IObj
        Dim result As Object
        Dim z As ZObj

        'Row element types:
        o1 = gCastToObj_re(val1, EThrowOnNothing.No)
        o2 = gCastToObj_re(val2, EThrowOnNothing.No)
        lDefId = 0

        Select Case Me.m_op
            Case EMathsOp.Add
                If (Not o1 Is Nothing) And (Not o2 Is Nothing) Then
                    If o1.p_ObjDef.p_id <> o2.p_ObjDef.p_id Then
                        Throw New Exception_SyntaxError("Error adding row to element.  Rows have differnt types.")
                    End If
                End If

                If Not o1 Is Nothing Then
                    z = New ZObj(o1.p_ObjDef.p_id)
                ElseIf Not o2 Is Nothing Then
                    z = New ZObj(o2.p_ObjDef.p_id)
                End If

                If Not z Is Nothing Then
                    If Not o1 Is Nothing Then
                        z.Add(o1)
                    End If
                    If Not o2 Is Nothing Then
                        z.Add(o2)
                    End If
                End If

                result = z
            Case EMathsOp.Equal
                result = (o1 Is o2)
            Case EMathsOp.NotEqual
                result = (o1 Is o2) = False
            Case Else
                ThrowOpIncompatibilityError_re(val1, val2)
        End Select

        Return result
    End Function


    ''' <summary>
    ''' Both values are cast to Boolean first. LogicalXor is built from And and Or: it is True when
    ''' at least one is True but not both, so True xor True gives False.
    ''' </summary>
    Private Function DoBoolOp_re(ByVal val1 As Object, ByVal val2 As Object) As Object
        Dim bOp1 As Boolean
        Dim bOp2 As Boolean
        Dim ret As Object

        bOp1 = gCastToBoolean_re(val1)
        bOp2 = gCastToBoolean_re(val2)

        Select Case Me.m_op
            Case EMathsOp.LogicalAnd
                ret = bOp1 And bOp2
            Case EMathsOp.LogicalNand
                ret = (bOp1 And bOp2) = False
            Case EMathsOp.LogicalNor
                ret = (bOp1 Or bOp2) = False
            Case EMathsOp.LogicalOr
                ret = bOp1 Or bOp2
            Case EMathsOp.LogicalXor
                ret = (bOp1 Or bOp2) And ((bOp1 And bOp2) = False)
            Case EMathsOp.Equal
                If bOp1 = bOp2 Then
                    ret = True
                Else
                    ret = False
                End If
            Case EMathsOp.NotEqual
                ' This parses as (bOp1 = bOp2) = False because = associates left to right, which
                ' is the NotEqual result: True, False gives (False) = False, which is True.
                ret = bOp1 = bOp2 = False
            Case Else
                ThrowOpIncompatibilityError_re(val1, val2)
        End Select

        Return ret
    End Function


    ''' <summary>
    ''' Two durations. Add and Subtract produce a TimeSpan, comparisons use TimeSpan.Compare, and
    ''' Devide returns a ratio of ticks as a Double, so 90 minutes / 30 minutes = 3.0. A zero
    ''' divisor gives Infinity or NaN because the / operator divides as Double.
    ''' </summary>
    Private Function DoDurationOpDuration_re(ByVal val1 As Object, ByVal val2 As Object) _
                As Object
        Dim op1 As TimeSpan
        Dim op2 As TimeSpan

        op1 = gCastToDuration_re(val1)
        op2 = gCastToDuration_re(val2)

        Select Case Me.m_op
            Case EMathsOp.Add
                Return op1 + op2
            Case EMathsOp.Equal
                Return TimeSpan.Compare(op1, op2) = 0
            Case EMathsOp.Devide
                Return op1.Ticks / op2.Ticks
            Case EMathsOp.GrEquThan
                Return TimeSpan.Compare(op1, op2) >= 0
            Case EMathsOp.GrThan
                Return TimeSpan.Compare(op1, op2) > 0
            Case EMathsOp.LssEquThan
                Return TimeSpan.Compare(op1, op2) <= 0
            Case EMathsOp.LssThan
                Return TimeSpan.Compare(op1, op2) < 0
            Case EMathsOp.NotEqual
                Return TimeSpan.Compare(op1, op2) <> 0
            Case EMathsOp.Subtract
                Return op1 - op2
            Case Else
                ThrowOpIncompatibilityError_re(val1, val2)
        End Select

        Return Nothing
    End Function


    ''' <summary>
    ''' Scales a duration by a number. Multiply works in either order. Devide works only as duration
    ''' / number. The tick result is rounded by CLng, which rounds halves to even, so 10 ticks / 4 =
    ''' 2.5 becomes 2 ticks.
    ''' </summary>
    Private Function DoDurationOpNumber_re(ByVal env As IEnv, _
            ByVal val1 As Object, _
            ByVal val2 As Object, _
            ByVal OperandsReversed As EOperandsReversed) As Object
        Dim d1 As TimeSpan
        Dim dbl As Double

        d1 = gCastToDuration_re(val1)
        dbl = gCastToFloat_re(val2, env)

        Select Case Me.m_op
            Case EMathsOp.Devide
                If OperandsReversed = EOperandsReversed.No Then
                    Return New TimeSpan(CLng(d1.Ticks / dbl))
                Else
                    ThrowOpIncompatibilityError_re(val1, val2, OperandsReversed)
                End If
            Case EMathsOp.Multiply
                Return New TimeSpan(CLng(d1.Ticks * dbl))
            Case Else
                ThrowOpIncompatibilityError_re(val1, val2, OperandsReversed)
        End Select

        Return Nothing
    End Function


    ''' <summary>
    ''' Builds the type key that every DoOp_* method concatenates and matches. Nothing becomes
    ''' "Nothing", any IObj becomes k_sType_IObj, and Int32 is folded into k_sType_Int64.
    ''' Enumeration values are reported as k_sType_Double and also converted through the ByRef
    ''' parameter, so the caller's variable now holds a Double.
    ''' </summary>
    Public Shared Function MakeTypeString(ByVal env As IEnv, ByRef value As Object) As String
        Dim s As String = ""

        If value Is Nothing Then
            s = "Nothing"
        Else
            ' The interface is looked up by its simple name only, so any row class implementing
            ' IObj gets the same key whatever its concrete type.
            If value.GetType.GetInterface(GetType(IObj).Name) IsNot Nothing Then
                s = k_sType_IObj
            Else
                s = value.GetType.Name
            End If
            If s = k_sType_Int32 Then
                s = k_sType_Int64
            End If
            ' The DoOp_* callers pass their own ByVal parameters here, so the conversion replaces
            ' only their local copy. Their later gCastToFloat_re calls then receive a plain
            ' Double.
            If s = k_sType_Enum Then
                s = k_sType_Double
                value = gCastToFloat_re(value, env)
            End If
        End If
        Return s
    End Function


    ''' <summary>
    ''' Power is always computed on Doubles, whatever the operand types, so 2 ^ 0.5 and 2 ^ 3 both
    ''' give Double results.
    ''' </summary>
    Public Function DoOp_Power(ByVal env As IEnv, ByVal val1 As Object, ByVal val2 As Object) As Object
        Dim dOperand1 As Double
        Dim dOperand2 As Double

        dOperand1 = gCastToFloat_re(val1, env)
        dOperand2 = gCastToFloat_re(val2, env)

        Return dOperand1 ^ dOperand2
    End Function


    ''' <summary>
    ''' Duration × number in either order scales the ticks, with CLng rounding the product; 1 hour
    ''' (36,000,000,000 ticks) × 1.5 gives 90 minutes. Duration × Nothing gives a zero duration.
    ''' Every other pair falls through to a Double product.
    ''' </summary>
    Public Function DoOp_Multiply(ByVal env As IEnv, ByVal val1 As Object, ByVal val2 As Object) As Object
        Dim s1 As String
        Dim s2 As String
        Dim type As String

        s1 = COpTerm.MakeTypeString(env, val1)
        s2 = COpTerm.MakeTypeString(env, val2)
        type = s1 & s2

        If type = k_sType_Duration & k_sType_Int64 Or _
                        type = k_sType_Duration & k_sType_Double Then
            Return TimeSpan.FromTicks(CLng(CType(val1, TimeSpan).Ticks * CDbl(val2)))
        ElseIf type = k_sType_Int64 & k_sType_Duration Or _
                        type = k_sType_Double & k_sType_Duration Then
            Return TimeSpan.FromTicks(CLng(CType(val2, TimeSpan).Ticks * CDbl(val1)))
        ElseIf type = k_sType_Duration & "Nothing" Or _
                        type = "Nothing" & k_sType_Duration Then
            Return TimeSpan.FromTicks(0)
        End If

        Return gCastToFloat_re(val1, env) * gCastToFloat_re(val2, env)
    End Function


    ''' <summary>
    ''' Returns 0 for a zero divisor instead of Infinity or NaN, so 5 / 0 gives 0. Every path in
    ''' DoOp_Devide goes through this.
    ''' </summary>
    Public Function SafeDevide(ByVal num As Double, ByVal by As Double) As Double
        If by = 0 Then
            Return 0
        Else
            Return num / by
        End If
    End Function


    ''' <summary>
    ''' Duration / duration gives a Double ratio, and duration / number in either order scales the
    ''' ticks. The number / duration branch divides the duration's ticks by the number, just as
    ''' duration / number does. Duration with Nothing gives zero ticks, and everything else is a
    ''' Double quotient.
    ''' </summary>
    Public Function DoOp_Devide(ByVal env As IEnv, ByVal val1 As Object, ByVal val2 As Object) As Object
        Dim s1 As String
        Dim s2 As String
        Dim type As String

        s1 = COpTerm.MakeTypeString(env, val1)
        s2 = COpTerm.MakeTypeString(env, val2)
        type = s1 & s2

        If type = k_sType_Duration & k_sType_Duration Then
            Return SafeDevide(CType(val1, TimeSpan).Ticks, CType(val2, TimeSpan).Ticks)
        ElseIf type = k_sType_Duration & k_sType_Int64 Or _
                        type = k_sType_Duration & k_sType_Double Then
            Return TimeSpan.FromTicks(CLng(SafeDevide(CType(val1, TimeSpan).Ticks, CDbl(val2))))
        ElseIf type = k_sType_Int64 & k_sType_Duration Or _
                        type = k_sType_Double & k_sType_Duration Then
            Return TimeSpan.FromTicks(CLng(SafeDevide(CType(val2, TimeSpan).Ticks, CDbl(val1))))
        ElseIf type = k_sType_Duration & "Nothing" Or _
                        type = "Nothing" & k_sType_Duration Then
            Return TimeSpan.FromTicks(0)
        Else
            Return SafeDevide(gCastToFloat_re(val1, env), gCastToFloat_re(val2, env))
        End If
    End Function


    ''' <summary>
    ''' Builds a list of ghost objects. The list's definition is looked up with EGhost.Yes, and
    ''' every element is replaced by its p_objGhost. The extra row is appended only if its
    ''' definition's ghost id matches; otherwise the whole result becomes Nothing. Without a list, a
    ''' one-element list is built from the row alone.
    ''' </summary>
    Private Function ObjListPlusObj(ByVal env As IEnv, _
            ByVal zObs As ZObj, _
            ByVal obj As IObj) As ZObj
        Dim zRet As ZObj
        Dim defTemp As IObjDef
        Dim obGhost As IObj
        Dim defToReturn As IObjDef

        If zObs IsNot Nothing Then
            defTemp = env.GetObjDef(zObs.p_uidRefObj, EGhost.Yes)
            If Not defTemp Is Nothing Then
                zRet = New ZObj(defTemp.p_id)
                For Each obGhost In zObs
                    zRet.Add(obGhost.p_objGhost)
                Next
                If Not obj Is Nothing Then
                    If zRet.p_uidRefObj = obj.p_ObjDef.p_odGhost.p_id Then
                        zRet.Add(obj.p_objGhost)
                    Else
                        zRet = Nothing
                    End If
                End If
            End If
        Else
            If Not obj Is Nothing Then
                defToReturn = env.GetObjDef(obj.p_ObjDef.p_id, EGhost.Yes)
                If Not defToReturn Is Nothing Then
                    zRet = New ZObj(defToReturn.p_id)
                    zRet.Add(obj.p_objGhost)
                End If
            End If
        End If
        Return zRet
    End Function


    ''' <summary>
    ''' Lets string comparisons treat a missing value as the empty string.
    ''' </summary>
    Public Shared Function EnsureNothingIsString(ByVal s As Object) As String
        If s Is Nothing Then
            Return ""
        Else
            Return s.ToString
        End If
    End Function


    ''' <summary>
    ''' String pairs, including a string paired with Nothing (treated as ""), compare as text; every
    ''' other pair compares as Doubles. So the strings "10" and "9" give False, while the numbers 10
    ''' and 9 give True.
    ''' </summary>
    Public Shared Function IsObjGrThanObj(ByVal env As IEnv, ByVal val1 As Object, ByVal val2 As Object) As Boolean
        Dim s1 As String
        Dim s2 As String
        Dim type As String

        s1 = COpTerm.MakeTypeString(env, val1)
        s2 = COpTerm.MakeTypeString(env, val2)
        type = s1 & s2

        If type = k_sType_String & k_sType_String OrElse _
                                        type = "Nothing" & k_sType_String OrElse _
                                        type = k_sType_String & "Nothing" Then
            Return EnsureNothingIsString(val1) > EnsureNothingIsString(val2)
        Else
            Return gCastToFloat_re(val1, env) > gCastToFloat_re(val2, env)
        End If
    End Function


    ''' <summary>
    ''' Shared so the greater-than test can be used without an instance; the ordering rule itself
    ''' lives in IsObjGrThanObj.
    ''' </summary>
    Public Shared Function DoOp_GrThan(ByVal env As IEnv, ByVal val1 As Object, ByVal val2 As Object) As Object
        Return IsObjGrThanObj(env, val1, val2)
    End Function


    ''' <summary>
    ''' Follows the same text-or-number rule as IsObjGrThanObj, using &gt;=.
    ''' </summary>
    Public Function DoOp_GrThanEqu(ByVal env As IEnv, ByVal val1 As Object, ByVal val2 As Object) As Object
        Dim s1 As String
        Dim s2 As String
        Dim type As String

        s1 = COpTerm.MakeTypeString(env, val1)
        s2 = COpTerm.MakeTypeString(env, val2)
        type = s1 & s2

        If type = k_sType_String & k_sType_String OrElse _
                                        type = "Nothing" & k_sType_String OrElse _
                                        type = k_sType_String & "Nothing" Then
            Return EnsureNothingIsString(val1) >= EnsureNothingIsString(val2)
        Else
            Return gCastToFloat_re(val1, env) >= gCastToFloat_re(val2, env)
        End If
    End Function


    ''' <summary>
    ''' Follows the same text-or-number rule as IsObjGrThanObj, using &lt;=.
    ''' </summary>
    Public Function DoOp_LessThanEqu(ByVal env As IEnv, ByVal val1 As Object, ByVal val2 As Object) As Object
        Dim s1 As String
        Dim s2 As String
        Dim type As String

        s1 = COpTerm.MakeTypeString(env, val1)
        s2 = COpTerm.MakeTypeString(env, val2)
        type = s1 & s2

        If type = k_sType_String & k_sType_String OrElse _
                                        type = "Nothing" & k_sType_String OrElse _
                                        type = k_sType_String & "Nothing" Then
            Return EnsureNothingIsString(val1) <= EnsureNothingIsString(val2)
        Else
            Return gCastToFloat_re(val1, env) <= gCastToFloat_re(val2, env)
        End If
    End Function


    ''' <summary>
    ''' Follows the same text-or-number rule as IsObjGrThanObj, using &lt;.
    ''' </summary>
    Public Function DoOp_LessThan(ByVal env As IEnv, ByVal val1 As Object, ByVal val2 As Object) As Object
        Dim s1 As String
        Dim s2 As String
        Dim type As String

        s1 = COpTerm.MakeTypeString(env, val1)
        s2 = COpTerm.MakeTypeString(env, val2)
        type = s1 & s2

        If type = k_sType_String & k_sType_String OrElse _
                                        type = "Nothing" & k_sType_String OrElse _
                                        type = k_sType_String & "Nothing" Then
            Return EnsureNothingIsString(val1) < EnsureNothingIsString(val2)
        Else
            Return gCastToFloat_re(val1, env) < gCastToFloat_re(val2, env)
        End If
    End Function


    Public Function DoOp_NotEqual(ByVal env As IEnv, ByVal val1 As Object, ByVal val2 As Object) As Object
        ' Defined as the negation of DoOp_Equal, so every special case there is inverted; for
        ' example a value list compared with Nothing gives True.
        Return Not CBool(Me.DoOp_Equal(env, val1, val2))
    End Function


    ''' <summary>
    ''' Equality chosen by type pair. Two Nothings are equal. Rows are compared through their
    ''' ghosts. Strings compare as text, with Nothing matching only "". A list against Nothing is
    ''' never equal. Value lists compare element by element. All other pairs compare as Doubles.
    ''' </summary>
    Public Function DoOp_Equal(ByVal env As IEnv, ByVal val1 As Object, ByVal val2 As Object) As Object
        Dim s1 As String
        Dim s2 As String
        Dim type As String

        s1 = COpTerm.MakeTypeString(env, val1)
        s2 = COpTerm.MakeTypeString(env, val2)
        type = s1 & s2

        If type = "NothingNothing" Then
            Return True
        ElseIf type = k_sType_IObj & k_sType_IObj OrElse _
                                        type = "Nothing" & k_sType_IObj OrElse _
                                        type = k_sType_IObj & "Nothing" Then
            Dim o1 As IObj
            Dim o2 As IObj

            ' Each side is replaced by its p_objGhost before the identity test, so two different
            ' row objects that share a ghost count as equal.
            o1 = CType(val1, IObj)
            If o1 IsNot Nothing Then o1 = o1.p_objGhost
            o2 = CType(val2, IObj)
            If o2 IsNot Nothing Then o2 = o2.p_objGhost
            Return (o1 Is o2)

        ElseIf type = k_sType_String & k_sType_String Then
            Return (val1.ToString = val2.ToString)
        ElseIf type = k_sType_String & "Nothing" Then
            ' A string equals Nothing only when the string is empty.
            Return (val1.ToString = "")
        ElseIf type = "Nothing" & k_sType_String Then
            Return (val2.ToString = "")

        ElseIf type = k_sType_ZElements & "Nothing" OrElse _
                        type = "Nothing" & k_sType_ZElements Then
            Return False
        ElseIf type = k_sType_ZValues & "Nothing" OrElse _
                        type = "Nothing" & k_sType_ZValues Then
            Return False
        ElseIf type = k_sType_ZValues & k_sType_ZValues Then
            Dim zv1 As ZValues
            Dim zv2 As ZValues
            Dim objE As System.Collections.IEnumerator
            Dim dtV As Date
            Dim durV As TimeSpan
            Dim dV As Double

            zv1 = CType(val1, ZValues)
            zv2 = CType(val2, ZValues)

            ' Lists of different value types, or of type None or All, are never equal, even when
            ' both hold the same number of items.
            If (zv1.p_ValueType <> zv2.p_ValueType) Or _
                        (zv1.p_ValueType = EValueCollectionType.None) Or _
                        (zv1.p_ValueType = EValueCollectionType.All) Then
                Return False
            End If

            If zv1.Count <> zv2.Count Then
                Return False
            End If
            ' Two empty lists of the same value type are equal, and the enumerators are never
            ' started.
            If zv1.Count = 0 Then
                Return True
            End If

            ' The enumerator over zv2 is advanced in step with each zv1 item. The counts already
            ' match, so MoveNext always lands on an element.
            objE = zv2.GetEnumerator
            Select Case zv1.p_ValueType
                Case EValueCollectionType.DateTime
                    For Each dtV In zv1.Items
                        objE.MoveNext()
                        If CType(objE.Current, Date) <> dtV Then
                            Return False
                        End If
                    Next
                Case EValueCollectionType.Duration
                    For Each durV In zv1.Items
                        objE.MoveNext()
                        If CType(objE.Current, TimeSpan) <> durV Then
                            Return False
                        End If
                    Next
                Case EValueCollectionType.Number
                    For Each dV In zv1.Items
                        objE.MoveNext()
                        If CType(objE.Current, Double) <> dV Then
                            Return False
                        End If
                    Next
                Case Else
                    Return False
            End Select
            Return True
        Else
            ' The fallback compares as Doubles, so Int64 3 and Double 3.0 are equal.
            Return (gCastToFloat_re(val1, env) = gCastToFloat_re(val2, env))
        End If
    End Function


    ''' <summary>
    ''' Boolean pairs give a logical And. Two row lists give their intersection by ghost, in the
    ''' order of the second list, with the result typed by the shared ghost definition. Lists of
    ''' different definitions give Nothing. A list with Nothing gives an empty list of that
    ''' definition, and every other pair gives Nothing.
    ''' </summary>
    Public Function DoOp_AND(ByVal env As IEnv, ByVal val1 As Object, ByVal val2 As Object) As Object
        Dim s1 As String
        Dim s2 As String
        Dim type As String

        s1 = COpTerm.MakeTypeString(env, val1)
        s2 = COpTerm.MakeTypeString(env, val2)
        type = s1 & s2

        If type = k_sType_Boolean & k_sType_Boolean Then
            Return gCastToBoolean_re(val1) And gCastToBoolean_re(val2)
        ElseIf type = k_sType_ZElements & k_sType_ZElements Then
            Dim zObs1 As ZObj
            Dim zObs2 As ZObj
            Dim Def1 As IObjDef
            Dim Def2 As IObjDef
            Dim obj2 As IObj
            Dim zNew As ZObj
            Dim zListFrom As ZObj
            Dim objGhost2 As IObj

            zObs1 = CType(val1, ZObj)
            zObs2 = CType(val2, ZObj)

            If (Not zObs1 Is Nothing) And (Not zObs2 Is Nothing) Then
                Def1 = env.GetObjDef(zObs1.p_uidRefObj, EGhost.Yes)
                Def2 = env.GetObjDef(zObs2.p_uidRefObj, EGhost.Yes)
                ' Both lists must resolve to the very same ghost definition object; otherwise the
                ' result is Nothing.
                If (Def1 Is Def2) And (Not Def1 Is Nothing) Then
                    'Make a list of the originals from list 1:
                    zListFrom = New ZObj(Def1.p_id)
                    For Each obj2 In zObs1
                        zListFrom.Add(obj2.p_objGhost)
                    Next
                    'Go through list 2 and find pairs:
                    zNew = New ZObj(Def1.p_id)
                    For Each obj2 In zObs2
                        objGhost2 = obj2.p_objGhost
                        If zListFrom.Contains(objGhost2) Then
                            zNew.Add(objGhost2)
                        End If
                    Next
                    Return zNew
                Else
                    Return Nothing
                End If
            Else
                Return Nothing
            End If
        ElseIf type = k_sType_ZElements & "Nothing" Then
            Return Me.DoOp_ObjListAndNothing(env, val1)
        ElseIf type = "Nothing" & k_sType_ZElements Then
            Return Me.DoOp_ObjListAndNothing(env, val2)
        Else
            Return Nothing
        End If
    End Function


    ''' <summary>
    ''' Intersecting with nothing leaves no rows, so the result is an empty list typed by the list's
    ''' ghost definition, or Nothing when that definition cannot be found.
    ''' </summary>
    Public Function DoOp_ObjListAndNothing(ByVal env As IEnv, ByVal val1 As Object) As Object
        Dim zObs1 As ZObj
        Dim Def1 As IObjDef
        Dim zNew As ZObj

        zObs1 = CType(val1, ZObj)

        If Not zObs1 Is Nothing Then
            Def1 = env.GetObjDef(zObs1.p_uidRefObj, EGhost.Yes)
            If Not Def1 Is Nothing Then
                zNew = New ZObj(Def1.p_id)
                Return zNew
            Else
                Return Nothing
            End If
        Else
            Return Nothing
        End If
    End Function


    ''' <summary>
    ''' Boolean pairs give a logical Or. Two row lists give their union by ghost: the first list's
    ''' ghosts in order, then any of the second's not already present, so [a, b] OR [b, c] gives [a,
    ''' b, c]. A list with Nothing gives a ghost copy of the list. Any other pair falls back to
    ''' Boolean Or, unlike DoOp_AND, which returns Nothing.
    ''' </summary>
    Public Function DoOp_OR(ByVal env As IEnv, ByVal val1 As Object, ByVal val2 As Object) As Object
        Dim s1 As String
        Dim s2 As String
        Dim type As String

        s1 = COpTerm.MakeTypeString(env, val1)
        s2 = COpTerm.MakeTypeString(env, val2)
        type = s1 & s2

        If type = k_sType_Boolean & k_sType_Boolean Then
            Return gCastToBoolean_re(val1) Or gCastToBoolean_re(val2)
        ElseIf type = k_sType_ZElements & k_sType_ZElements Then
            Dim zObs1 As ZObj
            Dim zObs2 As ZObj
            Dim Def1 As IObjDef
            Dim Def2 As IObjDef
            Dim obj2 As IObj
            Dim zNew As ZObj
            Dim obj1 As IObj
            Dim objGhost2 As IObj

            zObs1 = CType(val1, ZObj)
            zObs2 = CType(val2, ZObj)

            If (Not zObs1 Is Nothing) And (Not zObs2 Is Nothing) Then
                Def1 = env.GetObjDef(zObs1.p_uidRefObj, EGhost.Yes)
                Def2 = env.GetObjDef(zObs2.p_uidRefObj, EGhost.Yes)
                If (Def1 Is Def2) And (Not Def1 Is Nothing) Then
                    'Make a list of the originals from list 1:
                    zNew = New ZObj(Def1.p_id)
                    For Each obj1 In zObs1
                        zNew.Add(obj1.p_objGhost)
                    Next
                    'Go through list 2 and add any originals not
                    'already included:
                    For Each obj2 In zObs2
                        objGhost2 = obj2.p_objGhost
                        If Not zNew.Contains(objGhost2) Then
                            zNew.Add(objGhost2)
                        End If
                    Next
                    Return zNew
                Else
                    Return Nothing
                End If
            Else
                Return Nothing
            End If
        ElseIf type = k_sType_ZElements & "Nothing" Then
            Return Me.DoOp_ObjListOrNothing(env, val1)
        ElseIf type = "Nothing" & k_sType_ZElements Then
            Return Me.DoOp_ObjListOrNothing(env, val2)
        Else
            Return gCastToBoolean_re(val1) Or gCastToBoolean_re(val2)
        End If
    End Function


    ''' <summary>
    ''' A union with nothing is the list itself, rebuilt as a new list of ghosts under the ghost
    ''' definition. DoOp_XOR uses this for the same case.
    ''' </summary>
    Public Function DoOp_ObjListOrNothing(ByVal env As IEnv, ByVal val1 As Object) As Object
        Dim zObs1 As ZObj
        Dim Def1 As IObjDef
        Dim zNew As ZObj
        Dim obj1 As IObj

        zObs1 = CType(val1, ZObj)
        If Not zObs1 Is Nothing Then
            Def1 = env.GetObjDef(zObs1.p_uidRefObj, EGhost.Yes)
            If Not Def1 Is Nothing Then
                zNew = New ZObj(Def1.p_id)
                For Each obj1 In zObs1
                    zNew.Add(obj1.p_objGhost)
                Next
                Return zNew
            Else
                Return Nothing
            End If
        Else
            Return Nothing
        End If
    End Function


    ''' <summary>
    ''' Boolean pairs give a logical Xor. Two row lists give their symmetric difference by ghost:
    ''' items of the first list not in the second, then items of the second not in the first, so [a,
    ''' b] XOR [b, c] gives [a, c]. A list with Nothing gives a ghost copy, and any other pair gives
    ''' Nothing.
    ''' </summary>
    Public Function DoOp_XOR(ByVal env As IEnv, ByVal val1 As Object, ByVal val2 As Object) As Object
        Dim s1 As String
        Dim s2 As String
        Dim type As String

        s1 = COpTerm.MakeTypeString(env, val1)
        s2 = COpTerm.MakeTypeString(env, val2)
        type = s1 & s2

        If type = k_sType_Boolean & k_sType_Boolean Then
            Return gCastToBoolean_re(val1) Xor gCastToBoolean_re(val2)
        ElseIf type = k_sType_ZElements & k_sType_ZElements Then
            Dim zObs1 As ZObj
            Dim zObs2 As ZObj
            Dim Def1 As IObjDef
            Dim Def2 As IObjDef
            Dim obj2 As IObj
            Dim zNew As ZObj
            Dim obj1 As IObj
            Dim zoTwo As ZObj
            Dim zoOne As ZObj
            Dim obj As IObj

            zObs1 = CType(val1, ZObj)
            zObs2 = CType(val2, ZObj)

            If (Not zObs1 Is Nothing) And (Not zObs2 Is Nothing) Then
                Def1 = env.GetObjDef(zObs1.p_uidRefObj, EGhost.Yes)
                Def2 = env.GetObjDef(zObs2.p_uidRefObj, EGhost.Yes)
                If (Def1 Is Def2) And (Not Def1 Is Nothing) Then
                    'Make a list of objects from list 1:
                    zoOne = New ZObj(Def1.p_id)
                    For Each obj1 In zObs1
                        zoOne.Add(obj1.p_objGhost)
                    Next
                    'Make a list of objects from list 2:
                    zoTwo = New ZObj(Def2.p_id)
                    For Each obj2 In zObs2
                        zoTwo.Add(obj2.p_objGhost)
                    Next
                    'Make a list of objects from list 1 if not in list 2
                    zNew = New ZObj(Def1.p_id)
                    For Each obj In zoOne
                        If Not zoTwo.Contains(obj) Then
                            zNew.Add(obj.p_objGhost)
                        End If
                    Next
                    'ANd if not in list one:
                    For Each obj In zoTwo
                        If Not zoOne.Contains(obj) Then
                            zNew.Add(obj.p_objGhost)
                        End If
                    Next
                    Return zNew
                Else
                    Return Nothing
                End If
            Else
                Return Nothing
            End If
        ElseIf type = k_sType_ZElements & "Nothing" Then
            Return Me.DoOp_ObjListOrNothing(env, val1)
        ElseIf type = "Nothing" & k_sType_ZElements Then
            Return Me.DoOp_ObjListOrNothing(env, val2)
        Else
            Return Nothing
        End If
    End Function


    ''' <summary>
    ''' Boolean-only variant: both sides are cast to Boolean with no list handling.
    ''' </summary>
    Public Function DoOp_OR_(ByVal env As IEnv, ByVal val1 As Object, ByVal val2 As Object) As Object
        Return gCastToBoolean_re(val1) Or gCastToBoolean_re(val2)
    End Function


    ''' <summary>
    ''' Boolean-only variant: both sides are cast to Boolean with no list handling.
    ''' </summary>
    Public Function DoOp_XOR_(ByVal env As IEnv, ByVal val1 As Object, ByVal val2 As Object) As Object
        Return gCastToBoolean_re(val1) Xor gCastToBoolean_re(val2)
    End Function


    ''' <summary>
    ''' Always Boolean: both sides are cast, with no list or Nothing branches, so the outcome
    ''' depends entirely on gCastToBoolean_re.
    ''' </summary>
    Public Function DoOp_NAND(ByVal env As IEnv, ByVal val1 As Object, ByVal val2 As Object) As Object
        Return Not (gCastToBoolean_re(val1) And gCastToBoolean_re(val2))
    End Function


    ''' <summary>
    ''' Always Boolean: the negated Or of the two cast values.
    ''' </summary>
    Public Function DoOp_NOR(ByVal env As IEnv, ByVal val1 As Object, ByVal val2 As Object) As Object
        Return Not (gCastToBoolean_re(val1) Or gCastToBoolean_re(val2))
    End Function


    ''' <summary>
    ''' Addition chosen by type pair. Nothing acts as an identity for durations, dates, strings and
    ''' both list kinds. A single row plus Nothing becomes a one-element list, and two rows with the
    ''' same definition become a two-element list. Lists concatenate and keep duplicates, unlike
    ''' DoOp_OR. Anything else is a Double sum, so Int64 + Int64 returns a Double.
    ''' </summary>
    Public Function DoOp_Add(ByVal env As IEnv, ByVal val1 As Object, ByVal val2 As Object) As Object
        Dim s1 As String
        Dim s2 As String
        Dim type As String
        Dim z1 As ZObj
        Dim z2 As ZObj
        Dim zv1 As ZValues
        Dim zv2 As ZValues
        Dim zvNew As ZValues
        Dim o As Object
        Dim objDef As IObjDef
        Dim objDef2 As IObjDef
        Dim ob As IObj
        Dim ob2 As IObj
        Dim zRet As ZObj
        Dim g1 As IObj
        Dim g2 As IObj


        s1 = COpTerm.MakeTypeString(env, val1)
        s2 = COpTerm.MakeTypeString(env, val2)
        type = s1 & s2

        If type = (k_sType_Duration & k_sType_Duration) Then
            Return TimeSpan.FromTicks(CType(val1, TimeSpan).Ticks + CType(val2, TimeSpan).Ticks)
        ElseIf type = (k_sType_Duration & "Nothing") OrElse _
                        type = k_sType_Date & "Nothing" OrElse _
                        type = k_sType_String & "Nothing" OrElse _
                        type = k_sType_ZElements & "Nothing" OrElse _
                        type = k_sType_ZValues & "Nothing" Then
            Return val1
        ElseIf type = "Nothing" & k_sType_Duration OrElse _
                        type = "Nothing" & k_sType_Date OrElse _
                        type = "Nothing" & k_sType_String OrElse _
                        type = "Nothing" & k_sType_ZElements OrElse _
                        type = "Nothing" & k_sType_ZValues Then
            Return val2
        ElseIf type = "Nothing" & k_sType_IObj Then
            ob2 = CType(val2, IObj)
            z1 = New ZObj(ob2.p_ObjDef.p_id)
            z1.Add(ob2)
            Return z1
        ElseIf type = k_sType_IObj & "Nothing" Then
            ob = CType(val1, IObj)
            z1 = New ZObj(ob.p_ObjDef.p_id)
            z1.Add(ob)
            Return z1
        ElseIf type = (k_sType_Date & k_sType_Duration) Then
            ' Date + duration gives a Date. Duration + date is not matched here and falls through
            ' to the Double sum.
            Return CType(CType(val1, Date).Add(CType(val2, TimeSpan)), Date)
        ElseIf type = (k_sType_String & k_sType_String) Then
            Return val1.ToString & val2.ToString
        ElseIf type = (k_sType_ZElements & k_sType_IObj) Then
            ' A row added to a row list, in either order, goes through ObjListPlusObj, so the
            ' result holds ghosts and the row is always appended last.
            Return Me.ObjListPlusObj(env, CType(val1, ZObj), CType(val2, IObj))
        ElseIf type = (k_sType_IObj & k_sType_ZElements) Then
            Return Me.ObjListPlusObj(env, CType(val2, ZObj), CType(val1, IObj))
        ElseIf type = (k_sType_IObj & k_sType_IObj) Then
            g1 = CType(val1, IObj)
            g2 = CType(val2, IObj)
            ' Rows of different definitions give Nothing rather than an error.
            If g1.p_ObjDef.p_id = g2.p_ObjDef.p_id Then
                z1 = New ZObj(g1.p_ObjDef.p_id)
                z1.Add(g1)
                z1.Add(g2)
                Return z1
            End If
            Return Nothing
        ElseIf type = (k_sType_ZElements & k_sType_ZElements) Then
            'Concatinate the 2 lists.  Or make multiple entries
            'into a set.
            z1 = CType(val1, ZObj)
            z2 = CType(val2, ZObj)
            If (z1 Is Nothing = False) And (z2 Is Nothing = False) Then
                objDef = env.GetObjDef(z1.p_uidRefObj, EGhost.Yes)
                objDef2 = env.GetObjDef(z2.p_uidRefObj, EGhost.Yes)
                ' Both lists must resolve to the same ghost definition object. The result holds
                ' the ghosts of both lists in order, with duplicates kept.
                If (objDef Is objDef2) And (Not objDef Is Nothing) Then
                    zRet = New ZObj(objDef.p_id)
                    For Each ob In z1
                        zRet.Add(ob.p_objGhost)
                    Next
                    For Each ob In z2
                        zRet.Add(ob.p_objGhost)
                    Next
                    Return zRet
                Else
                    'Error:
                    Return Nothing
                End If
            Else
                'Error:
                Return Nothing
            End If
        ElseIf type = k_sType_ZValues & k_sType_ZValues Then
            zv1 = CType(val1, ZValues)
            zv2 = CType(val2, ZValues)
            ' Value lists are joined only when their value types are equal. Unlike DoZValuesOp_re,
            ' there is no widening to Number or Duration; a mismatch gives Nothing.
            If zv1.p_ValueType = zv2.p_ValueType Then
                zvNew = New ZValues(zv1.p_ValueType)
                For Each o In zv1.Items
                    zvNew.AddObject(o)
                Next
                For Each o In zv2.Items
                    zvNew.AddObject(o)
                Next
                Return zvNew
            Else
                Return Nothing
            End If
        Else
            Return gCastToFloat_re(val1, env) + gCastToFloat_re(val2, env)
        End If
    End Function


    ''' <summary>
    ''' Subtraction chosen by type pair. Nothing acts as zero only on the right of a duration or
    ''' date. Nothing − duration negates it, so Nothing − 2h gives −2h. Date − duration gives a Date
    ''' and date − date gives a TimeSpan. Two strings give Nothing, and everything else is a Double
    ''' difference.
    ''' </summary>
    Public Function DoOp_Subtract(ByVal env As IEnv, ByVal val1 As Object, ByVal val2 As Object) As Object
        Dim s1 As String
        Dim s2 As String
        Dim type As String

        s1 = COpTerm.MakeTypeString(env, val1)
        s2 = COpTerm.MakeTypeString(env, val2)
        type = s1 & s2

        If type = (k_sType_Duration & k_sType_Duration) Then
            Return TimeSpan.FromTicks(CType(val1, TimeSpan).Ticks - _
                                            CType(val2, TimeSpan).Ticks)
        ElseIf type = (k_sType_Duration & "Nothing") OrElse _
                        type = k_sType_Date & "Nothing" Then
            Return val1
        ElseIf type = ("Nothing" & k_sType_Duration) Then
            Return TimeSpan.FromTicks(-CType(val2, TimeSpan).Ticks)
        ElseIf type = (k_sType_Date & k_sType_Duration) Then
            Return CType(val1, Date).Subtract(CType(val2, TimeSpan))
        ElseIf type = (k_sType_Date & k_sType_Date) Then
            Return CType(val1, Date).Subtract(CType(val2, Date))
        ElseIf type = (k_sType_String & k_sType_String) Then
            'mmm.  Don't like doing this here.
            Return Nothing
        Else
            Return gCastToFloat_re(val1, env) - gCastToFloat_re(val2, env)
        End If
    End Function


    ''' <summary>
    ''' Dispatches on m_op to the matching DoOp_* method. An operator with no case, including None,
    ''' gives Nothing. ArgumentOutOfRangeException and OverflowException, such as a Date pushed past
    ''' Date.MaxValue, also become Nothing, while any other exception reaches the caller.
    ''' </summary>
    Public Function DoCalc_re(ByVal val1 As Object, ByVal val2 As Object, ByVal env As IEnv) As Object
        'Do a calculation according to op code:
        Try
            Select Case Me.m_op
                Case EMathsOp.Add
                    Return Me.DoOp_Add(env, val1, val2)
                Case EMathsOp.Devide
                    Return Me.DoOp_Devide(env, val1, val2)
                Case EMathsOp.Equal
                    Return Me.DoOp_Equal(env, val1, val2)

                Case EMathsOp.Subtract
                    Return Me.DoOp_Subtract(env, val1, val2)
                Case EMathsOp.ToThePower
                    Return DoOp_Power(env, val1, val2)
                Case EMathsOp.LssEquThan
                    Return Me.DoOp_LessThanEqu(env, val1, val2)
                Case EMathsOp.LssThan
                    Return Me.DoOp_LessThan(env, val1, val2)
                Case EMathsOp.Multiply
                    Return Me.DoOp_Multiply(env, val1, val2)
                Case EMathsOp.NotEqual
                    Return Me.DoOp_NotEqual(env, val1, val2)
                Case EMathsOp.GrEquThan
                    Return Me.DoOp_GrThanEqu(env, val1, val2)
                Case EMathsOp.GrThan
                    Return DoOp_GrThan(env, val1, val2)
                Case EMathsOp.LogicalAnd
                    Return DoOp_AND(env, val1, val2)
                Case EMathsOp.LogicalNand
                    Return DoOp_NAND(env, val1, val2)
                Case EMathsOp.LogicalNor
                    Return Me.DoOp_NOR(env, val1, val2)
                Case EMathsOp.LogicalOr
                    Return DoOp_OR(env, val1, val2)
                Case EMathsOp.LogicalXor
                    Return DoOp_XOR(env, val1, val2)
                Case Else
                    Return Nothing
            End Select
        Catch exArgOut As ArgumentOutOfRangeException
            Return Nothing
        Catch exOverflow As OverflowException
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Evaluates "left op operand". A Boolean left value may settle And or Or without touching the
    ''' operand. Otherwise the operand is resolved, and a non-OK status is returned at once, leaving
    ''' objectRet unchanged. With no operator, the operand's value becomes the result and the left
    ''' value is asserted to be Nothing.
    ''' </summary>
    Public Function Resolve_tr_try( _
            ByVal env As IEnv, _
            ByVal ua As CUpdateArgs, _
            ByVal valThis As CResAssist, _
            ByVal valueOperand_One As Object, _
            ByVal valueContext As Object, _
            ByRef objectRet As Object, _
            ByVal TransType As ETransType) As ETryOpenResult

        Dim valueOperand_Two As Object
        Dim eRes As ETryOpenResult
        Dim bUseEarlyResult As Boolean

        eRes = ETryOpenResult.OK

        bUseEarlyResult = False
        Select Case Me.m_op
            Case EMathsOp.LogicalAnd
                If Not valueOperand_One Is Nothing Then
                    ' Only an actual Boolean left value short-circuits. A row-list left value
                    ' under LogicalAnd still resolves the operand, because And then means list
                    ' intersection.
                    If (valueOperand_One.GetType Is GetType(Boolean)) AndAlso (CBool(valueOperand_One) = False) Then
                        objectRet = False
                        bUseEarlyResult = True
                    End If
                End If
            Case EMathsOp.LogicalOr
                ' False on the left does not short-circuit Or, and True does not short-circuit
                ' And; both cases resolve the operand normally.
                If (Not valueOperand_One Is Nothing) AndAlso (valueOperand_One.GetType Is GetType(Boolean)) Then
                    If CBool(valueOperand_One) = True Then
                        objectRet = True
                        bUseEarlyResult = True
                    End If
                End If
        End Select

        If bUseEarlyResult = False Then
            ' valueOperand_Two starts unassigned and is filled only through this call's ByRef
            ' argument, so it is read only after an OK status.
            eRes = Me.m_termOperand.DoResolve_try_tr( _
                    valueContext, valThis, ua, valueOperand_Two, TransType)
            If eRes <> ETryOpenResult.OK Then
                Return eRes
            End If

            If Me.m_op = EMathsOp.None Then
                gAssert(valueOperand_One Is Nothing, "")
                objectRet = valueOperand_Two
            Else
                objectRet = DoCalc_re(valueOperand_One, valueOperand_Two, env)
            End If
        End If

        Return eRes
    End Function

    ''' <summary>
    ''' Maps a type-name constant to a default value: False for Boolean, Date.MinValue for dates,
    ''' Integer 0 for Double, Int32 and enumeration names, "" for strings, and an empty row list
    ''' with reference id 0. Any other name gives Nothing.
    ''' </summary>
    Public Function gGetNullValue(ByVal sTypeName As String) As Object

        Select Case sTypeName
            Case k_sType_Boolean
                Return False
            Case k_sType_Date
                Return Date.MinValue
            Case k_sType_Double, k_sType_Int32, k_sType_Enum
                Return 0
            Case k_sType_String
                Return ""
            Case k_sType_ZElements
                Return New ZObj(0)
        End Select

        Return Nothing
    End Function


    ''' <summary>
    ''' Rebuilds display text as " &lt;operator&gt; " followed by the operand's own syntax, such as
    ''' " + x". With no operator only the operand's text is produced. sResult starts as Nothing, and
    ''' &amp;= treats that as an empty string.
    ''' </summary>
    Friend Function MakeSyntax( _
            ByVal env As IEnv, _
            ByVal zNamedTerms As Microsoft.VisualBasic.Collection) As String
        Dim sResult As String

        If Me.m_op <> EMathsOp.None Then
            sResult &= " " & p_OpDisplay(Me.m_op) & " "
        End If
        sResult &= Me.m_termOperand.MakeSyntax(env, zNamedTerms, EExpType.SubExp, CTerm.ERecursiveCall.Yes)

        Return sResult
    End Function

#End Region
End Class

End Namespace
