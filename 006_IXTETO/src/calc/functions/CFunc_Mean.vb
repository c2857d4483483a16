' Implements the Mean list function over a single value-collection argument. Resolution fetches
' the list, adds its entries up as doubles, divides by the count and converts the result back to
' the list's value type. A missing or empty list gives 0.
Imports System.Collections.ObjectModel
Imports IXTETO.general

Namespace calc.functions
Class CFunc_Mean
	Inherits CFunc_ValueList

	'Other
	Friend Overrides ReadOnly Property p_FunctionCategory() As EFunctionCategory
		Get
			Return EFunctionCategory.List
		End Get
	End Property
	
	
	'ATTRIBUTES
	Friend Overrides ReadOnly Property p_sMinimumDescription() As String
		Get
			Return "mean of a list of numbers"
		End Get
	End Property
	
	''' <summary>
	''' Puts the hint text of the first argument's body into the description when an argument term
	''' exists.
	''' </summary>
	Friend Overrides Function p_sFullDescription(ByVal dtContext As CDataType, ByVal ztermArgs As Collection(Of CTerm), ByVal env As IEnv) As String
		Dim termList As CTerm = Nothing
		If ztermArgs.Count > 0 Then
			termList = ztermArgs.Item(0)
		End If
		
		If termList IsNot Nothing Then
			Return "mean of, number list, '" & termList.MakeHint(CTerm.EHintPart.BodyPart, 0, dtContext, env) & "'"
		End If
		
		Return p_sMinimumDescription
		
	End Function
	
	
	Friend Overrides ReadOnly Property p_Type() As EFunctionType
		Get
			Return EFunctionType.Mean
		End Get
	End Property
	Public Sub New()
		MyBase.New("Mean", "Returns the mean of the values in the list supplied in the 1st and only argument.", "10122")
		
		m_zArguments.Add(New CArgument(New CDataType(EDataType.ValueCollection, -1), "List of values", "The list of values from which the mean will be calculated.", -1, Nothing))
		
		Me.m_bMethod = True
		
	End Sub
	
	Friend Overrides Function Resolve_re_try(ByVal env As IEnv, ByVal ua As CUpdateArgs, ByVal ztermArguments As Collection(Of CTerm), ByVal val As Object, ByVal valThis As CResAssist, ByRef objectRet As Object, ByVal TransType As ETransType) As ETryOpenResult
		
		Dim resultError As ETryOpenResult = ETryOpenResult.OK
		
		Dim ValueList As Object = Nothing
		resultError = TryGetArg_tr(1, ztermArguments, ua, val, valThis, ValueList, TransType, EOkToReturnNothing.Yes)
		
		If resultError = ETryOpenResult.OK Then
			
			If ValueList Is Nothing Then
				objectRet = 0
			Else
				Dim zvalues As ZValues = gCastToZValues_re(ValueList, modCalc.EThrowOnNothing.Yes)
				
				If Not zvalues Is Nothing Then
					' An empty list returns 0 here, before any division, so the count is never
					' zero at the division below.
					If zvalues.Count = 0 Then
						objectRet = 0
					Else
						Dim rgFloats() As Double = zvalues.MakeArrayOfDouble
						'Translate the values into floats, and add them together
						Dim Total As Double
						Dim result As Double = 0
						
						
						If zvalues.Count > 0 Then
							Total = 0
							Dim f As Double
							For Each f In rgFloats
								Total = Total + f
							Next 
							' Example: entries 2, 3 and 5 give Total 10 and result 10 / 3 =
							' 3.333…, which CastToReturnType_tr then converts to the list's value
							' type.
							result = Total / zvalues.Count
						Else
							result = 0
						End If
						
						CastToReturnType_tr(result, zvalues.p_ValueType, objectRet)
						
					End If
				Else
					' Gives 0 when the cast yields no collection.
					objectRet = 0
				End If
			End If
		End If
		
		Return resultError
	End Function
	
End Class
End Namespace
