' A parameterless "Now" function in the Time category. It ignores every argument and context and
' gives the local system date-time at the moment it is resolved, so each resolution can return a
' different value. Its declared type is always D8.
Namespace calc.functions

    Friend Class CFunc_Now
        Inherits CFunction

        Friend Overrides ReadOnly Property p_Type() As EFunctionType
            Get
                Return EFunctionType.Now
            End Get
        End Property

        Public Sub New()
            MyBase.New("Now", "Returns the current date-time.", "10136", EExtendableArguments.No)
        End Sub

        Friend Overrides Function Resolve_re_try(ByVal env As IEnv, ByVal ua As CUpdateArgs, ByVal ztermArguments As ObjectModel.Collection(Of CTerm), ByVal val As Object, ByVal valThis As CResAssist, ByRef objectRet As Object, ByVal TransType As ETransType) As IXTETO.general.ETryOpenResult
            ' Now is read again on every resolution; nothing is cached between calls.
            objectRet = Now
            Return IXTETO.general.ETryOpenResult.OK
        End Function

        Friend Overrides Function GetReturnType(ByVal zArgTerms As ObjectModel.Collection(Of CTerm), ByVal env As IEnv, ByVal dtContext As CDataType, ByRef sError As String) As CDataType
            ' The type is fixed, whatever the arguments or context.
            Return New CDataType(EDataType.D8)
        End Function

        Friend Overrides ReadOnly Property p_FunctionCategory() As EFunctionCategory
            Get
                Return EFunctionCategory.Time
            End Get
        End Property

    End Class

End Namespace
