Imports System.Collections.ObjectModel
Imports IXTETO.general

Namespace calc.functions
''' <summary>
''' FromWeeks: turns a number of weeks, which may be fractional, into a Duration.
''' </summary>
Class CFunc_Weeks
	Inherits CFunction

	
	''' <summary>
	''' Implements the FromWeeks calculation function, turning a number of weeks into a Duration.
	''' The constructor registers a single numeric argument. Resolve_re_try fetches that argument by
	''' position, and only when the fetch succeeds does it scale it to ticks and build a TimeSpan.
	''' GetReturnType reports Duration without looking at the arguments.
	''' </summary>
	Friend Overrides ReadOnly Property p_Type() As EFunctionType
		Get
			Return EFunctionType.Weeks
		End Get
	End Property
	Public Sub New()
		MyBase.New("FromWeeks", "Returns the weeks expressed as time.", "10109",EExtendableArguments.No )
       	m_zArguments.Add(New CArgument(EDataType.Number, "Weeks", "The number of weeks.", -1))
	End Sub
	
	Friend Overrides Function Resolve_re_try(ByVal env As IEnv, ByVal ua As CUpdateArgs, ByVal ztermArguments As Collection(Of CTerm), ByVal val As Object, ByVal valThis As CResAssist, ByRef objectRet As Object, ByVal TransType As ETransType) As ETryOpenResult
		Dim result As ETryOpenResult
		Dim Weeks As Object = Nothing
		' Index 1 selects the single "Weeks" argument that the constructor added, and the No flag
		' means the argument may not come back as Nothing.
		result = TryGetArg_tr(1, ztermArguments, ua, val, valThis, Weeks, TransType, EOkToReturnNothing.No)
		If result = ETryOpenResult.OK Then
			' One week is 7 × 86,400 s × 10,000,000 ticks = 6,048,000,000,000 ticks. For example,
			' 1.5 weeks gives 9,072,000,000,000 ticks, which is 10.5 days.
			objectRet = New TimeSpan(ToLong_tr(gCastToFloat_re(Weeks, env) * 6048000000000.0))
		End If
		
		' Any non-OK status passes straight back to the caller, and objectRet is left unset.
		Return result
	End Function
	Friend Overrides Function GetReturnType(ByVal zArgTerms As Collection(Of CTerm), ByVal env As IEnv, ByVal dtContext As CDataType, ByRef sError As String) As CDataType
		' The type is fixed, so zArgTerms and dtContext are ignored and sError is never written.
		Return New CDataType(EDataType.Duration)
	End Function
	
	Friend Overrides ReadOnly Property p_FunctionCategory() As EFunctionCategory
		Get
			Return EFunctionCategory.Time
		End Get
	End Property
	
End Class
End Namespace
