' Implements the Member list function, which returns the first row of an object list for which a
' boolean search expression is true. Resolve_re_try resolves the list argument once, then
' evaluates the second argument's term against each row in order until one matches. Later rows are
' still walked, so a MarkingNonGarbage pass reaches every row. GetReturnType reports the list's
' element definition as an object type, so callers see a single row rather than a list.
Imports System.Collections.ObjectModel

Namespace calc.functions
Friend Class CFunc_Member
    Inherits CFunction

    Friend Overrides ReadOnly Property p_sMinimumDescription() As String
        Get
            p_sMinimumDescription = "Member of a list or rows."
        End Get
    End Property

    Friend Overrides Function p_sFullDescription(ByVal dtContext As CDataType, ByVal ztermArgs As Collection(Of CTerm), ByVal env As IEnv) As String
        '**************************************
        '*  p_sFullDescription
        '*
        Dim termArgument As CTerm
        If ztermArgs.Count > 0 Then termArgument = ztermArgs.Item(0)
        If Not (termArgument Is Nothing) Then
            Return "An object from row list, '" & termArgument.MakeHint(CTerm.EHintPart.BodyPart, 0, dtContext, env) & "'"
        Else
            Return p_sMinimumDescription
        End If
    End Function

    Friend Overrides ReadOnly Property p_Type() As EFunctionType
        Get
            Return EFunctionType.Member
        End Get
    End Property

    Friend Overloads Overrides ReadOnly Property p_FunctionCategory() As EFunctionCategory
        Get
            Return EFunctionCategory.List
        End Get
    End Property

    Public Sub New()
        MyBase.New("Member", "Returns the first row in the list which returns true from the search expression in argument 2.", "10130", EExtendableArguments.No)
        Me.m_zArguments.Add(New CArgument(New CDataType(EDataType.ObjCollection), "ListOfRows", "The list of rows which will searched.", -1, Nothing), Nothing, Nothing, Nothing)
        Me.m_zArguments.Add(New CArgument(New CDataType(EDataType.Bool), "SearchExpression", "The logical expression which will be used to identify the return member.", 0, Nothing), Nothing, Nothing, Nothing)
        Me.m_bMethod = True
    End Sub

    Friend Overrides Function Resolve_re_try(ByVal env As IEnv, ByVal ua As CUpdateArgs, ByVal ztermArguments As Collection(Of CTerm), ByVal val As Object, ByVal valThis As CResAssist, ByRef objectRet As Object, ByVal TransType As ETransType) As IXTETO.general.ETryOpenResult

        Dim rval As IXTETO.general.ETryOpenResult = IXTETO.general.ETryOpenResult.OK

        Dim objListOfRows As Object
        ' Nothing is accepted for the list and gives a Nothing result.
        rval = TryGetArg_tr(1, ztermArguments, ua, val, valThis, objListOfRows, TransType, EOkToReturnNothing.Yes)
        If rval <> IXTETO.general.ETryOpenResult.OK Then Return rval
        If objListOfRows Is Nothing Then objectRet = Nothing : Return rval
        Dim zobjList As ZObj = modCalc.gCastToZElements_re(objListOfRows, modCalc.EThrowOnNothing.Yes)
        ' If the first argument cannot be cast to a ZObj, the result is Nothing and the expression
        ' is never evaluated.
        If zobjList Is Nothing Then objectRet = Nothing : Return rval
        ' The search expression stays an unevaluated term because it is evaluated separately with
        ' each row as its context object.
        Dim termExpression As CTerm = ztermArguments.Item(1)
        '*******************
        '*  Look for first object returned which satisfies
        '*        the condition expression.
        '*
        Dim fFoundMember As Boolean = False
        If zobjList.Count > 0 Then
            Dim fComplete As Boolean = False
            ' The loop is not exited on a match. fComplete only stops further evaluation, so in a
            ' MarkingNonGarbage pass every row still gets marked.
            For Each obj As IObj In zobjList
                If TransType = ETransType.MarkingNonGarbage Then obj.MarkAsNonGarbage(ua)
                If Not fComplete Then
                    Dim objRowFiltered As Object
                    ' Unlike Filter, this passes the caller's valThis through unchanged to every
                    ' row evaluation.
                    rval = termExpression.Transact_try(obj, valThis, ua, "", objRowFiltered, TransType)
                    ' A GeneralFailure on one row is treated as no match and the search moves on.
                    ' Any other non-OK result jumps to Line9999, where objectRet is set to
                    ' Nothing.
                    If rval = IXTETO.general.ETryOpenResult.GeneralFailure Then rval = IXTETO.general.ETryOpenResult.OK : GoTo Line9000
                    If modCalc.ToBool_tr(objRowFiltered) Then
                        '****************
                        '*  Found one...Do not look for any more.
                        '*
                        '*
                        objectRet = obj
                        rval = IXTETO.general.ETryOpenResult.OK
                        fComplete = True
                    End If
                    If rval <> IXTETO.general.ETryOpenResult.OK Then GoTo Line9999
                End If
Line9000:
            Next
        End If
        '*****************
        '*  No object found which satisfied condition.
        '*
Line9999:
        ' When no row matches, rval is OK and objectRet keeps whatever value the caller passed in.
        ' Only a non-OK result forces it to Nothing.
        If rval <> IXTETO.general.ETryOpenResult.OK Then objectRet = Nothing
        Return rval
    End Function

    Friend Overrides Function GetReturnType(ByVal zArgTerms As Collection(Of CTerm), ByVal env As IEnv, ByVal dtContext As CDataType, ByRef sError As String) As CDataType

        '*************************************
        '*  GetReturnType
        '*
        '*  First check for valid argument set.
        '*
        '*
        '*********************
        '*  Search
        '*
        '*
        If Not zArgTerms Is Nothing Then
            If zArgTerms.Count > 0 Then
                Dim termArg As CTerm = zArgTerms.Item(0)
                If Not termArg Is Nothing Then
                    '*****************
                    '*  Get the type of the argument so it can be members can be returned.
                    '*
                    Dim objdefMembers As IObjDef = termArg.GetReferantElementType(dtContext, env)
                    If Not objdefMembers Is Nothing Then
                        Return New CDataType(EDataType.Obj, objdefMembers.p_id)
                    End If
                End If
            End If
        Else
            ' With no argument terms, the type is a generic object with id 0.
            Return New CDataType(EDataType.Obj, 0)
        End If
        Return Nothing
    End Function
End Class

End Namespace
