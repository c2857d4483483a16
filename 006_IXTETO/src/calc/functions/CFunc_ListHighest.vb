' Implements the Highest list function. It resolves the single value-list argument, reads its
' values as doubles and keeps the largest. The inherited CastToReturnType_tr converts that result
' back to the list's own value type. A Nothing argument, an uncastable argument or an empty list
' gives 0, and the return type comes from CFunc_ValueList.GetReturnType.
Imports System.Collections.ObjectModel

Namespace calc.functions
Friend Class CFunc_ListHighest
    Inherits CFunc_ValueList


    Friend Overloads Overrides ReadOnly Property p_FunctionCategory() As EFunctionCategory
        Get
            Return EFunctionCategory.List
        End Get
    End Property

    Friend Overrides ReadOnly Property p_sMinimumDescription() As String
        Get
            p_sMinimumDescription = "highest of a list of numbers"
        End Get
    End Property

    Friend Overrides Function p_sFullDescription(ByVal dtContext As CDataType, ByVal ztermArgs As Collection(Of CTerm), ByVal env As IEnv) As String
        '**************************************
        '*  p_sFullDescription
        '*
        Dim termArgument As CTerm
        If ztermArgs.Count > 0 Then termArgument = ztermArgs.Item(0)
        If Not (termArgument Is Nothing) Then
            Return "highest number from, number list, '" & termArgument.MakeHint(CTerm.EHintPart.BodyPart, 0, dtContext, env) & "'"
        Else
            Return p_sMinimumDescription
        End If
    End Function

    Friend Overrides ReadOnly Property p_Type() As EFunctionType
        Get
            Return EFunctionType.ListHighest
        End Get
    End Property

    Public Sub New()
        ' Uses the three-argument base constructor, which fixes the argument list as
        ' non-extendable.
        MyBase.New("Highest", "Returns the highest of the numbers in the list supplied in the 1st and only argument.", "10120")
        Me.m_zArguments.Add(New CArgument(New CDataType(EDataType.ValueCollection, -1), "List Of values", "The list of values from which the highest value will be calculated.", -1, Nothing), Nothing, Nothing, Nothing)
        Me.m_bMethod = True
    End Sub

    Friend Overrides Function Resolve_re_try(ByVal env As IEnv, ByVal ua As CUpdateArgs, ByVal ztermArguments As Collection(Of CTerm), ByVal val As Object, ByVal valThis As CResAssist, ByRef objectRet As Object, ByVal TransType As ETransType) As IXTETO.general.ETryOpenResult

        Dim rval As IXTETO.general.ETryOpenResult = IXTETO.general.ETryOpenResult.OK

        Dim objValue As Object
        rval = TryGetArg_tr(1, ztermArguments, ua, val, valThis, objValue, TransType, EOkToReturnNothing.No)
        If rval <> IXTETO.general.ETryOpenResult.OK Then Return rval
        If Not objValue Is Nothing Then

            ' Starting at Double.MinValue, the most negative double, means the first value always
            ' replaces it. For example, 3, 7, -2 leaves 7.
            Dim num As Double = Double.MinValue
            Dim zvaluesList As ZValues = modCalc.gCastToZValues_re(objValue, modCalc.EThrowOnNothing.Yes)
            If Not zvaluesList Is Nothing Then
                If zvaluesList.Count > 0 Then
                    Dim an() As Double = zvaluesList.MakeArrayOfDouble
                    For Each n As Double In an
                        If num < n Then num = n
                    Next n
                Else
                    ' An empty list gives 0 rather than Double.MinValue.
                    num = 0
                End If
                ' For a duration list the double becomes a TimeSpan by ticks, and for a date list
                ' it becomes a date. If that conversion fails and leaves Nothing, the result falls
                ' back to 0.
                Me.CastToReturnType_tr(num, zvaluesList.p_ValueType, objectRet)
                If objectRet Is Nothing Then objectRet = 0
            Else
                objectRet = 0
            End If
        Else
            objectRet = 0
        End If
        Return rval

    End Function

End Class

End Namespace
