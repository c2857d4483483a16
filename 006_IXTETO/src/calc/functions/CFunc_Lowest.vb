' A two-argument "Min" function for numbers or strings. Resolution takes both argument values and
' returns the second only when COpTerm.IsObjGrThanObj finds the first greater; otherwise it
' returns the first. The return type comes from the second argument term, with Int widened to
' Float. IsOkToExecute requires exactly two arguments whose return types match exactly.
Namespace calc.functions

    Friend Class CFunc_Lowest
        Inherits CFunction

        Friend Overrides ReadOnly Property p_Type() As EFunctionType
            Get
                Return EFunctionType.PairLowest
            End Get
        End Property

        Public Sub New()
            MyBase.New("Min", "Returns the lowest of the two arguments.", "10193", EExtendableArguments.No)
            m_zArguments.Add(New CArgument(EDataType.GenericNumber Or EDataType.Str, "Value1", "The 1st value.", -1))
            m_zArguments.Add(New CArgument(EDataType.GenericNumber Or EDataType.Str, "Value2", "The 2nd value.", -1))
        End Sub

        ''' <summary>
        ''' Stops at the first argument that does not resolve OK and returns that result. The first
        ''' argument may not resolve to Nothing, but the second may.
        ''' </summary>
        Friend Overrides Function Resolve_re_try(ByVal env As IEnv, ByVal ua As CUpdateArgs, ByVal ztermArguments As ObjectModel.Collection(Of CTerm), ByVal val As Object, ByVal valThis As CResAssist, ByRef objectRet As Object, ByVal TransType As ETransType) As IXTETO.general.ETryOpenResult
            Dim ret1 As IXTETO.general.ETryOpenResult = IXTETO.general.ETryOpenResult.OK

            Dim arg1 As Object
            ret1 = TryGetArg_tr(1, ztermArguments, ua, val, valThis, arg1, TransType, EOkToReturnNothing.No)
            If ret1 = IXTETO.general.ETryOpenResult.OK Then
                Dim arg2 As Object
                ret1 = TryGetArg_tr(2, ztermArguments, ua, val, valThis, arg2, TransType, EOkToReturnNothing.Yes)
                If ret1 = IXTETO.general.ETryOpenResult.OK Then
                    ' For example, arg1 = 7 and arg2 = 3 gives 3; on a tie arg1 is returned.
                    If COpTerm.IsObjGrThanObj(env, arg1, arg2) Then
                        objectRet = arg2
                    Else
                        objectRet = arg1
                    End If
                End If
            End If

            Return ret1
        End Function

        ''' <summary>
        ''' With no argument terms it reports AnyCalcType. A wrong argument count sets sError and
        ''' returns Nothing. Otherwise the type comes from the second term (index 1 of the
        ''' zero-based collection), and Int becomes Float, so two Int arguments report Float.
        ''' </summary>
        Friend Overrides Function GetReturnType(ByVal zArgTerms As ObjectModel.Collection(Of CTerm), ByVal env As IEnv, ByVal dtContext As CDataType, ByRef sError As String) As CDataType
            If Not zArgTerms Is Nothing Then
                If zArgTerms.Count <> 2 Then
                    sError = "'Lowest()' function must have 2 arguments"
                End If

                If sError = "" Then
                    Dim term1 As CTerm = zArgTerms(1)
                    GetReturnType = term1.GetReturnType(dtContext, sError)
                    If (Not GetReturnType Is Nothing) And sError = "" Then
                        If GetReturnType.m_dt = EDataType.Int Then
                            GetReturnType.m_dt = EDataType.Float
                        End If
                    End If
                End If
            Else
                Return New CDataType(EDataType.AnyCalcType)
            End If
        End Function

        Friend Overrides ReadOnly Property p_FunctionCategory() As EFunctionCategory
            Get
                Return EFunctionCategory.Logical
            End Get
        End Property

        ''' <summary>
        ''' Returns an empty string when the call is valid, otherwise the error text. When the first
        ''' term's type fails, the second is not evaluated.
        ''' </summary>
        Public Overrides Function IsOkToExecute(ByVal env As IEnv, ByVal dtContext As CDataType, ByVal zArgTerms As ObjectModel.Collection(Of CTerm)) As String
            If zArgTerms.Count <> 2 Then
                Return "'Lowest()' function must have 2 arguments"
            End If

            Dim term0 As CTerm = zArgTerms(0)
            Dim term1 As CTerm = zArgTerms(1)

            Dim sError As String = ""
            Dim dt0 As CDataType = term0.GetReturnType(dtContext, sError)
            Dim dt1 As CDataType
            If sError = "" Then
                dt1 = term1.GetReturnType(dtContext, sError)
            End If

            If sError = "" Then
                If Not dt0.IsExactlyTheSameAs(dt1) Then
                    sError = "Argument 1 and 2 of function 'Lowest' must return the same type."
                End If
            End If

            Return sError
        End Function

    End Class

End Namespace
