' Provides three list functions for the calculation engine: one reports whether a list holds a
' given row, and two pick the row whose expression value is highest or lowest. Each is a CFunction
' subclass that declares its arguments in its constructor, checks or derives types in
' IsOkToExecute and GetReturnType, and computes its value in Resolve_re_try after fetching
' arguments with TryGetArg_tr. Rows are matched by comparing their p_objGhost references, and
' Contains also matches row types through p_odGhost references. The highest and lowest functions
' share one search in CFunc_MemberOneOf and supply only the comparison direction and the wording.
Option Strict Off
Option Explicit On

Imports System.Collections.ObjectModel
Imports System
Imports IXTETO.general
Imports IXTETO.general.modGeneral
Imports IXTETO.language.modLanguage
Imports IXTETO.calc.modCalc
Imports IXTETO.general.modEnvironment

Namespace calc.functions
    ''' <summary>
    ''' Boolean list function that takes a row list and a single row and tests whether that row
    ''' appears in the list.
    ''' </summary>
    Friend Class CFunc_Contains
        Inherits CFunction

        Friend Overrides ReadOnly Property p_sMinimumDescription() As String
            Get
                Return "Whether or not a list contains a specific row."
            End Get
        End Property

        ''' <summary>
        ''' Both argument hints are needed, so with fewer than two argument terms the minimum
        ''' description is returned instead.
        ''' </summary>
        Friend Overrides Function p_sFullDescription(ByVal dtContext As CDataType, ByVal ztermArgs As Collection(Of CTerm), ByVal env As IEnv) As String
            Dim uctermFind As CTerm
            Dim uctermValue As CTerm

            If ztermArgs.Count > 1 Then
                uctermFind = ztermArgs.Item(0)
                uctermValue = ztermArgs.Item(1)
            End If

            If Not uctermFind Is Nothing And Not uctermValue Is Nothing Then
                Return "Determines if list, '" & uctermFind.MakeHint(CTerm.EHintPart.BodyPart, 0, dtContext, env) & "' contains '" & uctermValue.MakeHint(CTerm.EHintPart.BodyPart, 0, dtContext, env) & "'"
            Else
                Return p_sMinimumDescription
            End If
        End Function

        Friend Overrides ReadOnly Property p_Type() As EFunctionType
            Get
                p_Type = EFunctionType.Contains
            End Get
        End Property

        ''' <summary>
        ''' Declares the two arguments in order, list first and row second; Resolve_re_try and
        ''' IsOkToExecute both rely on this order.
        ''' </summary>
        Public Sub New()
            MyBase.New("Contains", "Returns true if the list in argument 1 contains the row from arguemnt 2.", "10092", EExtendableArguments.No)
            Dim oDataArg As CDataType

            oDataArg = New CDataType(EDataType.ObjCollection)
            m_zArguments.Add(New CArgument(oDataArg, "ListOfRows", "The list of rows which will be searched.", -1))

            oDataArg = New CDataType(EDataType.Obj)
            m_zArguments.Add(New CArgument(oDataArg, "TargetRow", "The row being searched for .", -1))

            m_bMethod = True
        End Sub

        ''' <summary>
        ''' Yields True or False in objectRet and returns the status of fetching the arguments, so a
        ''' failed fetch leaves objectRet unset.
        ''' </summary>
        Friend Overrides Function Resolve_re_try(ByVal env As IEnv, ByVal ua As CUpdateArgs, ByVal ztermArguments As Collection(Of CTerm), ByVal val As Object, ByVal valThis As CResAssist, ByRef objectRet As Object, ByVal TransType As ETransType) As general.ETryOpenResult
            Dim v As Object
            Dim objectToFind As Object
            Dim objectRow As Object
            Dim oRowList As ZObj
            Dim oRowToFind As IObj
            Dim fResult As ETryOpenResult

            fResult = ETryOpenResult.OK
            ' TryGetArg_tr numbers arguments from 1, while the argument collections elsewhere in
            ' this file are indexed from 0.
            fResult = TryGetArg_tr(1, ztermArguments, ua, val, valThis, v, TransType, EOkToReturnNothing.Yes)
            If fResult = ETryOpenResult.OK Then
                fResult = TryGetArg_tr(2, ztermArguments, ua, val, valThis, objectToFind, TransType, EOkToReturnNothing.Yes)
            End If

            If fResult = ETryOpenResult.OK Then
                ' False is the default once both arguments are fetched, so a Nothing argument or a
                ' value of the wrong kind gives False rather than an error.
                objectRet = False

                If Not v Is Nothing And Not objectToFind Is Nothing Then
                    If IsType(v, GetType(ZObj)) And IsInterface(objectToFind, GetType(IObj)) Then
                        oRowList = DirectCast(v, ZObj)
                        oRowToFind = DirectCast(objectToFind, IObj)
                        If Not oRowToFind Is Nothing And Not oRowList Is Nothing Then
                            ' Comparison is made on ghost objects, so two references that share
                            ' one ghost count as the same row.
                            oRowToFind = oRowToFind.p_objGhost
                            If Not oRowToFind Is Nothing Then
                                For Each objectRow In oRowList
                                    ' Reference equality on the ghosts; the loop stops at the
                                    ' first match, so duplicates in the list do not change the
                                    ' result.
                                    If DirectCast(objectRow, IObj).p_objGhost Is oRowToFind Then
                                        objectRet = True
                                        Exit For
                                    End If
                                Next
                            End If
                        End If
                    End If
                End If
            End If

            Return fResult
        End Function

        ''' <summary>
        ''' The result type is Bool whatever the arguments are.
        ''' </summary>
        Friend Overrides Function GetReturnType(ByVal zArgTerms As Collection(Of CTerm), ByVal env As IEnv, ByVal dtContext As CDataType, ByRef sError As String) As CDataType
            Return New CDataType(EDataType.Bool)
        End Function

        Friend Overrides ReadOnly Property p_FunctionCategory() As EFunctionCategory
            Get
                p_FunctionCategory = EFunctionCategory.List
            End Get
        End Property

        ''' <summary>
        ''' Returns an empty string when the call is valid, or else the first error found, checked
        ''' in order of argument count, argument types, then row-type match.
        ''' </summary>
        Public Overrides Function IsOkToExecute(ByVal env As IEnv, ByVal dtContext As CDataType, ByVal zArgTerms As Collection(Of CTerm)) As String
            Dim sError As String
            Dim uctermList As CTerm
            Dim uctermRow As CTerm
            Dim dtList As CDataType
            Dim dtRow As CDataType
            Dim odListRows As IObjDef
            Dim odRow As IObjDef

            If zArgTerms.Count <> 2 Then
                Return "If function must have 2 arguments"
            End If

            uctermList = zArgTerms.Item(0)
            uctermRow = zArgTerms.Item(1)

            sError = ""
            dtList = uctermList.GetReturnType(dtContext, sError)
            ' The second type is read only if the first produced no error, so sError holds at most
            ' one message.
            If sError = "" Then dtRow = uctermRow.GetReturnType(dtContext, sError)

            If sError = "" Then
                If Not dtList Is Nothing And Not dtRow Is Nothing Then
                    ' Both element types are looked up with EGhost.No and then reduced to their
                    ' ghost definitions, so a list and a row whose definitions share one ghost are
                    ' accepted.
                    odListRows = env.GetObjDef(dtList.p_uidElementType, EGhost.No)
                    odRow = env.GetObjDef(dtRow.p_uidElementType, EGhost.No)
                    If Not odListRows Is Nothing And Not odRow Is Nothing Then
                        odListRows = odListRows.p_odGhost
                        odRow = odRow.p_odGhost
                        ' For example, a list whose element definition and a row whose definition
                        ' lead to the same p_odGhost instance pass; two distinct definitions fail
                        ' even if they look alike.
                        If odListRows Is odRow Then
                            'OK.
                        Else
                            sError = "The row type from argument 2 must match the list type from arguemnt 1."
                        End If
                    Else
                        sError = "One of the row types does not exist"
                    End If
                Else
                    sError = "Syntax error in function contains."
                End If
            End If

            Return sError
        End Function
    End Class

    ''' <summary>
    ''' Shared base for MemberHighest and MemberLowest: it scans a row list, evaluates an expression
    ''' on each row and returns the row with the best numeric value.
    ''' </summary>
    Friend MustInherit Class CFunc_MemberOneOf
        Inherits CFunction

        ''' <summary>
        ''' Supplies the word used in both descriptions, such as Highest or Lowest.
        ''' </summary>
        Public MustOverride ReadOnly Property p_sDirection() As String
        ''' <summary>
        ''' True picks the largest expression value, False the smallest; Resolve_re_try reads this
        ''' once before the loop.
        ''' </summary>
        Public MustOverride ReadOnly Property p_bHighestCompare() As Boolean

        ''' <summary>
        ''' Must be called by each subclass constructor after MyBase.New, since this base
        ''' constructor adds no arguments itself.
        ''' </summary>
        Protected Sub InitializeArguments()
            Dim oDataArg As CDataType

            oDataArg = New CDataType(EDataType.ObjCollection)
            m_zArguments.Add(New CArgument(oDataArg, "ListOfRows", "The list of rows which will searched.", -1))

            oDataArg = New CDataType(EDataType.CalcableCollection)
            m_zArguments.Add(New CArgument(oDataArg, "Expression", "The expression which will be used to get a value from each row in the list.", 0))

            m_bMethod = True
        End Sub

        Public Sub New(ByVal sDisplay As String, ByVal sHint As String, ByVal sHelpLink As String, Optional ByVal ExtendableArguments As EExtendableArguments = EExtendableArguments.No)
            MyBase.New(sDisplay, sHint, sHelpLink, ExtendableArguments)
        End Sub

        Friend Overrides ReadOnly Property p_sMinimumDescription() As String
            Get
                Return p_sDirection & " member of a list or rows."
            End Get
        End Property

        ''' <summary>
        ''' Only the first argument, the row list, is shown in the hint; the expression is left out.
        ''' </summary>
        Friend Overrides Function p_sFullDescription(ByVal dtContext As CDataType, ByVal ztermArgs As Collection(Of CTerm), ByVal env As IEnv) As String
            Dim uctermRows As CTerm

            If ztermArgs.Count > 0 Then
                uctermRows = ztermArgs.Item(0)
            End If

            If Not uctermRows Is Nothing Then
                Return p_sDirection & " object from row list, '" & uctermRows.MakeHint(CTerm.EHintPart.BodyPart, 0, dtContext, env) & "'"
            Else
                Return p_sMinimumDescription
            End If
        End Function

        ''' <summary>
        ''' Returns the chosen row in objectRet, or Nothing when the list is Nothing, yields no row,
        ''' or the scan ends with a status other than OK.
        ''' </summary>
        Friend Overrides Function Resolve_re_try(ByVal env As IEnv, ByVal ua As CUpdateArgs, ByVal ztermArguments As Collection(Of CTerm), ByVal val As Object, ByVal valThis As CResAssist, ByRef objectRet As Object, ByVal TransType As ETransType) As general.ETryOpenResult
            Dim v As Object
            Dim listRow As ZObj
            Dim rowRowCurrent As IObj
            Dim dNumericRowCurrent As Double
            Dim bFirstLoop As Boolean
            Dim dOutputBestNumeric As Double
            Dim fResult As ETryOpenResult
            Dim dOutputTestNumeric As Double
            Dim objectExpressionResult As Object
            Dim uctermExpression As CTerm

            fResult = ETryOpenResult.OK

            fResult = TryGetArg_tr(1, ztermArguments, ua, val, valThis, v, TransType, EOkToReturnNothing.Yes)
            If fResult = ETryOpenResult.OK Then
                ' A Nothing list is not an error: the status stays OK and the result is Nothing.
                If v Is Nothing Then
                    objectRet = Nothing
                Else
                    listRow = gCastToZElements_re(v, EThrowOnNothing.Yes)

                    If Not listRow Is Nothing Then
                        ' The expression term is taken directly from the second argument so it can
                        ' be evaluated afresh against each row in turn.
                        uctermExpression = ztermArguments.Item(1)
                        bFirstLoop = False

                        If listRow.Count > 0 Then
                            Dim bCompareHighest As Boolean

                            bCompareHighest = p_bHighestCompare
                            ' Start values sit at the far end of the range, but the first row with
                            ' a value is always taken because objectRet is checked for Nothing in
                            ' the same test.
                            dOutputBestNumeric = System.Double.MinValue
                            If Not p_bHighestCompare Then
                                dOutputBestNumeric = System.Double.MaxValue
                            End If

                            For Each rowRowCurrent In listRow
                                ' Rows are marked before their expression is evaluated; an early
                                ' Exit For leaves the remaining rows unmarked.
                                If TransType = ETransType.MarkingNonGarbage Then
                                    rowRowCurrent.MarkAsNonGarbage(ua)
                                End If

                                fResult = uctermExpression.Transact_try(rowRowCurrent, valThis, ua, "", objectExpressionResult, TransType)
                                ' A general failure on one row passes that row over and keeps the
                                ' row picked so far. The result is turned back into OK so the loop
                                ' carries on with the remaining rows.
                                If fResult = ETryOpenResult.GeneralFailure Then
                                    'General failure always just does nothing.
                                    fResult = ETryOpenResult.OK
                                ElseIf fResult <> ETryOpenResult.OK Then
                                    Exit For
                                Else
                                    ' Rows whose expression yields Nothing are skipped and never
                                    ' chosen.
                                    If Not objectExpressionResult Is Nothing Then
                                        dOutputTestNumeric = gCastToFloat_re(objectExpressionResult, env)
                                        ' Example for highest, values 3, 7, 5: 3 is taken first, 7
                                        ' > 3 is True and equals True so 7 replaces it, 5 > 7 is
                                        ' False so 7 stays. Ties differ by direction: with 4 and
                                        ' 4, highest keeps the first row, while lowest takes the
                                        ' second because 4 > 4 is False, which matches False.
                                        If objectRet Is Nothing Or ((dOutputTestNumeric > dOutputBestNumeric) = bCompareHighest) Then
                                            objectRet = rowRowCurrent
                                            dOutputBestNumeric = dOutputTestNumeric
                                        End If
                                    End If
                                End If
                            Next
                        End If

                        ' Any status other than OK, such as one that ended the loop early,
                        ' discards the row picked so far.
                        If fResult <> ETryOpenResult.OK Then objectRet = Nothing
                    Else
                        objectRet = Nothing
                    End If
                End If
            End If

            Return fResult
        End Function

        ''' <summary>
        ''' Returns an object type whose id is the element type of the row list, so the result has
        ''' the same row type as the list.
        ''' </summary>
        Friend Overrides Function GetReturnType(ByVal zArgTerms As Collection(Of CTerm), ByVal env As IEnv, ByVal dtContext As CDataType, ByRef sError As String) As CDataType
            Dim uctermRows As CTerm
            Dim odRowType As IObjDef

            ' With no argument collection a generic object type with id 0 is returned.
            If zArgTerms Is Nothing Then
                Return New CDataType(EDataType.Obj, 0)
            End If

            If zArgTerms.Count > 0 Then
                uctermRows = zArgTerms.Item(0)
                If Not uctermRows Is Nothing Then
                    odRowType = uctermRows.GetReferantElementType(dtContext, env)

                    If Not odRowType Is Nothing Then
                        Return New CDataType(EDataType.Obj, odRowType.p_id)
                    End If
                End If
            End If

            ' Nothing signals that the row type could not be found, either because there is no
            ' first argument or because its element type did not resolve.
            Return Nothing
        End Function
    End Class

    ''' <summary>
    ''' Chooses the row with the largest expression value by answering True for p_bHighestCompare.
    ''' </summary>
    Friend Class CFunc_MemberHighest
        Inherits CFunc_MemberOneOf

        Friend Overrides ReadOnly Property p_Type() As EFunctionType
            Get
                p_Type = EFunctionType.HighestMember
            End Get
        End Property

        Public Sub New()
            MyBase.New("MemberHighest", "Returns the row which gives the highest value from the search expression in argument 2.", "10131", EExtendableArguments.No)
            InitializeArguments()
        End Sub

        Friend Overrides ReadOnly Property p_FunctionCategory() As EFunctionCategory
            Get
                p_FunctionCategory = EFunctionCategory.List
            End Get
        End Property

        Public Overrides ReadOnly Property p_bHighestCompare() As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides ReadOnly Property p_sDirection() As String
            Get
                Return "Highest"
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Chooses the row with the smallest expression value by answering False for p_bHighestCompare.
    ''' </summary>
    Friend Class CFunc_MemberLowest
        Inherits CFunc_MemberOneOf

        Friend Overrides ReadOnly Property p_Type() As EFunctionType
            Get
                p_Type = EFunctionType.LowestMember
            End Get
        End Property

        Public Sub New()
            MyBase.New("MemberLowest", "Returns the row which gives the lowest value from the search expression in argument 2.", "10132", EExtendableArguments.No)
            InitializeArguments()
        End Sub

        Friend Overrides ReadOnly Property p_FunctionCategory() As EFunctionCategory
            Get
                p_FunctionCategory = EFunctionCategory.List
            End Get
        End Property

        ''' <summary>
        ''' False makes the base search keep a row when its value is not greater than the best so
        ''' far.
        ''' </summary>
        Public Overrides ReadOnly Property p_bHighestCompare() As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property p_sDirection() As String
            Get
                Return "Lowest"
            End Get
        End Property
    End Class

End Namespace
