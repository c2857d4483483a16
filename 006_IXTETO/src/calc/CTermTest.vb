Imports IXTETO.general

Namespace calc

''' <summary>
''' Test term that stands for whatever term is put in m_term: it resolves, types and writes its
''' syntax through that term, so the term under test can be swapped without rebuilding its host.
''' With no m_term it is empty, like CTermNull.
''' </summary>
Friend Class CTermTest
    Inherits CTerm

    ''' <summary>
    ''' When m_term is Nothing this term counts as empty, and most overrides below answer for that
    ''' case themselves instead of delegating.
    ''' </summary>
    Friend m_term As CTerm

    Friend Sub New(ByVal env As IEnv)
        MyBase.New(env)
    End Sub

    Friend Sub New(ByVal env As IEnv, ByVal term As CTerm)
        MyBase.New(env)
        m_term = term
    End Sub

    Public Overrides Function DoContainsTermType(ByVal t As System.Type) As Boolean
        If m_term Is Nothing Then Return False
        Return m_term.ContainsTermType(t)
    End Function

    Public Overrides Function DoContainsSymbol(ByVal sSymbol As String) As Boolean
        If m_term Is Nothing Then Return False
        Return m_term.ContainsSymbol(sSymbol)
    End Function

    ''' <summary>
    ''' IsType checks the exact runtime type, so only another CTermTest, never a subclass, can
    ''' match; CompareTerms then compares the two wrapped terms.
    ''' </summary>
    Public Overrides Function IsSameAs(ByVal term As CTerm) As Boolean
        If IsType(term, GetType(CTermTest)) Then
            Return CompareTerms(m_term, CType(term, CTermTest).m_term)
        End If
        Return False
    End Function

    ''' <summary>
    ''' Keeps m_env and passes the wrapped term through CloneTerm for the copy.
    ''' </summary>
    Public Overrides Function DoClone() As CTerm
        Return New CTermTest(m_env, CloneTerm(m_term))
    End Function

    Public Overrides ReadOnly Property p_type() As ETermType
        Get
            Return ETermType.Test
        End Get
    End Property

    ''' <summary>
    ''' An empty test term cannot run, so it reports an error and returns False.
    ''' </summary>
    Friend Overrides Function Do_IsOkToExecute(ByVal dtContext As CDataType, ByRef sError As String) As Boolean
        If m_term Is Nothing Then
            sError = "Null sub term can not be executed."
            Return False
        End If
        Return m_term.IsOkToExecute(dtContext, sError)
    End Function

    ''' <summary>
    ''' When the term is empty the result is the none type, and sError is left untouched.
    ''' </summary>
    Friend Overrides Function DoGetReturnType(ByVal dtContext As CDataType, ByRef sError As String) As CDataType
        If m_term Is Nothing Then Return New CDataType(EDataType.none)
        Return m_term.GetReturnType(dtContext, sError)
    End Function

    Public Overrides Function bIsEmpty() As Boolean
        Return m_term Is Nothing
    End Function

    ''' <summary>
    ''' Empty resolves to OK with result Nothing; otherwise the wrapped term's own DoResolve_try_tr
    ''' gets every argument unchanged.
    ''' </summary>
    Friend Overrides Function DoResolve_try_tr(ByVal val As Object, ByVal valThis As CResAssist, ByVal ua As CUpdateArgs, ByRef result As Object, ByVal TransType As ETransType) As ETryOpenResult
        result = Nothing
        If m_term Is Nothing Then Return ETryOpenResult.OK
        Return m_term.DoResolve_try_tr(val, valThis, ua, result, TransType)
    End Function

    ''' <summary>
    ''' Empty writes nothing; otherwise the wrapped term writes its syntax with the same env, named
    ''' terms and expression type, passing ERecursiveCall.Yes.
    ''' </summary>
    Friend Overrides Function DoMakeSyntax(ByVal env As IEnv, ByVal zNamedTerms As Collection, ByVal ExpType As EExpType) As String
        If m_term Is Nothing Then Return ""
        Return m_term.MakeSyntax(env, zNamedTerms, ExpType, ERecursiveCall.Yes)
    End Function

End Class

End Namespace
