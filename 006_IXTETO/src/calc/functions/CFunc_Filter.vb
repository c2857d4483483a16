' Implements the Filter list function, which returns the rows of an object list for which a
' boolean expression is true. Resolve_re_try evaluates the first argument once. It then evaluates
' the second argument's term against each row in turn and copies the matching rows into a new ZObj
' that shares the source list's p_uidRefObj. GetReturnType reports the first argument's own type,
' so the result is typed like the list it filters.
Imports System.Collections.ObjectModel

Namespace calc.functions
Friend Class CFunc_Filter
    Inherits CFunction


    Friend Overrides ReadOnly Property p_sMinimumDescription() As String
        Get
            p_sMinimumDescription = "Filtered list."
        End Get
    End Property

    Friend Overrides Function p_sFullDescription(ByVal dtContext As CDataType, ByVal ztermArgs As Collection(Of CTerm), ByVal env As IEnv) As String
        '**************************************
        '*  p_sFullDescription
        '*
        Dim termArgument As CTerm
        ' When there are no argument terms, termArgument stays Nothing and the short description
        ' is used.
        If ztermArgs.Count > 0 Then termArgument = ztermArgs.Item(0)
        If Not (termArgument Is Nothing) Then
            Return "A filtered sub set of , '" & termArgument.MakeHint(CTerm.EHintPart.BodyPart, 0, dtContext, env) & "'"
        Else
            Return p_sMinimumDescription
        End If
    End Function

    Friend Overrides ReadOnly Property p_Type() As EFunctionType
        Get
            Return EFunctionType.Filter
        End Get
    End Property

    Friend Overloads Overrides ReadOnly Property p_FunctionCategory() As EFunctionCategory
        Get
            Return EFunctionCategory.List
        End Get
    End Property

    Public Sub New()
        MyBase.New("Filter", "Returns a sub set of the rows in argument 1 filtered by the condition in arguemnt 2.", "10100", EExtendableArguments.No)
        Me.m_zArguments.Add(New CArgument(New CDataType(EDataType.ObjCollection), "ListOfRows", "The list of rows which will be filtered.", -1, Nothing), Nothing, Nothing, Nothing)
        Me.m_zArguments.Add(New CArgument(New CDataType(EDataType.Bool), "FilterExpression", "The logical expression which will be used to decide if each row in the original list from argument 1 is included in the filtered list.", 0, Nothing), Nothing, Nothing, Nothing)
        Me.m_bMethod = True
    End Sub


    Friend Overrides Function Resolve_re_try(ByVal env As IEnv, ByVal ua As CUpdateArgs, ByVal ztermArguments As Collection(Of CTerm), ByVal val As Object, ByVal valThis As CResAssist, ByRef objectRet As Object, ByVal TransType As ETransType) As IXTETO.general.ETryOpenResult

        Dim rval As IXTETO.general.ETryOpenResult = general.ETryOpenResult.OK
        Dim objValue As Object
        Dim zobjFiltered As ZObj
        ' Only argument 1 is resolved here. Nothing is accepted and gives a Nothing result rather
        ' than an empty list.
        rval = TryGetArg_tr(1, ztermArguments, ua, val, valThis, objValue, TransType, EOkToReturnNothing.Yes)
        If rval <> general.ETryOpenResult.OK Then Return rval
        If objValue Is Nothing Then
            objectRet = Nothing
            Return rval
        End If
        ' The filter expression is kept as an unevaluated term because it is evaluated once per
        ' row, with that row as the context object.
        Dim termExpression As CTerm = ztermArguments.Item(1)
        Dim zobjList As ZObj = modCalc.gCastToZElements_re(objValue, modCalc.EThrowOnNothing.Yes)
        If zobjList Is Nothing Then
            ' zobjFiltered has not been created yet at this point, so the result here is Nothing.
            objectRet = zobjFiltered
            Return rval
        End If
        zobjFiltered = New ZObj(zobjList.p_uidRefObj)
        With zobjFiltered
            If zobjList.Count > 0 Then
                For Each obj As IObj In zobjList
                    ' During a MarkingNonGarbage pass, each row visited is marked whether or not
                    ' it passes the filter.
                    If TransType = ETransType.MarkingNonGarbage Then obj.MarkAsNonGarbage(ua)
                    Dim objRowFiltered As Object
                    ' Each row is evaluated with a new CResAssist built from valThis.m_valThis.
                    rval = termExpression.Transact_try(obj, New CResAssist(valThis.m_valThis), ua, "", objRowFiltered, TransType)
                    ' A GeneralFailure on one row drops that row and resets rval to OK, so
                    ' filtering carries on. Any other non-OK result jumps past the success step
                    ' and is returned with objectRet left unassigned.
                    If rval = general.ETryOpenResult.GeneralFailure Then rval = general.ETryOpenResult.OK : GoTo Line9000
                    If rval <> general.ETryOpenResult.OK Then GoTo Line9999
                    If modCalc.ToBool_tr(objRowFiltered) Then .Add(obj)
Line9000:
                Next
            End If
        End With

        '****************
        '*  Success
        '*
        '*
        If rval = general.ETryOpenResult.OK Then objectRet = zobjFiltered
Line9999:
        Return rval
    End Function

    Friend Overrides Function GetReturnType(ByVal zArgTerms As Collection(Of CTerm), ByVal env As IEnv, ByVal dtContext As CDataType, ByRef sError As String) As CDataType

        '*************************************
        '*  GetReturnType
        '*
        '*
        '*********************
        '*  Search
        '*
        '*
        If Not zArgTerms Is Nothing Then
            If zArgTerms.Count > 0 Then
                '*****************
                '*  Get the type of the argument so it can be members can be returned.
                '*
                Dim termArg As CTerm = zArgTerms.Item(0)
                If Not termArg Is Nothing Then
                    ' The result type is whatever the list term reports, so a filtered list keeps
                    ' the row type of its source.
                    Dim dtArgDataType As CDataType = termArg.GetReturnType(dtContext, "")
                    Return dtArgDataType
                End If
            End If
            Return Nothing
        Else
            ' With no argument terms at all, the type is a generic object collection. If terms
            ' exist but there is no usable first term, the method returns Nothing instead.
            Return New CDataType(EDataType.ObjCollection)
        End If
    End Function

End Class

End Namespace
