' Represents an expression term whose value is an environment property, remembered by ID and by
' name. The ID does the work: the return type comes from env's property definition, and resolving
' asks env for the current value through GetGetEnvValue_try. The name is only what the term prints
' as its syntax. The term is written to and read from a binary stream as the base term data, then
' the ID, then the name.
Option Strict On
Option Explicit On

Imports IXTETO.general


Namespace calc

Public Class CTermEnvValue
    Inherits CTerm

    ''' <summary>
    ''' Zero here, together with an empty m_sEnvProp, is what bIsEmpty treats as an empty term.
    ''' </summary>
    Friend m_idEnvProp As Integer = 0
    Private m_sEnvProp As String = ""

    Public Overrides Function DoContainsTermType(ByVal t As System.Type) As Boolean
        Return False
    End Function

    Public Overrides Function DoContainsSymbol(ByVal sSymbol As String) As Boolean
        Return False
    End Function

    Public Overrides Function IsSameAs(ByVal term As calc.CTerm) As Boolean
        If IsType(term, GetType(CTermEnvValue)) Then
            Dim termReal As CTermEnvValue = CType(term, CTermEnvValue)
            ' Two terms match only when both the ID and the name are equal.
            Return (m_idEnvProp = termReal.m_idEnvProp) And (m_sEnvProp = termReal.m_sEnvProp)
        End If
        Return False
    End Function

    Public Overrides Function DoClone() As calc.CTerm
        Return New CTermEnvValue(m_env, m_idEnvProp, m_sEnvProp)
    End Function

    Public Overrides ReadOnly Property p_type() As ETermType
        Get
            Return ETermType.EnvVariable
        End Get
    End Property

    Friend Overrides Function Do_IsOkToExecute(ByVal dtContext As calc.CDataType, ByRef sError As String) As Boolean
        Return True
    End Function

    Friend Sub New(ByVal env As IEnv, ByVal EnvProp As IPropDef)
        Me.New(env, EnvProp.p_id, EnvProp.p_sName)
    End Sub

    Friend Sub New(ByVal env As IEnv, ByVal idEnvProp As Integer, ByVal sEnvProp As String)
        MyBase.New(env)
        m_idEnvProp = idEnvProp
        m_sEnvProp = sEnvProp
    End Sub

    ''' <summary>
    ''' Must read the fields in the order WriteToBw writes them: the Int32 ID, then the name.
    ''' </summary>
    Friend Sub New(ByVal env As IEnv, ByVal br As System.IO.BinaryReader)
        MyBase.New(env, br)
        m_idEnvProp = br.ReadInt32
        m_sEnvProp = br.ReadString
    End Sub

    ''' <summary>
    ''' An ID that env does not know yields the none data type rather than setting sError.
    ''' </summary>
    Friend Overrides Function DoGetReturnType(ByVal dtContext As calc.CDataType, ByRef sError As String) As calc.CDataType
        Dim ev As IPropDef = m_env.GetEnvProp(m_idEnvProp)
        If Not ev Is Nothing Then
            Return ev.MakeDataType
        End If
        Return New CDataType(EDataType.none)
    End Function

    Public Overrides Function bIsEmpty() As Boolean
        Return (m_idEnvProp = 0) And (m_sEnvProp = "")
    End Function

    Friend Overrides Function DoResolve_try_tr(ByVal val As Object, ByVal valThis As calc.CResAssist, ByVal ua As calc.CUpdateArgs, ByRef result As Object, ByVal TransType As calc.ETransType) As IXTETO.general.ETryOpenResult
        Return m_env.GetGetEnvValue_try(ua, m_idEnvProp, result)
    End Function

    Public Overrides Sub WriteToBw(ByVal Bw As System.IO.BinaryWriter)
        MyBase.WriteToBw(Bw)
        Bw.Write(m_idEnvProp)
        Bw.Write(m_sEnvProp)
    End Sub

    ''' <summary>
    ''' The body part shows the return type in quotes, or the error text if GetReturnType reports
    ''' one. An error left as Nothing counts as empty, since VB compares Nothing equal to "".
    ''' </summary>
    Friend Overrides Function MakeHint(ByVal HintPart As calc.CTerm.EHintPart, ByVal iHintLevel As Integer, ByVal dtContext As calc.CDataType, ByVal env As calc.IEnv) As String
        Select Case HintPart
            Case calc.CTerm.EHintPart.Header
                Return MyBase.MakeHint(HintPart, iHintLevel, dtContext, env)
            Case calc.CTerm.EHintPart.FullBody
                Return ""
            Case calc.CTerm.EHintPart.BodyPart
                Dim sError As String = Nothing
                Dim dt As CDataType = GetReturnType(dtContext, sError)
                If sError = "" Then
                    Return "'" & dt(env) & "'"
                End If
                Return "'" & sError & "'"
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Prints the stored name, not a name looked up again from the ID.
    ''' </summary>
    Friend Overrides Function DoMakeSyntax(ByVal env As calc.IEnv, ByVal zNamedTerms As Microsoft.VisualBasic.Collection, ByVal ExpType As calc.EExpType) As String
        Return m_sEnvProp
    End Function
End Class

End Namespace
