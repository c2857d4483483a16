' Implements the Rms list function. It resolves the value-list argument, squares and sums each
' value, divides the sum by the count and takes the square root. The result is converted back to
' the list's value type. A Nothing argument, an uncastable argument or an empty list gives 0, and
' the return type comes from CFunc_ValueList.GetReturnType.
Imports System.Collections.ObjectModel

Namespace calc.functions
Friend Class CFunc_RootMeanSquare
    Inherits CFunc_ValueList

    Friend Overloads Overrides ReadOnly Property p_FunctionCategory() As EFunctionCategory
        Get
            Return EFunctionCategory.List
        End Get
    End Property

    Friend Overrides ReadOnly Property p_sMinimumDescription() As String
        Get
            p_sMinimumDescription = "Root Mean Square of a list of numbers"
        End Get
    End Property

    Friend Overrides Function p_sFullDescription(ByVal dtContext As CDataType, ByVal ztermArgs As Collection(Of CTerm), ByVal env As IEnv) As String
        '**************************************
        '*  p_sFullDescription
        '*
        Dim termArgument As CTerm
        If ztermArgs.Count > 0 Then termArgument = ztermArgs.Item(0)
        If Not (termArgument Is Nothing) Then
            Return "Root Mean Square of, number list, '" & termArgument.MakeHint(CTerm.EHintPart.BodyPart, 0, dtContext, env) & "'"
        Else
            Return p_sMinimumDescription
        End If
    End Function

    Friend Overrides ReadOnly Property p_Type() As EFunctionType
        Get
            Return EFunctionType.RootMeanSquare
        End Get
    End Property

    Public Sub New()
        MyBase.New("Rms", "Returns the Root Mean Square of the numbers in the list supplied in the 1st and only argument.", "10124")
        Me.m_zArguments.Add(New CArgument(New CDataType(EDataType.ValueCollection, -1), "List of values", "The list of values from which the Root Mean Square will be calculated.", -1, Nothing), Nothing, Nothing, Nothing)
        Me.m_bMethod = True
    End Sub

    Friend Overrides Function Resolve_re_try(ByVal env As IEnv, ByVal ua As CUpdateArgs, ByVal ztermArguments As Collection(Of CTerm), ByVal val As Object, ByVal valThis As CResAssist, ByRef objectRet As Object, ByVal TransType As ETransType) As IXTETO.general.ETryOpenResult

        Dim rval As IXTETO.general.ETryOpenResult = IXTETO.general.ETryOpenResult.OK

        Dim objValue As Object
        rval = TryGetArg_tr(1, ztermArguments, ua, val, valThis, objValue, TransType, EOkToReturnNothing.Yes)
        If rval <> IXTETO.general.ETryOpenResult.OK Then Return rval
        If objValue Is Nothing Then
            objectRet = 0
        Else

            Dim zvaluesList As ZValues = modCalc.gCastToZValues_re(objValue, modCalc.EThrowOnNothing.Yes)
            If Not zvaluesList Is Nothing Then
                ' The array is built before the count check, so for an empty list
                ' MakeArrayOfDouble is still called but its result is not used.
                Dim an() As Double = zvaluesList.MakeArrayOfDouble
                Dim num As Double = 0
                If zvaluesList.Count > 0 Then
                    Dim dSumSquares As Double = 0
                    For Each n As Double In an
                        dSumSquares += n ^ 2
                    Next n
                    ' Raising to 0.5 takes the square root. For example, 3 and 4 give (9 + 16) / 2
                    ' = 12.5 and a result of about 3.536. The divisor is zvaluesList.Count rather
                    ' than the array length.
                    num = (dSumSquares / zvaluesList.Count) ^ 0.5
                Else
                    ' An empty list gives 0, which also means the division by the count is never
                    ' reached with a zero count.
                    num = 0
                End If
                ' Converts back to a date, a TimeSpan (treating the double as ticks) or a number.
                ' Nothing from a failed conversion becomes 0.
                Me.CastToReturnType_tr(num, zvaluesList.p_ValueType, objectRet)
                If objectRet Is Nothing Then objectRet = 0
            Else
                objectRet = 0
            End If
        End If
        Return rval

    End Function

End Class

End Namespace
