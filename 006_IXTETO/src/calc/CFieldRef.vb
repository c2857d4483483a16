' Identifies one field of one element type by pairing a type uid with a field id, and resolves
' that pair against an environment or an object instance. GetFieldDef looks up the parent type
' through GetParentObjDef and then the field on it, so either step can fail. The
' EFieldDefErrorResponse argument decides whether a failure throws Exception_TermResolutionError
' or yields Nothing. The pair is persisted as an Int64 followed by an Int32, and the BinaryReader
' constructor reads them back in that order.
Option Explicit On
Option Strict On

Imports System.IO
Imports IXTETO.general

Namespace calc
    Friend Class CFieldRef
        ''' <summary>
        ''' -9999 marks a reference that is not yet loaded; the parameterless constructor leaves
        ''' both fields at this value.
        ''' </summary>
        Private m_uidElementType As Long = -9999
        Private m_fidField As Integer = -9999
        Public ReadOnly Property p_fidField() As Integer
            Get
                Return m_fidField
            End Get
        End Property
        Public Function IsSameAs(ByVal FieldRef As CFieldRef) As Boolean
            If (FieldRef Is Nothing) Then Return False
            ' Both the type uid and the field id must match, so the same field id under another
            ' type counts as a different reference.
            Return m_uidElementType = FieldRef.m_uidElementType And m_fidField = FieldRef.m_fidField
        End Function

        Friend Sub New()
        End Sub
        Public Function Clone() As CFieldRef
            Return New CFieldRef(Me)
        End Function
        Public Sub New(ByVal FieldRef As CFieldRef)
            m_uidElementType = FieldRef.m_uidElementType
            m_fidField = FieldRef.m_fidField
        End Sub
        Friend Function GetPropertyValue_try(ByVal objScope As IObj, ByVal ua As CUpdateArgs, ByRef vRet As Object) As ETryOpenResult
            ' Only the field id is passed on; the element type is not checked against objScope
            ' here.
            Return objScope.GetPropertyValue_try(m_fidField, ua, vRet)
        End Function
        Friend Function IsParentID(ByVal uid As Long) As Boolean
            Return uid = m_uidElementType
        End Function
        Friend Sub Load(ByVal fidField As Integer, ByVal uidElementType As Long)
            m_fidField = fidField
            m_uidElementType = uidElementType
        End Sub
        Friend Function GetParentObjDef(ByVal env As IEnv, ByVal fder As EFieldDefErrorResponse) As IObjDef
            Dim od As IObjDef = env.GetObjDef(m_uidElementType)
            If ((od Is Nothing) And fder = EFieldDefErrorResponse.ThrowTermResolutionEx) Then
                Throw New Exception_TermResolutionError("DotField: Parent type not found.")
            End If
            Return od
        End Function
        Friend Function GetFieldDef(ByVal env As IEnv, ByVal fder As EFieldDefErrorResponse) As IPropDef
            Dim odParent As IObjDef = GetParentObjDef(env, fder)
            If (odParent IsNot Nothing) Then
                Return GetFieldDef(odParent, fder)
            End If
            Return Nothing
        End Function
        Friend Function GetFieldDef(ByVal od As IObjDef, ByVal fder As EFieldDefErrorResponse) As IPropDef
            Dim fd As IPropDef = od.p_Prop(m_fidField)
            If (fd Is Nothing And fder = EFieldDefErrorResponse.ThrowTermResolutionEx) Then
                Throw New Exception_TermResolutionError("DotField: Field not found on parent type.")
            End If
            Return fd
        End Function
        Public Sub New(ByVal fidField As Integer, ByVal gidElementType As Integer)
            ' The Integer type id widens to Long when it is stored.
            Load(fidField, gidElementType)
        End Sub
        Public Sub New(ByVal br As BinaryReader)
            ' The read order mirrors WriteToBw; changing one without the other misaligns every
            ' value after it in the stream.
            m_uidElementType = br.ReadInt64
            m_fidField = br.ReadInt32
        End Sub
        Public Sub WriteToBw(ByVal Bw As BinaryWriter)
            Bw.Write(m_uidElementType)
            Bw.Write(m_fidField)
        End Sub
    End Class
End Namespace
