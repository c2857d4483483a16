Option Strict Off
Option Explicit On

Imports ixteto.general
Imports IXTETO.Storage
Imports System.IO

Namespace Element
    Friend MustInherit Class CSession

        '----------------------------------------------------------------------------------
        '- Base Class for CSession_Data and CSession_Comms
        '- Each ce model has one or more users represented by instances of
        '- cUseridOrUsers. Each possible mode of operation at each user
        '- (SuOrUser) has its own session.  These are represented by instances of
        '- CSession. A CSession is perhaps the fundamental control mechanism of the
        '- element server. When all the required data for manipulating the element
        '- world are not already loaded they must be loaded in the context of a
        '- session. Similarly, before any volatile elements can be crystallised to
        '- permanent storage this is done within the context of a session. CSessions
        '- also handle the interaction between all the different types of element.
        '- This means various local events have the option, at opening and closure
        '- of sessions, to acquire further areas of the element world from the
        '- database.  In crystallization following the closure of a session, if all
        '- the required elements have been saved then attempts can be made to check
        '- for undone references and save parents.
        '-
        '- CSession is a key class of this project. It forms part of the element
        '- "back end" and manages important actions for
        '- SuOrUsers, for instance allowing them to open and close, add, edit, replace
        '- and delete elements, and, in theory perhaps at sometime in the future,
        '- even perform the function of a local server from time to time.  Most
        '- crucially CSession maintains the inverted tree of loaded or provisional
        '- elements.  This is done using two key collections, AR_ELE_m_zElements and
        '- m_Cache. Instances of CSession are created under one of the Eics as
        '- OpenNewSession and within the context which allows all the
        '- types of session concerned to be opened with regard to the permissions of
        '- the current user.
        '----------------------------------------------------------------------------------
        '- CSession is abstract - its methods and properties are implemented by the derived classes CSession_Data and CSession_Comms
        '----------------------------------------------------------------------------------

        '=================================================================
        ' The Wholesale Open Session stuff. Wholesale session class variables
        '=================================================================
        Protected m_dbs As CDataBase
        Protected m_envContext As calc.IEnv
        Protected m_iSessionNumber As Integer = -1

        ''' <summary>
        ''' -1 means no server session, and p_bIsOpen relies on this.
        ''' </summary>
        Protected m_iSessionID As Integer = -1 'Must be the same as the local index of the session for this user on the server. So quite small -typically < 20 or so.
        Protected m_zContexts As New Collection
        Protected m_bIsOpen As Boolean = False 'When real open and instance - IDs and Contexts filled - this is True.
        Protected m_bVerify As Boolean = False 'When first opened these are restored to the state saved at end of last session
        Protected m_bAborting As Boolean = False 'To protect against being called recursively.

        Private m_RecalcPolicyOverride As ERecalculateInstruction = ERecalculateInstruction.AsPerUserPolicy

        Friend m_zUpdateTags As Microsoft.VisualBasic.Collection = New Collection

        Private m_iChangeId As Integer = -1

        '=================================================================
        ' Property Methods and Property Variables
        '=================================================================

        ReadOnly Property p_db() As CDataBase
            Get
                p_db = m_dbs
            End Get
        End Property
        ReadOnly Property p_iSessionNumber() As Integer
            Get
                p_iSessionNumber = m_iSessionNumber
            End Get
        End Property
        Friend Sub AddUpdateTag(ByVal sUpdateTag As String)
            ' The tag is also its key, so adding the same tag twice throws ArgumentException.
            m_zUpdateTags.Add(sUpdateTag, sUpdateTag)
        End Sub
        Friend Overridable Sub PreCloseActions()
            'To do if necesary in derived classes.
        End Sub
        Friend ReadOnly Property p_RecalcPolicyOverride() As ERecalculateInstruction
            Get
                Return m_RecalcPolicyOverride
            End Get
        End Property

        Friend Sub EnsureFullRecalcRefreshAtExit()
            ' Forces a full recalculation at exit, regardless of the user's policy.
            SetTermincalRecalcPolicyOverride(ERecalculateInstruction.Yes_OverridingUserPolicy)
        End Sub

        Friend ReadOnly Property p_iSessionID() As Integer
            Get
                p_iSessionID = m_iSessionID
            End Get
        End Property

        Friend Sub SetTermincalRecalcPolicyOverride(ByVal RecalcPolicyOverride As ERecalculateInstruction)
            m_RecalcPolicyOverride = RecalcPolicyOverride
        End Sub

        '=================================================================
        ' Methods, Properties and Variables to support transactional file ops.
        '=================================================================

        ' CSession.Att_DoOpen
        '  This is the real session opening method. It is Friend because it is ultimately called from an Eic as BeginTransaction.
        '   It opens all  the necessary session related objects and must be overridden for every descendent of Session.
        Friend MustOverride Function Att_DoOpen(ByVal iOldDataDictionaryVersion As Integer, ByRef iSystemElementFieldsVersion As Integer, ByRef accseekNewDataDictionary As CAccessor_Seekable, ByRef sError As String) As EOpenResult

        ' CSession.Att_DoClose
        '  This is the real session closing and crystallizing method. Private (so far) I think it should remain that way.
        '   It closes all  the necessary session related objects and must be overridden for every descendent of CSession.
        Protected MustOverride Function Att_DoClose(ByRef sError As String) As Boolean

        Friend Overridable Sub CacheSideTree_io(ByVal eBase As CElement)
            'To be overriden by cSession_Comms.
        End Sub

        Friend Overridable Function DebugCheckFreeRecordLinking(ByVal et As CElementType, ByVal bPrint As Boolean, ByVal zOtherSideResults As Microsoft.VisualBasic.Collection) As CRecCheckResult
            'dummy return
            DebugCheckFreeRecordLinking = Nothing
        End Function

        Public MustOverride Sub VerifyDeletedEiids_ex()

        Public MustOverride Function GetRecValues_io(ByVal FieldRequest As CFieldRequest) As CRecValues

        Public MustOverride Function GetElementFileHeaderAccessor_io(ByVal et As CElementType) As CAccessor

        Public MustOverride Function GetElementRecAccessor_io(ByVal et As CElementType, ByVal iRec As Integer, ByVal RecBits As ERecBits, Optional ByVal CacheOlderSiblngs As ECacheOlderSiblngs = ECacheOlderSiblngs.No) As CAccessor_Seekable

        Public MustOverride ReadOnly Property p_SessionType() As ESessionType

        ''' <summary>
        ''' accseekNewDD is Nothing when the data design has not changed.
        ''' </summary>
        Public Overridable Sub VerifyDatabase_AR_Ex(ByVal ds As CSessionEventDesc, ByVal iCurrentSystemElementFieldsVersion As Integer, ByVal accseekNewDD As CAccessor_Seekable)

            m_dbs.VerifyLocalDataBaseImage_AR_ex(Me, ds, iCurrentSystemElementFieldsVersion, accseekNewDD)
        End Sub

        Public Function Att_Abort() As Boolean
            'Makes sure that DoAbort is only called 1x.
            'dii When using RollBackSessionTransaction a problem arose when the access to the dB files failed due to a disk error. This function now contains an error trap. Once the error has occured m_bAborting is set to FALSE and we stop trying to roll back.
            'FYJ This behaviour seems undesirable. Without disk access the Abort could not restore the state of the session before abort so the different tables and session would quickly become inconsistent especially while the effect of the scheme table change is limited. There is a chance however (unknown and unproved) that an error is normally returned by one of the sub Aborts leaving the session in an OK state.

            Try
                ' Guards against DoAbort re-entering through Att_Abort. The flag is reset however
                ' DoAbort ends. Only IOException disconnects, and other exceptions propagate to the caller.
                If Not m_bAborting Then
                    m_bAborting = True
                    Try
                        Me.DoAbort()
                    Finally
                        m_bAborting = False
                    End Try
                End If
                Att_Abort = True
            Catch ex As System.IO.IOException
                ' Disk failure during abort ends the connection, and Att_Abort returns False.
                m_dbs.DisconnectFromDiskError()
                m_bAborting = False
                Att_Abort = False
            End Try
        End Function

        Public Overridable Sub DoAbort()

        End Sub
        Public Overridable Function bIsWriteable() As Boolean
            Return False
        End Function

        Friend Function Att_EnsureOpen() As EOpenResult
            '- Start a session on the Sesss_Type if not already open.
            Att_EnsureOpen = EOpenResult.OK

            If Not p_bIsOpen Then

                ' Ensuring an open always verifies the local image.
                Att_EnsureOpen = Att_Open_(New CSessionEventDesc(p_SessionType, ESessionBit.AfterOpen), True)
            End If
        End Function

        Friend ReadOnly Property p_iChangeId() As Integer
            Get
                Return m_iChangeId
            End Get
        End Property

        Friend Function Att_Open_(ByVal ds As CSessionEventDesc, Optional ByVal bVerify As Boolean = True) As EOpenResult
            '- Start a session on the specified database.
            'Declarations
            Dim accseekNewDD As CAccessor_Seekable
            Dim iOldDDVersion As Integer
            Dim iSystemElementFieldsVersion As Integer

            Att_Open_ = EOpenResult.OK
            Dim sError As String = ""

            ' Precondition: the session must not already be open.
            gAssert(Not p_bIsOpen, "")

            g_Log.Log("Write", ell.Info, "################################### Opening Session - verify = " & bVerify.ToString)

            '-We want t compare the ID of the old data dictionary with the current ID, however, if we are not doing a session open verify
            '- then pass a deliberatly wrong old ID. The real one will come in on the accessor.
            iSystemElementFieldsVersion = 0
            iOldDDVersion = m_dbs.p_iDataDictionaryVersion
            ' The -2 never matches a real dictionary version, so without verify the server is made
            ' to treat the design as changed. The current dictionary then comes back on
            ' accseekNewDD.
            If Not bVerify Then iOldDDVersion = -2
            Att_Open_ = Att_DoOpen(iOldDDVersion, iSystemElementFieldsVersion, accseekNewDD, sError)
            'error open faile during opening -- note Att_DoOpen resets all session and
            'element and file variabels to thier entry conditions on fatals

            If Att_Open_ = EOpenResult.OK Then
                'Initial new element related tasks.
                'Establish a change identifier for this session.

                m_dbs.AdvanceIdCycle()
                m_iChangeId = MakeNextChangeId()

                'Load some minimal data required to perform the session verification.

                'Verififcation data load and verification - mostly data transfer with relatively fiew overloaded functions
                If bVerify Then
                    Try
                        VerifyDatabase_AR_Ex(ds, iSystemElementFieldsVersion, accseekNewDD)

                        ' Verification must leave no pending element changes.
                        m_dbs.AssertElementTreeIsClean()

                    Catch ex As CException_DbDisconnected
                        Att_Open_ = EOpenResult.Disconnected
                        m_iSessionID = -1
                    End Try
                End If

                If Att_Open_ = EOpenResult.OK Then
                    ' A second change ID is taken after verification, so the ID the open session
                    ' works under differs from the one current while verifying.
                    m_iChangeId = MakeNextChangeId()

                    'Importnantly this being set is taken as a condition that the
                    'session is now open and ready to accept input - done by local windows
                    '(Element processing oriented) in their "Form_Activate" Sub.
                    'Regarding multiple forms for diffrent element types and documents canged made etc, the
                    'first window to activate and so open, this session triggers a subsequent window
                    'opening its session etc.

                    m_bIsOpen = True

                End If
            End If
        End Function
        Public Function Att_Close(ByRef sError As String) As Boolean 'Atttempt ot close the current session.
            Att_Close = True
            ' Closing a session that is not open returns True. m_bIsOpen is cleared even when
            ' Att_DoClose fails.
            If m_bIsOpen Then
                Att_Close = Att_DoClose(sError)
                m_bIsOpen = False
                ' After closing, the element tree must be clean and the data dictionary must not
                ' be dirty.
                m_dbs.AssertElementTreeIsClean()
                gAssert(Not m_dbs.m_DataDictionary.p_bIsDirty, "")
            End If
        End Function
        Public Sub New(ByVal envContext As calc.IEnv, ByVal db As CDataBase)
            MyBase.New()
            m_envContext = envContext
            m_dbs = db
            ' The session number comes from a counter on the database. It is separate from the
            ' server's session ID.
            m_iSessionNumber = db.GetNextSessionNumber
        End Sub


        Public Class CRecCheckResult
            Friend m_buffer() As Byte
        End Class

        Friend ReadOnly Property p_bIsOpen() As Boolean
            Get
                ' The open state is read from the server session ID, where -1 means no session.
                ' m_bIsOpen is not consulted here.
                p_bIsOpen = Not (m_iSessionID = -1)
            End Get
        End Property


    End Class 'Of CSession Class Module

    ''' <summary>
    ''' A node in a binary tree of records with the side and field versions the holder has.
    ''' AddDirtyItems_io compares it against current record headers to choose what to send.
    ''' </summary>
    Friend Class CSideRec

        Friend m_iRec As Integer
        Friend m_iUniqueid As Integer
        Friend m_iSideVersion_left As Int16
        Friend m_iSideVersion_right As Int16
        Friend m_iFieldVersion As Integer
        Friend m_SideRec_Left As CSideRec
        Friend m_SideRec_Right As CSideRec

        Public Sub Log()
            g_Log.Log("iRecUid=" & m_iRec.ToString & "," & m_iUniqueid.ToString & " Sv=" & m_iSideVersion_left.ToString & "," & m_iSideVersion_right.ToString & " fv=" & m_iFieldVersion.ToString)

            g_Log.IncIndent()
            If Not m_SideRec_Left Is Nothing Then
                g_Log.Log("LEFT")
                g_Log.IncIndent()
                m_SideRec_Left.Log()
                g_Log.DecIndent()
            End If
            If Not m_SideRec_Right Is Nothing Then
                g_Log.Log("RIGHT")
                g_Log.IncIndent()
                m_SideRec_Right.Log()
                g_Log.DecIndent()
            End If
            g_Log.DecIndent()

        End Sub

        Public Sub AddDirtyItems_io(ByVal derCache As CDataEtReply, ByVal sReadable As CSession, ByVal et As CElementType, ByRef iCache As Integer)

            If et Is Nothing Then Exit Sub

            'Add the data item if the rec is loaded
            Dim hed As New CHeaderData
            Dim iUId As Integer = 0
            ' A Nothing accessor ends this node and its whole subtree without adding items.
            Dim accseek As CAccessor_Seekable = sReadable.GetElementRecAccessor_io(et, Me.m_iRec, ERecBits.HeaderAndBody)
            If accseek Is Nothing Then Exit Sub

            ' ReadRec_io advances the reader. The restore point lets the bytes copied below start
            ' where the record starts.
            accseek.SetRestorePoint()

            ' The unique ID check skips a record slot that now holds a different element than the
            ' one this node describes.
            If CElementType.ReadRec_io(accseek, iUId, hed, 0, 0) = ERecType.Loaded And iUId = Me.m_iUniqueid Then
                Dim recBits As ERecBits = ERecBits.Header

                ' The body is resent only when the field version the caller holds differs from the
                ' record's. Otherwise the header alone is enough.
                If Me.m_iFieldVersion <> hed.m_iFieldsVersion Then
                    recBits = ERecBits.HeaderAndBody
                End If
                Dim iLen As Integer = 0
                Dim diritem As CDataItemReply
                Dim iOffset As Integer = 0
                et.GetRecbitsOffesetStartAndLen(recBits, iOffset, iLen)

                accseek.ResetToRestorePoint()


                diritem = derCache.AddDataItemReply(iCache, EItemRequest.Rec, Me.m_iRec, recBits)
                diritem.m_bufferRecResult = accseek.m_BinaryReader.ReadBytes(iLen)
                ' iCache numbers the items added, and it is shared across the whole recursion
                ' through ByRef.
                iCache = iCache + 1

                ' A side subtree is walked only when the caller's side version differs from the
                ' record's current one. Unchanged subtrees send nothing.
                If m_SideRec_Left IsNot Nothing And Me.m_iSideVersion_left <> hed.m_iSidesVersion_left Then
                    Me.m_SideRec_Left.AddDirtyItems_io(derCache, sReadable, et, iCache)
                End If
                If m_SideRec_Right IsNot Nothing And Me.m_iSideVersion_right <> hed.m_iSidesVersion_right Then
                    Me.m_SideRec_Right.AddDirtyItems_io(derCache, sReadable, et, iCache)
                End If

            End If


        End Sub

        Public Sub AddSideRecKeys(ByVal uidEt As Int64, ByVal zSidesCached As Collection)
            ' Each key is added only once, because Collection.Add throws on a duplicate key.
            Dim sKey As String = CSession_Net.MakeSideCacheTreeKey(uidEt, Me.m_iUniqueid)
            If Not zSidesCached.Contains(sKey) Then
                zSidesCached.Add(sKey, sKey)
            End If
            If Not Me.m_SideRec_Left Is Nothing Then
                Me.m_SideRec_Left.AddSideRecKeys(uidEt, zSidesCached)
            End If

            If Not Me.m_SideRec_Right Is Nothing Then
                Me.m_SideRec_Right.AddSideRecKeys(uidEt, zSidesCached)
            End If
        End Sub
        Public Sub New()
            m_iRec = -1
        End Sub
        ''' <summary>
        ''' This reads a full node, rec number first, in the layout written by WriteToBw_io.
        ''' </summary>
        Public Sub New(ByVal br As BinaryReader)
            m_iRec = br.ReadInt32()
            LoadAllButRec(br)
        End Sub
        Private Sub LoadAllButRec(ByVal br As BinaryReader)
            Me.m_iUniqueid = br.ReadInt32
            Me.m_iSideVersion_left = br.ReadInt16
            Me.m_iSideVersion_right = br.ReadInt16
            Me.m_iFieldVersion = br.ReadInt32
            ' Each side is either -1 for absent, or a full child record that starts with its rec
            ' number. A child written with a negative rec number is therefore read back as absent.
            Dim iSideRec As Int32 = br.ReadInt32
            If iSideRec >= 0 Then
                Me.m_SideRec_Left = New CSideRec(iSideRec, br)
            End If
            iSideRec = br.ReadInt32
            If iSideRec >= 0 Then
                Me.m_SideRec_Right = New CSideRec(iSideRec, br)
            End If
        End Sub

        Public Sub New(ByVal iRec As Integer, ByVal br As BinaryReader)
            Me.m_iRec = iRec
            LoadAllButRec(br)
        End Sub

        ''' <summary>
        ''' Each node is written as rec Int32, unique ID Int32, left and right side versions Int16
        ''' each, and field version Int32, 16 bytes in all. Then the left and right children follow
        ''' in that order, or -1 for each one that is missing. The order must match LoadAllButRec.
        ''' </summary>
        Public Sub WriteToBw_io(ByVal bw As BinaryWriter)
            bw.Write(Me.m_iRec)
            bw.Write(Me.m_iUniqueid)
            bw.Write(Me.m_iSideVersion_left)
            bw.Write(Me.m_iSideVersion_right)
            bw.Write(Me.m_iFieldVersion)
            If Me.m_SideRec_Left Is Nothing Then
                bw.Write(-1I)
            Else
                Me.m_SideRec_Left.WriteToBw_io(bw)
            End If

            If Me.m_SideRec_Right Is Nothing Then
                bw.Write(-1I)
            Else
                Me.m_SideRec_Right.WriteToBw_io(bw)
            End If

        End Sub

        Public Sub New(ByVal iRec As Integer, ByVal iUniquId As Integer, ByVal iSideVersion_Left As Short, ByVal iSideVersion_Right As Short, ByVal iFieldVersion As Integer)
            m_iRec = iRec
            m_iUniqueid = iUniquId
            m_iSideVersion_left = iSideVersion_Left
            m_iSideVersion_right = iSideVersion_Right
            m_iFieldVersion = iFieldVersion
        End Sub

    End Class
    ''' <summary>
    ''' A request for a side tree. After the base fields it writes the element type uid as Int64,
    ''' then the tree. Load_io reads them back in the same order.
    ''' </summary>
    Class CInfo_RequestData_SideTreeCach_Call
        Inherits CInfo
        Friend m_uidEt As Long
        Friend m_SideRec As CSideRec
        Public Sub New()
            MyBase.new()
        End Sub
        Public Sub New(ByVal uidEt As Long, ByVal SideRec As CSideRec)
            MyBase.New()
            Me.m_uidEt = uidEt
            Me.m_SideRec = SideRec
        End Sub
        Public Sub New(ByVal env As calc.IEnv, ByVal br As System.IO.BinaryReader)
            MyBase.New(env, br)
        End Sub
        Overrides Sub Load_io(ByVal envContext As calc.IEnv, ByVal br As BinaryReader)
            MyBase.Load_io(envContext, br)
            m_uidEt = br.ReadInt64
            m_SideRec = New CSideRec(br)
        End Sub
        Overrides Sub WriteToBw_io(ByVal bw As BinaryWriter)
            MyBase.WriteToBw_io(bw)
            bw.Write(m_uidEt)
            m_SideRec.WriteToBw_io(bw)
        End Sub

    End Class
    ''' <summary>
    ''' Client session that fetches records from the server and keeps a size-limited cache of them.
    ''' The cache holds per-type file headers and records, plus keys of side trees already fetched.
    ''' </summary>
    Friend MustInherit Class CSession_Net
        Inherits CSession

        Protected m_Storage_NetworkClent As CStorage_NetworkClent

        '=================================================================
        ' Element world caching, when running in client/server mode.
        '=================================================================
        Private m_zElementTypeCaches As New Collection
        ''' <summary>
        ''' An estimate in bytes, with header-only records counted at 120.
        ''' </summary>
        Private m_iLenTotalRecsCached As Integer = 0
        ''' <summary>
        ''' Records are evicted in the order held by this queue.
        ''' </summary>
        Private m_queueRecCaches As New System.Collections.Generic.Queue(Of CRecCache)
        Private m_zSideCached As New Collection
        Public Overrides Function GetRecValues_io(ByVal FieldRequest As CFieldRequest) As CRecValues

            Dim binReader As System.IO.BinaryReader
            Dim oerror As EOpenResult = EOpenResult.OK

            Dim infoGetFieldValuesCall As New CInfo_GetFieldValues_Call(FieldRequest)

            oerror = m_Storage_NetworkClent.SendCmd(m_dbs, "GetFieldValues", infoGetFieldValuesCall, binReader, EReply.Yes)

            GetRecValues_io = Nothing
            If oerror = EOpenResult.OK Then

                Dim infoGetFieldValues_Ret As New CInfo_GetFieldValues_Ret
                infoGetFieldValues_Ret.Load_Cached_io(m_envContext, m_dbs, FieldRequest.m_zFieldIndexes, binReader)
                ' A malformed or failed reply disconnects the database. Every failure path ends in
                ' an IOException rather than a Nothing result.
                If infoGetFieldValues_Ret.m_bOK And Not infoGetFieldValues_Ret.m_bIsMalfored Then
                    GetRecValues_io = infoGetFieldValues_Ret.m_RecValues
                Else
                    m_dbs.Disconnect(infoGetFieldValues_Ret.m_sError)
                    oerror = EOpenResult.Disconnected
                End If
            End If
            If oerror <> EOpenResult.OK Then
                Throw New System.IO.IOException
            End If

        End Function

        Public Sub New(ByVal envContext As calc.IEnv, ByVal db As CDataBase, ByVal Storage_NetworkClent As CStorage_NetworkClent)
            MyBase.new(envContext, db)
            Me.m_Storage_NetworkClent = Storage_NetworkClent
        End Sub
        Friend Overrides Function Att_DoOpen(ByVal iOldDataDictionaryVersion As Integer, ByRef iSystemElementFieldsVersion As Integer, ByRef accseekNewDataDictionary As CAccessor_Seekable, ByRef sError As String) As EOpenResult
            Dim binReader As System.IO.BinaryReader
            Dim oerror As EOpenResult = EOpenResult.OK

            Dim infoOpenSession_Call As New CInfo_OpenSession_Call(Me.p_SessionType, m_dbs.p_iDataDictionaryVersion)

            oerror = m_Storage_NetworkClent.SendCmd(m_dbs, "OpentSessions", infoOpenSession_Call, binReader, EReply.Yes)
            If oerror = EOpenResult.OK Then
                Dim infoOpenSession_Ret As New CInfo_OpenSession_Ret(m_envContext, binReader)
                If infoOpenSession_Ret.m_bOK And Not infoOpenSession_Ret.m_bIsMalfored Then
                    Me.m_iSessionID = infoOpenSession_Ret.m_iSessionId
                    oerror = idSessionToEor(m_iSessionID)
                    If oerror = EOpenResult.OK Then
                        iSystemElementFieldsVersion = infoOpenSession_Ret.m_iSystemElementFieldsVersion
                        If infoOpenSession_Ret.m_bDataDesignChanged Then
                            ' A new design is passed back only when the server reports a change.
                            ' Otherwise accseekNewDataDictionary stays Nothing.
                            accseekNewDataDictionary = New CAccessor_Seekable(New System.IO.MemoryStream(infoOpenSession_Ret.m_bufferDataDesign))
                        End If
                    ElseIf oerror = EOpenResult.Disconnected Then
                        m_dbs.Disconnect("Failed to open session on server.")
                        oerror = EOpenResult.Disconnected
                    Else 'Must be bad data format
                        'Do nothing
                    End If
                Else
                    ' A malformed or failed reply disconnects the database.
                    m_dbs.Disconnect(infoOpenSession_Ret.m_sError)
                    oerror = EOpenResult.Disconnected
                End If
            End If

            Return oerror

        End Function
        Public Function EnsureTypeCache(ByVal uidEt As Int64) As CElementTypeCache
            ' Type caches are keyed by the type uid as a string, and one is created on first use.
            EnsureTypeCache = GetTypeCache(uidEt)
            If EnsureTypeCache Is Nothing Then
                EnsureTypeCache = New CElementTypeCache(uidEt)
                m_zElementTypeCaches.Add(EnsureTypeCache, uidEt.ToString)
            End If
        End Function
        ''' <summary>
        ''' Returns Nothing when et is Nothing or no cache exists for the type.
        ''' </summary>
        Public Function GetTypeCache(ByVal et As CElementType) As CElementTypeCache
            If Not et Is Nothing Then
                GetTypeCache = GetTypeCache(et.m_uid)
            End If
        End Function
        Public Function GetTypeCache(ByVal uidEt As Int64) As CElementTypeCache

            Dim sKey As String = uidEt.ToString
            If m_zElementTypeCaches.Contains(sKey) Then
                GetTypeCache = m_zElementTypeCaches(sKey)
            End If
        End Function
        Public Sub EnsureCacheSizeUnderLimit()
            ' Evicts records in queue order until the estimated total is at most 10,000,000 bytes.
            ' For example, 1,000 full records of 12,000 bytes give 12,000,000, so the oldest ones
            ' go until the total fits. The loop also stops when the queue is empty, even if the
            ' total is still over the limit.
            While Me.m_iLenTotalRecsCached > 10000000 And m_queueRecCaches.Count > 0
                Dim recCache As CRecCache = m_queueRecCaches.Dequeue

                Dim et As CElementType = m_dbs.m_DataDictionary.GetElementType(recCache.m_uidEt)
                If Not et Is Nothing Then

                    Dim Typecache As CElementTypeCache = GetTypeCache(recCache.m_uidEt)
                    If Not Typecache Is Nothing Then
                        Typecache.RemoveRecCache(recCache.m_iRec)
                        Select Case recCache.m_PartsCached
                            Case EPartsCached.HeaderAndBody
                                ' A full entry is charged as header plus body. With a total length
                                ' of 1,000 and a body of 880, a record cached header-first costs
                                ' 120 and then 880, which is the same 1,000 removed here.
                                m_iLenTotalRecsCached -= et.p_iRecTotLen

                            Case EPartsCached.HeaderOnly
                                ' Must match the 120 charged for a header-only entry in
                                ' ProccesDataReturnsFromServer_io, or the running total drifts.
                                m_iLenTotalRecsCached -= 120  'The length is actually up to 120 bytes

                        End Select
                    End If
                End If
            End While
        End Sub

        Private Sub ProccesDataReturnsFromServer_io(ByVal infoRequestDataRet As CInfo_RequestData_Ret, ByVal zDataItemRequests As Collection)
            For Each derCache As CDataEtReply In infoRequestDataRet.m_zDataEtReplys
                Dim et As CElementType = m_dbs.m_DataDictionary.GetElementType(derCache.m_uidEt)
                For Each diritem As CDataItemReply In derCache.m_zDataItemReplys
                    If Not diritem.m_bufferRecResult Is Nothing And Not et Is Nothing Then

                        Dim bNeedsCaching As Boolean = False
                        If zDataItemRequests IsNot Nothing Then
                            ' The reply is matched to its request by request ID string.
                            If zDataItemRequests.Contains(diritem.m_iRequestId.ToString) Then
                                Dim dir As CDataItemRequest = zDataItemRequests(diritem.m_iRequestId.ToString)
                                dir.m_bufferRecResult = diritem.m_bufferRecResult
                                ' A reply that answers a request is handed to the requester. It is
                                ' also cached only when the server sent different record bits than
                                ' were asked for. Unsolicited items, such as older siblings or
                                ' side-tree records, are always cached.
                                bNeedsCaching = (dir.m_RecBits <> diritem.m_RecBits)
                            Else
                                bNeedsCaching = True
                            End If

                        Else
                            bNeedsCaching = True
                        End If
                        If bNeedsCaching Then
                            Dim Olders As New Collection
                            Dim Typecache As CElementTypeCache = EnsureTypeCache(derCache.m_uidEt)
                            Select Case diritem.m_ItemRequest
                                Case EItemRequest.Header
                                    Typecache.m_accseekFileHeader = New CAccessor_Seekable(New System.IO.MemoryStream(diritem.m_bufferRecResult))
                                    g_Log.Log("Coms", ell.Verbose, "Caching header - " & et.p_sName)

                                Case EItemRequest.Rec

                                    g_Log.Log("Coms", ell.Verbose, "Caching rec - " & et.p_sName & " iRec=" & diritem.m_iRec.ToString & " parts cached  = " & diritem.m_RecBits.ToString & " BufferLen=" & diritem.m_bufferRecResult.Length.ToString)

                                    Dim reccacheFromServer As CRecCache = Typecache.EnsureRecCache(diritem.m_iRec, m_queueRecCaches)
                                    ' The cached buffer is replaced by whatever the server sent,
                                    ' whatever parts were held before.
                                    reccacheFromServer.m_accseekRec = New CAccessor_Seekable(New System.IO.MemoryStream(diritem.m_bufferRecResult))

                                    ' Cost accounting by the parts already held. A first
                                    ' header-only reply adds 120, and a later full reply adds only
                                    ' the body length. A record already held in full adds nothing.
                                    Select Case reccacheFromServer.m_PartsCached
                                        Case EPartsCached.None
                                            If diritem.m_RecBits = ERecBits.HeaderAndBody Then
                                                reccacheFromServer.m_PartsCached = EPartsCached.HeaderAndBody
                                                Me.m_iLenTotalRecsCached += et.p_iRecTotLen
                                            Else
                                                reccacheFromServer.m_PartsCached = EPartsCached.HeaderOnly
                                                Me.m_iLenTotalRecsCached += 120 'The length is actually up to 120 bytes
                                            End If

                                        Case EPartsCached.HeaderOnly
                                            If diritem.m_RecBits = ERecBits.HeaderAndBody Then
                                                reccacheFromServer.m_PartsCached = EPartsCached.HeaderAndBody
                                                Me.m_iLenTotalRecsCached += et.p_iRecBodyLen

                                            End If

                                        Case EPartsCached.HeaderAndBody

                                    End Select

                            End Select

                            EnsureCacheSizeUnderLimit()
                        End If

                    End If
                Next

            Next
        End Sub
        Private Function RequestDataFromServer_io(ByVal zDataItemRequests As Collection) As EOpenResult
            Dim binReader As System.IO.BinaryReader
            RequestDataFromServer_io = EOpenResult.OK
            Dim infoRequestDataCall As New CInfo_RequestData_Call(zDataItemRequests)
            binReader = Nothing

            RequestDataFromServer_io = m_Storage_NetworkClent.SendCmd("GetData", infoRequestDataCall, binReader)
            If RequestDataFromServer_io = EOpenResult.OK Then
                Dim infoRequestDataRet As New CInfo_RequestData_Ret
                infoRequestDataRet.Load_io(m_envContext, binReader)
                If infoRequestDataRet.m_bOK And Not infoRequestDataRet.m_bIsMalfored Then
                    ProccesDataReturnsFromServer_io(infoRequestDataRet, zDataItemRequests)
                Else
                    m_dbs.Disconnect(infoRequestDataRet.m_sError)
                    RequestDataFromServer_io = EOpenResult.Disconnected
                End If
            End If

        End Function
        Private Sub RequestSinlgeDataFromServer_io(ByVal dir As CDataItemRequest)
            Dim zInforequest As New Collection
            ' Keyed by request ID string. ProccesDataReturnsFromServer_io looks replies up by the
            ' same key.
            zInforequest.Add(dir, dir.m_iRequestId.ToString)
            RequestDataFromServer_io(zInforequest)
        End Sub

        Public Overrides Function GetElementFileHeaderAccessor_io(ByVal et As CElementType) As CAccessor

            If Not et Is Nothing Then
                Dim Typecache As CElementTypeCache = GetTypeCache(et)
                If Not Typecache Is Nothing Then
                    If Not Typecache.m_accseekFileHeader Is Nothing Then
                        Typecache.m_accseekFileHeader.SeekTo_io(0)
                        GetElementFileHeaderAccessor_io = Typecache.m_accseekFileHeader
                    End If

                End If
                If GetElementFileHeaderAccessor_io Is Nothing Then

                    Dim dirNotCached As New CDataItemRequest(et.m_sName, et.m_uid, CInt(0))

                    RequestSinlgeDataFromServer_io(dirNotCached)
                    If dirNotCached.m_accseekRecResult Is Nothing Then
                        Throw New System.IO.IOException("Communications problem")
                    Else
                        GetElementFileHeaderAccessor_io = dirNotCached.m_accseekRecResult
                    End If

                End If
            End If

        End Function
        Public Shared Function MakeSideCacheTreeKey(ByVal uidEt As Int64, ByVal iUniqueId As Integer) As String
            MakeSideCacheTreeKey = uidEt.ToString & ":" & iUniqueId.ToString
        End Function
        Friend Overrides Sub CacheSideTree_io(ByVal eBase As CElement)
            Dim et As CElementType = eBase.p_et
            ' Elements of the type with uid 1 never have their side tree fetched here.
            If et.m_uid <> 1 Then
                ' The key is the type uid and unique ID joined by a colon. For example, type 42
                ' and unique ID 7 give "42:7".
                Dim sKey As String = MakeSideCacheTreeKey(et.m_uid, eBase.m_eiid.p_iUniqueID)

                If Not m_zSideCached.Contains(sKey) Then
                    Dim SideRec As CSideRec = eBase.BuildSideTreeVersionArray(3)

                    ' The keys for the whole tree are recorded before the request is sent, so none
                    ' of its elements trigger another request. This holds even if the request
                    ' below throws.
                    SideRec.AddSideRecKeys(et.m_uid, m_zSideCached)
                    Dim infoDataCallSideTree As New CInfo_RequestData_SideTreeCach_Call(et.m_uid, SideRec)

                    Dim binReader As System.IO.BinaryReader

                    Dim oerror As EOpenResult = m_Storage_NetworkClent.SendCmd("GetTreeData", infoDataCallSideTree, binReader)

                    If oerror = EOpenResult.OK Then
                        Dim infoRequestData_Ret As New CInfo_RequestData_Ret(New calc.CNullEnv, binReader)
                        If Not infoRequestData_Ret.m_bIsMalfored And infoRequestData_Ret.m_bOK Then
                            ProccesDataReturnsFromServer_io(infoRequestData_Ret, Nothing)
                        Else
                            Throw New System.IO.IOException
                        End If
                    Else
                        Throw New System.IO.IOException
                    End If
                End If
            End If
        End Sub

        Public Overrides Function GetElementRecAccessor_io(ByVal et As CElementType, ByVal iRec As Integer, ByVal RecBits As ERecBits, Optional ByVal CacheOlderSiblngs As ECacheOlderSiblngs = ECacheOlderSiblngs.No) As CAccessor_Seekable

            If Not et Is Nothing Then
                Dim Typecache As CElementTypeCache = GetTypeCache(et)

                If Not Typecache Is Nothing Then
                    Dim reccache As CRecCache = Typecache.GetRecCache(iRec)
                    If Not reccache Is Nothing Then


                        Dim bAccepted As Boolean = False
                        ' A request that includes body bits is served from the cache only if the
                        ' whole record is held. A header-only request accepts any cached part.
                        ' Bits with neither part always go to the server.
                        If (RecBits And ERecBits.Body) <> 0 Then
                            bAccepted = (reccache.m_PartsCached = EPartsCached.HeaderAndBody)

                        ElseIf (RecBits And ERecBits.Header) <> 0 Then
                            bAccepted = (reccache.m_PartsCached <> EPartsCached.None)
                        End If

                        If bAccepted Then
                            ' The same cached accessor is handed to every caller, so its position
                            ' is reset on each call. A caller cannot rely on its position after
                            ' another call.
                            reccache.m_accseekRec.SeekTo_io(CInt(0))
                            GetElementRecAccessor_io = reccache.m_accseekRec
                        End If
                    End If
                End If

                If GetElementRecAccessor_io Is Nothing Then
                    Dim dirNotCached As New CDataItemRequest(CInt(0), et.m_uid, iRec, RecBits, CacheOlderSiblngs, et.m_sName)
                    RequestSinlgeDataFromServer_io(dirNotCached)
                    ' If the server reply did not answer this request, the result stays Nothing
                    ' and this is reported as an IOException.
                    If dirNotCached.m_accseekRecResult Is Nothing Then
                        Throw New System.IO.IOException("Communications problem")
                    Else
                        GetElementRecAccessor_io = dirNotCached.m_accseekRecResult
                    End If

                End If
                If GetElementRecAccessor_io IsNot Nothing Then
                    If (RecBits And ERecBits.Header) <> 0 Then
                        GetElementRecAccessor_io.SeekTo_io(CInt(0))
                    Else
                        ' Only body bits were asked for, so the reader skips past the 120-byte
                        ' header that starts every cached record buffer.
                        GetElementRecAccessor_io.SeekTo_io(CInt(120))
                    End If
                End If

            End If
        End Function
        ''' <summary>
        ''' Collects pending deletions from every type and has the server check them.
        ''' </summary>
        Public Overrides Sub VerifyDeletedEiids_ex()

            Dim zDeletionCandidates As New System.Collections.Generic.List(Of CEIID)
            For Each et As CElementType In m_dbs.m_DataDictionary.m_zTypes
                et.AddDeletedEiids(zDeletionCandidates)
            Next

            'Fill in zDeletions with the deletions to do reference
            Dim zDeletions As New Collection
            For Each eiid As CEIID In zDeletionCandidates
                zDeletions.Add(New CDeletion(eiid.p_et.m_uid, eiid.p_iRec, eiid.p_iUniqueID))
            Next

            If zDeletions.Count > 0 Then

                Dim binReader As System.IO.BinaryReader = Nothing
                Dim infoReq As New CInfo_VerifyDeletedRecs_Call(m_iSessionID, zDeletions)

                ' Sent only when at least one type has deletion candidates.
                Dim oerror As EOpenResult = m_Storage_NetworkClent.SendCmd(m_dbs, "VerifyDeletedRecs", infoReq, binReader, EReply.Yes)

                ' A disconnect raises CException_DbDisconnected. If no reply arrives without a
                ' disconnect, nothing is checked.
                If oerror = EOpenResult.Disconnected Then
                    Throw New CException_DbDisconnected
                ElseIf binReader IsNot Nothing Then
                    Dim infoRet As New CInfo_VerifyDeletedRecs_Ret(m_envContext, binReader)
                    If infoRet.m_bIsMalfored Then
                        m_dbs.Disconnect("Communications error.")
                        Throw New CException_DbDisconnected
                    Else
                        For Each eref As CERef In infoRet.m_zErefs
                            Dim eiidOld As CEIID = m_dbs.GetEiidFromRef(eref)
                            If eiidOld IsNot Nothing Then
                                ' Every old element the server refers to must load. One that fails
                                ' disconnects the database.
                                If eiidOld.Load_try(Nothing, ECacheOlderSiblngs.No, Nothing) <> ETryOpenResult.OK Then
                                    'Cannot connect to one of the old parents
                                    m_dbs.Disconnect("Communications error.")
                                    Throw New CException_DbDisconnected
                                End If
                            End If
                        Next


                    End If
                End If


            End If


        End Sub

    End Class 'Of Class Module

End Namespace
