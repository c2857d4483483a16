' Models a node of a calculation expression. Subclasses supply cloning, comparison, resolution,
' return-type inference and syntax, while this base wraps those calls with per-instance flags:
' reentry turns into a "circular reference" error or, for resolution, into a call that does
' nothing. Every typed resolve helper goes through Resolve_try and then Transact_try, which map
' known exceptions to a status, an error string or a carried-back result object;
' GetTargetField_try and VerifyUltimateListParent_try read that carried-back object. A term may
' carry a symbol that MakeSyntax prints instead of the full expression, and WriteToBw pairs with
' the BinaryReader constructor to store the symbol, root flag and byte tag.
Option Explicit On
Option Strict On
Imports System.Collections.ObjectModel
Imports IXTETO.General
Imports IXTETO.Element

Namespace calc
Public MustInherit Class CTerm


    ''' <summary>
    ''' Optional byte buffer. Clone gives the copy its own array, and WriteToBw writes it after a
    ''' presence flag only when it is not Nothing.
    ''' </summary>
    Friend m_bintag() As Byte

    Protected m_bSymbolRoot As Boolean = False
    ''' <summary>
    ''' Nothing means the term is unnamed; the writer stores Nothing as "", and the reader turns ""
    ''' back into Nothing.
    ''' </summary>
    Friend m_sSymbol As String
    Friend m_env As IEnv

    Public MustOverride Function DoClone() As CTerm


    ''' <summary>
    ''' Check if two terms are the same.
    ''' </summary>
    Public MustOverride Function IsSameAs(ByVal term As CTerm) As Boolean

    Public MustOverride ReadOnly Property p_type() As ETermType

    Friend MustOverride Function DoResolve_try_tr(ByVal val As Object, ByVal valThis As CResAssist, ByVal ua As CUpdateArgs, ByRef result As Object, ByVal TransType As ETransType) As ETryOpenResult

    Friend MustOverride Function DoGetReturnType(ByVal dtContext As CDataType, ByRef sError As String) As CDataType
    Public Function ContainsTermType(ByVal t As System.Type) As Boolean
        ' The term's own runtime type is checked first, so a match here returns True without
        ' calling DoContainsTermType.
        If IsType(Me, t) Then Return True
        Return DoContainsTermType(t)
    End Function

    Public MustOverride Function DoContainsTermType(ByVal t As System.Type) As Boolean
    Public Function ContainsSymbol(ByVal sSymbol As String) As Boolean
        ' A Nothing symbol never matches here, not even a Nothing argument; a match short-circuits
        ' DoContainsSymbol.
        If m_sSymbol IsNot Nothing Then
            If m_sSymbol = sSymbol Then Return True
        End If
        Return DoContainsSymbol(sSymbol)
    End Function

    Public MustOverride Function DoContainsSymbol(ByVal sSymbol As String) As Boolean

    Friend Overridable Sub AssureAbsoluteRefs(ByVal zCreatedImgs As Collection(Of CCreatedImg)) 'TRANS-CALC
    End Sub

    Public Property p_bExplicitlyInvallidated() As Boolean
        Get
            Return m_bExplicitlyInvallidated
        End Get
        Set(ByVal Value As Boolean)
            m_bExplicitlyInvallidated = Value
        End Set
    End Property
    Private m_bCheckingIsOkToExecute As Boolean = False 'While checking whether the calc is ok to execute, this will be used to prevent circular references.

    Private m_bGettingReturnType As Boolean = False 'While getting return type, this will be used to prevent circular references.

    Private m_bResolving As Boolean = False 'While resolving this will be used to prevent circular references

    Private m_bExplicitlyInvallidated As Boolean = False 'TRANS-CALC


    Public Overridable Sub Event_EnvChanged()
    End Sub
    Friend Sub SetNewEnv(ByVal env As IEnv) 'temporary
        ' Every environment change fires Event_EnvChanged, which is empty in this base, so
        ' subclasses can react to the new m_env.
        m_env = env
        Event_EnvChanged()

    End Sub

    Friend Overridable Function WithoutReduntantOuter() As CTerm
        Return Me
    End Function

    Public Property p_bSymbolRoot() As Boolean
        Get
            Return m_bSymbolRoot
        End Get
        Set(ByVal Value As Boolean)
            m_bSymbolRoot = Value
        End Set
    End Property

    Friend Function Clone() As CTerm
        ' DoClone builds the subclass copy, and the shared base state is copied afterwards. The
        ' return-type guard is forced to False, so a clone made while this term is inside
        ' GetReturnType does not start out reporting a circular reference.
        Dim R As CTerm = DoClone()
        R.m_sSymbol = m_sSymbol
        R.m_bSymbolRoot = m_bSymbolRoot
        R.m_bGettingReturnType = False
        If m_bintag IsNot Nothing Then R.m_bintag = CType(m_bintag.Clone, Byte())
        Return R
    End Function


    Friend Overridable Function Do_IsOkToExecute(ByVal dtContext As CDataType, ByRef sError As String) As Boolean
        ' The base refuses execution and names the runtime type in sError, so each term kind that
        ' can run has to override this.
        sError = "IsOkToExecute has not been implemented on '" & Me.GetType().Name & "'"
        Return False
    End Function

    Friend Function IsOkToExecute(ByVal dtContext As CDataType, ByRef sError As String) As Boolean
        Dim bOk As Boolean = False
        ' Reentry while the flag is set means the check came back to this same term, so it fails
        ' with a circular-reference message instead of recursing.
        If m_bCheckingIsOkToExecute Then
            sError = "Expression contains a circular reference."
            bOk = False
        Else
            m_bCheckingIsOkToExecute = True
            bOk = Do_IsOkToExecute(dtContext, sError)
            m_bCheckingIsOkToExecute = False
        End If
        Return bOk
    End Function


    Friend Overridable Function GetUnwrappedTerm() As CTerm
        Return Me
    End Function

    Public Overridable Function bIsEmpty() As Boolean
        Return False
    End Function

    Friend Function GetReferantElementType(ByVal dtContext As CDataType, ByVal env As IEnv) As IObjDef
        ' The error argument is a literal, so any type error is discarded; only a non-Nothing type
        ' matters here.
        Dim dt As CDataType = GetReturnType(dtContext, "")
        If dt IsNot Nothing Then
            Select Case dt.m_dt
                ' Only object-like data types carry an element type; their p_uidElementType is
                ' looked up in env, and any other data type yields Nothing.
                Case EDataType.Obj, EDataType.CompRefCol, EDataType.ObjCollection, EDataType.AggReference, EDataType.CompRefSolo
                    Dim obd As IObjDef = env.GetObjDef(dt.p_uidElementType, EGhost.No)
                    Return obd
            End Select

        End If
        Return Nothing
    End Function
    Friend Overridable Function GetTermFunction() As CTermFunction
        Return Nothing
    End Function

    Friend Sub New(ByVal env As IEnv)
        MyBase.New()
        m_env = env
    End Sub

    Friend Sub New(ByVal env As IEnv, ByVal br As System.IO.BinaryReader)
        Me.New(env)
        Dim s As String = br.ReadString
        ' A "***" string followed by the marker number identifies the current layout. Any other
        ' first string is taken as the symbol of the older layout, which has no tag. If "***" is
        ' followed by a different number, nothing more is read and the symbol stays Nothing.
        If s = "***" Then
            Dim intMarker As Integer = br.ReadInt32()
            If intMarker = 828820001 Then

                m_sSymbol = br.ReadString
                If m_sSymbol = "" Then m_sSymbol = Nothing
                m_bSymbolRoot = br.ReadBoolean()
                If br.ReadBoolean() Then m_bintag = ReadBufferFromBr_io(br)
            End If
        Else 'Old version
            m_sSymbol = s
            If m_sSymbol = "" Then m_sSymbol = Nothing
            m_bSymbolRoot = br.ReadBoolean()
        End If
    End Sub

    Public Overridable Sub WriteToBw(ByVal Bw As System.IO.BinaryWriter)
        ' Writes the type code, the "***" string and the marker, then the symbol, the root flag
        ' and the optional tag. The BinaryReader constructor starts reading at the "***" string,
        ' so the type code has to be consumed before that constructor runs.
        Bw.Write(CInt(p_type))
        Bw.Write("***")
        Bw.Write(828820001)
        Dim s As String = m_sSymbol
        If s Is Nothing Then s = ""
        Bw.Write(s)
        Bw.Write(m_bSymbolRoot)
        If m_bintag IsNot Nothing Then
            Bw.Write(True)
            WriteBufferToBw_io(m_bintag, Bw)
        Else
            Bw.Write(False)
        End If
    End Sub

    Friend Function TryResolveToZObj(ByVal val As Object, ByVal ResAssist As CResAssist, ByVal ua As CUpdateArgs, ByRef sError As String, ByRef zobjResult As ZObj) As ETryOpenResult
        Dim result As ETryOpenResult = ETryOpenResult.OK
        Dim Res As Object = Nothing
        ' All the TryResolveTo helpers follow this pattern. They resolve first, then cast only
        ' when a readable session was available and no error came back. A cast failure of type
        ' Exception_TermResolutionError becomes sError and leaves the output unchanged, and the
        ' returned status is still that of Resolve_try.
        result = Me.Resolve_try(val, ResAssist, ua, sError, Res)
        If result <> ETryOpenResult.NoReadableSession Then
            If sError = "" Then
                Try
                    zobjResult = gCastToZElements_re(Res, EThrowOnNothing.Yes)
                Catch ex As Exception_TermResolutionError
                    sError = SafeExMsg(ex, "Internal Error.")
                End Try
            End If
        End If
        Return result
    End Function

    Friend Function TryResolveToObj(ByVal val As Object, ByVal valThis As CResAssist, ByVal ua As CUpdateArgs, ByRef sError As String, ByRef objResult As IObj) As ETryOpenResult
        Dim result As ETryOpenResult = ETryOpenResult.OK
        Dim Res As Object = Nothing
        ' Only m_valThis from the caller's CResAssist is passed on, inside a fresh CResAssist, so
        ' the caller's other CResAssist settings do not reach this resolution.
        result = Me.Resolve_try(val, New CResAssist(valThis.m_valThis), ua, sError, Res)
        If result <> ETryOpenResult.NoReadableSession Then
            If sError = "" Then
                Try
                    objResult = gCastToObj_re(Res, EThrowOnNothing.Yes)
                Catch ex As Exception_TermResolutionError
                    sError = SafeExMsg(ex, "Internal Error.")
                End Try
            End If
        End If
        Return result
    End Function

    Friend Function TryResolveToString(ByVal val As Object, ByVal ResAssist As CResAssist, ByVal ua As CUpdateArgs, ByRef sError As String, ByRef strResult As String) As ETryOpenResult
        Dim Res As Object = Nothing
        Dim result As ETryOpenResult = ETryOpenResult.OK
        result = Me.Resolve_try(val, ResAssist, ua, sError, Res)
        If result <> ETryOpenResult.NoReadableSession Then
            If sError = "" Then
                Try
                    strResult = gCastToString_re(Res)
                Catch ex As Exception_TermResolutionError
                    sError = SafeExMsg(ex, "Internal Error.")
                End Try
            End If
        End If
        Return result
    End Function
    Friend Function TryResolveToInt(ByVal val As Object, ByVal ResAssist As CResAssist, ByVal ua As CUpdateArgs, ByRef sError As String, ByRef intResult As Integer) As ETryOpenResult
        Dim Res As Object = Nothing
        Dim result As ETryOpenResult = ETryOpenResult.OK
        result = Me.Resolve_try(val, ResAssist, ua, sError, Res)
        If result <> ETryOpenResult.NoReadableSession Then
            If sError = "" Then
                Try
                    intResult = gCastToInt32_re(Res)
                Catch ex As Exception_TermResolutionError
                    sError = SafeExMsg(ex, "Internal Error.")
                End Try
            End If
        End If
        Return result
    End Function

    Friend Function TryResolveToFloat(ByVal val As Object, ByVal ResAssist As CResAssist, ByVal ua As CUpdateArgs, ByRef sError As String, ByRef dblResult As Double) As ETryOpenResult
        Dim Res As Object = Nothing
        Dim result As ETryOpenResult = ETryOpenResult.OK
        result = Me.Resolve_try(val, ResAssist, ua, sError, Res)
        If result <> ETryOpenResult.NoReadableSession Then
            If sError = "" Then
                Try
                    ' The float cast also takes this term's m_env, unlike the other casts.
                    dblResult = gCastToFloat_re(Res, m_env)
                Catch ex As Exception_TermResolutionError
                    sError = SafeExMsg(ex, "Internal Error.")
                End Try
            End If
        End If
        Return result
    End Function

    Friend Function TryResolveToBoolean(ByVal val As Object, ByVal valThis As CResAssist, ByVal ua As CUpdateArgs, ByRef sError As String, ByRef bResult As Boolean) As ETryOpenResult
        Dim Res As Object = Nothing
        Dim result As ETryOpenResult = ETryOpenResult.OK
        result = Me.Resolve_try(val, valThis, ua, sError, Res)
        If result <> ETryOpenResult.NoReadableSession Then
            If sError = "" Then
                Try
                    bResult = gCastToBoolean_re(Res)
                Catch ex As Exception_TermResolutionError
                    sError = SafeExMsg(ex, "Internal Error.")
                End Try

            End If 'TRANS-CALC
        End If
        Return result
    End Function

    Protected Overridable Sub DoClearCycleCache()
    End Sub

    Friend Function Transact_try(ByVal val As Object, ByVal valThis As CResAssist, ByVal ua As CUpdateArgs, ByRef sError As String, ByRef result As Object, ByVal TransType As ETransType) As ETryOpenResult
        Dim R As ETryOpenResult = ETryOpenResult.OK
        ' While this term is already resolving, a nested call returns OK and leaves result and
        ' sError untouched, which stops self-recursion.
        If Not m_bResolving Then

            m_bResolving = True
            ' Resolution errors become GeneralFailure with a Nothing result, and overflow becomes
            ' OK with a Nothing result. The two exception types below are handed back as result
            ' with OK, so GetTargetField_try and VerifyUltimateListParent_try can inspect them.
            Try
                R = DoResolve_try_tr(val, valThis, ua, result, TransType)
            Catch ex As Exception_TermResolutionError
                sError = SafeExMsg(ex, "Internal Error.")
                result = Nothing
                R = ETryOpenResult.GeneralFailure
            Catch ex As System.OverflowException
                'This exseption can sometime result from a phantom reference.
                'In CalculatedIExposed this problem is solved by setting this results to a value not found
                'for now, I'm leaving the outside world deal with the problem.
                result = Nothing
                R = ETryOpenResult.OK
            Catch RefExceptionExposingFieldHostAndName As CException_TermFindField
                'This exception returns the needed information for this term to be assigned, in case of ....
                result = RefExceptionExposingFieldHostAndName
                R = ETryOpenResult.OK
            Catch ExceptionValidatingAsListParent As CException_ParentVerified
                'This exception returns the needed information for this term to be assigned, in case of ....
                result = ExceptionValidatingAsListParent
                R = ETryOpenResult.OK

            End Try
            ' A failure without a message still gets a generic one, so callers can rely on sError
            ' alone to detect it.
            If (R = ETryOpenResult.GeneralFailure And (sError & "") = "") Then
                sError = "Calculation Error."
            End If
            ' Cleared only after the try block, so later calls on this term resolve normally.
            m_bResolving = False
        End If
        Return R
    End Function

    Friend Function MarkAsNonGarbage_try(ByVal val As Object, ByVal valThis As CResAssist, ByVal ua As CUpdateArgs, ByRef sError As String, ByRef result As Object) As ETryOpenResult
        ' Identical to Resolve_try except for the ETransType passed to Transact_try.
        Return Transact_try(val, valThis, ua, sError, result, ETransType.MarkingNonGarbage)
    End Function
    Friend Function Resolve_try(ByVal val As Object, ByVal ResAssist As CResAssist, ByVal ua As CUpdateArgs, ByRef sError As String, ByRef result As Object) As ETryOpenResult
        Return Transact_try(val, ResAssist, ua, sError, result, ETransType.Resolution)
    End Function

    Friend Function VerifyUltimateListParent_try(ByVal val As Object, ByVal objThis As IObj, ByVal objParent As IObj, ByVal ua As CUpdateArgs) As ETryOpenResult
        Dim sError As String = ""
        Dim result As Object = Nothing
        Dim ResAssist As New CResAssist(objThis)
        ' The parent under test travels in m_objValidatingAsParent. Success needs an OK status and
        ' a CException_ParentVerified as the result; any other result, Nothing included, turns OK
        ' into GeneralFailure.
        ResAssist.m_objValidatingAsParent = objParent
        Dim Ret As ETryOpenResult = Me.Transact_try(val, ResAssist, ua, sError, result, ETransType.VerifyParent)
        If Ret = ETryOpenResult.OK Then
            If Not IsType(result, GetType(CException_ParentVerified)) Then Ret = ETryOpenResult.GeneralFailure
        End If
        Return Ret
    End Function

    Friend Function GetTargetField_try(ByVal val As Object, ByVal ResAssist As CResAssist, ByVal ua As CUpdateArgs, ByRef objHost As IObj, ByRef zpidHost As Collection) As ETryOpenResult
        Dim result As Object = Nothing
        Dim sError As String = ""
        ' In GetField mode the host object and pid collection come from the
        ' CException_TermFindField carried back in result. If anything else comes back, the status
        ' becomes GeneralFailure and objHost and zpidHost keep their previous values.
        Dim Ret As ETryOpenResult = Me.Transact_try(val, ResAssist, ua, sError, result, ETransType.GetField)
        If Ret = ETryOpenResult.OK Then
            If IsType(result, GetType(CException_TermFindField)) Then
                Dim ex As CException_TermFindField = CType(result, CException_TermFindField)
                objHost = ex.m_objHost
                zpidHost = ex.m_zPid
            Else
                Ret = ETryOpenResult.GeneralFailure
            End If
        End If
        Return Ret
    End Function

    Friend Function GetReturnType(ByVal dtContext As CDataType, ByRef sError As String) As CDataType
        ' Uses the same reentry guard as IsOkToExecute, but the circular case returns a CDataType
        ' built from the message rather than Nothing.
        If m_bGettingReturnType Then
            sError = "Expression contains a circular reference."
            Return New CDataType(sError)
        End If
        m_bGettingReturnType = True
        Dim dt As CDataType = DoGetReturnType(dtContext, sError)
        ' Guarantees that an empty sError always comes with a non-Nothing type, which the
        ' IsTypePossible overloads below depend on.
        If dt Is Nothing And sError = "" Then
            sError = "Null return type."
        End If
        m_bGettingReturnType = False
        Return dt
    End Function

    Friend Function IsTypePossible(ByVal dtContext As CDataType, ByVal t As EDataType, ByRef sError As String) As Boolean
        Dim dtReturned As CDataType = GetReturnType(dtContext, sError)
        If sError & "" = "" Then
            ' Rules, in order: a required type of none accepts anything; a returned none rejects;
            ' Any accepts; any shared flag bit accepts; finally Float and Int accept each other.
            ' Example: t = Float with a returned Int fails the bit test but passes the last rule.
            ' When sError is filled, Return Nothing on a Boolean yields False.
            If t = EDataType.none Then Return True
            If dtReturned.m_dt = EDataType.none Then Return False
            If dtReturned.m_dt = EDataType.Any Then Return True
            If (t And dtReturned.m_dt) <> 0 Then Return True
            Select Case t
                Case EDataType.Float
                    Return (dtReturned.m_dt = EDataType.Int)
                Case EDataType.Int
                    Return (dtReturned.m_dt = EDataType.Float)
                Case Else
                    Return False
            End Select
        Else
            Return Nothing
        End If
    End Function

    Friend Overridable Function IsTypePossible(ByVal dtContext As CDataType, ByVal t As CDataType, ByRef sError As String) As Boolean
        Dim dtReturned As CDataType = GetReturnType(dtContext, sError)
        ' True only when there is no error, a type came back, and that type can be cast to one of
        ' t.
        Return (sError & "" = "" And dtReturned IsNot Nothing AndAlso dtReturned.CanBeCastToAnyOf(t))
    End Function

    Friend Function MakeNewSymbol(ByVal zNamedTerms As Collection) As String
        Dim intCurrCh As Integer = 0
        Dim fDone As Boolean = True
        Dim Ret As String = Nothing
        ' Tries "A" (65 + 0) through "Z" (65 + 25), then "T26", "T27" and so on, stopping at the
        ' first name no term in zNamedTerms uses. fDone stays True while the candidate is taken.
        ' Example: with terms named A and B, the third pass returns "C".
        While fDone
            If intCurrCh > 25 Then
                Ret = "T" & intCurrCh.ToString.Trim
            Else
                Dim ans As Integer = 65 + intCurrCh
                Ret = Chr(ans)
            End If
            fDone = False
            Dim t As CTerm
            ' Each item in zNamedTerms has to be a CTerm, or the loop's cast fails.
            For Each t In zNamedTerms
                If t.m_sSymbol = Ret Then
                    fDone = True : Exit For
                End If
            Next
            If fDone Then 'means already exists, so we continue
                intCurrCh += 1
            End If
        End While
        Return Ret
    End Function

    Public Property p_syntax() As String
        Get
            ' With no name collection, MakeSyntax takes its second branch, so even a named term
            ' prints its full body rather than its symbol.
            Return MakeSyntax(m_env, Nothing, EExpType.Exp)
        End Get
        Set(ByVal Value As String)

        End Set
    End Property
    Public Enum EHintPart
        Header
        FullBody
        BodyPart
    End Enum
    Friend Overridable Function MakeHint(ByVal HintPart As EHintPart, ByVal iHintLevel As Integer, ByVal dtContext As CDataType, ByVal env As IEnv) As String
        Select Case HintPart
            ' Header shows the display of the return type, or "No type" when there is an error or
            ' no type. FullBody quotes the full syntax. BodyPart gives "A Value" at level 1 and
            ' the syntax at other levels. Any other part yields Nothing.
            Case EHintPart.Header
                Dim sError As String = "", dt As CDataType = Me.GetReturnType(dtContext, sError)
                If dt IsNot Nothing And sError = "" Then
                    Return dt.p_Display(env)
                Else
                    Return "No type"
                End If

            Case EHintPart.FullBody
                Return "Term '" & MakeSyntax(env, Nothing, EExpType.Exp) & "'"
            Case EHintPart.BodyPart
                If iHintLevel = 1 Then Return "A Value"
                Return MakeSyntax(env, Nothing, EExpType.Exp)
        End Select
        Return Nothing
    End Function

    Friend Function MakeSyntax(ByVal env As IEnv, ByVal zNamedTerms As Collection, ByVal ExpType As EExpType, Optional ByVal RecursiveCall As ERecursiveCall = ERecursiveCall.No) As String
        Dim bAlreadyNamed As Boolean = False
        If m_sSymbol IsNot Nothing And zNamedTerms IsNot Nothing Then
            ' A named term registers itself under its lowercased symbol the first time it is seen
            ' and returns only the symbol. DoMakeSyntax still runs with the collection, but its
            ' text is not returned.
            If Not zNamedTerms.Contains(m_sSymbol.ToLower) Then
                zNamedTerms.Add(Me, m_sSymbol.ToLower)
            End If
            ' On a recursive call, a symbol root passes Nothing to DoMakeSyntax instead of the
            ' shared collection.
            If m_bSymbolRoot And RecursiveCall = ERecursiveCall.Yes Then zNamedTerms = Nothing
            Dim s As String = DoMakeSyntax(m_env, zNamedTerms, ExpType)

            Return m_sSymbol
        Else
            If m_bSymbolRoot And RecursiveCall = ERecursiveCall.Yes Then zNamedTerms = Nothing
            Dim s As String = DoMakeSyntax(m_env, zNamedTerms, ExpType)
            Return s

        End If
    End Function
    Public Enum ERecursiveCall
        Yes
        No
    End Enum
    Friend Overridable Function DoMakeSyntax(ByVal env As IEnv, ByVal zNamedTerms As Collection, ByVal ExpType As EExpType) As String
        ' The base returns "", so a term has printable syntax only if its subclass overrides this.
        Return ""
    End Function

    Friend Overridable Function GetTermOpTerm() As IXTETO.UI_calc.CTOpT
        ' Wraps this term as m_termLeft of a new CTOpT; its other members keep their defaults.
        Dim ttr As New IXTETO.UI_calc.CTOpT
        ttr.m_termLeft = Me
        Return ttr
    End Function

End Class

''' <summary>
''' Pairs the text of a default term with a prompt for resetting to it; CArgument keeps one in
''' m_Default.
''' </summary>
Friend Class CDefault
    Friend m_sDefaultTerm As String
    Friend m_sDefaultResetPrompt As String
    Public Sub New(ByVal sDefaultTerm As String, ByVal sDefaultResetPrompt As String)
        m_sDefaultTerm = sDefaultTerm
        m_sDefaultResetPrompt = sDefaultResetPrompt
    End Sub
End Class

Friend Class CArgument
    ''' <summary>
    ''' Starts as an Err type and is replaced by every constructor.
    ''' </summary>
    Friend m_dtRequired As New CDataType(EDataType.Err)
    Friend m_sDisplay As String
    Friend m_sHint As String = ""
    ''' <summary>
    ''' -1 is the value used when no context argument index is given.
    ''' </summary>
    Friend m_iRefContextArg As Integer = -1
    Friend m_Default As CDefault
    Public Sub New(ByVal dt As EDataType, ByVal sDisplay As String, ByVal sHint As String, Optional ByVal iRefContextArg As Integer = -1)
        ' Wraps the plain EDataType in a CDataType and leaves m_Default as Nothing.
        Me.New(New CDataType(dt), sDisplay, sHint, iRefContextArg, Nothing)
    End Sub
    Public Sub New(ByVal dt As CDataType, ByVal sDisplay As String, ByVal sHint As String, Optional ByVal iRefContextArg As Integer = -1, Optional ByVal d As CDefault = Nothing)
        m_dtRequired = dt
        m_sDisplay = sDisplay
        m_sHint = sHint
        m_iRefContextArg = iRefContextArg
        m_Default = d
    End Sub

End Class


End Namespace
