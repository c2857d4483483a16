' Null-tolerant wrappers around the IValue conversions that return a default when the value itself
' is Nothing.
Namespace calc
    Module modValue
        Public Function ToObj(ByVal value As IValue) As IObj
            Return If(value Is Nothing, Nothing, value.ToObj)
        End Function
        Public Function ToObjList(ByVal value As IValue) As ZObj
            Return If(value Is Nothing, Nothing, value.ToObjList)
        End Function

        Public Function ToValueList(ByVal value As IValue) As ZValues
            Return If(value Is Nothing, Nothing, value.ToValueList)
        End Function

        ''' <summary>
        ''' For a Nothing value the numeric and Boolean wrappers give 0 or False, ToDateTime gives
        ''' midnight 1 January 0001, ToTimespan gives TimeSpan.MinValue rather than zero, and
        ''' ToString gives an empty string.
        ''' </summary>
        Public Function ToFloat(ByVal value As IValue) As Double
            Return If(value Is Nothing, Nothing, value.ToFloat)
        End Function

        Public Function ToInt64(ByVal value As IValue) As Int64
            Return If(value Is Nothing, Nothing, value.ToInt)
        End Function

        Public Function ToBoolean(ByVal value As IValue) As Boolean
            Return If(value Is Nothing, Nothing, value.ToBoolean)
        End Function

        Public Function ToDateTime(ByVal value As IValue) As DateTime
            Return If(value Is Nothing, Nothing, value.ToDateTime)
        End Function

        Public Function ToTimespan(ByVal value As IValue) As TimeSpan
            Return If(value Is Nothing, TimeSpan.MinValue, value.ToTimeSpan)
        End Function

        Public Function ToString(ByVal value As IValue) As String
            Return If(value Is Nothing, "", value.ToText)
        End Function


    End Module
End Namespace
