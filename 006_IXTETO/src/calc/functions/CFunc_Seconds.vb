' Turns a number of seconds into a TimeSpan for the calculator. The argument is declared as Number
' but is read through the float cast, so fractions of a second become ticks. The reported result
' type is Duration and the category is Time.
#Region " Imports "
Imports IXTETO.calc.terms
#End Region 'Imports

Namespace calc.functions

    Friend Class CFunc_Seconds
        Inherits CFunction

#Region " CFunction Implementation "

        Friend Overrides ReadOnly Property p_Type() As EFunctionType
            Get
                Return EFunctionType.Seconds
            End Get
        End Property

        Public Sub New()
            ' FromSeconds is the name given to the base, not Seconds as in the class and its
            ' EFunctionType member.
            MyBase.New("FromSeconds", "Returns the seconds expressed as time.", "10108", EExtendableArguments.No)

            'add arguments
            Me.m_zArguments.Add(New CArgument(EDataType.Number, "Seconds", "The number of seconds.", -1))
        End Sub

        Friend Overrides Function Resolve_re_try(ByVal env As IEnv, ByVal ua As CUpdateArgs, ByVal ztermArguments As System.Collections.ObjectModel.Collection(Of CTerm), ByVal val As Object, ByVal valThis As CResAssist, ByRef objectRet As Object, ByVal TransType As ETransType) As general.ETryOpenResult
            Dim Seconds As Object
            Dim tryResult As general.ETryOpenResult = general.ETryOpenResult.OK

            tryResult = Me.TryGetArg_tr(1, ztermArguments, ua, val, valThis, Seconds, TransType, EOkToReturnNothing.No)
            If (tryResult = general.ETryOpenResult.OK) Then
                ' Seconds are scaled by TimeSpan.TicksPerSecond (10,000,000) before ToLong_tr
                ' makes a Long tick count. For example, 1.5 seconds gives 15,000,000 ticks, a
                ' TimeSpan of 1.5 seconds, and -2 gives a negative span of two seconds.
                objectRet = New TimeSpan(modCalc.ToLong_tr(modCalc.gCastToFloat_re(Seconds, env) * TimeSpan.TicksPerSecond))
            End If

            Return tryResult
        End Function

        Friend Overrides Function GetReturnType(ByVal zArgTerms As System.Collections.ObjectModel.Collection(Of CTerm), ByVal env As IEnv, ByVal dtContext As CDataType, ByRef sError As String) As CDataType
            Return New CDataType(EDataType.Duration)
        End Function

        Friend Overrides ReadOnly Property p_FunctionCategory() As EFunctionCategory
            Get
                Return EFunctionCategory.Time
            End Get
        End Property

#End Region 'CFunction Implementation

    End Class

End Namespace 'IXTETO.calc.functions
