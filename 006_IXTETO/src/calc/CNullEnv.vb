' Implements IEnv as an environment that knows no types, enums, instances or properties, for code
' that needs an IEnv but has no real one. Lookups return Nothing, so callers such as
' CFieldRef.GetParentObjDef find every type missing. GetInstance_try_tr reports GeneralFailure,
' and the two enum-key lookups report OK without filling their ByRef outputs. Writing a value does
' nothing, and reading returns Nothing without touching the reader.
Imports IXTETO.general

Namespace calc
    Friend Class CNullEnv
        Implements IEnv

        Public Function GetEnumRef(ByVal uidObjDef As Long, ByVal idOriginal As Integer, ByVal sidOriginalDb As String) As IObj Implements IEnv.GetEnumRef
            Return Nothing
        End Function
        ''' <summary>
        ''' With no Return statement, the function yields the Long default of 0.
        ''' </summary>
        Public Function GetNextFreeDinamicObjDefIdGroup(Optional ByVal iGroupSize As Integer = 1) As Long Implements IEnv.GetNextFreeDinamicObjDefIdGroup
        End Function
        Public Function GetObjDef(ByVal id As Long, Optional ByVal Ghost As EGhost = EGhost.No) As IObjDef Implements IEnv.GetObjDef
            Return Nothing
        End Function
        Public Function GetObjDef(ByVal sName As String) As IObjDef Implements IEnv.GetObjDef
            Return Nothing
        End Function
        Public Function p_EnumType(ByVal uid As Long) As CEnumTypeDefId Implements IEnv.p_EnumType
            Return Nothing
        End Function
        Public Function p_EnumType(ByVal sName As String) As CEnumTypeDefId Implements IEnv.p_EnumType
            Return Nothing
        End Function

        Public Function BrGetValue(ByVal br As System.IO.BinaryReader) As Object Implements IEnv.BrGetValue
            Return Nothing
        End Function
        Public Sub BwPutValue(ByVal bw As System.IO.BinaryWriter, ByVal value As Object) Implements IEnv.BwPutValue
        End Sub

        Public Function p_zEnvProps() As Collection Implements IEnv.p_zEnvProps
            Return Nothing
        End Function

        ''' <summary>
        ''' Nothing converted to ETryOpenResult is the enum's zero value, and result is left as the
        ''' caller passed it.
        ''' </summary>
        Public Function GetGetEnvValue_try(ByVal ua As CUpdateArgs, ByVal pid As Integer, ByRef result As Object) As ETryOpenResult Implements IEnv.GetGetEnvValue_try
            Return Nothing
        End Function

        Friend Function GetEnvProp(ByVal pidEnvProp As Integer) As IPropDef Implements IEnv.GetEnvProp
            Return Nothing
        End Function
        Friend Function GetEnvProp(ByVal sEnvProp As String) As IPropDef Implements IEnv.GetEnvProp
            Return Nothing
        End Function

        Public Function IsReservedWord(ByVal sLabel As String) As Boolean Implements IEnv.IsReservedWord
            ' Nothing converts to False, so no label is treated as reserved.
            Return Nothing
        End Function

        Public Function p_EnumTypes() As Collection Implements IEnv.p_EnumTypes
            Return Nothing
        End Function

        Public Function GetInstance_try_tr(ByVal uidObjDef As Long, ByVal idInstance As Long, ByRef objRet As calc.IObj) As ETryOpenResult Implements IEnv.GetInstance_try_tr
            Return ETryOpenResult.GeneralFailure
        End Function
        ''' <summary>
        ''' With no Return statement, the result is Nothing.
        ''' </summary>
        Public Function QueryUserForObjectRefAddress(ByVal formModalParent As System.Windows.Forms.Form) As String Implements IEnv.QueryUserForObjectRefAddress
        End Function
        Public Function GetEnumRefFromEnumKey_try_tr(ByVal sObjDef As String, ByVal sKey As String, ByRef idOriginal As Integer, ByRef sidDbOriginal As String) As ETryOpenResult Implements IEnv.GetEnumRefFromEnumKey_try_tr
            ' Reports OK while leaving idOriginal and sidDbOriginal as the caller passed them in;
            ' the next function does the same with sRefAddress.
            Return ETryOpenResult.OK
        End Function
        Public Function GetRefAddressFromEnumKey_try_tr(ByVal sObjDef As String, ByVal sKey As String, ByRef sRefAddress As String) As ETryOpenResult Implements IEnv.GetRefAddressFromEnumKey_try_tr
            Return ETryOpenResult.OK
        End Function

    End Class
End Namespace
