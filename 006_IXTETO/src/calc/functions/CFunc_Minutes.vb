' Implements the FromMinutes calculator function, which converts one numeric argument into a
' TimeSpan of that many minutes. Its return type is always Duration.
Imports System.Collections.ObjectModel

Namespace calc.functions
Friend Class CFunc_Minutes
    Inherits CFunction

    Friend Overrides ReadOnly Property p_Type() As EFunctionType
        Get
            Return EFunctionType.Minutes
        End Get
    End Property

    Friend Overloads Overrides ReadOnly Property p_FunctionCategory() As EFunctionCategory
        Get
            Return EFunctionCategory.Time
        End Get
    End Property

    Public Sub New()
        MyBase.New("FromMinutes", "Returns the minutes expressed as time.", "10107", EExtendableArguments.No)
        ' A single Number argument. The base constructor's EExtendableArguments.No limits the
        ' function to this one.
        Me.m_zArguments.Add(New CArgument(EDataType.Number, "Minutes", "The number of minutes.", -1), Nothing, Nothing, Nothing)
    End Sub

    Friend Overrides Function Resolve_re_try(ByVal env As IEnv, ByVal ua As CUpdateArgs, ByVal ztermArguments As Collection(Of CTerm), ByVal val As Object, ByVal valThis As CResAssist, ByRef objectRet As Object, ByVal TransType As ETransType) As IXTETO.general.ETryOpenResult

        Dim rval As IXTETO.general.ETryOpenResult = IXTETO.general.ETryOpenResult.OK

        Dim objMinutes As Object
        rval = TryGetArg_tr(1, ztermArguments, ua, val, valThis, objMinutes, TransType, EOkToReturnNothing.No)
        If rval <> IXTETO.general.ETryOpenResult.OK Then Return rval

        ' One minute is 600,000,000 TimeSpan ticks of 100 nanoseconds. For example, 90 minutes
        ' gives 54,000,000,000 ticks, or 1 hour 30 minutes. Here the product goes through
        ' modCalc.ToLong_tr, whereas Days and Hours use CLng.
        objectRet = New System.TimeSpan(modCalc.ToLong_tr((modCalc.gCastToFloat_re(objMinutes, env) * 600000000)))
        Return rval

    End Function

    Friend Overrides Function GetReturnType(ByVal zArgTerms As Collection(Of CTerm), ByVal env As IEnv, ByVal dtContext As CDataType, ByRef sError As String) As CDataType
        Return New CDataType(EDataType.Duration)
    End Function

End Class

End Namespace
