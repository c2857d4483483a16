' Implements the Sort list function for the calculation engine. It evaluates one argument that
' must be a list of rows and returns the list produced by ZObj.Sort_try on it. GetReturnType
' derives the result type from the referent element type of the first argument term.
Imports IXTETO.Element
Imports IXTETO.General
Imports IXTETO.Store
Imports System.Collections.ObjectModel
Namespace calc.functions
    Class CFunc_Sort
        Inherits CFunction

        Friend Overrides Function Resolve_re_try(ByVal env As IEnv, ByVal ua As CUpdateArgs, ByVal ztermArguments As Collection(Of CTerm), ByVal val As Object, ByVal valThis As CResAssist, ByRef objectRet As Object, TransType As ETransType) As ETryOpenResult
            Dim valTerm As Object : Dim resultOk As ETryOpenResult = ETryOpenResult.OK
            ' Evaluates the argument at position 1. A Nothing value is allowed here and produces a
            ' Nothing result with an OK status.
            resultOk = TryGetArg_tr(1, ztermArguments, ua, val, valThis, valTerm, TransType, EOkToReturnNothing.Yes)
            If resultOk = ETryOpenResult.OK Then
                If valTerm Is Nothing Then
                    objectRet = Nothing : Return resultOk
                End If
                ' If the cast yields Nothing, the result is Nothing and the status stays OK.
                Dim zElements As ZObj = gCastToZElements_re(valTerm, EThrowOnNothing.Yes)
                If zElements IsNot Nothing Then

                    Dim zElementsSorted As ZObj = Nothing
                    ' Sort_try fills a separate ZObj. objectRet is set only on OK; any other
                    ' status is returned with objectRet left as it was.
                    resultOk = zElements.Sort_try(zElementsSorted)
                    If resultOk = ETryOpenResult.OK Then
                        objectRet = zElementsSorted
                    End If
                Else
                    objectRet = Nothing
                End If
            End If
            Return resultOk
        End Function
        ''' <summary>
        ''' With no argument collection the type is a plain Obj. If the first argument's referent
        ''' element type resolves, the type is a collection of that type's id. Otherwise the result
        ''' is Nothing and sError is not set.
        ''' </summary>
        Friend Overrides Function GetReturnType(ByVal zArgTerms As Collection(Of CTerm), env As IEnv, ByVal dtContext As CDataType, ByRef sError As String) As calc.CDataType
            If zArgTerms Is Nothing Then Return New CDataType(EDataType.Obj)
            If zArgTerms.Count > 0 Then
                Dim term As CTerm = zArgTerms(0)
                If term IsNot Nothing Then
                    Dim odRet As IObjDef = term.GetReferantElementType(dtContext, env)
                    If odRet IsNot Nothing Then
                        Return New CDataType(EDataType.ObjCollection, odRet.p_id)
                    End If
                End If
            End If
            Return Nothing
        End Function
        Friend Overrides ReadOnly Property p_FunctionCategory As EFunctionCategory
            Get
                Return EFunctionCategory.List
            End Get
        End Property
        Friend Overrides ReadOnly Property p_Type As EFunctionType
            Get
                Return EFunctionType.Sort
            End Get
        End Property
        Friend Overrides ReadOnly Property p_sMinimumDescription As String
            Get
                Return "Sorted List."
            End Get
        End Property
        Friend Overrides Function p_sFullDescription(ByVal dtContext As CDataType, ByVal ztermArgs As Collection(Of CTerm), ByVal env As IEnv) As String
            Return "List of Sorted Rows"
        End Function
        Sub New()
            ' EExtendableArguments.No, together with the single CArgument added below, fixes the
            ' function at one list argument.
            MyBase.New("Sort", "Returns the list in the argument sorted by its own sort field.", "", EExtendableArguments.No)
            m_zArguments.Add(New CArgument(New CDataType(EDataType.ObjCollection), "ListOfRows", "The list of rows that will be sorted."))
            m_bMethod = True 'so you can say "this" to get the element we are currently working with.
        End Sub
    End Class
End Namespace
