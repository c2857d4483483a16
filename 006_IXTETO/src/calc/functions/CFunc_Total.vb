' Implements the Sum list function. At check time, IsOkToExecute requires exactly one argument
' that is a list of numbers or durations, then defers to the base checks. Resolve_re_try adds the
' list's values as doubles and converts the sum back to the list's value type. A Nothing argument,
' an uncastable argument or an empty list gives 0.
Imports System.Collections.ObjectModel

Namespace calc.functions
Friend Class CFunc_Total
    Inherits CFunc_ValueList

    Friend Overrides ReadOnly Property p_sMinimumDescription() As String
        Get
            p_sMinimumDescription = "Sum of a list of numbers"
        End Get
    End Property

    Friend Overloads Overrides ReadOnly Property p_FunctionCategory() As EFunctionCategory
        Get
            Return EFunctionCategory.List
        End Get
    End Property

    Friend Overrides Function p_sFullDescription(ByVal dtContext As CDataType, ByVal ztermArgs As Collection(Of CTerm), ByVal env As IEnv) As String
        '**************************************
        '*  p_sFullDescription
        '*
        Dim termArgument As CTerm
        If ztermArgs.Count > 0 Then termArgument = ztermArgs.Item(0)
        If Not (termArgument Is Nothing) Then
            Return "sum(total) of, number list, '" & termArgument.MakeHint(CTerm.EHintPart.BodyPart, 0, dtContext, env) & "'"
        Else
            Return p_sMinimumDescription
        End If
    End Function

    Friend Overrides ReadOnly Property p_Type() As EFunctionType
        Get
            Return EFunctionType.Total
        End Get
    End Property

    Public Sub New()
        MyBase.New("Sum", "Returns the sum of the numbers in the list supplied in the 1st and only argument.", "10125")
        Me.m_zArguments.Add(New CArgument(New CDataType(EDataType.ValueCollection, -1), "List of values", "The list of values from which the sum will be calculated.", -1, Nothing), Nothing, Nothing, Nothing)
        Me.m_bMethod = True
    End Sub

    ''' <summary>
    ''' Returns an empty string when the arguments are acceptable, otherwise the first error message
    ''' found. Each check runs only while sError is still empty, so a later check never overwrites
    ''' an earlier message.
    ''' </summary>
    Public Overrides Function IsOkToExecute(ByVal env As IEnv, ByVal dtContext As CDataType, ByVal zArgTerms As Collection(Of CTerm)) As String

        Dim sError As String
        If zArgTerms.Count <> 1 Then sError = "Sum function requires one argument."
        If sError = "" Then
            Dim termArg As CTerm = zArgTerms.Item(0)
            ' GetReturnType may fill sError itself, which then blocks the remaining checks.
            Dim dtArg As CDataType = termArg.GetReturnType(dtContext, sError)
            ' A Nothing type with no message is reported as a syntax error, which also keeps dtArg
            ' from being used below while it is Nothing.
            If dtArg Is Nothing And sError = "" Then sError = "Syntax error."
            If sError = "" Then
                If dtArg.m_dt <> EDataType.ValueCollection Then
                    sError = "'Sum' function requires a 'list of values' argument."
                End If
            End If
            If sError = "" Then
                ' Date lists pass the ValueCollection check but are rejected here. Only Duration
                ' and Number element types can be summed.
                If ((dtArg.p_ValueCollectionType <> EValueCollectionType.Duration) And
                    (dtArg.p_ValueCollectionType <> EValueCollectionType.Number)) Then
                    sError = "'Sum' function requires a 'list of numbers' argument."
                End If
            End If
        End If
        If sError = "" Then
            IsOkToExecute = MyBase.IsOkToExecute(env, dtContext, zArgTerms)
        Else
            IsOkToExecute = sError
        End If

    End Function

    Friend Overrides Function Resolve_re_try(ByVal env As IEnv, ByVal ua As CUpdateArgs, ByVal ztermArguments As Collection(Of CTerm), ByVal val As Object, ByVal valThis As CResAssist, ByRef objectRet As Object, ByVal TransType As ETransType) As IXTETO.general.ETryOpenResult

        Dim rval As IXTETO.general.ETryOpenResult = IXTETO.general.ETryOpenResult.OK

        Dim objValue As Object
        rval = TryGetArg_tr(1, ztermArguments, ua, val, valThis, objValue, TransType, EOkToReturnNothing.Yes)
        If rval <> IXTETO.general.ETryOpenResult.OK Then Return rval
        If objValue Is Nothing Then
            objectRet = 0
        Else
            Dim zvalues As ZValues = modCalc.gCastToZValues_re(objValue, modCalc.EThrowOnNothing.Yes)
            If Not zvalues Is Nothing Then
                Dim an() As Double = zvalues.MakeArrayOfDouble
                ' num starts at 0, so an empty list sums to 0 and is converted like any other
                ' total.
                Dim num As Double
                For Each n As Double In an
                    num += n
                Next n
                ' For a duration list, the summed double becomes a TimeSpan by treating it as
                ' ticks. If the conversion fails, for example when the sum is outside the Long
                ' range, objectRet is left as Nothing and replaced by 0.
                Me.CastToReturnType_tr(num, zvalues.p_ValueType, objectRet)
                If objectRet Is Nothing Then objectRet = 0
            Else
                objectRet = 0
            End If
        End If
        Return rval

    End Function
End Class

End Namespace
