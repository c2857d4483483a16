' Implements the Median list function. It resolves the value-list argument, reads its values into
' a double array and sorts it. The middle value, or the mean of the two middle values, is
' converted back to the list's value type. A Nothing argument, an uncastable argument or an empty
' list gives 0, so DoMedian is only reached with at least one value.
Imports System.Collections.ObjectModel

Namespace calc.functions
Friend Class CFunc_Median
    Inherits CFunc_ValueList

    Friend Overloads Overrides ReadOnly Property p_FunctionCategory() As EFunctionCategory
        Get
            Return EFunctionCategory.List
        End Get
    End Property

    Friend Overrides ReadOnly Property p_sMinimumDescription() As String
        Get
            p_sMinimumDescription = "median of a list of numbers"
        End Get
    End Property

    Friend Overrides Function p_sFullDescription(ByVal dtContext As CDataType, ByVal ztermArgs As Collection(Of CTerm), ByVal env As IEnv) As String
        '**************************************
        '*  p_sFullDescription
        '*
        Dim termArgument As CTerm
        If ztermArgs.Count > 0 Then termArgument = ztermArgs.Item(0)
        If Not (termArgument Is Nothing) Then
            Return "median of, number list, '" & termArgument.MakeHint(CTerm.EHintPart.BodyPart, 0, dtContext, env) & "'"
        Else
            Return p_sMinimumDescription
        End If
    End Function

    Friend Overrides ReadOnly Property p_Type() As EFunctionType
        Get
            Return EFunctionType.Median
        End Get
    End Property

    Public Sub New()
        MyBase.New("Median", "Returns the median of the numbers in the list supplied in the 1st and only argument.", "10123")
        Me.m_zArguments.Add(New CArgument(New CDataType(EDataType.ValueCollection, -1), "List Of Values", "The list of values which from which the median will be calculated.", -1, Nothing), Nothing, Nothing, Nothing)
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
                ' The empty case is handled here because DoMedian indexes into the array without
                ' checking its length.
                If zvaluesList.Count = 0 Then
                    objectRet = 0
                Else
                    Me.CastToReturnType_tr(Me.DoMedian(zvaluesList.MakeArrayOfDouble), zvaluesList.p_ValueType, objectRet)
                End If
            Else
                objectRet = 0
            End If
        End If
        Return rval

    End Function

    ''' <summary>
    ''' Sorts the array in place, then picks the middle. The parity test uses (-1) raised to Length,
    ''' which is positive exactly when Length is even. For an odd length such as sorted 1, 2, 3, the
    ''' index is Truncate(3 / 2) = 1, giving 2.
    ''' </summary>
    Private Function DoMedian(ByVal an() As Double) As Double

        Array.Sort(an)
        If System.Math.Pow(CDbl(-1), CDbl(an.Length)) > 0 Then
            'an.Length is an even number.
            Dim nI As Integer = CInt(System.Math.Truncate(an.Length / 2) - 1)
            ' For an even length such as sorted 1, 2, 3, 5, nI is 4 / 2 - 1 = 1, so the result is
            ' (2 + 3) / 2 = 2.5.
            Return (an(nI) + an(nI + 1)) / 2
        Else
            'an.Length is an odd number.
            Return an(CInt(System.Math.Truncate(an.Length / 2)))
        End If

    End Function

End Class

End Namespace
