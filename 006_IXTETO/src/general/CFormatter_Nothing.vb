' Formatters for cells that carry no value: CFormatter_Nothing answers each of its overridden
' calls with an empty string, Nothing or EqualTo. CFormatter_StringNull overrides a smaller set in
' the same way and leaves the rest to CFormatter. In both, DoIsSame returns True for any pair of
' values.
Namespace general
    Friend Class CFormatter_Nothing
        Inherits CFormatter

        Public Sub New()
            MyBase.New()
        End Sub
        Friend Overrides Sub GetEditValueFromObject(ByVal value As Object, ByRef objectRet As Object)
            'Should Never Happen.
            objectRet = ""
        End Sub
        ''' <summary>
        ''' Every pair compares EqualTo, so these cells have no order among themselves.
        ''' </summary>
        Friend Overrides Function CompareObjects(ByVal v1 As Object, ByVal v2 As Object) As ECompareResults
            Return ECompareResults.EqualTo
        End Function

        Friend Overrides Function DoIsSame(ByVal v1 As Object, ByVal v2 As Object) As Boolean
            Return True
        End Function
        Friend Overrides Function GetFormattedDisplayTextFromObject_try(ByVal value As Object, ByRef sRet As String) As ETryOpenResult
            sRet = ""
            Return ETryOpenResult.OK
        End Function

        ''' <summary>
        ''' Returns Nothing for any edit value and ignores the error response.
        ''' </summary>
        Friend Overrides Function GetObjectFromEditValue_fe(ByVal value As Object, ByVal ErrorResponse As EErrorResponse) As Object
            'Should Not Happen
            Return Nothing
        End Function

        Friend Overrides Function GetRenderableData_try(ByVal value As Object, ByVal env As IXTETO.calc.IEnv, ByRef objectRet As Object) As ETryOpenResult
            'Should never, ever happen.....
            objectRet = ""
            Return ETryOpenResult.OK
        End Function
    End Class

    'If we try to determeine this at run time you lose compile time error checking.
    Friend Class CFormatter_StringNull
        Inherits CFormatter

        Public Sub New()
            MyBase.New()
        End Sub

        Friend Overrides Function DoIsSame(ByVal v1 As Object, ByVal v2 As Object) As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Renders an empty string whatever the value and environment, and always reports OK.
        ''' </summary>
        Friend Overrides Function GetRenderableData_try(ByVal value As Object, ByVal env As IXTETO.calc.IEnv, ByRef objectRet As Object) As ETryOpenResult
            objectRet = ""
            Return ETryOpenResult.OK
        End Function

        ''' <summary>
        ''' The edit value is an empty string for any input, matching the empty rendered text.
        ''' </summary>
        Friend Overrides Sub GetEditValueFromObject(ByVal value As Object, ByRef objectRet As Object)
            objectRet = ""
        End Sub
    End Class
End Namespace
