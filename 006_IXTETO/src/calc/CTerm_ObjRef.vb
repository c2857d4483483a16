' Holds a literal reference to one object instance, identified by its object-definition uid and a
' 64-bit instance id. The low and high 32-bit halves of that id also appear as the two numeric
' parts of the textual address. The reference can be built from explicit ids, from an address
' string, or from binary data in either of two layouts, and it is always written back in the newer
' layout. Resolution fetches the instance from the environment on every call and treats a general
' failure as a reference to nothing, while AssureAbsoluteRefs can redirect the reference to a
' newly created instance.
Imports System.Collections.ObjectModel
Imports IXTETO.general
Imports IXTETO.Interfaces
Imports IXTETO.Element
Imports IXTETO.calc
Namespace calc
Public Class CTerm_ObjRef
  Inherits CTerm

  Public Overrides Function DoContainsSymbol(ByVal sSymbol As String) As Boolean
    Return False
  End Function

  Public Overrides Function DoContainsTermType(ByVal t As Type) As Boolean
    Return False
  End Function

  Friend Overrides Sub AssureAbsoluteRefs(ByVal zCreatedImgs As Collection(Of IXTETO.Element.CCreatedImg))
    ' For each created image whose original type uid and instance ref id equal this reference and
    ' which has an m_eiid, the reference switches to that new type and instance. Later entries are
    ' compared against the already updated values, so a chain of matching images is followed
    ' through.
    For Each im In zCreatedImgs
      If im.m_uidOriginal = m_uidObjDef And _
        im.MakeInstanceRefId = m_idInstance And _
        Not im.m_eiid Is Nothing Then
        m_uidObjDef = im.m_eiid.p_uidEt
        m_idInstance = im.m_eiid.MakeInstanceRefId
      End If
    Next
  End Sub

  ''' <summary>
  ''' Same only when both the type uid and the instance id match.
  ''' </summary>
  Public Overrides Function IsSameAs(ByVal term As CTerm) As Boolean
    If IsType(term, GetType(CTerm_ObjRef)) Then
      Dim tObjRef As CTerm_ObjRef = term
      Return m_uidObjDef = tObjRef.m_uidObjDef And m_idInstance = tObjRef.m_idInstance
    Else
      Return False
    End If
  End Function

  Public Overrides Function DoClone() As CTerm
    Return New CTerm_ObjRef(m_env, m_uidObjDef, m_idInstance)
  End Function

  Friend Sub New(ByVal env As IEnv, ByVal uidObjDef As Int64, ByVal idInstance As Int64)
    MyBase.New(env)
    m_uidObjDef = uidObjDef
    m_idInstance = idInstance
  End Sub

  Public Overrides ReadOnly Property p_type() As ETermType
    Get
      Return ETermType.ObjRef
    End Get
  End Property

  Friend Overrides Function DoResolve_try_tr(ByVal val As Object, _
                       ByVal valThis As CResAssist, _
                       ByVal ua As CUpdateArgs, _
          ByRef result As Object, _
          ByVal TransType As ETransType) As ETryOpenResult

    Dim obj As IObj
    Dim Res As ETryOpenResult = ETryOpenResult.OK
    ' Results other than OK and GeneralFailure are returned unchanged without setting result.
    Res = m_env.GetInstance_try_tr(m_uidObjDef, m_idInstance, obj)
    If Res = ETryOpenResult.GeneralFailure Then
      'resolve to nothing. The object may have been deleted
      Res = ETryOpenResult.OK
      obj = Nothing
    End If
    If Res = ETryOpenResult.OK Then
      result = obj
      ' Marking happens only in a MarkingNonGarbage transaction and only when an instance was
      ' actually found.
      If TransType = ETransType.MarkingNonGarbage Then
        If Not obj Is Nothing Then
          obj.MarkAsNonGarbage(ua)
        End If
      End If
    End If
    Return Res
  End Function

  ''' <summary>
  ''' Fails with an error message when the environment does not know the definition uid; otherwise
  ''' the result is an object type of that definition.
  ''' </summary>
  Friend Overrides Function DoGetReturnType(ByVal dtContext As CDataType, ByRef sError As String) As CDataType
    If m_env.GetObjDef(m_uidObjDef, EGhost.No) Is Nothing Then
      sError = "Literal row reference: Row type does not exist."
      Return Nothing
    Else
      Return New CDataType(EDataType.Obj, m_uidObjDef)
    End If
  End Function


  ''' <summary>
  ''' Splits the address into a definition name and low and high Int32 parts. Each part is widened
  ''' to Int64 before shifting, so iLo = 5 and iHi = 2 give id 5 Or (2 &lt;&lt; 32) = 8589934597. If
  ''' the address cannot be split or the name is unknown, both ids stay 0.
  ''' </summary>
  Friend Sub New(ByVal env As IEnv, ByVal sAddress As String)
    MyBase.New(env)

    Dim iLo As Int32 = 0
    Dim iHi As Int32 = 0
    Dim sObjDef As String
    If BrakeDownObjAddress(sAddress, sObjDef, iLo, iHi) Then
      Dim tObjDef As IObjDef = m_env.GetObjDef(sObjDef)
      If Not tObjDef Is Nothing Then
        Dim i64Lo As Int64 = iLo
        Dim i64Hi As Int64 = iHi
        Me.m_uidObjDef = tObjDef.p_id
        Me.m_idInstance = i64Lo Or (i64Hi << 32)
      End If
    End If
  End Sub

  ''' <summary>
  ''' A leading Int64 of 0 marks the versioned layout, followed by a marker value. The first marker
  ''' carries a trailing address string that is read and dropped, the second carries only the two
  ''' ids, and any other marker leaves the ids at 0. A nonzero leading value is the definition uid
  ''' itself, followed by the instance id.
  ''' </summary>
  Friend Sub New(ByVal env As IEnv, ByVal br As System.IO.BinaryReader)
    MyBase.New(env, br)

    Dim iFirstI64 As Int64 = br.ReadInt64
    If iFirstI64 = 0 Then
      Dim iver As Int32 = br.ReadInt32
      If iver = 199278001 Then
        m_uidObjDef = br.ReadInt64
        m_idInstance = br.ReadInt64
        Dim sAddress As String = br.ReadString
        '---------------------
        'just ignore pevious address here
        '---------------------
      ElseIf iver = 199278002 Then
        m_uidObjDef = br.ReadInt64
        m_idInstance = br.ReadInt64
      End If
    Else
      'old version: 
      'when there was no sInstanceSc, but iFirstI64 was ot 0 to indicate a new version
      m_uidObjDef = iFirstI64
      m_idInstance = br.ReadInt64
    End If

  End Sub
  Private m_uidObjDef As Int64 = 0
  Private m_idInstance As Int64

  ''' <summary>
  ''' Turns the instance id back into address parts, the reverse of the address constructor. The low
  ''' 32 bits and the bits above 32 are each masked with g_i64LoMask and formatted, so id 8589934597
  ''' yields the parts for 5 and 2. The user object root type is rendered as its bare name.
  ''' </summary>
  Friend Overrides Function DoMakeSyntax(ByVal env As IEnv, ByVal zNamedTerms As Microsoft.VisualBasic.Collection, ByVal ExpType As EExpType) As String
    Dim sRes As String = ""
    Dim tObjDef As IObjDef

    tObjDef = m_env.GetObjDef(m_uidObjDef, EGhost.No)

    If m_uidObjDef = IXTETO.Store.k_uidEt_UserObjectRoot Then
      Return tObjDef.p_sName
    End If

    If Not tObjDef Is Nothing Then
      sRes = "[" & CombineElementTypeLoAndHiIntoRefAddress(tObjDef.p_sName, Int32toI5String(CInt(m_idInstance And g_i64LoMask)), Int32toI5String(CInt((m_idInstance >> 32) And g_i64LoMask))) & "]"
    Else
      sRes = "Type definition not found."
    End If
    Return sRes
  End Function

  ''' <summary>
  ''' Valid exactly when a return type can be derived, that is, when the object definition exists.
  ''' </summary>
  Friend Overrides Function Do_IsOkToExecute(ByVal dtContext As CDataType, ByRef sError As String) As Boolean
    GetReturnType(dtContext, sError)
    Return sError = ""
  End Function

  ''' <summary>
  ''' Always writes the newer layout: a 0 Int64 so that readers take the versioned path, then the
  ''' second marker, then the two ids.
  ''' </summary>
  Public Overrides Sub WriteToBw(ByVal Bw As System.IO.BinaryWriter)
    MyBase.WriteToBw(Bw)
    Bw.Write(CLng(0))
    Bw.Write(199278002)
    Bw.Write(m_uidObjDef)
    Bw.Write(m_idInstance)
  End Sub

  ''' <summary>
  ''' The hint names the definition when it is found and falls back to generic wording when it is
  ''' not.
  ''' </summary>
  Friend Overrides Function MakeHint(ByVal HintPart As CTerm.EHintPart, ByVal iHintLevel As Integer, ByVal dtContext As CDataType, env As IEnv) As String
    Dim sHint As String = ""
    Dim tObjDef As IObjDef = m_env.GetObjDef(m_uidObjDef, EGhost.No)
    If Not tObjDef Is Nothing Then
      Select Case HintPart
        Case CTerm.EHintPart.Header
          Return "Ref to " & tObjDef.p_sName
        Case CTerm.EHintPart.FullBody
          Return "Reference to a particular instance of '" & tObjDef.p_sName & "'"
        Case CTerm.EHintPart.BodyPart
          Return "Ref to an instance of '" & tObjDef.p_sName & "'"
      End Select

    Else
      Select Case HintPart
        Case CTerm.EHintPart.Header
          Return "Ref "
        Case CTerm.EHintPart.FullBody
          Return "Reference to a particular instance.ObjRef'"
        Case CTerm.EHintPart.BodyPart
          Return "Ref to an obj instance."
      End Select

    End If
    Return sHint
  End Function

  Public Overrides Function bIsEmpty() As Boolean
    Return False
  End Function
End Class
End Namespace
