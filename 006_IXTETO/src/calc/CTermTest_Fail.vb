' Term that resolves to Nothing with a preset ETryOpenResult, so an expression can be made to
' fail, or succeed, with a chosen outcome. Apart from that result it behaves like the null term:
' it reports the Null term type and Any as its return type, counts as empty, and is never OK to
' execute.
Option Strict On
Option Explicit On

Imports IXTETO.general

Namespace calc

Public Class CTermTest_Fail
    Inherits CTerm

    ''' <summary>
    ''' Outcome returned by every resolve; it is OK unless the constructor is given another value.
    ''' </summary>
    Private m_torResult As ETryOpenResult = ETryOpenResult.OK

    Public Overrides Function DoContainsTermType(ByVal t As System.Type) As Boolean
        Return False
    End Function

    Public Overrides Function DoContainsSymbol(ByVal sSymbol As String) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Two such terms match when they carry the same preset result.
    ''' </summary>
    Public Overrides Function IsSameAs(ByVal term As calc.CTerm) As Boolean
        If IsType(term, GetType(CTermTest_Fail)) Then
            Dim termReal As CTermTest_Fail = CType(term, CTermTest_Fail)
            Return m_torResult = termReal.m_torResult
        End If
        Return False
    End Function

    Public Overrides Function DoClone() As calc.CTerm
        Return New CTermTest_Fail(m_env, m_torResult)
    End Function

    Public Overrides ReadOnly Property p_type() As ETermType
        Get
            Return ETermType.Null
        End Get
    End Property

    Friend Overrides Function Do_IsOkToExecute(ByVal dtContext As calc.CDataType, ByRef sError As String) As Boolean
        sError = "Null sub term can not be executed."
        Return False
    End Function

    ''' <summary>
    ''' Reads only the base term data, so m_torResult keeps its OK default; WriteToBw likewise
    ''' writes no result value.
    ''' </summary>
    Friend Sub New(ByVal env As IEnv, ByVal br As IO.BinaryReader)
        MyBase.New(env, br)
    End Sub

    Friend Sub New(ByVal env As IEnv, ByVal torResult As ETryOpenResult)
        MyBase.New(env)
        m_torResult = torResult
    End Sub


    Friend Overrides Function DoGetReturnType(ByVal dtContext As calc.CDataType, ByRef sError As String) As calc.CDataType
        Return New CDataType(EDataType.Any)
    End Function

    Public Overrides Function bIsEmpty() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Ignores every input and returns the preset outcome with a Nothing result.
    ''' </summary>
    Friend Overrides Function DoResolve_try_tr(ByVal val As Object, ByVal valThis As calc.CResAssist, ByVal ua As calc.CUpdateArgs, ByRef result As Object, ByVal TransType As calc.ETransType) As IXTETO.general.ETryOpenResult
        result = Nothing
        Return m_torResult
    End Function

    Public Overrides Sub WriteToBw(ByVal Bw As System.IO.BinaryWriter)
        MyBase.WriteToBw(Bw)
    End Sub
End Class

End Namespace
