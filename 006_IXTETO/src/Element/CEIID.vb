' Acts as a handle to one database element, identified by element type, record number and unique
' ID, and loads, tracks and unloads the CElement behind it on demand. Its state moves between
' Unloaded, Occupied, LoadedDeleted, PreDeleted and PreRecovered through SetState, which raises
' Event_WatchableChange for observable transitions. Loading runs from EnsureLoaded_try into
' Load_try. Load_try reads the element from the database's readable session, checks the unique ID
' against the record, and makes sure the container element and its field are open. The _Val
' variants open a temporary read session when none exists. The handle also serves the calc engine
' as an IObj, answers property lookups, takes part in garbage-collection marking, and serializes
' itself as a type/record/unique-ID triple.
Option Explicit On
Imports System.IO
Imports IXTETO.general
Imports IXTETO.calc
Imports IXTETO.[const]
Imports IXTETO.Storage
Imports IXTETO.Watching

Namespace Element
''' <summary>
''' A record number below zero marks a local instance that has no database record yet. An empty
''' handle has no type and a zero record and unique ID, as tested by p_bEmpty.
''' </summary>
Friend Class CEIID
	Inherits CEiidData
	Implements calc.IObj
	Implements IComparable

    ''' <summary>
    ''' Outcome of comparing this handle with its on-disk record, produced by Ex_GetRecordStatus. A
    ''' local handle has no record and an empty record is free. An occupied record is valid only
    ''' when its unique ID matches this handle's.
    ''' </summary>
    Friend Enum ERecordStatus
        NoRecordBecauseElementIsLocal
        RecordIsVAllid
        RecordIsOccupiedByAnotherUniqueID
        RecordIsFree
    End Enum

    Enum EEnsureLoadedNonExistancePolicy
        DoThrow
        DoNotThrow
    End Enum

    ''' <summary>
    ''' Shared counter feeding NullInit, so each instance constructed in the process gets a distinct
    ''' local key string, e.g. the first gets "0" and the next "1".
    ''' </summary>
    Private Shared sm_iImgKey As Int32
    ''' <summary>
    ''' Two handles are equal when they refer to the same CElementType object and carry the same
    ''' record number and unique ID. Objects failing the IsType check against CEIID compare unequal.
    ''' IsSame, by contrast, requires the very same instance.
    ''' </summary>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        If IsType(obj, GetType(CEIID)) = False Then
            Return False
        End If

        Dim a As CEIID = obj

        Return a.m_et Is Me.m_et _
            And a.m_iRec = Me.m_iRec _
            And a.m_iUniqueID = Me.m_iUniqueID

    End Function

#Region "Data"
    ''' <summary>
    ''' Raised through OnWatchableChange whenever SetState moves to a new observable state.
    ''' Event_UnloadingDeleted lets handlers veto the unloading of a LoadedDeleted handle through
    ''' m_bCancelUnload.
    ''' </summary>
    Friend Event Event_WatchableChange As EventType_Change
    Friend Event Event_UnloadingDeleted As EventType_UnloadingDeleted

    'Flags

    Friend ReadOnly Property p_bIsCommitted() As Boolean
        Get
            ' False when no element is attached; otherwise taken from the element's AnyCommitted
            ' flag.
            Return m_e IsNot Nothing AndAlso m_e.p_Flag(EElementFlags.AnyCommitted)
        End Get
    End Property

    Public ReadOnly Property p_bIsCommitableType() As Boolean
        Get
            Return p_et IsNot Nothing AndAlso p_et.p_bCommitable
        End Get
    End Property

    '------------------------------------------------------------------------------------------------------------------------------------------------

    'Optimization stuff

    Public ReadOnly Property p_iListSegmentSize() As Int32
        Get
            ' With no element attached, the function falls through and returns 0, the default for
            ' Int32.
            If m_e IsNot Nothing Then Return m_e.p_iNumInListSegment
        End Get
    End Property

    '------------------------------------------------------------------------------------------------------------------------------------------------

    'ObjRef
    Friend ReadOnly Property p_objGhost() As calc.IObj Implements IXTETO.calc.IObj.p_objGhost
        Get
            ' The calc engine sees the apparent target. For a met-ref instance that is the
            ' ObjSource reference, which may be Nothing.
            Return Me.p_eiidAparant
        End Get
    End Property

    '------------------------------------------------------------------------------------------------------------------------------------------------

    'InstanceRefId	

    Friend Shared Function MakeInstanceRefId(ByVal iRec As Int64, ByVal iUniqueID As Int64) As Int64
        ' The unique ID is masked and shifted into the upper 32 bits, and the masked record number
        ' fills the lower bits. With values the mask leaves unchanged, iRec 5 and iUniqueID 3 give
        ' (3 << 32) Or 5 = 12884901893.
        Return ((iUniqueID And g_i64LoMask) << 32) Or (iRec And g_i64LoMask)
    End Function

    Friend Function MakeInstanceRefId() As Int64
        Return MakeInstanceRefId(m_iRec, m_iUniqueId)
    End Function

    '------------------------------------------------------------------------------------------------------------------------------------------------

    'uid
    Public ReadOnly Property p_uidEt() As Int64
        Get
            ' Returns 0 when the handle has no type.
            If p_et IsNot Nothing Then Return p_et.m_uid
        End Get
    End Property

    '------------------------------------------------------------------------------------------------------------------------------------------------

    'Object Flags		
    Friend Function p_IsFlagSet(ByVal ObjFlags As EObjFlags) As Boolean Implements IObj.p_IsFlagSet

        ' Each requested flag is tested separately, and any match returns True. For example,
        ' asking for Invallid Or Unoccupied on a valid but unloaded handle returns True through
        ' the second test.
        If (ObjFlags And EObjFlags.Invallid) <> 0 Then
            If (Not p_bIsvallid) Then
                Return True
            End If

        End If

        If (ObjFlags And EObjFlags.Unoccupied) <> 0 Then
            If (Not p_bIsOccupied) Then
                Return True
            End If
        End If

        Return False

    End Function

    '------------------------------------------------------------------------------------------------------------------------------------------------

    'Apraent

    Public ReadOnly Property p_eiidAparant() As CEIID
        Get
            ' A met-ref instance stands for its ObjSource target. If it is not occupied, the result
            ' is Nothing. Every other type returns itself.
            If p_et Is m_dbs.p_etMetRef Then
                If p_bIsOccupied Then
                    Return p_e.p_field(CInt(EPredefinedPropertyIDs.ObjSource)).p_eiidRef
                Else
                    Return Nothing
                End If
            Else
                Return Me
            End If
        End Get
    End Property

#End Region

    Friend Sub OnUnloadingDeleted(ByVal e As CEventArgs_UnloadingDeleted)
        RaiseEvent Event_UnloadingDeleted(Me, e)
    End Sub

    ''' <summary>
    ''' Re-entrancy guard. While handlers of Event_WatchableChange run, further calls made from them
    ''' are dropped rather than queued, so a handler that changes the state again does not recurse.
    ''' </summary>
    Private m_RaisingWatchableChangeEvent As Boolean = False
    Friend Sub OnWatchableChange(ByVal iChangeId As Int32)
        If m_RaisingWatchableChangeEvent = True Then
            Return
        End If
        m_RaisingWatchableChangeEvent = True
        RaiseEvent Event_WatchableChange(Me, New CEventArgs_Change(iChangeId))
        m_RaisingWatchableChangeEvent = False
    End Sub

    Private ReadOnly Property p_State() As EEiidState
        Get
            Return m_state
        End Get
    End Property

    ''' <summary>
    ''' Only a real transition notifies watchers, and entering PreDeleted or PreRecovered is silent.
    ''' PreDelete raises its own ElementDeletion change on the element instead. iChangeId is passed
    ''' through to the event args.
    ''' </summary>
    Friend Sub SetState(ByVal EiidState As EEiidState, ByVal iChangeId As Int32)
        Dim oldstate As EEiidState = m_state
        m_state = EiidState
        If oldstate <> m_state Then
            Select Case m_state
                Case EEiidState.PreDeleted, EEiidState.PreRecovered
                    Return
            End Select
            OnWatchableChange(iChangeId)
        End If
    End Sub

#Region "Verify"

    ''' <summary>
    ''' When the handle is LoadedDeleted, the record is re-checked first, which may reload it if the
    ''' record became valid again, and the element's sides are then verified by force. A
    ''' disconnection is turned into CException_DbDisconnected. Only an occupied handle's element is
    ''' verified.
    ''' </summary>
    Friend Sub Verify_AR_Ex(ByVal s As CSession, ByVal zeLeftBehind As Collection)
        Dim ForceSidesVerify As CElement.EForceSidesVerify = CElement.EForceSidesVerify.No
        If Me.p_bIsLoadedAndDeleted Then
            Dim tor As ETryOpenResult = EnsureLoadedDeletedStateIsVallid_try()
            ForceSidesVerify = CElement.EForceSidesVerify.Yes
            If tor = ETryOpenResult.Disconnected Then Throw New CException_DbDisconnected
            gAssert(tor = ETryOpenResult.OK)
        End If
        If Me.p_bIsOccupied Then
            Me.m_e.Verify_AR_Ex(s, ForceSidesVerify, zeLeftBehind)
        End If
    End Sub

#End Region

    '------------------------------------------------------------------------------------------------------------------------------------------------

#Region "Reference Related"

    Friend Function EnsureLoadedReference_try(ByRef sReference As String) As ETryOpenResult

        Dim tor As ETryOpenResult = ETryOpenResult.OK
        ' Preset so that any failed load leaves the caller with "Error". An empty handle skips
        ' loading and reports "Empty".
        sReference = "Error"

        If Not Me.p_bEmpty Then
            tor = Me.EnsureLoaded_try()
        End If
        If tor = ETryOpenResult.OK Then
            If Not p_bEmpty Then
                sReference = Me.p_sReference
            Else
                sReference = "Empty"
            End If
        End If

        Return tor

    End Function

#End Region

    ''' <summary>
    ''' Id of the last garbage-collection cycle that marked this handle. Comparing it with the cycle
    ''' in CUpdateArgs stops repeated climbs to the container within one cycle.
    ''' </summary>
    Private m_iGarbageCollectionCycleMark As Int32
    '------------------------------------------------------------------------------------------------------------------------------------------------

    'Garbage Collection
    Public ReadOnly Property p_iGarbageCollectionCycleMark() As Int32
        Get
            Return Me.m_iGarbageCollectionCycleMark
        End Get
    End Property

    Public ReadOnly Property p_bIsLoaded() As Boolean
        Get
            ' Every state other than Unloaded counts as loaded, including LoadedDeleted,
            ' PreDeleted and PreRecovered.
            Return p_State <> EEiidState.Unloaded
        End Get
    End Property

    '------------------------------------------------------------------------------------------------------------------------------------------------

    'Registeration and Registration With Type
    Friend Sub RegisterRecoveryWithType()
        gAssert(m_et IsNot Nothing)
        gAssert(Not p_bEmpty)

        ' Unlike SetAsRecovered, this only registers with the type and leaves the state unchanged.
        m_et.AddEiidToListOfRecoveredEiids(Me)
    End Sub

    Friend Sub RegisterDeletionWithType()
        gAssert(m_et IsNot Nothing)
        gAssert(Not p_bEmpty)

        m_et.AddDeletedElement(Me)
    End Sub

    ''' <summary>
    ''' Produces "typeUid.record.uniqueId", the format parsed back by GetEiidFromTupeRecIdString.
    ''' Returns an empty string when there is no type.
    ''' </summary>
    Friend ReadOnly Property p_sTypeRecId() As String
        Get
            If p_et IsNot Nothing Then
                Return p_et.m_uid.ToString & "." & m_iRec.ToString & "." & m_iUniqueId.ToString
            Else
                Return ""
            End If
        End Get
    End Property

    ''' <summary>
    ''' Parses the p_sTypeRecId format. For "12.5.3", i1 = 2 and i2 = 4, giving type uid 12, record
    ''' 5 and unique ID 3, and the handle is fetched from that type with the Create policy. A
    ''' leading or trailing dot, an empty middle part, a non-numeric part or an unknown type uid
    ''' yields Nothing.
    ''' </summary>
    Public Shared Function GetEiidFromTupeRecIdString(ByVal db As CDataBase, ByVal sTypeRecId As String) As CEIID
        If db Is Nothing Then gStop() : Return Nothing
        Dim i1 As Int32 = sTypeRecId.IndexOf("."c)
        ' The first dot must have at least one character before it and one after it.
        If 0 < i1 And i1 < sTypeRecId.Length - 1 Then
            Dim i2 As Int32 = sTypeRecId.IndexOf("."c, i1 + 1)
            ' The second dot must leave a non-empty middle part and something after it.
            If i1 + 1 < i2 And i2 < sTypeRecId.Length - 1 Then
                Dim OK As Boolean = True
                Dim uid As Int64
                Dim i, iu As Int32
                ' Any conversion failure, such as non-digits or overflow, just marks the string as
                ' unparseable.
                Try
                    uid = CLng(sTypeRecId.Substring(0, i1))
                    i = CInt(sTypeRecId.Substring(i1 + 1, i2 - i1 - 1))
                    iu = CInt(sTypeRecId.Substring(i2 + 1))
                Catch ex As Exception
                    OK = False
                End Try
                If OK Then
                    Dim et As CElementType = db.GetElememtType(uid)
                    If et IsNot Nothing Then Return et.GetEIID(i, iu, CElementType.EIfNone.Create)

                End If
            End If
        End If

        Return Nothing

    End Function

    '------------------------------------------------------------------------------------------------------------------------------------------------

    'Calc Address

    Friend ReadOnly Property p_sCalcAddress() As String
        Get
            Dim sa As String = Nothing
            If Me.p_bEmpty = False Then
                ' The unique ID goes into the first slot and the record number into the second,
                ' both as I5 strings. The result is Nothing for an empty handle.
                sa = CombineElementTypeLoAndHiIntoRefAddress(m_et.p_sName, Int32toI5String(Me.m_iUniqueID), Int32toI5String(Me.m_iRec))
            End If
            Return sa
        End Get
    End Property

#Region "Record Related"

    ''' <summary>
    ''' Valid means non-empty and belonging to a type that reports itself valid. It says nothing
    ''' about the record or the load state.
    ''' </summary>
    Friend Function p_bIsvallid() As Boolean
        Return Me.p_bEmpty = False AndAlso m_et.p_bIsVallid
    End Function

    ''' <summary>
    ''' Needs a readable session. Without one, or when the disk is disconnected, RecordStatus is
    ''' left untouched and only the returned code tells the caller what happened.
    ''' </summary>
    Friend Function GetRecordStatus_try(ByRef RecordStatus As ERecordStatus) As ETryOpenResult

        Dim tor As ETryOpenResult = ETryOpenResult.OK

        If m_dbs.p_ReadbleSession Is Nothing Then
            tor = ETryOpenResult.NoReadableSession
        Else
            Try
                RecordStatus = Me.Ex_GetRecordStatus()
            Catch ex As CException_DbDisconnected
                tor = ETryOpenResult.Disconnected
            End Try
        End If

        Return tor

    End Function

    ''' <summary>
    ''' Reads the record at m_iRec directly from the type's storage, ignoring the in-memory state. A
    ''' disconnection surfaces as CException_DbDisconnected, which GetRecordStatus_try converts into
    ''' a result code. For example, a record now reused by another element reads back with a
    ''' different unique ID and yields RecordIsOccupiedByAnotherUniqueID.
    ''' </summary>
    Friend Function Ex_GetRecordStatus() As ERecordStatus

        If p_bIsLocalElementInstance Then Return ERecordStatus.NoRecordBecauseElementIsLocal

        Dim iTypeRecId As Int32 = 0
        Dim uidEiidMark As Int32 = 0
        Dim header As New CElementHeader
        Dim idUnique As Int32
        Dim rt As ERecType = Me.m_et.ReadElementRecord_ex(m_iRec, iTypeRecId, uidEiidMark, header, idUnique)

        If rt = ERecType.Empty Then
            Return ERecordStatus.RecordIsFree
        ElseIf idUnique = m_iUniqueId Then
            Return ERecordStatus.RecordIsVAllid
        Else
            Return ERecordStatus.RecordIsOccupiedByAnotherUniqueID
        End If

    End Function

#End Region

    Friend ReadOnly Property p_bIsPreDeleted() As Boolean
        Get
            Return p_State = EEiidState.PreDeleted
        End Get
    End Property

    '------------------------------------------------------------------------------------------------------------------------------------------------	

    Friend Sub SetStateToLoadedDeleted()
        ' The change event fires while m_e still holds the old element, though p_e already returns
        ' Nothing because the state is LoadedDeleted. MarkAsLoadedDeleted clears m_e before
        ' raising.
        Me.SetState(EEiidState.LoadedDeleted, Me.m_dbs.GetNextChangeId)
        m_e = Nothing
    End Sub

    '------------------------------------------------------------------------------------------------------------------------------------------------	
    'Uniquness
    Public ReadOnly Property p_iUniqueID() As Int32
        Get
            Return m_iUniqueId
        End Get
    End Property

    Public ReadOnly Property p_bIsOccupied() As Boolean
        Get
            Return p_State = EEiidState.Occupied
        End Get
    End Property

    '------------------------------------------------------------------------------------------------------------------------------------------------	

    Public ReadOnly Property p_iRec() As Int32
        Get
            Return m_iRec
        End Get
    End Property

    ''' <summary>
    ''' The key depends only on the type and the unique ID, not on the record number, so it survives
    ''' Reload. Empty handles yield "".
    ''' </summary>
    Public ReadOnly Property p_sKey() As String
        Get
            If Not Me.p_bEmpty Then
                Return m_et.MakeEiidKey(m_iUniqueId)
            End If
            Return ""
        End Get
    End Property

    ''' <summary>
    ''' Only repoints the record number. State, element and unique ID stay as they are, so no reload
    ''' happens here.
    ''' </summary>
    Public Sub Reload(ByVal iRec As Int32)
        m_iRec = iRec
    End Sub

#Region "Recovery"

    ''' <summary>
    ''' PreRecovered is a silent state in SetState, so recovery is made known only by registering
    ''' with the type.
    ''' </summary>
    Friend Sub SetAsRecovered()
        Me.SetState(EEiidState.PreRecovered, m_dbs.GetNextChangeId)
        m_et.AddEiidToListOfRecoveredEiids(Me)
    End Sub

#End Region

    '------------------------------------------------------------------------------------------------------------------------------------------------	
    'Globalizaton

    Public Function Att_GlobalizeSelf(ByVal zdeDirty As Collection) As Boolean
        ' Wraps ex_GlobalizeSelf and converts a disconnection into False. Other exceptions
        ' propagate.
        Try
            Me.ex_GlobalizeSelf(zdeDirty)
            Return True
        Catch ex As CException_DbDisconnected
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Asserts that the handle is still local and typed, then lets the type turn it into a global
    ''' record, collecting touched elements in zdeDirty.
    ''' </summary>
    Public Sub ex_GlobalizeSelf(ByVal zdeDirty As Collection)
        gAssert(Me.p_bIsLocalElementInstance, "Can not globalize eiid because it is already global.")
        gAssert(m_et IsNot Nothing, "Type is not present.")
        m_et.ex_GlobalizeEiid(Me, zdeDirty)
    End Sub

    '------------------------------------------------------------------------------------------------------------------------------------------------

    'Title

    Public ReadOnly Property p_sDescription() As String
        Get
            Dim sTitle As String
            If m_et Is Nothing Then
                sTitle = "(Empty)." & m_iUniqueId.ToString
            Else
                sTitle = m_et.m_sName & "." & m_iUniqueId.ToString

                ' Occupied adds no suffix. Both deleted states read "(Deleted)".
                Select Case m_state
                    Case EEiidState.LoadedDeleted : sTitle = sTitle & "(Deleted)"
                    Case EEiidState.PreDeleted : sTitle = sTitle & "(Deleted)"
                    Case EEiidState.PreRecovered : sTitle = sTitle & "(Pre Recovered)"
                    Case EEiidState.Unloaded : sTitle = sTitle & "(Unloaded)"
                End Select
            End If

            Return sTitle
        End Get
    End Property

    '------------------------------------------------------------------------------------------------------------------------------------------------

    Public ReadOnly Property p_bIsSystem() As Boolean
        Get
            If Me.p_bEmpty Then Return False
            ' Compared by name. Load_try uses the same test to skip the container steps for System
            ' elements.
            Return m_et.m_sName = "System"
        End Get
    End Property

    '------------------------------------------------------------------------------------------------------------------------------------------------

    Public ReadOnly Property p_et() As CElementType
        Get
            Return m_et
        End Get
    End Property

    Public ReadOnly Property p_bIsLocalElementInstance() As Boolean
        Get
            ' A negative record number denotes a local instance not yet written to the database.
            ' ex_Write refuses such handles and ex_EnsureGlobal globalizes them.
            Return m_iRec < 0
        End Get
    End Property

    '------------------------------------------------------------------------------------------------------------------------------------------------

    Public ReadOnly Property p_bEmpty() As Boolean
        Get
            ' All three parts must be blank. A handle with a type but a zero record and unique ID
            ' is not empty.
            Return (Me.m_iUniqueId = 0 And m_et Is Nothing And Me.m_iRec = 0)
        End Get
    End Property

    Private m_sLocalImgKey As String
    ''' <summary>
    ''' Every handle starts Unloaded, so the first EnsureLoaded_try call performs a Load_try.
    ''' </summary>
    Private m_state As EEiidState = EEiidState.Unloaded

    ''' <summary>
    ''' Assigns the next value of the shared counter as this instance's local key. It is called from
    ''' the parameterless constructor, which every other constructor chains to.
    ''' </summary>
    Public Sub NullInit()
        Me.m_sLocalImgKey = sm_iImgKey.ToString.Trim
        sm_iImgKey += 1
    End Sub

    Public ReadOnly Property p_sLocalInstKey() As String
        Get
            Return Me.m_sLocalImgKey
        End Get
    End Property

#Region "Element"

    ''' <summary>
    ''' The attached element. By the invariant asserted in p_e it is set whenever the state is
    ''' Occupied, and it is cleared by unload, load failure and deletion.
    ''' </summary>
    Private m_e As CElement = Nothing
    Private m_dbs As CDataBase

    ''' <summary>
    ''' Exposes the element only while Occupied. In every other state it returns Nothing, even if
    ''' m_e is set.
    ''' </summary>
    Friend ReadOnly Property p_e() As CElement
        Get
            If Me.p_State = EEiidState.Occupied Then
                gAssert(m_e IsNot Nothing)
                Return m_e
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' A LoadedDeleted handle is re-checked against its record and reloaded if the record is valid
    ''' again; any other state takes the ordinary load path. If the record is still not valid, the
    ''' result is OK while the handle stays LoadedDeleted.
    ''' </summary>
    Friend Function EnsureOccupiedWithRecover_try(Optional ByVal zeCompromized As Collection = Nothing) As ETryOpenResult

        Dim tor As ETryOpenResult = ETryOpenResult.OK

        If Me.p_State = EEiidState.LoadedDeleted Then
            tor = Me.EnsureLoadedDeletedStateIsVallid_try(ECacheOlderSiblngs.No)
        Else
            tor = EnsureOccupied_try(zeCompromized)
        End If

        Return tor

    End Function

    ''' <summary>
    ''' Loads if Unloaded, then turns a loaded but non-occupied state, such as LoadedDeleted, into
    ''' GeneralFailure. Load errors such as NoReadableSession pass through.
    ''' </summary>
    Friend Function EnsureOccupied_try(Optional ByVal zeCompromized As Collection = Nothing, Optional ByVal fOpeningParent As CField = Nothing) As ETryOpenResult

        Dim tor As ETryOpenResult = ETryOpenResult.OK

        tor = Me.EnsureLoaded_try()
        If tor = ETryOpenResult.OK Then
            If Not Me.p_bIsOccupied Then
                Return ETryOpenResult.GeneralFailure
            End If
        End If

        Return tor

    End Function

    ''' <summary>
    ''' Catches a record that was deleted or reused behind an occupied handle: anything other than
    ''' RecordIsVAllid drops the element and switches to LoadedDeleted. Other states are not
    ''' checked.
    ''' </summary>
    Friend Sub EnsureOccupiedStateIsVallid_Ex()
        If Me.p_State = EEiidState.Occupied Then
            Dim rs As ERecordStatus = Me.Ex_GetRecordStatus()
            If rs <> ERecordStatus.RecordIsVAllid Then
                Me.SetStateToLoadedDeleted()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Revives a LoadedDeleted handle by loading it again when its record reads back valid with the
    ''' same unique ID. A free or reused record leaves it LoadedDeleted with result OK.
    ''' </summary>
    Friend Function EnsureLoadedDeletedStateIsVallid_try(Optional ByVal CacheOlderSiblngs As ECacheOlderSiblngs = ECacheOlderSiblngs.No) As ETryOpenResult

        Dim tor As ETryOpenResult = ETryOpenResult.OK

        If Me.p_State = EEiidState.LoadedDeleted Then
            Dim rs As ERecordStatus
            tor = Me.GetRecordStatus_try(rs)
            If tor = ETryOpenResult.OK Then
                If rs = ERecordStatus.RecordIsVAllid Then
                    tor = Me.Load_try(Nothing, CacheOlderSiblngs)
                End If
            End If
        End If

        Return tor

    End Function

    ''' <summary>
    ''' Reads the element from the readable session and decides the new state. A non-OK disk result
    ''' means the record is gone, so the handle becomes LoadedDeleted; success attaches the element
    ''' and makes it Occupied. The unique ID is then cross-checked and, except for System elements,
    ''' the container is made occupied and its containing field opened. Any failure code resets the
    ''' handle to Unloaded with no element.
    ''' </summary>
    Friend Function Load_try(ByVal zeCompromized As Collection, Optional ByVal CacheOlderSiblngs As ECacheOlderSiblngs = ECacheOlderSiblngs.No, Optional ByVal fOpeningParent As CField = Nothing) As ETryOpenResult

        If Me.p_bEmpty Then
            Return ETryOpenResult.GeneralFailure
        End If

        Dim tor As ETryOpenResult = ETryOpenResult.OK
        Dim s As CSession = m_dbs.p_ReadbleSession
        If s Is Nothing Then
            Return ETryOpenResult.NoReadableSession
        End If

        Dim e As CElement = New CElement(m_dbs)
        Dim DiskLoadSuccessResult As EDiskLoadResult = EDiskLoadResult.OK
        Try
            DiskLoadSuccessResult = e.io_InitFromSession(Me, s, zeCompromized, CacheOlderSiblngs)
        Catch ex As IO.IOException
            m_dbs.DisconnectFromDiskError()
            tor = ETryOpenResult.Disconnected
        End Try

        If tor = ETryOpenResult.OK Then
            If DiskLoadSuccessResult <> EDiskLoadResult.OK Then
                ' tor stays OK here, so the LoadedDeleted state survives the cleanup at the end.
                Me.SetState(EEiidState.LoadedDeleted, m_dbs.GetNextChangeId)
            Else
                m_e = e
                Me.SetState(EEiidState.Occupied, m_dbs.GetNextChangeId)
                ' The record now holds a different element than the one this handle was created
                ' for.
                If m_e.m_iUniqueId <> m_iUniqueId Then
                    tor = ETryOpenResult.GeneralFailure
                End If
                If tor = ETryOpenResult.OK AndAlso m_et.m_sName <> "System" Then
                    ' Walks up the container chain, loading each ancestor that is still Unloaded.
                    ' The climb stops at an already loaded ancestor or at a System element.
                    tor = m_e.m_eiidContainer.EnsureOccupiedWithRecover_try()
                    gAssert(tor <> ETryOpenResult.NoReadableSession)
                    If tor = ETryOpenResult.OK Then
                        ' An explicit opening parent is used when the caller supplies one;
                        ' otherwise the element's own container field is used. A field that is
                        ' already open or opening is not opened again.
                        If fOpeningParent Is Nothing Then fOpeningParent = m_e.p_fContainer
                        If fOpeningParent IsNot Nothing Then
                            If Not fOpeningParent.p_bIsOpenOrOpening Then
                                tor = fOpeningParent.EnsureOpen_try(False)
                                gAssert(tor <> ETryOpenResult.NoReadableSession)
                            End If
                        Else
                            gStop()
                        End If
                    End If
                End If
            End If
        End If

        ' A failure that comes after the state was set to Occupied still reaches here, so the
        ' element is detached again and watchers see Unloaded.
        If tor <> ETryOpenResult.OK Then
            m_e = Nothing
            Me.SetState(EEiidState.Unloaded, m_dbs.GetNextChangeId)
        End If

        Return tor

    End Function

    ''' <summary>
    ''' Only an Unloaded handle is loaded. Every other state, including LoadedDeleted, returns OK
    ''' untouched.
    ''' </summary>
    Friend Function EnsureLoaded_try(Optional ByVal CacheOlderSiblngs As ECacheOlderSiblngs = ECacheOlderSiblngs.No, Optional ByVal zeCompromized As Collection = Nothing, Optional ByVal fOpeningParent As CField = Nothing) As ETryOpenResult

        Dim tor As ETryOpenResult = ETryOpenResult.OK

        If Me.p_State = EEiidState.Unloaded And tor = ETryOpenResult.OK Then
            tor = Me.Load_try(zeCompromized, CacheOlderSiblngs, fOpeningParent)
        End If

        Return tor

    End Function

    ''' <summary>
    ''' The next handle in order comes from the element's order-up link. It is Nothing when the
    ''' handle is not occupied.
    ''' </summary>
    Public ReadOnly Property p_Next() As CEIID
        Get
            gAssert(m_et IsNot Nothing, "Type is not present.")
            If Me.p_bIsOccupied Then
                Return p_e.p_eiidOrderUp
            End If
            Return Nothing
        End Get
    End Property

#End Region

#Region "Lifetime"

    ''' <summary>
    ''' Every constructor chains here, so each instance gets a local key and is counted in
    ''' m_iNumberOfEiidsInstanciated.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        NullInit()
        m_iNumberOfEiidsInstanciated += 1
    End Sub

    Public Sub New(ByVal db As CDataBase)
        Me.New()
        m_dbs = db
    End Sub

#End Region

    '------------------------------------------------------------------------------------------------------------------------------------------------

    Friend Sub WriteToBw(ByVal bw As IO.BinaryWriter)
        ' A Static local in an instance method keeps one reusable CERef per handle between calls.
        Static bm As CERef
        If bm Is Nothing Then bm = New CERef

        ' The layout is a Boolean presence flag, followed for non-empty handles by the type uid,
        ' record and unique ID written by CERef. ReadEiidFromBr reads the same layout.
        If p_bEmpty Then
            bw.Write(False)
        Else
            bw.Write(True)
            bm.m_uid = m_et.m_uid
            bm.m_iRec = m_iRec
            bm.m_idUnique = m_iUniqueId
            bm.WriteToBw_io(bw)
        End If
    End Sub

    Friend Shared Function ReadEiidFromBr(ByVal db As CDataBase, ByVal br As IO.BinaryReader) As CEIID
        ' In this Shared method, the Static buffer is one CERef shared by all calls.
        Static bn As CERef

        If bn Is Nothing Then bn = New CERef

        Dim f As Boolean = br.ReadBoolean
        If f Then
            bn.LoadFromBr_io(br)
            ' A present triple is resolved through the data dictionary. A False flag maps to the
            ' database's empty handle.
            Return db.m_DataDictionary.GetEiid(bn.m_uid, bn.m_iRec, bn.m_idUnique)
        Else
            Return db.m_eiidEmpty
        End If

    End Function

    ''' <summary>
    ''' Marks this occupied handle PreDeleted silently and cascades PreDelete into each open
    ''' composite-reference child field. It then raises ElementDeletion on the element, logs, and
    ''' registers the deletion with the type. Because the state is set first, p_e already returns
    ''' Nothing, which is why m_e is used directly below.
    ''' </summary>
    Friend Sub PreDelete(ByVal iChangeId As Int32)

        gAssert(Me.p_bIsOccupied)

        If Not Me.p_bIsOccupied Then
        Else

            Me.SetState(EEiidState.PreDeleted, iChangeId)

            For Each kvp As KeyValuePair(Of Int32, CField) In Me.m_e.m_zFields
                Dim f As CField = kvp.Value
                If f.p_st = EStorageType.EiidCompRef AndAlso f.p_bIsOpenOrOpening Then
                    f.PreDelete(iChangeId)
                End If
            Next

            Me.m_e.Event_WatchableChange(EChageType.ElementDeletion, iChangeId)

            g_Log.Log("ElLife", ell.Info, "PreDeleting " & Me.p_sDescription)

            Me.RegisterDeletionWithType()

        End If

    End Sub

    ''' <summary>
    ''' Occupied: fires the unloading and change events on the element, unloads all descendants
    ''' first when asked, breaks the link in both directions and goes Unloaded. LoadedDeleted:
    ''' handlers of Event_UnloadingDeleted may cancel by setting m_bCancelUnload. Other states are
    ''' left alone.
    ''' </summary>
    Friend Function Unload(ByVal UnloadDepth As EUnloadDepth, ByVal iChangeId As Int32) As Boolean

        gAssert(m_et IsNot Nothing, "Type is not present.")

        Select Case p_State

            Case EEiidState.Occupied
                m_e.Event_Unloading(iChangeId)
                m_e.Event_WatchableChange(EChageType.ElementUnloaded, iChangeId)

                If UnloadDepth = EUnloadDepth.AllDescendants Then
                    m_e.UnloadChildren(EUnloadDepth.AllDescendants, iChangeId)
                End If

                ' Clearing the element's back-reference before dropping m_e keeps the detached
                ' element from pointing at this handle.
                m_e.m_eiid = Nothing
                m_e = Nothing
                Me.SetState(EEiidState.Unloaded, iChangeId)

            Case EEiidState.LoadedDeleted
                gAssert(m_e Is Nothing)
                Dim ec As New CEventArgs_UnloadingDeleted
                Me.OnUnloadingDeleted(ec)
                If ec.m_bCancelUnload = False Then
                    g_Log.Log("ElLife", ell.Info, "Unloading - deleted row " & Me.p_sDescription)
                    Me.SetState(EEiidState.Unloaded, iChangeId)
                End If

        End Select

    End Function

    ''' <summary>
    ''' A handle without an attached element is not loaded for this check and is assumed to be
    ''' global. A loaded local handle is globalized on the spot, and the final assert requires a
    ''' global handle either way.
    ''' </summary>
    Friend Sub ex_EnsureGlobal(ByVal zdeDirty As Collection)
        If m_e Is Nothing Then
            'if it is not loaded, do not load it, assume that it is global
            gAssert(Not Me.p_bIsLocalElementInstance)
        Else
            gAssert(m_et IsNot Nothing, "Type is not present.")
            If Me.p_bIsLocalElementInstance Then
                Me.ex_GlobalizeSelf(zdeDirty)
            End If
        End If
        gAssert(Not Me.p_bIsLocalElementInstance, "Could not write eiid because it is local.")
    End Sub

    ''' <summary>
    ''' Writes the type uid (0 when there is no type), the record number and the unique ID, in that
    ''' order. An I/O error disconnects the database and is rethrown as CException_DbDisconnected.
    ''' Local handles are refused.
    ''' </summary>
    Friend Sub ex_Write(ByVal file As CChangor, ByVal zdeDirty As Collection)
        If Me.p_bIsLocalElementInstance Then
            gAssert(False, "Could not write eiid because it is local.")
        Else
            Try
                If m_et Is Nothing Then
                    file.Write_io(0L)
                Else
                    file.Write_io(m_et.m_uid)
                End If
                file.Write_io(m_iRec)
                file.Write_io(m_iUniqueId)
            Catch ex As IO.IOException
                m_dbs.DisconnectFromDiskError()
                Throw New CException_DbDisconnected
            End Try
        End If
    End Sub

    Public ReadOnly Property p_StartOfRecordd() As Int64
        Get
            ' Local handles have no disk record, which is signalled by -1.
            If p_bIsLocalElementInstance Then Return -1
            Return Me.m_et.p_StartOfRecordd(Me.m_iRec)
        End Get
    End Property

    ''' <summary>
    ''' Attaches a newly built element without changing the state. SetLoadedElement is the variant
    ''' that also sets Occupied.
    ''' </summary>
    Friend Function LoadWithLocal(ByVal bIsDirty As Boolean, ByVal db As CDataBase) As CElement
        gAssert(m_e Is Nothing)
        m_e = New CElement(bIsDirty, Me, db, "")
        Return m_e
    End Function

    ''' <summary>
    ''' If either side is empty or Nothing per IsEiidEmptyOrNothing, the result is whether both are.
    ''' Otherwise only the identical instance matches, so two distinct objects with equal triples
    ''' give False.
    ''' </summary>
    Friend Shared Function IsSame(ByVal eiid1 As CEIID, ByVal eiid2 As CEIID) As Boolean

        Dim b1 As Boolean = IsEiidEmptyOrNothing(eiid1)
        Dim b2 As Boolean = IsEiidEmptyOrNothing(eiid2)

        If (b1 Or b2) Then Return b1 = b2

        Return eiid1 Is eiid2

    End Function

    ''' <summary>
    ''' Links element and handle in both directions and makes the handle Occupied with a fresh
    ''' change id. Asserts that no element was attached before.
    ''' </summary>
    Friend Sub SetLoadedElement(ByVal e As CElement)
        gAssert(m_et IsNot Nothing, "Type is not present.")
        gAssert(m_e Is Nothing, "Can not set eiid's local element because it already has one.")
        m_e = e
        e.m_eiid = Me
        Me.SetState(EEiidState.Occupied, m_dbs.GetNextChangeId)
    End Sub

    Friend ReadOnly Property p_sBareReference() As String
        Get
            If m_et IsNot Nothing Then
                Return m_et.p_sName & "." & Me.p_iUniqueID.ToString
            End If
            Return "Empty"
        End Get
    End Property

    ''' <summary>
    ''' The value of the type's TitleKey field for an occupied handle. It is "" if the type has no
    ''' such field or the handle is not occupied.
    ''' </summary>
    Friend ReadOnly Property p_sTitleKey() As String
        Get
            If Me.p_bIsLoaded AndAlso Me.p_bIsOccupied Then
                Dim fd As CFieldDef = m_et.p_FieldDef(EPredefinedPropertyIDs.TitleKey)
                If fd IsNot Nothing Then
                    Return p_e.p_fval_str(fd.p_sName)
                End If
            End If
            Return ""
        End Get
    End Property


    ''' <summary>
    ''' Falls back in order: a non-empty RefStr field, then TitleKey, then "Type.uniqueId". A loaded
    ''' but non-occupied handle shows the bare reference with " (Deleted)", and an unloaded handle
    ''' gives "".
    ''' </summary>
    Friend ReadOnly Property p_sReference() As String
        Get
            If Me.p_bIsLoaded Then
                If Me.p_bIsOccupied Then
                    Dim fd As CFieldDef = m_et.p_FieldDef(EPredefinedPropertyIDs.RefStr)
                    Dim sReference As String
                    If fd IsNot Nothing Then
                        sReference = p_e.p_fval_str(fd.p_sName)
                        If sReference <> "" Then
                            Return sReference
                        End If
                    End If
                    Dim st As String = Me.p_sTitleKey
                    If st <> "" Then Return st
                    Return Me.p_sBareReference
                Else
                    Return p_sBareReference & " (Deleted)"
                End If
            End If
            Return ""
        End Get
    End Property

    ''' <summary>
    ''' Loads if needed, then opens the element and, through the True argument, its children.
    ''' </summary>
    Friend Function TryEnsureOpenAndAllChildren() As ETryOpenResult
        Dim tor As ETryOpenResult = Me.EnsureLoaded_try()
        If tor = ETryOpenResult.OK Then
            tor = p_e.EnsureOpen_try(True)
        End If
        Return tor
    End Function

    ''' <summary>
    ''' First tries inside whatever session exists. On NoReadableSession it opens a temporary read
    ''' session, loads again, rejects a non-occupied handle as Invallid, opens the children and
    ''' closes the session. A failure to close reports Disconnected, overriding earlier results.
    ''' </summary>
    Friend Function EnsureLoadedAndAllChildren_Val() As EOpenResult
        Dim tor As ETryOpenResult = TryEnsureOpenAndAllChildren()
        If tor = ETryOpenResult.NoReadableSession Then
            Dim idCycle As Int32 = m_dbs.StartReadSession_att()
            tor = modSession.idSessionToTor(idCycle)
            If tor = ETryOpenResult.OK Then
                tor = Me.EnsureLoaded_try()
                If tor <> ETryOpenResult.OK Then
                ElseIf Not Me.p_bIsOccupied Then
                    tor = ETryOpenResult.Invallid
                Else
                    tor = TryEnsureOpenAndAllChildren()
                End If
                If Not m_dbs.EndReadSession_att(idCycle) Then
                    tor = ETryOpenResult.Disconnected
                End If
            End If
        End If

        Return TorToEor(tor)

    End Function

    ''' <summary>
    ''' A missing read session is raised as Exception_SessionClosed instead of opening one. Any
    ''' other failure maps to GeneralFailure.
    ''' </summary>
    Friend Function EnsureLoaded_Unsafe() As EOpenResult
        Select Case Me.EnsureLoaded_try()
            Case ETryOpenResult.OK : Return EOpenResult.OK
            Case ETryOpenResult.NoReadableSession : Throw New Exception_SessionClosed
            Case Else : Return EOpenResult.GeneralFailure
        End Select
    End Function

    ''' <summary>
    ''' Like EnsureLoadedAndAllChildren_Val, but only loads: within a temporary read session it
    ''' loads only valid handles. A failure to end the session reports GeneralFailure.
    ''' </summary>
    Friend Function EnsureLoaded_Val() As EOpenResult
        Dim tor As ETryOpenResult = Me.EnsureLoaded_try()
        If tor = ETryOpenResult.NoReadableSession Then
            Dim idCycle As Int32 = m_dbs.StartReadSession_att()
            tor = modSession.idSessionToTor(idCycle)
            If tor = ETryOpenResult.OK Then
                If p_bIsvallid() Then
                    tor = EnsureLoaded_try()
                Else
                    tor = ETryOpenResult.GeneralFailure
                End If
                If Not m_dbs.EndReadSession_att(idCycle) Then
                    tor = ETryOpenResult.GeneralFailure
                End If
            End If
        End If
        Return TorToEor(tor)
    End Function

    ''' <summary>
    ''' Builds a typed handle for a given record and unique ID. The parameterless constructor runs
    ''' first to assign the local key.
    ''' </summary>
    Public Sub New(ByVal et As CElementType, ByVal iRec As Int32, ByVal iUniqueId As Int32, ByVal db As CDataBase)
        Me.New()
        gAssert(et IsNot Nothing, "Type is not present.")
        m_et = et
        m_iUniqueId = iUniqueId
        m_iRec = iRec
        m_dbs = db
    End Sub

#Region "Calc IObj"
    Friend ReadOnly Property p_ObjDef() As IObjDef Implements IXTETO.calc.IObj.p_ObjDef
        Get
            gAssert(m_et IsNot Nothing)
            Return m_et
        End Get
    End Property

    ''' <summary>
    ''' The parent is the container handle, available only while an element is attached.
    ''' </summary>
    Friend ReadOnly Property p_objParent() As calc.IObj
        Get
            If Me.m_e IsNot Nothing Then Return Me.m_e.m_eiidContainer
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Resolves a property in a fixed order of precedence: the UniqueStamp pseudo-property, then
    ''' LocalSiblings when the container field refers to an element type, then a stored field, then
    ''' a parent-reference property, and finally a calculated value. Loading happens only when ua is
    ''' given. An unoccupied handle yields Nothing.
    ''' </summary>
    Friend Function GetObjPropertyValue_try_ornot(ByVal idPropDef As Int32, ByVal ua As CUpdateArgs, ByRef value As Object) As ETryOpenResult _
    Implements IObj.GetPropertyValue_try

        Dim tor As ETryOpenResult = ETryOpenResult.OK

        If ua IsNot Nothing Then 'Occupation refresh. Can still go on if parameter is nothing.
            tor = Me.EnsureLoaded_try()
        End If

        If tor = ETryOpenResult.OK Then
            If Me.p_bIsOccupied Then
                Dim WasHandled As Boolean = False

                If tor = ETryOpenResult.OK And idPropDef = CInt(EPredefinedPropertyIDs.UniqueStamp) Then
                    value = Me.m_iUniqueId
                    WasHandled = True
                End If

                If tor = ETryOpenResult.OK And idPropDef = CInt(EPredefinedPropertyIDs.LocalSiblings) AndAlso WasHandled = False Then
                    If Me.p_e.p_fContainer.p_uidRefElementType <> 0 Then
                        'could be an array element or an list element, that what is reuired, a list
                        value = Me.p_e.p_fContainer.m_zeiidList
                        WasHandled = True
                    End If
                End If

                If tor = ETryOpenResult.OK And WasHandled = False Then
                    Dim field As CField = Me.m_e.p_field(idPropDef)
                    If field IsNot Nothing Then 'ok - a) empty b) normal field
                        WasHandled = True
                        tor = field.GetLoadedValue_try_ornot(value, ua)
                    End If
                End If

                If tor = ETryOpenResult.OK And WasHandled = False Then
                    Dim pd As CParentrPropDef = Me.p_et.p_ParentPropDef(idPropDef)
                    If pd IsNot Nothing Then 'ParentRef
                        WasHandled = True
                        Dim eiidParent As CEIID = Me.m_e.m_eiidContainer
                        ' value is set only when the container's type matches the property's
                        ' container type and the container is occupied; otherwise it is left as
                        ' passed in.
                        If eiidParent IsNot Nothing AndAlso _
                eiidParent.p_et.m_uid = pd.m_uidEtContainer Then
                            If eiidParent.p_bIsOccupied Then
                                value = eiidParent
                            Else
                                gStop()
                            End If
                        End If
                    End If
                End If

                If tor = ETryOpenResult.OK And WasHandled = False Then
                    tor = Me.m_e.GetCalculatedPropertyValue_try_ornot(idPropDef, ua, value, "")
                End If

            Else
                value = Nothing
            End If
        End If

        Return tor

    End Function

    Friend ReadOnly Property p_bIsLoadedAndDeleted() As Boolean
        Get
            Return p_State = EEiidState.LoadedDeleted
        End Get
    End Property

    ''' <summary>
    ''' Stamps this handle for the cycle and climbs the container chain without descendants. A
    ''' handle already stamped in this cycle does not climb again. With Yes it also descends through
    ''' every composite-reference field, whether or not it was stamped.
    ''' </summary>
    Friend Sub MarkAsNonGarbage(ByVal idGarbageCollectionCycle As CUpdateArgs, ByVal AllDescendants As EAllDescendants)
        If m_iGarbageCollectionCycleMark <> idGarbageCollectionCycle.m_idCycle Then
            m_iGarbageCollectionCycleMark = idGarbageCollectionCycle.m_idCycle
            If Me.p_bIsOccupied AndAlso p_e.p_eContainer IsNot Nothing Then
                p_e.p_eContainer.MarkAsNonGarbage(idGarbageCollectionCycle, EAllDescendants.No)
            End If
        End If
        If AllDescendants = EAllDescendants.Yes Then
            For Each kvp As KeyValuePair(Of Int32, CField) In Me.p_e.m_zFields
                Dim f As CField = kvp.Value
                If f.p_st = EStorageType.EiidCompRef Then
                    f.MarkChildrenAsNonGarbage(idGarbageCollectionCycle, EAllDescendants.Yes)
                End If
            Next
        End If
    End Sub

    Friend Sub MarkAsLoadedDeleted()
        m_e = Nothing
        Me.SetState(EEiidState.LoadedDeleted, m_dbs.GetNextChangeId)
    End Sub

    ''' <summary>
    ''' IObj entry point: marks through the element, which climbs to the containers, only the first
    ''' time in a cycle, then stamps the cycle id.
    ''' </summary>
    Friend Sub MarkAsNonGarbage(ByVal idGarbageCollectionCycle As CUpdateArgs) Implements calc.IObj.MarkAsNonGarbage
        If Me.m_iGarbageCollectionCycleMark <> idGarbageCollectionCycle.m_idCycle Then
            If Me.p_bIsOccupied Then
                p_e.MarkAsNonGarbage(idGarbageCollectionCycle, EAllDescendants.No)
            End If
            Me.m_iGarbageCollectionCycleMark = idGarbageCollectionCycle.m_idCycle
        End If
    End Sub

    ''' <summary>
    ''' For the calc engine, open means occupied.
    ''' </summary>
    Friend Function obj_EnsureOpen_try() As ETryOpenResult Implements IObj.EnsureOpen_try
        Return EnsureOccupied_try()
    End Function

    ''' <summary>
    ''' Occupied handles show their reference string; others show the description with its state
    ''' suffix.
    ''' </summary>
    Public ReadOnly Property p_sInstanceTitle() As String Implements IXTETO.calc.IObj.p_sInstanceTitle
        Get
            If Me.p_bIsOccupied Then
                Return Me.p_sReference
            Else
                Return p_sDescription
            End If
        End Get
    End Property

    ''' <summary>
    ''' Uses the per-instance local key, so two handles for the same record have different unique
    ''' keys.
    ''' </summary>
    Public ReadOnly Property p_sUniqueKey() As String Implements IXTETO.calc.IObj.p_sUniqueKey
        Get
            Return Me.p_sLocalInstKey
        End Get
    End Property

#End Region

    ''' <summary>
    ''' When both handles are occupied, compares them by the type's sorted-by field according to its
    ''' data type; e.g. two Int fields holding 7 and 9 give -1. An unlisted data type or a missing
    ''' field falls back to the unique ID. If either side is not occupied, the result is 0.
    ''' </summary>
    Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
        If Me.p_bIsOccupied Then
            Dim ei As CEIID = obj
            If ei.p_bIsOccupied Then
                Dim fd As CFieldDef = Me.p_et.p_FieldDef(Me.p_et.p_fidSortedBy)
                If fd IsNot Nothing Then
                    Select Case fd.m_edt
                        Case EDataType.D8 : Return Me.p_e.p_fval_date(fd.p_sName).CompareTo(ei.p_e.p_fval_date(fd.p_sName))
                        Case EDataType.Duration : Return Me.p_e.p_fval_duration(fd.p_sName).CompareTo(ei.p_e.p_fval_duration(fd.p_sName))
                        Case EDataType.Float : Return Me.p_e.p_fval_float(fd.p_sName).CompareTo(ei.p_e.p_fval_float(fd.p_sName))
                        Case EDataType.Int : Return Me.p_e.p_fval_int64(fd.p_sName).CompareTo(ei.p_e.p_fval_int64(fd.p_sName))
                        Case EDataType.Str : Return Me.p_e.p_fval_str(fd.p_sName).CompareTo(ei.p_e.p_fval_str(fd.p_sName))
                    End Select
                End If
                Return Me.p_iUniqueID.CompareTo(ei.p_iUniqueID)
            End If
        End If
        Return 0
    End Function


End Class
End Namespace
