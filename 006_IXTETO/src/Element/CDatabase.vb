' Wraps a storage backend as a database that the calculation layer, the session layer and the
' element layer all query. Reads and writes happen inside nested sessions. m_iSessionDepth counts
' the nesting, and only the outermost start and end actually open or close the storage session.
' Connecting opens a read session, loads the System element into m_eSystem and closes the session;
' the enum, instance and type lookups all start from that element and m_DataDictionary.
' Disconnection aborts any open session, tells the storage, raises Event_Disconnected and tears
' down, once per instance. A small tagged binary format stores loose values.
Option Strict Off
Option Explicit On

Imports System.Collections.Generic
Imports System.IO
Imports System.Threading
Imports IXTETO.calc
Imports IXTETO.general
Imports IXTETO.Store
Imports IXTETO.Storage
Imports IXTETO.UI_DataDesign
Imports IXTETO.UI_General
Namespace Element
''' <summary>
''' Implements several interfaces at once, so calculation code, session managers and element code
''' all receive this same object and share its session state.
''' </summary>
Friend Class CDataBase
    Implements IEnv
    Implements IXTETO.general.ISessionManager
    Implements IEiidManager
    Implements IDisconector
    Implements ITearDown


    ''' <summary>
    ''' Raised by OnDataDictionaryChanged_AR, which the data dictionary side calls when types
    ''' change.
    ''' </summary>
    Friend Event Event_DataDictionaryChanged_AR As IXTETO.general.EventType_NoArgs
    ''' <summary>
    ''' Carries the disconnect reason string as the object payload; raised from OnDisconnected
    ''' during Disconnect_WithoutStop.
    ''' </summary>
    Friend Event Event_Disconnected As IXTETO.general.EventType_ObjReturn
    ''' <summary>
    ''' Raised at the end of synchronization. Handlers may set m_sDisconnectableError to force a
    ''' disconnect, or m_sPostSessionMsg to have a message shown.
    ''' </summary>
    Friend Event Event_EndOfSynchronization_AssumeRead As EventType_EndOfSynchronization


    ''' <summary>
    ''' Optional owner consulted by AreCustomerConditionsStillAcceptable; Nothing means conditions
    ''' are always accepted.
    ''' </summary>
    Private m_DbCustomer As IDbCustomer
    ''' <summary>
    ''' Nesting counter shared by read and write sessions: 0 means no session; the storage session
    ''' is opened when it goes from 0 to 1 and closed when it returns to 0.
    ''' </summary>
    Private m_iSessionDepth As Integer = 0
    ''' <summary>
    ''' Shared empty element id created against this database; dropped in TearDown.
    ''' </summary>
    Friend m_eiidEmpty As CEIID = New CEIID(Me)
    Friend m_iNextSessionID As Integer = 1
    Friend m_iNextContextKey As Integer = 1
    Friend m_iNextLocaElementID As Integer = -1
    Friend m_elementmanager As CEiidManager
    ''' <summary>
    ''' Declared WithEvents so dictionary events can be handled here; it is created in the
    ''' constructor and set to Nothing by TearDown.
    ''' </summary>
    Friend WithEvents m_DataDictionary As CDataDictionary
    ''' <summary>
    ''' At most one of m_writesession and m_readsession is meant to be non-Nothing; each start
    ''' routine asserts the other is absent.
    ''' </summary>
    Friend m_writesession As CSession
    Friend m_readsession As CSession
    ''' <summary>
    ''' Root System element. Everything reachable (user object root, DataBaseInfo, the tree to
    ''' commit or garbage collect) is found through it, and p_bIsConnected depends on it being set.
    ''' </summary>
    Friend m_eSystem As CElement
    ''' <summary>
    ''' True between opening the outermost session and closing it; asserted by nested read starts
    ''' and by EndReadSession_att.
    ''' </summary>
    Friend m_bInSession As Boolean = False
    ''' <summary>
    ''' Internal outcome of disk-touching steps. DisconnectableError is turned into a real
    ''' Disconnect by the end-session routines and then reported as Disconnected.
    ''' </summary>
    Enum EDiskAccessResult
        OK
        Disconnected
        DisconnectableError
        RecoverableError
    End Enum

    Enum EWithVerify
        Yes
        No
    End Enum
    Enum EWithValidation
        Yes
        No
    End Enum
    ''' <summary>
    ''' Dynamic object-definition ids are handed out downward from here, so they stay negative and
    ''' apart from the positive uids used for stored types.
    ''' </summary>
    Private m_iNextFreeDinamicObjDefId As Int64 = -10000
    ''' <summary>
    ''' Set only while Disconnect_WithoutStop runs, so a re-entrant disconnect request on the same
    ''' thread does nothing.
    ''' </summary>
    Private m_bDisconecting As Boolean = False
    Private m_sTag_Hint As String


    Friend Event Event_SessionAction As EventType_SessionAction
    Friend Event Event_QueryUserForObjectRefAddress As EventType_QueryUserForObjectRefAddress


    ''' <summary>
    ''' Backend that creates sessions and performs design changes; its disconnect events are handled
    ''' below. DoTearDown or TearDown setting it to Nothing makes p_bIsConnected False.
    ''' </summary>
    Protected WithEvents m_Storage As CStorage
    ''' <summary>
    ''' Resolve-cycle id handed to update arguments; AdvanceIdCycle replaces it with a fresh id from
    ''' modCalc at the end of each outer session.
    ''' </summary>
    Private m_idCycle As Integer = 2
    Private m_iNextSessionNumber As Integer = 0
    Private m_bDisconnected As Boolean = False
    ''' <summary>
    ''' Serializes disconnection; the flags checked under it make the whole disconnect run at most
    ''' once per instance.
    ''' </summary>
    Private m_mutexDisonnecting As Mutex = New Mutex
    ''' <summary>
    ''' Single environment property exposed to calculations; it is built by SetTablesElement and
    ''' cleared when withdrawn from storage.
    ''' </summary>
    Private m_WholeProp_Home As CPropDef_ObjRef = Nothing
    Private m_eiidTables As CEIID = Nothing
    ''' <summary>
    ''' Must be called before calculations can resolve the Tables environment property. It builds
    ''' the property definition with id 4, which is the id ENV_GetEnvValue_try answers for, and
    ''' remembers the target element id that the value will return.
    ''' </summary>
    Public Sub SetTablesElement(eiidTables As CEIID)
        m_WholeProp_Home = New CPropDef_ObjRef(4, "Tables", eiidTables.p_et, _
            5, "The 'home' row at the root of the database.",
            CType(1026, EPropDefFlags))
        m_eiidTables = eiidTables
    End Sub
    ''' <summary>
    ''' Returns a new collection on each call, holding the Tables property when SetTablesElement has
    ''' run and nothing otherwise.
    ''' </summary>
    Public Function p_zEnvProps() As Collection Implements IEnv.p_zEnvProps
        Dim zcEnvProps As New Collection
        If Not m_WholeProp_Home Is Nothing Then
            zcEnvProps.Add(m_WholeProp_Home)
        End If
        Return zcEnvProps
    End Function
    Function ENV_p_EnumType(ByVal sName As String) As CEnumTypeDefId Implements IXTETO.calc.IEnv.p_EnumType
        Return p_EnumType(sName)
    End Function

    ''' <summary>
    ''' Lookup by numeric id; only the Tables property can match, so any other id returns Nothing.
    ''' </summary>
    Friend Function ENV_GetEnvProp(ByVal pidEnvProp As Integer) As IPropDef Implements IEnv.GetEnvProp
        If Not m_WholeProp_Home Is Nothing AndAlso m_WholeProp_Home.p_id = pidEnvProp Then
            Return m_WholeProp_Home
        End If
        Return Nothing
    End Function

    Public Function ENV_GetEnumRef(uidObjDef As Long, ByVal idOriginal As Integer, ByVal sidOriginalDb As String) As IObj Implements IXTETO.calc.IEnv.GetEnumRef
        Return GetEnumRef(uidObjDef, idOriginal, sidOriginalDb)
    End Function
    ''' <summary>
    ''' Handlers of Event_QueryUserForObjectRefAddress supply the address through the event args. An
    ''' empty or unset address (VB treats Nothing as equal to "") returns Nothing, meaning no choice
    ''' was made.
    ''' </summary>
    Public Function QueryUserForObjectRefAddress(ByVal formModalParent As System.Windows.Forms.Form) As String Implements IEnv.QueryUserForObjectRefAddress
        Dim e As New CEventArgs_QueryUserForObjectRefAddress(formModalParent)
        RaiseEvent Event_QueryUserForObjectRefAddress(Me, e)
        If Not e.m_sAddress = "" Then
            Return e.m_sAddress
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Resolves a calculation object reference by type uid and packed instance id. An unknown
    ''' address gives GeneralFailure, and NoReadableSession passes back so callers can retry inside
    ''' a session. Any other load failure throws Exception_TermResolutionError. objRet is set only
    ''' when the result is OK.
    ''' </summary>
    Friend Function ENV_GetInstance_try_tr(ByVal uidObjDef As Long, ByVal idInstance As Long, ByRef objRet As IXTETO.calc.IObj) As IXTETO.general.ETryOpenResult Implements IXTETO.calc.IEnv.GetInstance_try_tr
        Dim eiid As CEIID
        Dim tor As IXTETO.general.ETryOpenResult = IXTETO.general.ETryOpenResult.OK

        eiid = InstanceAddressToEiid(uidObjDef, idInstance)
        If eiid Is Nothing Then
            tor = IXTETO.general.ETryOpenResult.GeneralFailure
            objRet = Nothing
        End If
        If tor = IXTETO.general.ETryOpenResult.OK Then
            ' Loads the element into memory if needed; the no-readable-session case is tolerated
            ' here so that Val-style callers can open a session and retry.
            tor = eiid.EnsureOccupied_try(Nothing, Nothing)
            If (tor <> IXTETO.general.ETryOpenResult.OK) And (tor <> IXTETO.general.ETryOpenResult.NoReadableSession) Then
                Throw New IXTETO.calc.Exception_TermResolutionError("Obj ref to an instance of '" & eiid.p_et.p_sName & " ' can not be loaded into memory.")
            End If
        End If
        If tor = IXTETO.general.ETryOpenResult.OK Then
            objRet = eiid
        End If

        Return tor
    End Function
    ''' <summary>
    ''' Finds the enumeration collection by element type name and then the child with the given key.
    ''' It reports the enum's original database id and original id through the ByRef arguments. A
    ''' missing or closed collection, or an unknown key, gives GeneralFailure and leaves the outputs
    ''' untouched.
    ''' </summary>
    Public Function GetEnumRefFromEnumKey_try_tr(sObjDef As String, sKey As String, ByRef idOriginal As Integer, ByRef sidDbOriginal As String) As IXTETO.general.ETryOpenResult Implements IEnv.GetEnumRefFromEnumKey_try_tr
        Dim f As CField
        f = GetEnumFieldFromName(sObjDef)
        If Not f Is Nothing AndAlso f.p_bIsOpen Then
            Dim e As CElement
            e = f.p_ChildElement_Unsafe(sKey)
            If Not e Is Nothing Then
                CStore.GetEnumIdsFromEiid(e, sidDbOriginal, idOriginal)
                Return IXTETO.general.ETryOpenResult.OK
            End If
        End If
        Return IXTETO.general.ETryOpenResult.GeneralFailure
    End Function
    ''' <summary>
    ''' Like the key lookup above but returns the element's calculation address. It does not require
    ''' the collection to be open, because it uses GetChild instead of the unsafe child accessor.
    ''' </summary>
    Public Function GetRefAddressFromEnumKey_try_tr(sObjDef As String, sKey As String, ByRef sRefAddress As String) As IXTETO.general.ETryOpenResult Implements IEnv.GetRefAddressFromEnumKey_try_tr
        Dim f As CField
        f = GetEnumFieldFromName(sObjDef)
        If Not f Is Nothing Then
            Dim e As CElement = f.GetChild(sKey)
            If Not e Is Nothing Then
                sRefAddress = e.p_Eiid.p_sCalcAddress
                Return IXTETO.general.ETryOpenResult.OK
            End If
        End If
        Return IXTETO.general.ETryOpenResult.GeneralFailure
    End Function

    ''' <summary>
    ''' Normalizes the label with DeSpaceAndReCaseString and lowercases it, then compares it to the
    ''' lowercased reserved names. If nothing matches, control falls off the end and the function
    ''' returns False, the Boolean default.
    ''' </summary>
    Public Function IsReservedWord(sLabel As String) As Boolean Implements IEnv.IsReservedWord
        sLabel = IXTETO.general.modGeneral.DeSpaceAndReCaseString(sLabel, IXTETO.general.modGeneral.ECaseChange.FirstUpperRestLower).ToLower
        If sLabel = "Context".ToLower Then
            Return True
        End If
        If sLabel = "ParentPage".ToLower Then
            Return True
        End If
        If sLabel = "ParentList".ToLower Then
            Return True
        End If
        If sLabel = "ParentGrid".ToLower Then
            Return True
        End If
        If sLabel = "Row".ToLower Then
            Return True
        End If
        If sLabel = "Summaries".ToLower Then
            Return True
        End If
        If sLabel = "Id".ToLower Then
            Return True
        End If
        If sLabel = "ParentList".ToLower Then
            Return True
        End If
        If sLabel = "RowIndex".ToLower Then
            Return True
        End If
        If sLabel = "Tables".ToLower Then
            Return True
        End If
    End Function

    ''' <summary>
    ''' Instance form used by IEnv; passes this database so element ids in the stream can be
    ''' resolved.
    ''' </summary>
    Public Function BrGetValue(br As BinaryReader) As Object Implements IEnv.BrGetValue
        Return BrGetValue(Me, br)
    End Function
    Public Sub ENV_BwPutValue(bw As System.IO.BinaryWriter, value As Object) Implements IXTETO.calc.IEnv.BwPutValue
        BwPutValue(bw, value)
    End Sub
    ''' <summary>
    ''' Gives calculation code a block of fresh dynamic object-definition ids; see
    ''' GetNextFreeDinamicObjDefIdGroup for the numbering.
    ''' </summary>
    Public Function ENV_GetNextFreeDinamicObjDefIdGroup(Optional iGroupSize As Integer = 1) As Long Implements IXTETO.calc.IEnv.GetNextFreeDinamicObjDefIdGroup
        Return GetNextFreeDinamicObjDefIdGroup(iGroupSize)
    End Function
    ''' <summary>
    ''' With Ghost = Yes the ghost definition of the found type is returned instead; an unknown id
    ''' stays Nothing either way.
    ''' </summary>
    Friend Function ENV_GetObjDef(ByVal id As Long, Optional ByVal Ghost As EGhost = EGhost.No) As IObjDef Implements IXTETO.calc.IEnv.GetObjDef
        Dim od As IObjDef = GetObjDef(id)
        If (Not od Is Nothing) And Ghost = EGhost.Yes Then
            od = od.p_odGhost
        End If
        Return od
    End Function

    Friend Function ENV_GetObjDef(ByVal sName As String) As IObjDef Implements IXTETO.calc.IEnv.GetObjDef
        Return GetObjDef(sName)
    End Function


    Public Function p_EnumTypes() As Collection Implements IEnv.p_EnumTypes
        Return m_DataDictionary.p_zEnumTypes
    End Function

    Public Function ENV_p_EnumType(ByVal uid As Long) As IXTETO.calc.CEnumTypeDefId Implements IXTETO.calc.IEnv.p_EnumType
        Return p_EnumType(uid)
    End Function

    ''' <summary>
    ''' Only pid 4, the Tables property id set in SetTablesElement, yields a value, and only when
    ''' the Tables element is loaded. Otherwise the result is Disconnected, and any other pid gives
    ''' GeneralFailure with result untouched.
    ''' </summary>
    Friend Function ENV_GetEnvValue_try(ua As CUpdateArgs, pid As Integer, ByRef result As Object) As ETryOpenResult Implements IEnv.GetGetEnvValue_try
        Dim tr As ETryOpenResult = ETryOpenResult.GeneralFailure
        Select Case pid
            Case 4
                If IsEiidOccupied(Me.m_eiidTables) Then
                    result = Me.m_eiidTables
                    tr = ETryOpenResult.OK
                Else
                    tr = ETryOpenResult.Disconnected
                End If
        End Select
        Return tr
    End Function
    Friend Function ENV_GetEnvProp(sEnvProp As String) As IPropDef Implements IEnv.GetEnvProp
        If Not m_WholeProp_Home Is Nothing AndAlso
                String.Compare(m_WholeProp_Home.p_sName, sEnvProp, True) = 0 Then
            Return m_WholeProp_Home
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Follows the System element's user-object-root field to the referenced element id; Nothing
    ''' before connection or when the field is absent.
    ''' </summary>
    Friend ReadOnly Property p_eiidUserObjectRoot As CEIID
        Get
            If Not m_eSystem Is Nothing AndAlso Not m_eSystem.p_field(k_sField_System_UserObjectRoot) Is Nothing Then
                Return m_eSystem.p_field(k_sField_System_UserObjectRoot).p_eiidRef
            End If
            Return Nothing
        End Get
    End Property
    ''' <summary>
    ''' Returns the loaded element behind the user object root, or Nothing if the id is missing or
    ''' not loaded.
    ''' </summary>
    Friend ReadOnly Property p_eUserObjectRoot As CElement
        Get
            Dim eiid As CEIID = Me.p_eiidUserObjectRoot
            If Not eiid Is Nothing Then Return eiid.p_e
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Unpacks a 64-bit instance address: the low half, masked with g_i64LoMask, is the unique id,
    ''' and the half shifted down by 32 is the local element id. The type asks not to create a
    ''' missing entry. An unknown type uid falls through and returns Nothing.
    ''' </summary>
    Function InstanceAddressToEiid(uidElementType As Long, idInstance As Long) As CEIID
        Dim et As CElementType = GetElememtType(uidElementType)
        If Not et Is Nothing Then
            Dim iLocaElementID As Integer
            Dim idUnique As Integer
            idUnique = CInt(idInstance And g_i64LoMask)
            iLocaElementID = CInt((idInstance >> 32) And g_i64LoMask)
            Return et.GetEIID(iLocaElementID, idUnique, CElementType.EIfNone.ReturnNothing)
        End If

    End Function


    ''' <summary>
    ''' Scans the loaded user root's fields for a composite reference collection whose referenced
    ''' type has this uid and is tagged "Enumeration". It returns the first match or Nothing, and it
    ''' also returns Nothing (the implicit default) when the root is not loaded.
    ''' </summary>
    Friend Function GetEnumField(uidEt As Long) As CField
        Dim eiidUserRoot As CEIID = GetUserObjectRoot()
        If IsEiidOccupied(eiidUserRoot) Then
            Dim kvp As KeyValuePair(Of Integer, CField)

            For Each kvp In eiidUserRoot.p_e.m_zFields
                If (kvp.Value.p_dt = EDataType.CompRefCol) AndAlso _
                        (uidEt = kvp.Value.m_pd.m_uidRefElementType) Then
                    Dim et As CElementType
                    et = Me.m_DataDictionary.GetElementType(kvp.Value.m_pd.m_uidRefElementType)
                    If Not et Is Nothing Then
                        If et.IsTag("Enumeration") Then
                            Return kvp.Value
                        End If
                    End If
                End If
            Next
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Matches enum members by where they came from: the first element in the collection whose
    ''' InitialDb string and InitialId value equal the arguments wins. A missing or closed
    ''' collection returns Nothing.
    ''' </summary>
    Friend Function GetEnumRef(uidObjDef As Long, ByVal idOriginal As Integer, ByVal sidOriginalDb As String) As CEIID
        Dim f As CField = GetEnumField(uidObjDef)
        If Not f Is Nothing AndAlso f.p_bIsOpen Then
            Dim ei As CEIID
            For Each ei In f.m_zeiidAparantList
                If (ei.p_e.p_fval_str("InitialDb") = sidOriginalDb) AndAlso _
                        (ei.p_e.p_fval_int64("InitialId") = idOriginal) Then
                    Return ei
                End If
            Next

        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Same lookup as p_eiidUserObjectRoot; it returns the element id without checking that the
    ''' element is loaded.
    ''' </summary>
    Public Function GetUserObjectRoot() As CEIID
        If Not m_eSystem Is Nothing AndAlso Not m_eSystem Is Nothing AndAlso Not m_eSystem.p_field(k_sField_System_UserObjectRoot) Is Nothing Then
            Return m_eSystem.p_field(k_sField_System_UserObjectRoot).p_eiidRef
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Name-based twin of GetEnumField. It compares the type name case-insensitively against the
    ''' field's apparent reference type, then requires the "Enumeration" tag on the referenced type.
    ''' </summary>
    Friend Function GetEnumFieldFromName(ByVal sEtName As String) As CField
        Dim eiidUserRoot As CEIID = GetUserObjectRoot()
        If IsEiidOccupied(eiidUserRoot) Then
            Dim kvp As KeyValuePair(Of Integer, CField)
            For Each kvp In eiidUserRoot.p_e.m_zFields
                If (kvp.Value.p_dt = EDataType.CompRefCol) AndAlso _
                        (Not kvp.Value.m_pd.p_etAparantRefType Is Nothing AndAlso _
                        sEtName.ToLower = kvp.Value.m_pd.p_etAparantRefType.p_sName.ToLower) Then
                    Dim et As CElementType
                    et = Me.m_DataDictionary.GetElementType(kvp.Value.m_pd.m_uidRefElementType)
                    If Not et Is Nothing Then
                        If et.IsTag("Enumeration") Then
                            Return kvp.Value
                        End If
                    End If
                End If
            Next
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns the PseudoGid string of the DataBaseInfo element when connected, and "" otherwise or
    ''' when that element is not loaded.
    ''' </summary>
    Public ReadOnly Property p_sIdentifier() As String
        Get
            Dim sIdentifier As String = ""
            If p_bIsConnected Then
                Dim et As CElement
                et = m_eSystem.p_field("DataBaseInfo").p_eiidRef.p_e
                If Not et Is Nothing Then
                    sIdentifier = et.p_fval_str("PseudoGid")
                End If
            End If
            Return sIdentifier
        End Get
    End Property

    Public Property p_Customer() As IDbCustomer
        Get
            Return m_DbCustomer
        End Get
        Set(ByVal value As IDbCustomer)
            m_DbCustomer = value

        End Set
    End Property
    ''' <summary>
    ''' Lets the owning customer veto continued use; with no customer the answer is True.
    ''' </summary>
    Public Function AreCustomerConditionsStillAcceptable() As Boolean
        Dim bOK As Boolean = True
        If Not m_DbCustomer Is Nothing Then
            bOK = m_DbCustomer.AreConditionsStillAcceptable()
        End If
        Return bOK
    End Function

    ''' <summary>
    ''' Drops every in-memory structure: the element manager and dictionary are torn down before
    ''' release, and the sessions, System element and storage are just dereferenced. Afterward
    ''' p_bIsConnected is False and most members cannot be used.
    ''' </summary>
    Public Sub TearDown()
        m_eiidEmpty = Nothing

        If Not m_elementmanager Is Nothing Then
            m_elementmanager.TearDown()
            m_elementmanager = Nothing
        End If
        If Not m_DataDictionary Is Nothing Then
            m_DataDictionary.TearDown()
            m_DataDictionary = Nothing
        End If
        m_writesession = Nothing
        m_readsession = Nothing

        Me.m_eSystem = Nothing
        Me.m_Storage = Nothing

    End Sub

    ''' <summary>
    ''' Storage path, or "" once the storage has been released.
    ''' </summary>
    Public ReadOnly Property m_sPathSystem() As String
        Get
            If Not m_Storage Is Nothing Then
                Return m_Storage.p_sPath
            Else
                Return ""
            End If
        End Get
    End Property
    ''' <summary>
    ''' Storage name. StartReadSession_att treats "" as not connected, and StartWriteSession asserts
    ''' it is non-empty.
    ''' </summary>
    Public ReadOnly Property m_sName() As String
        Get
            If Not m_Storage Is Nothing Then
                Return m_Storage.m_sName
            Else
                Return ""
            End If
        End Get
    End Property

    Friend ReadOnly Property p_etMetRef() As CElementType
        Get
            Return m_DataDictionary.GetElementType(k_uidEt_Ref)
        End Get
    End Property
    ''' <summary>
    ''' Plain incrementing counter; the first number handed out is 1.
    ''' </summary>
    Friend Function GetNextSessionNumber() As Integer
        m_iNextSessionNumber += 1
        Return m_iNextSessionNumber
    End Function
    Friend Sub OnSessionAction(e As CEventArgs_SessionAction)
        RaiseEvent Event_SessionAction(Me, e)
    End Sub
    ''' <summary>
    ''' Reuses the open session's change id so that all work in one session shares it. Without an
    ''' open session, or if the session's id is negative, a fresh id comes from MakeNextChangeId.
    ''' </summary>
    Friend Function GetNextChangeId() As Integer
        Dim iChangeId As Integer = -1
        Dim s As CSession = p_ReadbleSession
        If Not s Is Nothing AndAlso s.p_bIsOpen Then iChangeId = s.p_iChangeId
        If iChangeId < 0 Then
            iChangeId = MakeNextChangeId()
        End If
        Return iChangeId
    End Function
    ''' <summary>
    ''' Opens a read session only to flag it for a full recalculation and refresh on exit; that work
    ''' runs when EndReadSession_att closes the outermost session. The result is True only if both
    ''' the start and the end succeed.
    ''' </summary>
    Friend Function RecalcRefreshFromDisk_val() As Boolean
        Dim tr As ETryOpenResult = ETryOpenResult.OK
        Dim iSessionDepth As Integer

        iSessionDepth = StartReadSession_att()
        If iSessionDepth >= 0 Then
            p_ReadbleSession.EnsureFullRecalcRefreshAtExit()
            If Not EndReadSession_att(iSessionDepth) Then
                tr = IXTETO.general.ETryOpenResult.GeneralFailure
            End If
        Else
            tr = IXTETO.general.ETryOpenResult.GeneralFailure
        End If
        Return (tr = IXTETO.general.ETryOpenResult.OK)
    End Function

    Friend Sub OnDataDictionaryChanged_AR()
        RaiseEvent Event_DataDictionaryChanged_AR(Me, New EventArgs)

    End Sub
    Friend Property p_sTag_Hint() As String
        Get
            Return m_sTag_Hint
        End Get
        Set(ByVal value As String)
            m_sTag_Hint = value
        End Set
    End Property

    Friend ReadOnly Property p_bIsDisconnecting() As Boolean
        Get
            Return m_bDisconecting
        End Get
    End Property

    ''' <summary>
    ''' Reserves iGroupSize ids counting down and returns the first one. From the initial -10000, a
    ''' group of 3 returns -10000, and the next request starts at -10003.
    ''' </summary>
    Public Function GetNextFreeDinamicObjDefIdGroup(Optional iGroupSize As Integer = 1) As Long
        gAssert(iGroupSize > 0)
        Dim u As Long = m_iNextFreeDinamicObjDefId
        m_iNextFreeDinamicObjDefId -= iGroupSize
        Return u
    End Function

    ''' <summary>
    ''' Object definitions are element types from the dictionary; Nothing when the uid is unknown.
    ''' </summary>
    Friend Function GetObjDef(ByVal uid As Long) As IObjDef

        Return m_DataDictionary.GetElementType(uid)

    End Function

    Friend Function GetObjDef(ByVal sName As String) As IObjDef

        Return m_DataDictionary.GetElementType(sName)

    End Function
    Friend Function p_EnumType(ByVal uid As Long) As CEnumTypeDefId
        Return m_DataDictionary.p_EnumType(uid)
    End Function
    Friend Function p_EnumType(ByVal sName As String) As CEnumTypeDefId
        Return m_DataDictionary.p_EnumType(sName)
    End Function
    ''' <summary>
    ''' Reads one value written by BwPutValue: first a type-name string, then the payload for that
    ''' type. Dates and durations travel as text and are parsed back with CDate and TimeSpan.Parse.
    ''' Element ids need a database to resolve; without one the text "Nothing" is returned. An
    ''' unrecognized tag returns the string "nothing".
    ''' </summary>
    Public Shared Function BrGetValue(ByVal db As CDataBase, ByVal br As BinaryReader) As Object

        Dim sType As String = br.ReadString
        Dim sDateTime, sDuration As String
        Dim ldbVersion As Int32
        Dim luidEnum As Long
        Select Case sType

            Case k_sType_Boolean
                Return br.ReadBoolean

            Case k_sType_Date
                sDateTime = br.ReadString
                Return CDate(sDateTime)
            Case k_sType_Duration
                sDuration = br.ReadString
                Return TimeSpan.Parse(sDuration)

            Case k_sType_Int32
                Return br.ReadInt32

            Case k_sType_Int64
                Return br.ReadInt64

            Case k_sType_Double
                Return br.ReadDouble

            Case k_sType_String
                Return br.ReadString

            Case k_sType_Enum
                ' An enum is read as a 64-bit uid followed by a 32-bit number, in that order.
                luidEnum = br.ReadInt64
                ldbVersion = br.ReadInt32
                Dim e As calc.CEnum
                e = New calc.CEnum(luidEnum, ldbVersion)
                Return e

            Case k_sType_CEiid
                If Not db Is Nothing Then
                    Return CEIID.ReadEiidFromBr(db, br)
                Else
                    Return "Nothing"
                End If
            Case "Nothing"
                Return Nothing
            Case Else
                Return "nothing"
        End Select
    End Function
    ''' <summary>
    ''' Writes the runtime type's short name as a tag and then the payload. The k_sType_ constants
    ''' therefore have to equal .NET type names for a value to be written as anything but a bare
    ''' tag. A Nothing value writes only the tag "Nothing", which BrGetValue reads back as Nothing.
    ''' </summary>
    Public Shared Sub BwPutValue(bw As System.IO.BinaryWriter, value As Object)
        Dim sType As String = ""
        If value Is Nothing Then
            sType = "Nothing"
        Else
            sType = value.GetType.Name
        End If
        bw.Write(sType)
        Select Case sType

            Case k_sType_Boolean
                Dim b As Boolean
                b = CBool(value)
                bw.Write(b)

            Case k_sType_Date, _
                    k_sType_Duration, _
                    k_sType_Enum, _
                    k_sType_Int32, _
                    k_sType_Int64, _
                    k_sType_Double, _
                    k_sType_String
                Dim en As CEnum
                Select Case sType
                    Case k_sType_Date
                        ' CStr renders the date in the current culture, and BrGetValue parses it
                        ' back with CDate.
                        Dim dt As String = CStr(value)
                        bw.Write(dt)

                    Case k_sType_Duration
                        Dim du As String = value.ToString
                        bw.Write(du)

                    Case k_sType_Int32
                        Dim i As Int32
                        i = CInt(value)
                        bw.Write(i)

                    Case k_sType_Int64
                        Dim i As Int64
                        i = CLng(value)
                        bw.Write(i)

                    Case k_sType_Double
                        Dim s As Double
                        s = CDbl(value)
                        bw.Write(s)

                    Case k_sType_String
                        Dim s As String
                        s = CStr(value)
                        bw.Write(s)

                    Case k_sType_Enum
                        en = CType(value, CEnum)
                        ' Writes the enum's uid and then its m_nValue field, so the two halves
                        ' must keep this order for the reader.
                        bw.Write(en.m_uidEnum)
                        bw.Write(en.m_nValue)

                End Select

            Case k_sType_CEiid
                Dim eiid As CEIID
                eiid = CType(value, CEIID)
                ' Element ids serialize themselves; BrGetValue reads them back through
                ' CEIID.ReadEiidFromBr.
                eiid.WriteToBw(bw)
            Case "nothing"

        End Select
    End Sub
    ''' <summary>
    ''' Only an open write session counts; a closed or missing one gives Nothing.
    ''' </summary>
    Friend ReadOnly Property p_WriteableSession() As CSession
        Get
            If Not m_writesession Is Nothing AndAlso m_writesession.p_bIsOpen Then
                Return m_writesession
            End If
            Return Nothing
        End Get
    End Property

    Friend ReadOnly Property p_WriteableSessionIterface() As IWritableSession
        Get
            Dim s As CSession = p_WriteableSession
            If Not s Is Nothing Then
                Return CType(s, IWritableSession)
            End If
            Return Nothing
        End Get
    End Property
    ''' <summary>
    ''' The write session takes precedence. If a write session object exists but is closed, the
    ''' result is Nothing even when a read session exists; otherwise an open read session is
    ''' returned.
    ''' </summary>
    Friend ReadOnly Property p_ReadbleSession() As CSession
        Get
            If Not m_writesession Is Nothing Then
                If m_writesession.p_bIsOpen Then
                    Return m_writesession
                Else
                    Return Nothing
                End If
            ElseIf Not m_readsession Is Nothing Then
                If m_readsession.p_bIsOpen Then
                    Return m_readsession
                Else
                    Return Nothing
                End If
            End If

            Return Nothing
        End Get
    End Property
    ''' <summary>
    ''' -1 signals that there is no dictionary, for example after TearDown.
    ''' </summary>
    Friend ReadOnly Property p_iDataDictionaryVersion() As Integer
        Get
            If Not m_DataDictionary Is Nothing Then
                Return m_DataDictionary.p_iVersion
            End If
            Return -1
        End Get
    End Property

    ''' <summary>
    ''' Raises the end-of-synchronization event. A handler's disconnectable error wins and changes
    ''' the result. A post-session message is passed back through sError while the result stays OK,
    ''' and EndWriteSession then shows it in a message box.
    ''' </summary>
    Private Function Event_Synchronized_AssumeRead(sd As CSessionEventDesc, ByRef sError As String, zUpdateTags As Collection) As EDiskAccessResult
        Dim tr As EDiskAccessResult = EDiskAccessResult.OK
        Dim e As IXTETO.general.CEventArgs_EndOfSynchronization
        e = New IXTETO.general.CEventArgs_EndOfSynchronization(sd, ERecalculateInstruction.No_OverridingUserPolicy, zUpdateTags)
        OnEndOfSynchronization_AssumeRead(e)
        If e.m_sDisconnectableError <> "" Then
            tr = EDiskAccessResult.DisconnectableError
            sError = e.m_sDisconnectableError
        ElseIf e.m_sPostSessionMsg <> "" Then
            sError = e.m_sPostSessionMsg
        End If
        Return tr
    End Function
    ''' <summary>
    ''' Overridable hook, so a derived database can intercept synchronization before the event is
    ''' raised.
    ''' </summary>
    Protected Overridable Sub OnEndOfSynchronization_AssumeRead(e As CEventArgs_EndOfSynchronization)
        RaiseEvent Event_EndOfSynchronization_AssumeRead(Me, e)
    End Sub

    Friend Function MakeNewType(ByVal sName As String, Optional ByVal uid As Long = 0) As CElementType
        Return m_DataDictionary.AddNewElementType(sName, uid)
    End Function

    ''' <summary>
    ''' The named element type must already exist; the new property definition from the type is
    ''' returned.
    ''' </summary>
    Friend Function AddPropertyToNodEDataType(ByVal sElementType As String, ByVal fielddesc As CFieldDesc) As CFieldDef
        Dim et As CElementType = m_DataDictionary.GetElementType(sElementType)
        Return et.AddProperty(fielddesc)
    End Function
    Friend Sub AddNullTagToElementType(ByVal sElementType As String, sNullTag As String)
        Dim et As CElementType = m_DataDictionary.GetElementType(sElementType)
        et.AddNullTag(sNullTag)

    End Sub
    ''' <summary>
    ''' The field is asserted to exist on the named type before the null tag is added.
    ''' </summary>
    Friend Sub AddNullTagToElementTypeField(ByVal sElementType As String, sField As String, sNullTag As String)
        Dim et As CElementType = m_DataDictionary.GetElementType(sElementType)
        Dim fd As CFieldDef
        fd = et.p_FieldDef(sField)
        gAssert(Not fd Is Nothing)
        fd.AddNullTag(sNullTag)

    End Sub
    ''' <summary>
    ''' Creates the element manager. The constructor calls this first so that element-id resolution
    ''' works before the dictionary exists.
    ''' </summary>
    Public Sub NullInit()
        m_elementmanager = New CEiidManager(Me)

    End Sub
    ''' <summary>
    ''' Runs a tryer lazily. It executes directly first, and only on NoReadableSession opens a read
    ''' session, calls the tryer's default member to update, then executes again. A failed update
    ''' gives Invallid, and failing to close the session overrides the result with Disconnected.
    ''' </summary>
    Friend Function Val(v As ITryer) As IXTETO.general.EOpenResult
        Dim tr As ETryOpenResult
        Dim iSessionDepth As Integer
        Dim bUpdateSuccessfull As Boolean
        tr = v.Execute_try(Me)
        If tr = IXTETO.general.ETryOpenResult.NoReadableSession Then
            iSessionDepth = StartReadSessionNow()
            tr = IXTETO.general.modSession.idSessionToTor(iSessionDepth)
            If tr = ETryOpenResult.OK Then
                bUpdateSuccessfull = v(Me)
                If bUpdateSuccessfull Then
                    tr = v.Execute_try(Me)
                Else
                    tr = IXTETO.general.ETryOpenResult.Invallid
                End If
                If Not EndReadSession_att(iSessionDepth) Then
                    tr = IXTETO.general.ETryOpenResult.Disconnected
                End If
            End If
        End If
        Return modGeneral.TorToEor(tr)

    End Function
    ''' <summary>
    ''' Connects by opening a read session, loading or creating the System element id (0, 0), and
    ''' closing the session. The tr = OK test always succeeds because tr is initialized to OK, so
    ''' the read session is always attempted. sError is only written on failure.
    ''' </summary>
    Public Overridable Function ConnectToInfrastructure(ByRef sError As String) As IXTETO.general.EOpenResult

        Dim tr As IXTETO.general.EOpenResult = IXTETO.general.EOpenResult.OK
        Dim iSessionDepth As Integer = 0
        If tr = IXTETO.general.EOpenResult.OK Then
            iSessionDepth = StartReadSessionNow()
            tr = IXTETO.general.modSession.idSessionToEor(iSessionDepth)
        Else
            sError = "There was a problem connecting to the database."
        End If

        If tr = IXTETO.general.EOpenResult.OK Then
            'open the systeme element
            Dim et As CElementType
            et = m_DataDictionary.GetElementType("System")
            If Not et Is Nothing Then
                Dim eiidSystem As CEIID
                Dim trsystem As IXTETO.general.ETryOpenResult
                ' The System element is always addressed as local id 0, unique id 0. Create makes
                ' the id entry if it does not yet exist in memory.
                eiidSystem = et.GetEIID(0, 0, CElementType.EIfNone.Create)
                trsystem = eiidSystem.EnsureOccupied_try(Nothing, Nothing)
                tr = modGeneral.TorToEor(trsystem)
                If tr <> IXTETO.general.EOpenResult.OK Then
                    sError = "Error connecting to the data base"
                End If
                ' m_eSystem is assigned even when loading failed, in which case it may be Nothing
                ' and p_bIsConnected stays False.
                m_eSystem = eiidSystem.p_e
            Else
                tr = IXTETO.general.EOpenResult.GeneralFailure
                sError = "System type not found"
            End If
            If Not EndReadSession_att(iSessionDepth) Then
                tr = IXTETO.general.EOpenResult.GeneralFailure
                sError = "Error connecting to the data base"
            End If

        Else
            sError = "Unable to read the data base files for '" & m_sName & "'"
        End If
        Return tr
    End Function
    ''' <summary>
    ''' Hands a new data design to storage. It requires no open session and a clean dictionary, both
    ''' asserted and the session also checked. With validation, a read session is opened and closed
    ''' to confirm the database still opens under the new design; a failure there replaces the
    ''' result. A GeneralFailure with no message gets a default one.
    ''' </summary>
    Friend Function ChangeDataDesign_val(ByVal ddi As CDataDictionaryImg, ByVal WithValidation As EWithValidation, ByRef sError As String) As IXTETO.general.EOpenResult
        Dim tr As IXTETO.general.EOpenResult = IXTETO.general.EOpenResult.OK
        gAssert(Not m_DataDictionary.p_bDirty)
        gAssert(p_ReadbleSession Is Nothing)
        If p_ReadbleSession Is Nothing Then
            tr = m_Storage.ChangeDataDesign(Me, ddi, sError)
            If ((tr = IXTETO.general.EOpenResult.OK) Or (tr = IXTETO.general.EOpenResult.GeneralFailure)) AndAlso WithValidation = EWithValidation.Yes Then
                gAssert(Not m_DataDictionary.p_bDirty)
                Dim trSession As IXTETO.general.EOpenResult
                Dim sessDepth As Integer = StartReadSession_att()
                trSession = IXTETO.general.modSession.idSessionToEor(sessDepth)
                If trSession = IXTETO.general.EOpenResult.OK Then
                    If Not EndReadSession_att(sessDepth) Then
                        trSession = IXTETO.general.EOpenResult.Disconnected
                    End If
                End If
                If trSession <> IXTETO.general.EOpenResult.OK Then
                    tr = trSession
                End If
            End If
            If tr = IXTETO.general.EOpenResult.GeneralFailure And sError = "" Then
                sError = "Unable to change the data base at this time."
            End If
        End If

        Return tr
    End Function
    ''' <summary>
    ''' The order matters: the dictionary prepares the dirty collection, the System tree writes its
    ''' records, and then deleted-record headers and instance file headers are written last.
    ''' </summary>
    Friend Sub PrepareAndCommitElementInstanceChanges_ex(ByVal zeRecordsWritten As Collection, ByVal zdeDirty As Collection)
        m_DataDictionary.Ex_PrepareForCommitToDisk(zdeDirty)
        m_eSystem.Ex_CommitToDisk(zeRecordsWritten, zdeDirty)
        m_DataDictionary.Ex_WriteDeletedRecHeaders(zdeDirty)
        m_DataDictionary.Ex_WriteInstanceFileHeaders()
    End Sub
    ''' <summary>
    ''' If no environment is passed, a CDb_Env wrapping this database is used. The dictionary is
    ''' built with that environment and then the storage is attached; its events start being handled
    ''' from that assignment.
    ''' </summary>
    Friend Sub New(ByVal storage As CStorage, env As IEnv)
        NullInit()
        m_iNumberOfDataBasesInstanciated += 1
        If env Is Nothing Then
            env = New CDb_Env(Me)
        End If

        m_DataDictionary = New CDataDictionary(env, Me)
        m_Storage = storage

    End Sub

    Public Sub DisconnectFromDiskError() Implements IDisconector.DisconnectFromDiskError
        Disconnect("Disk access error.")
    End Sub

    Public Sub OnDisconnected(ByVal sReason As String)
        RaiseEvent Event_Disconnected(Me, New CEventArgs_ObjReturn(sReason))
    End Sub
    ''' <summary>
    ''' Builds a new empty database in one unverified write session. It adds the built-in System,
    ''' Folder, RefContainer and NullElementType types and the NullEnumType enum, all tagged
    ''' Tag_System, then creates the System element. A non-empty sError on entry skips all of this.
    ''' The result is OK only if sError is still empty at the end, and Disconnected otherwise.
    ''' </summary>
    Friend Function CreateInfrastructure(ByRef sError As String) As IXTETO.general.EOpenResult
        Dim tr As IXTETO.general.EOpenResult
        Dim sAPP As String = m_sName

        tr = IXTETO.general.EOpenResult.Disconnected
        If sError = "" Then
            Dim iSessionDepth As Integer
            iSessionDepth = StartWriteSession(False)
            ' StartWriteSession returns a positive depth on success and -1, -2 or -3 on failure,
            ' so only positive values proceed.
            If (iSessionDepth > 0) Then

                Dim etSystem As CElementType
                etSystem = AddSystemElementType_AssumeWrite()

                Dim etFolder As CElementType
                etFolder = m_DataDictionary.AddNewElementType("Folder", 43955575743L)
                etFolder.AddNullTag("Tag_System")
                etFolder.AddKeyProperty()
                etFolder.AddProperty(New CFieldDesc("contents", IXTETO.calc.EDataType.CompRefCol, 0), 1)
                Dim etRefContainer As CElementType
                etRefContainer = m_DataDictionary.AddNewElementType("RefContainer", k_uidEt_Ref)
                etRefContainer.AddNullTag("Tag_System")

                etRefContainer.AddProperty(New CFieldDesc("Shortcut", IXTETO.calc.EDataType.AggReference, 0), k_fidRef_Ref)

                Dim etNullElementType As CElementType
                etNullElementType = m_DataDictionary.AddNewElementType("NullElementType", 346796364L)
                etNullElementType.AddNullTag("Tag_System")

                Const knuid_Class_NullEnumType As Long = 223543409089085465
                Dim etNullEnumType As CEnumType
                etNullEnumType = m_DataDictionary.AddEnumType("NullEnumType", knuid_Class_NullEnumType)
                etNullEnumType.AddNullTag("Tag_System")

                If Not CreateEmptySystemElement_att() Then
                    sError = "Disk access error."
                End If
                If Not EndWriteSession(iSessionDepth) Then
                    sError = "File Error"
                End If
            Else
                sError = "Disk access error."
            End If
        End If

        If sError = "" Then
            tr = IXTETO.general.EOpenResult.OK
        End If
        Return tr
    End Function
    ''' <summary>
    ''' A disconnect started by the storage goes through the same single guarded path, passing the
    ''' storage's reason string through.
    ''' </summary>
    Private Sub m_Storage_Event_Disconnected(sender As Object, e As CEventArgs_ObjReturn) Handles m_Storage.Event_Disconnected
        Disconnect_WithoutStop(CStr(e.m_objReturn), EVolume.Load, ERaiseDisconnectedEvent.Yes)
    End Sub

    Private Sub m_Storage_Event_RequestDisconectForDiskError(sender As Object, e As EventArgs) Handles m_Storage.Event_RequestDisconectForDiskError
        DisconnectFromDiskError()
    End Sub


    Friend Event Event_WithdrawnFromStorage As IXTETO.general.EventType_NoArgs
    Friend Sub OnWithdrawnFromStorage()
        RaiseEvent Event_WithdrawnFromStorage(Me, New EventArgs)

    End Sub
    ''' <summary>
    ''' Aborts whichever sessions exist, with a log entry for each, drops the System element and the
    ''' Tables property, invalidates the dictionary, then raises Event_WithdrawnFromStorage.
    ''' </summary>
    Friend Sub WidthdrawFromStorage()
        If Not m_readsession Is Nothing Then
            g_Log.Log("Coms", ell.Er, p_sStorageLabel & " Aborting read session")
            m_readsession.Att_Abort()
            m_readsession = Nothing
        End If
        If Not m_writesession Is Nothing Then
            g_Log.Log("Coms", ell.Er, p_sStorageLabel & " Aborting write session")
            m_writesession.Att_Abort()
            m_writesession = Nothing
        End If
        Me.m_eSystem = Nothing
        If Not m_DataDictionary Is Nothing Then
            m_DataDictionary.Invallidate()
        End If
        m_WholeProp_Home = Nothing
        OnWithdrawnFromStorage()
    End Sub
    ''' <summary>
    ''' Guarded by the mutex and the two flags, so only the first request does anything. The .NET
    ''' Mutex is re-entrant on its owning thread, so a nested call from an event handler enters but
    ''' finds m_bDisconecting set. The steps run in order: withdraw sessions, tell storage,
    ''' optionally raise the event, tear down, then mark disconnected.
    ''' </summary>
    Friend Sub Disconnect_WithoutStop(sReason As String, Volume As EVolume, Optional RaiseDisconnectedEvent As ERaiseDisconnectedEvent = ERaiseDisconnectedEvent.Yes)
        m_mutexDisonnecting.WaitOne()
        If (Not m_bDisconecting) AndAlso (Not m_bDisconnected) Then
            m_bDisconecting = True
            WidthdrawFromStorage()
            If m_Storage IsNot Nothing Then
                m_Storage.BeginDisconnect(sReason, ECause.Elective)
            End If
            g_Log.Log("Coms", ell.MoreInfo, p_sStorageLabel & " Database Disconnection Complete.")
            If RaiseDisconnectedEvent = ERaiseDisconnectedEvent.Yes Then
                OnDisconnected(sReason)
            End If
            TearDown()
            m_bDisconnected = True
            m_bDisconecting = False
        End If
        m_mutexDisonnecting.ReleaseMutex()

    End Sub
    Public Sub Disconnect(sReason As String)
        Disconnect_WithoutStop(sReason, EVolume.Load, ERaiseDisconnectedEvent.Yes)
    End Sub
    Public ReadOnly Property p_etFolder() As CElementType
        Get
            Return m_DataDictionary.GetElementType("folder")
        End Get
    End Property


    ''' <summary>
    ''' Requires both a loaded System element and a storage, so it turns False after TearDown or
    ''' WidthdrawFromStorage.
    ''' </summary>
    Public ReadOnly Property p_bIsConnected() As Boolean
        Get
            Return ((Not m_eSystem Is Nothing) And (Not m_Storage Is Nothing))
        End Get
    End Property
    ''' <summary>
    ''' idMark and iChangeId are passed unchanged to both passes: first unmarked sub-elements of the
    ''' System tree are unloaded, then every element type clears out its deleted elements.
    ''' </summary>
    Friend Sub DisposeOfGarbage(idMark As Integer, iChangeId As Integer)
        Dim et As CElementType
        m_eSystem.UnloadUnmarkedSubElements(idMark, iChangeId)
        For Each et In m_DataDictionary.m_zTypes
            et.DisposeOfGarbageDeletedElements(idMark, iChangeId)
        Next
    End Sub
    Friend Function StartReadSessionNow() As Integer
        Dim iReadDepth As Integer
        iReadDepth = StartReadSession_att()
        Return iReadDepth
    End Function
    ''' <summary>
    ''' Returns the new nesting depth (1 or more) on success. Otherwise -1 means general failure, -2
    ''' disconnected (also when m_sName is ""), and -3 cancelled by user. Only the outermost call
    ''' creates and opens a storage read session. Nested calls reopen it if it has closed. A failed
    ''' open aborts and drops the read session.
    ''' </summary>
    Friend Function StartReadSession_att() As Integer Implements IXTETO.general.ISessionManager.StartReadSession_att
        gAssert(Not m_DataDictionary.p_bIsDirty)

        Dim tr As EOpenResult = IXTETO.general.EOpenResult.OK
        gAssert(m_writesession Is Nothing, "Can not start a read session because a write session is already in progress.")
        Dim iReadDepth As Integer = -2

        If m_sName <> "" Then
            If (Not m_Storage Is Nothing) And Not m_bDisconnected Then
                If m_iSessionDepth = 0 Then
                    g_Log.Log("Coms", ell.Verbose, p_sStorageLabel & "- Starting Read Session")
                    m_bInSession = True
                    m_readsession = m_Storage.MakeReadSession(Me)
                    tr = m_readsession.Att_EnsureOpen

                    If tr = IXTETO.general.EOpenResult.OK Then
                        OnSessionAction(New CEventArgs_SessionAction(m_readsession, New CSessionEventDesc(ESessionType.Read, IXTETO.general.ESessionBit.AfterOpen)))
                    End If
                Else
                    gAssert(m_bInSession)
                    gAssert(Not m_readsession Is Nothing)
                    If Not m_readsession.p_bIsOpen Then
                        tr = m_readsession.Att_EnsureOpen
                        If tr = IXTETO.general.EOpenResult.OK Then
                            OnSessionAction(New CEventArgs_SessionAction(m_readsession, New CSessionEventDesc(ESessionType.Read, IXTETO.general.ESessionBit.AfterOpen)))
                        End If

                    End If
                End If
            Else
                tr = IXTETO.general.EOpenResult.Disconnected
            End If
            If tr = IXTETO.general.EOpenResult.OK Then
                gAssert(Not m_DataDictionary.p_bIsDirty)

                ' Depth only increases on success, so every positive return value must be matched
                ' by one EndReadSession_att call.
                m_iSessionDepth += 1
                iReadDepth = m_iSessionDepth
            Else
                If Not m_readsession Is Nothing Then
                    m_readsession.Att_Abort()
                    m_readsession = Nothing
                End If
                Select Case tr
                    Case IXTETO.general.EOpenResult.CancelledByUser
                        iReadDepth = -3
                    Case IXTETO.general.EOpenResult.Disconnected
                        iReadDepth = -2
                    Case Else
                        iReadDepth = -1
                End Select
            End If
        End If


        Return iReadDepth
    End Function
    ''' <summary>
    ''' Storage label prefixed to log lines; "" when there is no storage.
    ''' </summary>
    Public ReadOnly Property p_sStorageLabel() As String
        Get
            If Not m_Storage Is Nothing Then
                Return m_Storage.m_sLabel
            Else
                Return ""
            End If
        End Get
    End Property
    ''' <summary>
    ''' Returns a positive depth on success, or -1, -2 or -3 with the same meanings as for read
    ''' sessions. While a write session is already open, nested calls just increase the depth.
    ''' bVerify is passed to the session open. A failed first open aborts and drops the write
    ''' session. The log indent raised here is lowered again in EndWriteSession.
    ''' </summary>
    Friend Function StartWriteSession(Optional ByVal bVerify As Boolean = True) As Integer
        gAssert(m_readsession Is Nothing, "Can not start a write session because a read session is already in progress.")
        gAssert(m_sName <> "", "Can not start a session because the data base is not conntected.")
        gAssert(Not m_DataDictionary.p_bIsDirty)

        g_Log.Log("Session", ell.Verbose, p_sStorageLabel & "- Startng Write Session : " & (m_iSessionDepth + 1).ToString)
        g_Log.IncIndent()
        Dim iWriteDepth As Integer = 0
        If Not m_Storage Is Nothing And Not m_bDisconnected Then
            If p_ReadbleSession Is Nothing Then
                gAssert(m_iSessionDepth = 0)
                If (m_iSessionDepth = 0) Then
                    m_bInSession = True
                    m_writesession = m_Storage.MakeNewWriteSession(Me)

                    Select Case m_writesession.Att_Open_(New CSessionEventDesc(ESessionType.Write, IXTETO.general.ESessionBit.AfterOpen), bVerify)
                        Case IXTETO.general.EOpenResult.OK
                            ' 0 here means "opened"; it is replaced below by the new depth, which
                            ' is why 0 is never returned.
                            iWriteDepth = 0
                            OnSessionAction(New CEventArgs_SessionAction(m_writesession, New CSessionEventDesc(ESessionType.Write, IXTETO.general.ESessionBit.AfterOpen)))
                        Case IXTETO.general.EOpenResult.Disconnected
                            iWriteDepth = -2
                        Case IXTETO.general.EOpenResult.CancelledByUser
                            iWriteDepth = -3
                        Case Else
                            iWriteDepth = -1
                    End Select
                Else
                    iWriteDepth = -1
                End If

            Else
                gAssert(m_iSessionDepth > 0)
            End If
            If iWriteDepth = 0 Then
                m_iSessionDepth += 1
                iWriteDepth = m_iSessionDepth
            Else
                If Not m_writesession Is Nothing Then
                    m_writesession.Att_Abort()
                    m_writesession = Nothing
                End If
            End If
        Else
            iWriteDepth = -2
        End If
        gAssert(iWriteDepth <> 0)
        Return iWriteDepth
    End Function
    ''' <summary>
    ''' Decreases the depth, and at zero closes the write session. With a clean dictionary,
    ''' synchronization and BeforeClose events are raised before closing. With a dirty one, a read
    ''' session is opened and closed after the write session is gone. A disconnectable error
    ''' disconnects the database, and an OK result with a message shows the message. The result is
    ''' True only for OK; when not connected nothing is done and True is returned.
    ''' </summary>
    Friend Function EndWriteSession(Optional ByVal iSessionDepth As Integer = -1) As Boolean
        Dim tr As EDiskAccessResult = EDiskAccessResult.OK
        g_Log.DecIndent()
        If Me.p_bIsConnected Then
            Dim sError As String = ""

            gAssert(Not m_writesession Is Nothing, "Can not end a write session because none is in progress.")
            gAssert(m_iSessionDepth > 0)

            ' Passing the depth returned by StartWriteSession lets the assert catch mismatched
            ' nesting; -1 skips the check.
            If (iSessionDepth >= 0) Then
                gAssert(m_iSessionDepth = iSessionDepth)
            End If

            m_iSessionDepth -= 1
            If (m_iSessionDepth = 0) Then

                Dim bResync As Boolean = False
                m_writesession.PreCloseActions()
                AdvanceIdCycle()
                If Not m_DataDictionary.p_bIsDirty Then
                    tr = Event_Synchronized_AssumeRead(
                        New CSessionEventDesc(ESessionType.Read, IXTETO.general.ESessionBit.BeforeClose),
                        sError, m_writesession.m_zUpdateTags
                    )
                    OnSessionAction(New CEventArgs_SessionAction(m_writesession, New CSessionEventDesc(ESessionType.Write, IXTETO.general.ESessionBit.BeforeClose)))
                Else
                    bResync = True
                End If

                If Not m_writesession.Att_Close("") Then
                    tr = EDiskAccessResult.Disconnected
                End If
                m_writesession = Nothing
                m_bInSession = False
                If bResync Then
                    Dim sessDepth As Integer
                    sessDepth = StartReadSessionNow()
                    If sessDepth >= 0 Then
                        If Not EndReadSession_att(sessDepth) Then
                            tr = EDiskAccessResult.Disconnected
                        End If
                    Else
                        tr = EDiskAccessResult.Disconnected
                    End If
                End If
                g_Log.Log("Session", ell.Verbose, m_Storage.m_sLabel & "- Write Session Ended : " & m_iSessionDepth.ToString)


            End If

            If tr = EDiskAccessResult.DisconnectableError Then
                Disconnect(sError)
                tr = EDiskAccessResult.Disconnected
            ElseIf tr = EDiskAccessResult.OK And sError <> "" Then
                modUI_General.MyMsgBox(sError)
            End If

        End If

        Return tr = EDiskAccessResult.OK


    End Function
    ''' <summary>
    ''' For a loaded element not validated in the current session, the orphan unload check runs and
    ''' then recurses into the left and right neighbours captured beforehand, since unloading can
    ''' detach them. An id whose element is not present but still marked loaded is unloaded at
    ''' instance level only.
    ''' </summary>
    Private Sub CheckCompromizedEiid(eiid As CEIID, s As CSession, iChangeId As Integer)
        If Not eiid.p_e Is Nothing Then
            If eiid.p_e.p_iLastVallidatingSessionNumber <> s.p_iSessionNumber Then
                Dim eiidLeft As CEIID = eiid.p_e.p_eiidLeft
                Dim eiidRight As CEIID = eiid.p_e.p_eiidRight
                eiid.p_e.UnloadIfOrphaned_AR_ex(iChangeId)
                If Not eiidLeft Is Nothing Then
                    CheckCompromizedEiid(eiidLeft, s, iChangeId)
                End If
                If Not eiidRight Is Nothing Then
                    CheckCompromizedEiid(eiidRight, s, iChangeId)
                End If
            End If
        ElseIf eiid.p_bIsLoaded Then
            eiid.Unload(EUnloadDepth.InstanceOnly, GetNextChangeId)
        End If
    End Sub

    ''' <summary>
    ''' Brings in-memory state in line with disk after a session opens: it syncs the dictionary when
    ''' a new image is supplied, re-verifies the System tree when its fields version changed or is
    ''' dirty, and walks the compromised element ids. It then raises synchronization. A
    ''' disconnectable error disconnects, and any disconnection ends with CException_DbDisconnected
    ''' being thrown.
    ''' </summary>
    Friend Overridable Sub VerifyLocalDataBaseImage_AR_ex(ByVal s As CSession, sed As CSessionEventDesc, _
            iCurrentSystemElementFieldsVersion As Integer, accseekNewDD As CAccessor_Seekable)
        Dim tr As EDiskAccessResult
        Dim idNewChangeid As Integer
        Dim sError As String
        Dim zCompromizedEiids As Collection
        Dim eiid As CEIID
        If s.Att_EnsureOpen = IXTETO.general.EOpenResult.OK Then
            ' One change id is taken before verification so that every unload in this pass shares
            ' it.
            idNewChangeid = GetNextChangeId()
            If Not accseekNewDD Is Nothing Then
                m_DataDictionary.Synchronize_ex(accseekNewDD)
            End If

            If Not m_eSystem Is Nothing Then
                If (Not m_eSystem.m_iFieldsVersion = iCurrentSystemElementFieldsVersion) Or m_eSystem.p_bFieldsDirty Then
                    zCompromizedEiids = New Collection
                    m_eSystem.Verify_AR_Ex(s, CElement.EForceSidesVerify.No, zCompromizedEiids)
                    If zCompromizedEiids.Count > 0 Then
                        For Each eiid In zCompromizedEiids
                            CheckCompromizedEiid(eiid, s, idNewChangeid)
                        Next
                    End If
                    s.VerifyDeletedEiids_ex()
                End If
            End If
            sError = ""
            tr = Event_Synchronized_AssumeRead(sed, sError, s.m_zUpdateTags)
            If tr = EDiskAccessResult.DisconnectableError Then
                Disconnect(sError)
                tr = EDiskAccessResult.Disconnected
            End If
            If tr = EDiskAccessResult.Disconnected Then
                Throw New CException_DbDisconnected()
            End If
        End If


    End Sub
    ''' <summary>
    ''' Default indexer: db("Name") is True when the dictionary knows an element type by that name.
    ''' </summary>
    Default Public ReadOnly Property p_IsElementType(ByVal sElementType As String) As Boolean
        Get
            Return m_DataDictionary.GetElementType(sElementType) IsNot Nothing
        End Get
    End Property

    Public Sub LogElementStructure()
        m_eSystem.LogStructure(ell.Verbose, True)
    End Sub

    ''' <summary>
    ''' Called only inside a write session. It adds the System type with uid 1 and two properties:
    ''' Roots, a composite reference collection with field id 1, and DDLocker, a 64-length string
    ''' with field id 2.
    ''' </summary>
    Friend Function AddSystemElementType_AssumeWrite() As CElementType
        Dim et As CElementType
        et = m_DataDictionary.AddNewElementType("System", 1L)
        et.AddNullTag("Tag_System")
        et.AddProperty(New CFieldDesc("Roots", IXTETO.calc.EDataType.CompRefCol, 0), 1)
        et.AddProperty(New CFieldDesc("DDLocker", IXTETO.calc.EDataType.Str, 64), 2)

        Return et
    End Function


    Friend Function GetElememtType(ByVal sElementType As String) As CElementType
        Return m_DataDictionary.GetElementType(sElementType)
    End Function
    ''' <summary>
    ''' Unlike the name overload, tolerates a torn-down dictionary by returning Nothing.
    ''' </summary>
    Friend Function GetElememtType(uidEt As Long) As CElementType
        If m_DataDictionary IsNot Nothing Then
            Return m_DataDictionary.GetElementType(uidEt)
        End If
        Return Nothing
    End Function

    Friend Sub AssertElementTreeIsClean()
        If Not m_eSystem Is Nothing Then
            m_eSystem.AssertElementTreeIsClean()
        End If
    End Sub

    Friend Sub CleanElementTree()
        If Not m_eSystem Is Nothing Then
            m_eSystem.CleanElementTree()
        End If
    End Sub
    ''' <summary>
    ''' Makes a new local id for the System type and loads it as the System element; returns False
    ''' when no id can be made.
    ''' </summary>
    Private Function CreateEmptySystemElement_att() As Boolean
        Dim bSuccess As Boolean = True
        Dim eiid As CEIID
        Dim et As CElementType
        et = m_DataDictionary.GetElementType("System")
        eiid = et.MakeNewLocalEIID_Att()
        If Not eiid Is Nothing Then
            m_eSystem = eiid.LoadWithLocal(True, Me)
        Else
            bSuccess = False
        End If

        Return bSuccess

    End Function

    ''' <summary>
    ''' Aborts the read session if one exists, otherwise the write session. The fields are left set,
    ''' so the depth and session bookkeeping must still be unwound by the caller. False means there
    ''' was no session or the abort reported failure.
    ''' </summary>
    Public Function Att_AbortOpenSession() As Boolean
        Dim b As Boolean = False
        Dim s As CSession = Nothing
        If Not m_readsession Is Nothing Then
            s = m_readsession
        ElseIf Not m_writesession Is Nothing Then
            s = m_writesession
        End If
        If Not s Is Nothing Then
            b = s.Att_Abort()
        End If
        Return b
    End Function


    Friend Function GetEnumType(ByVal sName As String) As CEnumType
        Return m_DataDictionary.p_EnumType(sName)
    End Function
    ''' <summary>
    ''' Pass the depth from StartReadSession_att, or -1 to use the current one. Other negative
    ''' values (failure codes) do nothing and return True. At depth zero an open session advances
    ''' the cycle id, raises BeforeClose and is closed. When not connected, any readable session is
    ''' aborted and False is returned without changing the depth.
    ''' </summary>
    Function EndReadSession_att(ByVal iSessionDepth As Integer) As Boolean Implements IXTETO.general.ISessionManager.EndReadSession_att
        Dim tr As EDiskAccessResult = EDiskAccessResult.OK
        If p_bIsConnected Then

            ' The -1 substitution lets callers close without keeping the depth, though the value
            ' itself is not checked against the counter.
            If (iSessionDepth = -1) Then
                iSessionDepth = m_iSessionDepth
            End If

            If (iSessionDepth >= 0) Then
                Dim sError As String = ""

                gAssert(m_iSessionDepth > 0)
                gAssert(m_bInSession)
                gAssert(Not m_readsession Is Nothing)

                m_iSessionDepth -= 1

                If (m_iSessionDepth = 0) Then
                    If m_readsession.p_bIsOpen Then
                        AdvanceIdCycle()
                        OnSessionAction(New CEventArgs_SessionAction(m_readsession, New CSessionEventDesc(ESessionType.Read, IXTETO.general.ESessionBit.BeforeClose)))
                        If Not m_readsession.Att_Close("") Then
                            tr = EDiskAccessResult.Disconnected
                        End If
                        g_Log.Log("Coms", ell.Verbose, m_Storage.m_sLabel & "- Read Session Ended")
                    End If
                    m_readsession = Nothing
                    m_bInSession = False
                End If

                If tr = EDiskAccessResult.DisconnectableError Then
                    Disconnect(sError)
                    tr = EDiskAccessResult.Disconnected
                End If
            End If
        Else
            tr = EDiskAccessResult.DisconnectableError
            If Not p_ReadbleSession Is Nothing Then
                p_ReadbleSession.Att_Abort()
            End If
        End If

        Return tr = EDiskAccessResult.OK
    End Function

    Public Sub AdvanceIdCycle()
        m_idCycle = modCalc.GetResolveCycleId()
    End Sub
    ''' <summary>
    ''' Advances the cycle first so that each set of update arguments gets a fresh resolve cycle.
    ''' </summary>
    Public Function MakeAdvancedUpdateArgs(ByVal UpdateFlags As EUpdateFlags, Optional WithRecalculation As EWithRecalculation = EWithRecalculation.Yes) As CUpdateArgs
        AdvanceIdCycle()
        Return New CUpdateArgs(GetUpdateCycleId(WithRecalculation), UpdateFlags)
    End Function
    ''' <summary>
    ''' The sign carries the recalculation choice: with cycle 7, Yes gives 7 and No gives -7.
    ''' </summary>
    Public Function GetUpdateCycleId(Optional WithRecalculation As EWithRecalculation = EWithRecalculation.Yes) As Integer Implements IXTETO.general.ISessionManager.GetUpdateCycleId
        If WithRecalculation = EWithRecalculation.Yes Then
            Return m_idCycle
        Else
            Return -m_idCycle
        End If
    End Function

    Public Function GetEiid(ERef As CERef) As CEIID

        Return m_elementmanager.GetEIID(ERef)

    End Function

    ''' <summary>
    ''' A uid of 0 or less is treated as an empty reference and gives a new empty id bound to this
    ''' database instead of a lookup.
    ''' </summary>
    Public Function GetEiidFromRef(ByVal ref As CERef) As CEIID
        If ref.m_uid > 0 Then
            Return m_elementmanager.GetEIID(ref.m_uid, ref.m_iRec, ref.m_idUnique)
        Else
            Return New CEIID(Me)
        End If

    End Function
    ''' <summary>
    ''' Reusable reference buffer for io_gGetEiidFromFile; each call overwrites it before resolving.
    ''' </summary>
    Private bl As CERef
    ''' <summary>
    ''' Reads one element reference from the file into the shared buffer and resolves it
    ''' immediately, so the buffer's contents do not outlive the call.
    ''' </summary>
    Public Function io_gGetEiidFromFile(ByVal file As CAccessor) As CEIID Implements IEiidManager.io_gGetEiidFromFile
        If bl Is Nothing Then bl = New CERef
        bl.io_LoadFromFile(file)
        Return Me.GetEiidFromRef(bl)

    End Function


    ''' <summary>
    ''' Only releases the storage reference, which is enough to make p_bIsConnected False; the rest
    ''' of the state is left for TearDown.
    ''' </summary>
    Public Sub DoTearDown() Implements ITearDown.DoTearDown
        m_Storage = Nothing
    End Sub

    ''' <summary>
    ''' Signature for a function that takes an arbitrary context object and returns a result.
    ''' </summary>
    Public Delegate Function delegate_ProtectedReadFunction(context As Object) As Object

End Class

End Namespace
