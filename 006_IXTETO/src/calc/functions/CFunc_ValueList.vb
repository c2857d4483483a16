' Base class for the list functions that reduce one list of values to a single value.
' GetReturnType derives the result type from the argument list's element type, and
' CastToReturnType_tr converts a double result back into that same kind of value. Subclasses
' therefore compute in doubles and rely on both methods mapping the same element types. The
' constructor passes EExtendableArguments.No, so functions built on it take a fixed argument list.
Imports System.Collections.ObjectModel

Namespace calc.functions
Friend MustInherit Class CFunc_ValueList
    Inherits CFunction

    Public Sub New(ByVal sDisplay As String, ByVal sHInt As String, ByVal sHelpLink As String)
        MyBase.New(sDisplay, sHInt, sHelpLink, EExtendableArguments.No)
    End Sub

    Friend Overrides ReadOnly Property p_FunctionCategory() As EFunctionCategory
        Get
            Return EFunctionCategory.List
        End Get
    End Property

    Friend Overrides Function GetReturnType(ByVal zArgTerms As Collection(Of CTerm), ByVal env As IEnv, ByVal dtContext As CDataType, ByRef sError As String) As CDataType
        '*************************************
        '*  GetReturnType
        '*
        '*  First check for valid argument set.
        '*
        '*
        If Not zArgTerms Is Nothing Then
            ' Any argument count other than one skips this block, leaving GetReturnType as
            ' Nothing, so the Err type is returned.
            If zArgTerms.Count = 1 Then
                Dim termArg As CTerm = zArgTerms.Item(0)
                If termArg Is Nothing Then sError = "Argument error."
                ' An argument term that is already of type Err is reported as an error rather than
                ' asked for its return type.
                If termArg IsNot Nothing AndAlso termArg.p_type = ETermType.Err Then sError = "Argument error."
                If sError = "" Then
                    Dim dtArg As CDataType = termArg.GetReturnType(dtContext, sError)
                    If dtArg IsNot Nothing And sError = "" Then
                        If dtArg.m_dt = EDataType.ValueCollection Then
                            ' The element type decides the result: a DateTime list gives D8, a
                            ' Duration list gives Duration and a Number list gives Float. Any
                            ' other element type is an argument error.
                            Select Case dtArg.p_ValueCollectionType
                                Case EValueCollectionType.DateTime
                                    GetReturnType = New CDataType(EDataType.D8)
                                Case EValueCollectionType.Duration
                                    GetReturnType = New CDataType(EDataType.Duration)
                                Case EValueCollectionType.Number
                                    GetReturnType = New CDataType(EDataType.Float)
                                Case Else
                                    sError = "Argument error."
                                    IXTETO.general.modGeneral.gAssert(False, "")
                            End Select
                        End If
                    Else
                        If sError = "" Then sError = "Argument error."
                    End If
                End If
            End If
            ' GetReturnType is the function's implicit return variable and is still Nothing on
            ' every failure path, so failures return the Err type instead of Nothing.
            If GetReturnType Is Nothing Then
                Return New CDataType(EDataType.Err)
            End If
        Else
            Return New CDataType(EDataType.ValueCollection)
        End If
        Return GetReturnType

    End Function

    ''' <summary>
    ''' Mirrors the type mapping in GetReturnType. A date comes from ZValues.DoubleToDate, a
    ''' duration is built as TimeSpan ticks with CLng rounding, and a number stays a plain Double.
    ''' Any exception, such as CLng overflowing, leaves objRet as Nothing; Highest, Lowest, Rms and
    ''' Sum then replace that with 0.
    ''' </summary>
    Protected Sub CastToReturnType_tr(ByVal n As Double, ByVal vct As EValueCollectionType, ByRef objRet As Object)

        Try
            Select Case vct
                Case EValueCollectionType.DateTime
                    objRet = ZValues.DoubleToDate(n)
                Case EValueCollectionType.Duration
                    objRet = New System.TimeSpan(CLng(n))
                Case EValueCollectionType.Number
                    objRet = CDbl(n)
                Case Else
                    IXTETO.general.modGeneral.gAssert(False, "")
                    objRet = Nothing
            End Select
        Catch expException As Exception
            '************
            '*  This should not happen but if it does it Is Not serious as the 
            '*  Return result will show a little strange because the variable wasgiven no initial value.
            '*
            objRet = Nothing
        End Try

    End Sub

End Class


End Namespace
