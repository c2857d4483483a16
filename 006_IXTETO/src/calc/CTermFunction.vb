' Represents a call to a built-in calculation function inside an expression tree: it holds the
' chosen CFunction and one argument term per declared parameter. Structural queries are passed
' down into the argument terms: symbol and term-type search, environment changes,
' absolute-reference fixing, equality and cloning. Checking, return typing, evaluation and hint
' text are handed to the CFunction, which receives the argument list itself. Argument slots may
' hold Nothing while an expression is being built, and p_bIsArgumentListComplete and
' Do_IsOkToExecute report such gaps. In the binary form the function is stored as its
' EFunctionType code followed by the argument terms, and the reading constructor rebuilds the
' function from that code before reading exactly as many terms as that function declares.
Imports System.Collections.ObjectModel
Imports IXTETO.general
Imports IXTETO.Interfaces
Imports IXTETO.Element
Imports IXTETO.calc.functions
Namespace calc
Friend Class CTermFunction
  Inherits CTerm

  ''' <summary>
  ''' The function being called; its m_zArguments list fixes how many argument terms are expected
  ''' and what each one must return.
  ''' </summary>
  Friend m_function As IXTETO.calc.CFunction
  ''' <summary>
  ''' Argument terms in parameter order; a slot may be Nothing until that argument is supplied.
  ''' </summary>
  Friend m_ztermArguments As New Collections.ObjectModel.Collection(Of CTerm)


  ''' <summary>
  ''' True as soon as any argument contains a term of type t; a call with no arguments yields False.
  ''' </summary>
  Public Overrides Function DoContainsTermType(ByVal t As Type) As Boolean
    For Each term In m_ztermArguments
      If term.ContainsTermType(t) Then
        Return True
      End If
    Next
    Return False
  End Function

  ''' <summary>
  ''' Passes the created-image list to every argument so each nested reference can remap itself; the
  ''' call node holds no references of its own.
  ''' </summary>
  Friend Overrides Sub AssureAbsoluteRefs(ByVal zCreatedImgs As Collection(Of IXTETO.Element.CCreatedImg))
    For Each term In m_ztermArguments
      term.AssureAbsoluteRefs(zCreatedImgs)
    Next
  End Sub

  Public Overrides Function DoContainsSymbol(ByVal sSymbol As String) As Boolean
    For Each term In m_ztermArguments
      If term.ContainsSymbol(sSymbol) Then
        Return True
      End If
    Next
    Return False
  End Function

  ''' <summary>
  ''' Two calls match only when they call the same function type and their arguments match pairwise
  ''' in order. The count check before the loop keeps the enumerator over this term's arguments from
  ''' running past its end.
  ''' </summary>
  Public Overrides Function IsSameAs(ByVal term As CTerm) As Boolean
    If IsType(term, GetType(CTermFunction)) Then
      Dim tf As CTermFunction = term
      If m_function.p_Type <> tf.m_function.p_Type Then Return False
      If m_ztermArguments.Count <> tf.m_ztermArguments.Count Then Return False
      Dim iter As IEnumerator = m_ztermArguments.GetEnumerator
      For Each mytf As CTerm In tf.m_ztermArguments
        iter.MoveNext()
        If Not mytf.IsSameAs(iter.Current) Then
          Return False
        End If
      Next
      Return True
    Else
      Return False
    End If
  End Function

  ''' <summary>
  ''' After the base class updates m_env, each argument is given that same environment so the whole
  ''' subtree shares it.
  ''' </summary>
  Public Overrides Sub Event_EnvChanged()
    MyBase.Event_EnvChanged()
    For Each term In m_ztermArguments
      term.SetNewEnv(m_env)
    Next
  End Sub

  ''' <summary>
  ''' Missing arguments stay Nothing in the copy, so a clone of an incomplete call is just as
  ''' incomplete. The argument terms are cloned, while the CFunction object is handed over as is and
  ''' so is shared by both calls.
  ''' </summary>
  Public Overrides Function DoClone() As CTerm
    Dim zArgs As New Collection(Of CTerm)
    For Each term In m_ztermArguments
      If term Is Nothing Then
        zArgs.Add(Nothing)
      Else
        zArgs.Add(term.Clone)
      End If
    Next
    Return New CTermFunction(m_env, m_function, zArgs)
  End Function

  Public Overrides ReadOnly Property p_type() As ETermType
    Get
      Return ETermType.Func
    End Get
  End Property

  ''' <summary>
  ''' Checks the call in stages: argument count first, then each argument in order for presence, its
  ''' own validity and a return type castable to what the parameter requires, and finally the
  ''' function's own check. Errors go out through sError with 1-based argument numbers, so a Nothing
  ''' third argument gives "Argument 3 is missing."
  ''' </summary>
  Friend Overrides Function Do_IsOkToExecute(ByVal dtContext As CDataType, ByRef sError As String) As Boolean
    Dim Iter As IEnumerator = m_function.m_zArguments.GetEnumerator
    Dim iArgNbr As Int32 = 1
    Dim t As CTerm
    Dim dtReturn As CDataType
    ' Return types of the arguments checked so far, in order, so a later parameter can take its
    ' context from one of them. Being a Microsoft.VisualBasic.Collection, it is indexed from 1.
    Dim zArgReturnTypeList As New Microsoft.VisualBasic.Collection
    ' Both count checks run before the loop, so the enumerator over the declared parameters
    ' advances exactly once per argument term.
    If m_ztermArguments.Count > m_function.m_zArguments.Count Then
      sError = "Too many arguments."
      Return False
    End If
    If m_ztermArguments.Count < m_function.m_zArguments.Count Then
      sError = "Not enough arguments."
      Return False
    End If
    For Each t In m_ztermArguments
      Iter.MoveNext()
      Dim arg As CArgument = Iter.Current
      If t Is Nothing Then
        sError = "Argument " & iArgNbr.ToString & " is missing."
        Return False
      End If
      Dim ctxt As CDataType = dtContext
      ' A parameter with m_iRefContextArg >= 0 is checked in the context of an earlier argument.
      ' The index is zero-based, so 0 picks Item(1), the first argument's return type, and the
      ' context becomes an object type of that type's element type. The index must point before
      ' the current argument, since only earlier return types have been added.
      If arg.m_iRefContextArg >= 0 Then
        ctxt = zArgReturnTypeList.Item(arg.m_iRefContextArg + 1)
        ctxt = New CDataType(EDataType.Obj, ctxt.p_uidElementType)
      End If
      If Not t.IsOkToExecute(ctxt, sError) Then
        Return False
      End If
      ' GetReturnType can fail by filling sError rather than by a special return value, so sError
      ' is tested right after it.
      dtReturn = t.GetReturnType(ctxt, sError)
      If sError <> "" Then Return False
      If Not dtReturn.CanBeCastToAnyOf(arg.m_dtRequired) Then
        sError = "Argument " & iArgNbr.ToString & " must return " & arg.m_dtRequired.p_sSimpleName
        Return False
      End If
      zArgReturnTypeList.Add(dtReturn)
      iArgNbr = iArgNbr + 1
    Next
    ' Only after every argument passes does the function inspect the whole call; an empty string
    ' means it accepts.
    sError = m_function.IsOkToExecute(m_env, dtContext, m_ztermArguments)
    Return sError = ""

  End Function

  ''' <summary>
  ''' False if any argument slot is still Nothing; an empty argument list counts as complete.
  ''' </summary>
  Friend ReadOnly Property p_bIsArgumentListComplete() As Boolean
    Get
      Dim t As CTerm
      For Each t In m_ztermArguments
        If t Is Nothing Then
          Return False
        End If
      Next
      Return True
    End Get
  End Property

  ''' <summary>
  ''' The layout is the base term data, the function type as Int32, then each argument term. The
  ''' reading constructor reads back as many terms as the function declares, so the assertion checks
  ''' that the two counts agree.
  ''' </summary>
  Public Overrides Sub WriteToBw(ByVal Bw As System.IO.BinaryWriter)
    MyBase.WriteToBw(Bw)
    Bw.Write(CInt(m_function.p_Type))
    gAssert(m_function.m_zArguments.Count = m_ztermArguments.Count, "")
    For Each term In m_ztermArguments
      term.WriteToBw(Bw)
    Next
  End Sub

  ''' <summary>
  ''' Rebuilds a call from the layout written by WriteToBw. The stored code picks a fresh CFunction
  ''' instance, and any code not listed leaves m_function as Nothing.
  ''' </summary>
  Friend Sub New(ByVal env As IEnv, ByVal br As System.IO.BinaryReader)
    MyBase.New(env, br)

    Dim i As Int32
    Dim iFuncType As Int32 = br.ReadInt32
    Select Case iFuncType
      Case EFunctionType.Days
        m_function = New IXTETO.calc.functions.CFunc_Days
      Case EFunctionType.Hours
        m_function = New IXTETO.calc.functions.CFunc_Hours
      Case EFunctionType.Minutes
        m_function = New IXTETO.calc.functions.CFunc_Minutes
      Case EFunctionType.Seconds
        m_function = New IXTETO.calc.functions.CFunc_Seconds
      Case EFunctionType.Weeks
        m_function = New IXTETO.calc.functions.CFunc_Weeks

      Case EFunctionType.Nott
        m_function = New IXTETO.calc.functions.CFunc_Not

      Case EFunctionType.ListCount
        m_function = New IXTETO.calc.functions.CFunc_ListCount
      Case EFunctionType.Mean
        m_function = New IXTETO.calc.functions.CFunc_Mean
      Case EFunctionType.ListHighest
        m_function = New IXTETO.calc.functions.CFunc_ListHighest
      Case EFunctionType.ListLowest
        m_function = New IXTETO.calc.functions.CFunc_ListLowest
      Case EFunctionType.Median
        m_function = New IXTETO.calc.functions.CFunc_Median
      Case EFunctionType.RootMeanSquare
        m_function = New IXTETO.calc.functions.CFunc_RootMeanSquare
      Case EFunctionType.Total
        m_function = New IXTETO.calc.functions.CFunc_Total
      Case EFunctionType.Member
        m_function = New IXTETO.calc.functions.CFunc_Member
      Case EFunctionType.Filter
        m_function = New IXTETO.calc.functions.CFunc_Filter

      Case EFunctionType.Sin
        m_function = New IXTETO.calc.functions.CFunc_Sin
      Case EFunctionType.Cos
        m_function = New IXTETO.calc.functions.CFunc_Cos
      Case EFunctionType.Tan
        m_function = New IXTETO.calc.functions.CFunc_Tan
      Case EFunctionType.ASin
        m_function = New IXTETO.calc.functions.CFunc_ASin
      Case EFunctionType.ACos
        m_function = New IXTETO.calc.functions.CFunc_ACos
      Case EFunctionType.ATan
        m_function = New IXTETO.calc.functions.CFunc_ATan
      Case EFunctionType.ATan2
        m_function = New IXTETO.calc.functions.CFunc_ATan2

      Case EFunctionType.Sinh
        m_function = New IXTETO.calc.functions.CFunc_Sinh
      Case EFunctionType.Cosh
        m_function = New IXTETO.calc.functions.CFunc_Cosh
      Case EFunctionType.Tanh
        m_function = New IXTETO.calc.functions.CFunc_Tanh
      Case EFunctionType.ASinh
        m_function = New IXTETO.calc.functions.CFunc_ASinh
      Case EFunctionType.ACosh
        m_function = New IXTETO.calc.functions.CFunc_ACosh
      Case EFunctionType.ATanh
        m_function = New IXTETO.calc.functions.CFunc_ATanh

      Case EFunctionType.abs
        m_function = New IXTETO.calc.functions.CFunc_Abs
      Case EFunctionType.Degrees
        m_function = New IXTETO.calc.functions.CFunc_Degrees
      Case EFunctionType.Radians
        m_function = New IXTETO.calc.functions.CFunc_Radions
      Case EFunctionType.Exp
        m_function = New IXTETO.calc.functions.CFunc_Exp
      Case EFunctionType.Factorial
        m_function = New IXTETO.calc.functions.CFunc_Factorial
      Case EFunctionType.RoundUp
        m_function = New IXTETO.calc.functions.CFunc_RoundUp
      Case EFunctionType.RoundDown
        m_function = New IXTETO.calc.functions.CFunc_RoundDown
      Case EFunctionType.Int
        m_function = New IXTETO.calc.functions.CFunc_Int
      Case EFunctionType.Modulus
        m_function = New IXTETO.calc.functions.CFunc_Mod
      Case EFunctionType.Truncate
        m_function = New IXTETO.calc.functions.CFunc_Truncate
      Case EFunctionType.sign
        m_function = New IXTETO.calc.functions.CFunc_Sign
      Case EFunctionType.isPositive
        m_function = New IXTETO.calc.functions.CFunc_IsPositive
      Case EFunctionType.Sqrt
        m_function = New IXTETO.calc.functions.CFunc_SqrRoot

      Case EFunctionType.Ln
        m_function = New IXTETO.calc.functions.CFunc_Ln
      Case EFunctionType.Log
        m_function = New IXTETO.calc.functions.CFunc_Log
      Case EFunctionType.Log10
        m_function = New IXTETO.calc.functions.CFunc_Log10

      Case EFunctionType.Iff
        m_function = New IXTETO.calc.functions.CFunc_If

      Case EFunctionType.Now
        m_function = New IXTETO.calc.functions.CFunc_Now

      Case EFunctionType.Unique
        m_function = New IXTETO.calc.functions.CFunc_Unique
      Case EFunctionType.Contains
        m_function = New IXTETO.calc.functions.CFunc_Contains
      Case EFunctionType.Sort
        m_function = New IXTETO.calc.functions.CFunc_Sort
      Case EFunctionType.LowestMember
        m_function = New IXTETO.calc.functions.CFunc_MemberLowest
      Case EFunctionType.HighestMember
        m_function = New IXTETO.calc.functions.CFunc_MemberHighest

      Case EFunctionType.FormatNumber
        m_function = New IXTETO.calc.functions.CFunc_FormatNumber
      Case EFunctionType.FormatDateTime
        m_function = New IXTETO.calc.functions.CFunc_FormatDateTime
      Case EFunctionType.FormatDuration
        m_function = New IXTETO.calc.functions.CFunc_FormatDuration
      Case EFunctionType.FormatFlag
        m_function = New IXTETO.calc.functions.CFunc_FormatFlag
      Case EFunctionType.ToText
        m_function = New IXTETO.calc.functions.CFunc_ToText
      Case EFunctionType.Left
        m_function = New IXTETO.calc.functions.CFunc_Left
      Case EFunctionType.Right
        m_function = New IXTETO.calc.functions.CFunc_Right
      Case EFunctionType.Mid
        m_function = New IXTETO.calc.functions.CFunc_Mid
      Case EFunctionType.TexLen
        m_function = New IXTETO.calc.functions.CFunc_TextLen
      Case EFunctionType.ToUpper
        m_function = New IXTETO.calc.functions.CFunc_ToUpper
      Case EFunctionType.ToLower
        m_function = New IXTETO.calc.functions.CFunc_ToLower

      Case EFunctionType.WeekDay
        m_function = New IXTETO.calc.functions.CFunc_WeekDay
      Case EFunctionType.[Date]
        m_function = New IXTETO.calc.functions.CFunc_Date
      Case EFunctionType.Month
        m_function = New IXTETO.calc.functions.CFunc_Month
      Case EFunctionType.Year
        m_function = New IXTETO.calc.functions.CFunc_Year
      Case EFunctionType.MonthDay
        m_function = New IXTETO.calc.functions.CFunc_MonthDay
      Case EFunctionType.PairHighest
        m_function = New IXTETO.calc.functions.CFunc_Heigest
      Case EFunctionType.PairLowest
        m_function = New IXTETO.calc.functions.CFunc_Lowest
    End Select

    ' The number of argument terms is not stored; it comes from the newly created function, so it
    ' must match the count that was written.
    For i = 1 To m_function.m_zArguments.Count
      Dim tArgTerm As CTerm = gBrGetTerm(env, br)
      m_ztermArguments.Add(tArgTerm)
    Next
  End Sub

  Friend Overrides Function GetTermFunction() As CTermFunction
    Return Me
  End Function

  ''' <summary>
  ''' The result type depends on the function and its argument terms, so the function computes it
  ''' from them and the context.
  ''' </summary>
  Friend Overrides Function DoGetReturnType(ByVal dtContext As CDataType, ByRef sError As String) As CDataType
    Return m_function.GetReturnType(m_ztermArguments, m_env, dtContext, sError)
  End Function

  ''' <summary>
  ''' Stores the given collection itself as the argument list, so AddArgumentTerm later appends to
  ''' the caller's collection as well.
  ''' </summary>
  Public Sub New(ByVal env As IEnv, ByVal f As CFunction, ByVal ztermArgs As Collections.ObjectModel.Collection(Of CTerm))
    MyBase.New(env)
    m_function = f
    m_ztermArguments = ztermArgs
  End Sub

  ''' <summary>
  ''' Appends without comparing against the declared parameter count; Do_IsOkToExecute reports any
  ''' mismatch later.
  ''' </summary>
  Friend Sub AddArgumentTerm(ByVal t As CTerm)
    m_ztermArguments.Add(t)
  End Sub

  ''' <summary>
  ''' Evaluation is done by the function, which receives the raw argument terms and resolves them
  ''' itself with the same update arguments and transaction type.
  ''' </summary>
  Friend Overrides Function DoResolve_try_tr(ByVal val As Object, ByVal valThis As CResAssist, ByVal ua As CUpdateArgs, ByRef result As Object, ByVal TransType As ETransType) As ETryOpenResult
    Return m_function.Resolve_re_try(m_env, ua, m_ztermArguments, val, valThis, result, TransType)
  End Function

  ''' <summary>
  ''' Writes the display name followed by the argument syntax, comma-separated, with each argument
  ''' rendered as a nested expression. With display name F and arguments x and y this gives "F( x ,
  ''' y )"; a missing trailing argument leaves an empty slot, as in "F( x ,  )".
  ''' </summary>
  Friend Overrides Function DoMakeSyntax(ByVal env As IEnv, ByVal zNamedTerms As Microsoft.VisualBasic.Collection, ByVal ExpType As EExpType) As String
    Dim sArgs As String = ""

    For Each term In m_ztermArguments
      If sArgs <> "" Then sArgs = sArgs & " , "
      If Not term Is Nothing Then
        sArgs = sArgs & term.MakeSyntax(env, zNamedTerms, EExpType.Exp, ERecursiveCall.Yes)
      End If
    Next
    Return m_function.m_sDisplay & "( " & sArgs & " )"
  End Function

  ''' <summary>
  ''' A function call is never considered empty, even before its arguments are filled in.
  ''' </summary>
  Public Overrides Function bIsEmpty() As Boolean
    Return False
  End Function

  ''' <summary>
  ''' The header comes from the base term, the short body from the function's minimal description,
  ''' and the full body from a description the function builds for this context and these arguments.
  ''' </summary>
  Friend Overrides Function MakeHint(ByVal HintPart As CTerm.EHintPart, ByVal iHintLevel As Integer, ByVal dtContext As CDataType, env As IEnv) As String
    Dim sHint As String
    Select Case HintPart
      Case CTerm.EHintPart.Header
        Return MyBase.MakeHint(CTerm.EHintPart.Header, iHintLevel, dtContext, env)
      Case CTerm.EHintPart.BodyPart
        Return m_function.p_sMinimumDescription
      Case CTerm.EHintPart.FullBody
        sHint = m_function.p_sFullDescription(dtContext, m_ztermArguments, env)
    End Select
    Return sHint
  End Function
End Class

Friend Class Exception_TermResolutionError
  Inherits Exception
  Public Sub New(ByVal sComment As String)
    MyBase.New(sComment)
  End Sub
End Class


Friend Class Exception_SyntaxError
  Inherits Exception
  Public Sub New(ByVal sComment As String)
    MyBase.New(sComment)
  End Sub
End Class

''' <summary>
''' Identifies one value of one enumeration by the enumeration's uid plus the value number.
''' </summary>
Friend Structure CEnum
  Friend m_uidEnum As Int64
  Friend m_nValue As Int32
  Public Sub New(ByVal uidEnum As Int64, ByVal nValue As Int32)
    m_uidEnum = uidEnum
    m_nValue = nValue
  End Sub
  ''' <summary>
  ''' Formats as uid, colon, value, so CEnum(7, 3) gives "7:3".
  ''' </summary>
  Public Overrides Function ToString() As String
    Return m_uidEnum.ToString & ":" & m_nValue.ToString
  End Function
  ''' <summary>
  ''' Equal only to another CEnum with the same uid and the same value; any other object type gives
  ''' False.
  ''' </summary>
  Public Overrides Function Equals(obj As Object) As Boolean
    If Not IsType(obj, GetType(CEnum)) Then Return False
    Dim e As CEnum = obj
    Return e.m_uidEnum = m_uidEnum And e.m_nValue = m_nValue
  End Function
End Structure
End Namespace
