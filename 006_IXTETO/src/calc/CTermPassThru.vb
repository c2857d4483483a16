' Provides a resolution helper and a term that leaves values unchanged. CResAssist carries the
' object a term resolves against and tracks how deeply resolution is nested inside flat lists.
' CTermPassThru adds no fields, serializes only its base state, resolves any input to itself, and
' takes its return type from the context it is given.
Imports System.IO
Imports IXTETO.general


Namespace calc

Friend Class CResAssist
    Friend m_valThis As Object = Nothing
    ''' <summary>
    ''' Only the stack depth is read, never the pushed values, so each Push must be paired with a
    ''' Pop; a Pop on an empty stack throws.
    ''' </summary>
    Friend m_stkCalledAsSubOfFlatList As New Stack
    Friend m_objValidatingAsParent As IObj


    Sub New(ByVal valThis As Object)
        If Not valThis Is Nothing Then
            ' Only a non-Nothing value must implement IObj, checked by interface name; Nothing
            ' leaves m_valThis as Nothing.
            gAssert(Not valThis.GetType.GetInterface(GetType(IObj).Name) Is Nothing, "")
            Me.m_valThis = valThis
        End If
    End Sub


    Sub PushCalledAsSubOfFlatList()
        Me.m_stkCalledAsSubOfFlatList.Push(True)
    End Sub

    Sub PopCalledAsSubOfFlatList()
        Me.m_stkCalledAsSubOfFlatList.Pop()
    End Sub

    Function IsCalledAsSubOfFlatList() As Boolean
        ' True while any push is still unmatched, e.g. two pushes and one pop leave Count 1,
        ' giving True.
        Return (Me.m_stkCalledAsSubOfFlatList.Count > 0)
    End Function
End Class



Friend Class CTermPassThru
    Inherits CTerm


    Public Overrides Function DoContainsTermType(ByVal t As Type) As Boolean
        Return False
    End Function

    Public Overrides Function DoContainsSymbol(ByVal sSymbol As String) As Boolean
        Return False
    End Function

    Public Overrides Function IsSameAs(ByVal term As CTerm) As Boolean
        ' Any two pass-through terms match whatever their environment, since the class holds no
        ' state of its own.
        If IsType(term, GetType(CTermPassThru)) Then
            Return True
        End If
        Return False
    End Function

    Public Overrides ReadOnly Property p_type() As ETermType
        Get
            Return ETermType.PassThru
        End Get
    End Property

    Friend Overrides Function Do_IsOkToExecute(ByVal dtContext As CDataType, ByRef sError As String) As Boolean
        Return True
    End Function

    Public Overrides Sub WriteToBw(ByVal Bw As BinaryWriter)
        ' Writes only base state, matching the BinaryReader constructor, which reads only base
        ' state.
        MyBase.WriteToBw(Bw)
    End Sub

    Sub New(ByVal env As IEnv)
        MyBase.New(env)
    End Sub
    Sub New(ByVal env As IEnv, ByVal br As BinaryReader)
        MyBase.New(env, br)
    End Sub

    Public Overrides Function bIsEmpty() As Boolean
        Return True
    End Function


    Friend Overrides Function DoResolve_try_tr(ByVal val As Object, ByVal valThis As CResAssist, ByVal ua As CUpdateArgs, ByRef result As Object, ByVal TransType As ETransType) As IXTETO.general.ETryOpenResult
        ' The input is handed back as the result and resolution always reports OK; valThis, ua and
        ' TransType are not used.
        result = val
        Return IXTETO.general.ETryOpenResult.OK
    End Function

    Friend Overrides Function DoGetReturnType(ByVal dtContext As CDataType, ByRef sError As String) As CDataType
        ' The output type equals the input context type.
        Return dtContext
    End Function
    Public Overrides Function DoClone() As CTerm
        ' The copy shares this term's environment; no other state needs copying.
        Return New CTermPassThru(Me.m_env)
    End Function

End Class


End Namespace
