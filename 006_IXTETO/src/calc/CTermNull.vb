' Empty term that fills a sub-term slot with no content. It reports Any as its type and resolves
' successfully to Nothing, yet Do_IsOkToExecute says it cannot run. It adds nothing of its own to
' the binary stream beyond the base term data.
Option Strict On
Option Explicit On

Imports IXTETO.general

Namespace calc

Public Class CTermNull
    Inherits CTerm

    Public Overrides Function DoContainsTermType(ByVal t As System.Type) As Boolean
        Return False
    End Function

    Public Overrides Function DoContainsSymbol(ByVal sSymbol As String) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Every null term is the same as every other, since none carries any state to compare.
    ''' </summary>
    Public Overrides Function IsSameAs(ByVal term As calc.CTerm) As Boolean
        If IsType(term, GetType(CTermNull)) Then
            Return True
        End If
        Return False
    End Function

    Public Overrides Function DoClone() As calc.CTerm
        Return New CTermNull(m_env)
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

    Friend Sub New(ByVal env As IEnv, ByVal br As IO.BinaryReader)
        MyBase.New(env, br)
    End Sub

    Friend Sub New(ByVal env As IEnv)
        MyBase.New(env)
    End Sub

    ''' <summary>
    ''' Reports Any, the widest type, because an empty slot has no type of its own.
    ''' </summary>
    Friend Overrides Function DoGetReturnType(ByVal dtContext As calc.CDataType, ByRef sError As String) As calc.CDataType
        Return New CDataType(EDataType.Any)
    End Function

    Public Overrides Function bIsEmpty() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Resolves to Nothing with OK, even though Do_IsOkToExecute reports that it cannot be
    ''' executed.
    ''' </summary>
    Friend Overrides Function DoResolve_try_tr(ByVal val As Object, ByVal valThis As calc.CResAssist, ByVal ua As calc.CUpdateArgs, ByRef result As Object, ByVal TransType As calc.ETransType) As IXTETO.general.ETryOpenResult
        result = Nothing
        Return ETryOpenResult.OK
    End Function

    Public Overrides Sub WriteToBw(ByVal Bw As System.IO.BinaryWriter)
        MyBase.WriteToBw(Bw)
    End Sub
End Class

End Namespace
