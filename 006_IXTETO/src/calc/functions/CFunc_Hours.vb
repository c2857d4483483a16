' Implements the FromHours calculator function, which turns one numeric argument into a TimeSpan
' of that many hours. Its return type is always Duration.
Imports System.Collections.ObjectModel

Namespace calc.functions
Friend Class CFunc_Hours
    Inherits CFunction

    Friend Overrides ReadOnly Property p_Type() As EFunctionType
        Get
            Return EFunctionType.Hours
        End Get
    End Property

    Friend Overloads Overrides ReadOnly Property p_FunctionCategory() As EFunctionCategory
        Get
            Return EFunctionCategory.Time
        End Get
    End Property

    Public Sub New()
        MyBase.New("FromHours", "Returns the hours expressed as time.", "10106", EExtendableArguments.No)
        ' This single Number argument is the only one allowed, because the base constructor is
        ' given EExtendableArguments.No.
        Me.m_zArguments.Add(New CArgument(EDataType.Number, "Hours", "The number of hours.", -1), Nothing, Nothing, Nothing)
    End Sub


    Friend Overrides Function Resolve_re_try(ByVal env As IEnv, ByVal ua As CUpdateArgs, ByVal ztermArguments As Collection(Of CTerm), ByVal val As Object, ByVal valThis As CResAssist, ByRef objectRet As Object, ByVal TransType As ETransType) As IXTETO.general.ETryOpenResult

        Dim rval As IXTETO.general.ETryOpenResult = IXTETO.general.ETryOpenResult.OK

        Dim objHours As Object
        rval = TryGetArg_tr(1, ztermArguments, ua, val, valThis, objHours, TransType, EOkToReturnNothing.No)
        If rval <> IXTETO.general.ETryOpenResult.OK Then Return rval

        ' One hour is 36,000,000,000 TimeSpan ticks of 100 nanoseconds. For example, 2.5 hours
        ' gives 90,000,000,000 ticks, which is 2 hours 30 minutes. CLng rounds any fractional
        ' tick.
        objectRet = New System.TimeSpan(CLng((modCalc.gCastToFloat_re(objHours, env) * 36000000000)))
        Return rval

    End Function

    Friend Overrides Function GetReturnType(ByVal zArgTerms As Collection(Of CTerm), ByVal env As IEnv, ByVal dtContext As CDataType, ByRef sError As String) As CDataType
        Return New CDataType(EDataType.Duration)
    End Function

End Class

End Namespace
