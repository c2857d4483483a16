' Implements a one-argument list function named Count that returns how many rows a list holds, and
' its result is always typed as Int. Resolution fetches the first argument, which may be Nothing,
' and counts it according to whether it is an object collection or a value collection.
Imports System.Collections.ObjectModel
Imports IXTETO.general

Namespace calc.functions
Class CFunc_ListCount
	Inherits CFunction

	
	
	Friend Overrides ReadOnly Property p_Type() As EFunctionType
		Get
			Return EFunctionType.ListCount
		End Get
	End Property
	
	
	Public Sub New()
		MyBase.New("Count", "Returns the length of the list specified by the 1st and only argument.", "10093",EExtendableArguments.No )
        m_zArguments.Add(New CArgument(New CDataType(EDataType.List), "List", "The list of rows which will be counted.", -1, Nothing))
		Me.m_bMethod = True
	End Sub
	
	
	
	'ATTRIBUTES

	Friend Overrides ReadOnly Property p_sMinimumDescription() As String
		Get
			Return "The number of rows in a list."
		End Get
	End Property
	
	''' <summary>
	''' Builds the description from the syntax of the first argument term when one is given, and
	''' otherwise uses the short description.
	''' </summary>
	Friend Overrides Function p_sFullDescription(ByVal dtContext As CDataType, ByVal ztermArgs As Collection(Of CTerm), ByVal env As IEnv) As String
		Dim termList As CTerm = Nothing
		If ztermArgs.Count > 0 Then
			termList = ztermArgs.Item(0)
		End If
		
		If termList IsNot Nothing Then
			Return "The number of rows in the list - '" & termList.p_syntax & "'"
		End If
		
		Return p_sMinimumDescription
		
	End Function
	
	
	
	
	Friend Overrides Function Resolve_re_try(ByVal env As IEnv, ByVal ua As CUpdateArgs, ByVal ztermArguments As Collection(Of CTerm), ByVal val As Object, ByVal valThis As CResAssist, ByRef objectRet As Object, ByVal TransType As ETransType) As ETryOpenResult
		
		Dim resultError As ETryOpenResult = ETryOpenResult.OK
		
        Dim List As Object = Nothing
        resultError = TryGetArg_tr(1, ztermArguments, ua, val, valThis, List, TransType, EOkToReturnNothing.Yes)

		
		If resultError = ETryOpenResult.OK Then
			' A missing list counts as 0, and so does any value that is neither an object
			' collection nor a value collection; a value collection of 3 entries gives 3.
			If List Is Nothing Then
				objectRet = 0
			Else
                Select Case modCalc.gGetDataType(List)
                    Case EDataType.ObjCollection
                        objectRet = (CType(List, ZObj).Count)
                    Case EDataType.ValueCollection
                        objectRet = (CType(List, ZValues).Count)
                    Case Else
                        objectRet = 0
                End Select
			End If
		End If
		
		
		' When fetching the argument fails, objectRet is left untouched and that failure result is
		' returned.
		Return resultError
	End Function
	
	
	
	'Other
	'	As Template
	Friend Overrides Function GetReturnType(ByVal ztermArgs As Collection(Of CTerm), ByVal env As IEnv, ByVal dtContext As CDataType, ByRef sError As String) As CDataType
		
		Return New CDataType(EDataType.Int)
	End Function
	
	Friend Overrides ReadOnly Property p_FunctionCategory() As EFunctionCategory
		Get
			Return EFunctionCategory.List
		End Get
	End Property
	
End Class
End Namespace
