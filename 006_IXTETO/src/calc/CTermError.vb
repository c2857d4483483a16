' Stands in an expression for a part that could not be built, keeping the error message, an
' optional return type and the syntax text that failed. It never runs: Do_IsOkToExecute returns
' False with the message, and resolving returns the message as the result with GeneralFailure. Its
' syntax is printed back unchanged, and DoGetReturnType reports the stored return type as it is,
' which may be Nothing.
Option Strict On
Option Explicit On

Imports IXTETO.general

Namespace calc

Public Class CTermError
    Inherits CTerm


    Private m_dtReturnType As CDataType
    Private m_sError As String = ""
    ''' <summary>
    ''' Nothing means there is no syntax text. WriteToBw records this with a False flag, so the
    ''' reader knows not to read a string.
    ''' </summary>
    Private m_sSyntax As String = Nothing

    Public Overrides Function DoContainsTermType(ByVal t As System.Type) As Boolean
        Return False
    End Function

    Public Overrides Function DoContainsSymbol(ByVal sSymbol As String) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' If both terms have a return type, only the types are compared and the message and syntax are
    ''' ignored. If neither has one, the message and syntax must both match. If only one has a type,
    ''' the terms differ.
    ''' </summary>
    Public Overrides Function IsSameAs(ByVal term As calc.CTerm) As Boolean
        If IsType(term, GetType(CTermError)) Then
            Dim termReal As CTermError = CType(term, CTermError)
            If (m_dtReturnType Is Nothing) <> (termReal.m_dtReturnType Is Nothing) Then
                Return False
            End If
            If Not (m_dtReturnType Is Nothing) Then
                Return m_dtReturnType.IsExactlyTheSameAs(termReal.m_dtReturnType)
            Else
                Return (m_sError = termReal.m_sError) And (m_sSyntax = termReal.m_sSyntax)
            End If

        End If
        Return False
    End Function

    Public Overrides Function DoClone() As calc.CTerm
        Return New CTermError(m_env, m_dtReturnType, m_sError, m_sSyntax)
    End Function

    Public Overrides ReadOnly Property p_type() As ETermType
        Get
            Return ETermType.Err
        End Get
    End Property

    Friend Overrides Function Do_IsOkToExecute(ByVal dtContext As calc.CDataType, ByRef sError As String) As Boolean
        sError = m_sError
        Return False
    End Function

    Public ReadOnly Property p_sError() As String
        Get
            Return m_sError
        End Get
    End Property

    Friend Sub New(ByVal env As IEnv, ByVal dtReturnType As CDataType, ByVal sError As String, ByVal sSyntax As String)
        MyBase.New(env)
        m_dtReturnType = dtReturnType
        m_sError = sError
        m_sSyntax = sSyntax
    End Sub

    ''' <summary>
    ''' Reads the message, then a Boolean flag, then the syntax only when the flag is True,
    ''' mirroring WriteToBw; the return type is not read and stays Nothing.
    ''' </summary>
    Friend Sub New(ByVal env As IEnv, ByVal br As System.IO.BinaryReader)
        MyBase.New(env, br)
        m_sError = br.ReadString
        If br.ReadBoolean = True Then
            m_sSyntax = br.ReadString
        End If

    End Sub

    Friend Overrides Function DoGetReturnType(ByVal dtContext As calc.CDataType, ByRef sError As String) As calc.CDataType
        Return m_dtReturnType
    End Function

    ''' <summary>
    ''' Places the message in result, so a caller that sees only the failure outcome still gets the
    ''' text.
    ''' </summary>
    Friend Overrides Function DoResolve_try_tr(ByVal val As Object, ByVal valThis As calc.CResAssist, ByVal ua As calc.CUpdateArgs, ByRef result As Object, ByVal TransType As calc.ETransType) As IXTETO.general.ETryOpenResult
        result = m_sError
        Return ETryOpenResult.GeneralFailure
    End Function

    Public Overrides Sub WriteToBw(ByVal Bw As System.IO.BinaryWriter)
        MyBase.WriteToBw(Bw)
        Bw.Write(m_sError)
        If Not m_sSyntax Is Nothing Then
            Bw.Write(True)
            Bw.Write(m_sSyntax)
        Else
            Bw.Write(False)
        End If

    End Sub

    Friend Overrides Function DoMakeSyntax(ByVal env As calc.IEnv, ByVal zNamedTerms As Microsoft.VisualBasic.Collection, ByVal ExpType As calc.EExpType) As String
        Return m_sSyntax
    End Function
End Class

End Namespace
