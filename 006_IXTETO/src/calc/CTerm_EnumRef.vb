' Holds a literal reference to one enumeration value, identified by an object-definition uid, an
' original id and an original database id string. The referenced object is looked up through the
' environment's GetEnumRef and kept in m_objCache, which resolution and syntax building both
' reuse. The return type is the object type of that definition. In the binary form the three
' identifiers follow a fixed marker value, and the reading constructor accepts them only when that
' marker is present.
Imports System.Collections.ObjectModel
Imports IXTETO.general
Imports IXTETO.Interfaces
Imports IXTETO.Element
Imports IXTETO.calc
Namespace calc
Public Class CTerm_EnumRef
  Inherits CTerm

  Public Overrides Function DoContainsTermType(ByVal t As Type) As Boolean
    Return False
  End Function

  Public Overrides Function DoContainsSymbol(ByVal sSymbol As String) As Boolean
    Return False
  End Function

  Friend Overrides Sub AssureAbsoluteRefs(ByVal zCreatedImgs As Collection(Of IXTETO.Element.CCreatedImg))
  End Sub

  ''' <summary>
  ''' Two references are the same only when all three identifiers are equal; the cached object plays
  ''' no part.
  ''' </summary>
  Public Overrides Function IsSameAs(ByVal term As CTerm) As Boolean
    If IsType(term, GetType(CTerm_EnumRef)) Then
      Dim tEnumRef As CTerm_EnumRef = term
      Return m_uidObjDef = tEnumRef.m_uidObjDef And _
             m_idOriginal = tEnumRef.m_idOriginal And _
             m_sidOriginalDb = tEnumRef.m_sidOriginalDb
    Else
      Return False
    End If
  End Function

  ''' <summary>
  ''' The copy gets the same identifiers but an empty cache, so it does its own lookup.
  ''' </summary>
  Public Overrides Function DoClone() As CTerm
    Return New CTerm_EnumRef(m_env, m_uidObjDef, m_idOriginal, m_sidOriginalDb)
  End Function

  Friend Sub New(ByVal env As IEnv, ByVal uidObjDef As Int64, ByVal idOrigianl As Int32, ByVal sidOriginalDb As String)
    MyBase.New(env)
    m_uidObjDef = uidObjDef
    m_idOriginal = idOrigianl
    m_sidOriginalDb = sidOriginalDb
  End Sub

  Public Overrides ReadOnly Property p_type() As ETermType
    Get
      Return ETermType.EnumRef
    End Get
  End Property

  Friend Overrides Function DoResolve_try_tr(ByVal val As Object, _
                       ByVal valThis As CResAssist, _
                       ByVal ua As CUpdateArgs, _
          ByRef result As Object, _
          ByVal TransType As ETransType) As ETryOpenResult

    ' Always reports OK; a missing object or one flagged Invallid simply resolves to Nothing.
    Dim Res As ETryOpenResult = ETryOpenResult.OK
    EnsureCache(m_env)
    If Not m_objCache Is Nothing Then
      If Not m_objCache.p_IsFlagSet(EObjFlags.Invallid) Then
        result = m_objCache
      Else
        result = Nothing
      End If
    Else
      result = Nothing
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
  ''' The fields are read only when the marker written by WriteToBw follows the base data; with any
  ''' other marker they keep 0, 0 and "". Field initializers run right after MyBase.New, so the
  ''' declarations below do not overwrite what is read here.
  ''' </summary>
  Friend Sub New(ByVal env As IEnv, ByVal br As System.IO.BinaryReader)
    MyBase.New(env, br)

    Dim iver As Int32 = br.ReadInt32
    If iver = 192348001 Then
      m_uidObjDef = br.ReadInt64
      m_idOriginal = br.ReadInt32
      m_sidOriginalDb = br.ReadString
    End If

  End Sub
  Private m_uidObjDef As Int64 = 0
  Private m_idOriginal As Int32 = 0
  Private m_sidOriginalDb As String = ""

  Public Overrides Sub WriteToBw(ByVal Bw As System.IO.BinaryWriter)
    MyBase.WriteToBw(Bw)
    Bw.Write(192348001)
    Bw.Write(m_uidObjDef)
    Bw.Write(m_idOriginal)
    Bw.Write(m_sidOriginalDb)
  End Sub

  ''' <summary>
  ''' Object found for this reference, filled lazily by EnsureCache.
  ''' </summary>
  Private m_objCache As IObj = Nothing
  ''' <summary>
  ''' Looks up only while the cache is Nothing, so a failed lookup is retried on the next call and a
  ''' successful one is kept for the life of this term. Returns whether an object is now cached.
  ''' </summary>
  Friend Function EnsureCache(ByVal env As IEnv) As Boolean
    If m_objCache Is Nothing Then
      m_objCache = env.GetEnumRef(m_uidObjDef, m_idOriginal, m_sidOriginalDb)
    End If
    Return Not (m_objCache Is Nothing)
  End Function

  ''' <summary>
  ''' Renders as [definition name,instance title]. If the object or its definition cannot be found,
  ''' a fixed message is returned instead.
  ''' </summary>
  Friend Overrides Function DoMakeSyntax(ByVal env As IEnv, ByVal zNamedTerms As Microsoft.VisualBasic.Collection, ByVal ExpType As EExpType) As String
    Dim sRes As String = ""
    If EnsureCache(env) Then
      Dim tObjDef As IObjDef = m_env.GetObjDef(m_uidObjDef, EGhost.No)
      If Not tObjDef Is Nothing Then
        sRes = "[" & tObjDef.p_sName & "," & m_objCache.p_sInstanceTitle & "]"
      End If
    End If
    If sRes = "" Then
      sRes = "Enrecognized enum value."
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
