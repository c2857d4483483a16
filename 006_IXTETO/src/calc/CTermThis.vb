' Represents the expression term for the host instance of a given element type. Resolving it
' yields the object the expression is evaluated on, and its return type is an object of that type.
' The term has no subterms or symbols, is never empty and is always executable, and two such terms
' are equal when their context type uids match. Its display text and hints look up the type name
' in the stored environment and fall back to plain text when the type is unknown.
Option Strict On
Option Explicit On 

Imports System.IO
Imports IXTETO.general

Namespace calc
    Friend Class CTermThis
        Inherits CTerm
        ''' <summary>
        ''' This is the uid of the element type the host instance belongs to; both constructors
        ''' overwrite the -1 default.
        ''' </summary>
        Private m_uidEtContext As Long = -1

        Public Overrides Function DoContainsTermType(t As Type) As Boolean
            Return False
        End Function
        Public Overrides Function DoContainsSymbol(sSymbol As String) As Boolean
            Return False
        End Function

        Public Overrides Function IsSameAs(ByVal term As CTerm) As Boolean
            If IsType(term, GetType(CTermThis)) Then
                Dim termOther As CTermThis = CType(term, CTermThis)
                Return m_uidEtContext = termOther.m_uidEtContext
            End If
            Return False
        End Function
        Public Overrides Function DoClone() As CTerm
            Return New CTermThis(m_env, m_uidEtContext)
        End Function
        Public Overrides ReadOnly Property p_type() As ETermType
            Get
                Return ETermType.This
            End Get
        End Property
        Friend Overrides Function MakeHint(ByVal HintPart As EHintPart, ByVal iHintLevel As Integer, ByVal dtContext As CDataType, ByVal env As IEnv) As String
            ' Used in the hint text when m_env has no definition for m_uidEtContext.
            Dim sObjDefName As String = "Undefined"
            Dim odRef As IObjDef = m_env.GetObjDef(m_uidEtContext)
            If (odRef IsNot Nothing) Then
                sObjDefName = odRef.p_sName
            End If
            Select Case HintPart
                Case EHintPart.Header
                    Return "Instance of '" & sObjDefName & "'"
                Case EHintPart.FullBody
                    Return "The instance of '" & sObjDefName & "' on which this expression will be resolved."
                Case EHintPart.BodyPart
                    Return "Host instance of '" & sObjDefName & "'"
                Case Else
                    Return Nothing
            End Select
        End Function
        Friend Overrides Function Do_IsOkToExecute(ByVal dtContext As CDataType, ByRef sError As String) As Boolean
            Return True
        End Function

        Public Overrides Sub WriteToBw(ByVal Bw As BinaryWriter)
            ' The base fields are written first and the uid after them, matching the order in
            ' which the BinaryReader constructor reads them.
            MyBase.WriteToBw(Bw)
            Bw.Write(m_uidEtContext)
        End Sub

        Friend Sub New(ByVal Env As IEnv, ByVal br As BinaryReader)
            MyBase.New(Env, br)
            m_uidEtContext = br.ReadInt64
        End Sub
        Public Sub New(ByVal env As IEnv, ByVal uidEtContext As Long)
            MyBase.New(env)
            m_uidEtContext = uidEtContext
        End Sub
        Public Overrides Function bIsEmpty() As Boolean
            Return False
        End Function

        Friend Overrides Function DoMakeSyntax(ByVal env As IEnv, ByVal zNamedTerms As Collection, ByVal ExpType As EExpType) As String
            Dim od As IObjDef = m_env.GetObjDef(m_uidEtContext)
            If (od IsNot Nothing) Then
                ' The type name is appended with no separator, so a type named Order gives
                ' thisOrder.
                Return "this" & od.p_sName
            End If
            Return "this"
        End Function


#Region "Resolve"
        Friend Overrides Function DoGetReturnType(ByVal dtContext As CDataType, ByRef sError As String) As CDataType
            Return New CDataType(EDataType.Obj, m_uidEtContext)
        End Function
        Friend Overrides Function DoResolve_try_tr(ByVal valueContext As Object, ByVal valThis As CResAssist, ByVal ua As CUpdateArgs, ByRef result As Object, ByVal TransType As ETransType) As ETryOpenResult
            ' The host instance comes from the resolution helper, not from valueContext; no lookup
            ' can fail here, so the result is always OK.
            result = valThis.m_valThis
            Return ETryOpenResult.OK
        End Function
#End Region
    End Class
End Namespace
