Namespace Storage
''' <summary>
''' Server-side handler for one client connection. It holds that client's database and file-storage
''' attachment, turns each decoded command sequence into a database or storage operation, and sends
''' the outcome back through the parent connection. Most failures are raised as IOException rather
''' than sent as an error reply.
''' </summary>
Friend Class CDBAttachment

    Private m_connectionParent As CConnection_ToClient
    Private m_db As IXTETO.Element.CDataBase
    ''' <summary>
    ''' Created unowned. The attach, close, disconnect and cancel methods take it around changes to
    ''' m_storageAttached, m_db and m_AttachResult. A .NET Mutex can be taken again by the thread
    ''' that holds it, which is why Disconnect can call EnsureDbClosed and EnsureStorageClosed while
    ''' it holds the lock. Each WaitOne must be matched by one ReleaseMutex.
    ''' </summary>
    Private m_mutextStorage As System.Threading.Mutex = New System.Threading.Mutex(False)
    Private m_storageAttached As CStorage_File_Server
    ''' <summary>
    ''' Attatched_Full means the storage and the database are both open. NotAttached means neither
    ''' is open. After AttachToShellAndInfrastructure_io, any other value means the storage stays
    ''' attached while the database has been closed.
    ''' </summary>
    Private m_AttachResult As EAttachState = EAttachState.NotAttached
    ''' <summary>
    ''' Holds a null environment until the constructor replaces it with the caller's context. That
    ''' context is later used to deserialise most call arguments.
    ''' </summary>
    Private m_envContext As IXTETO.calc.IEnv = New IXTETO.calc.CNullEnv
    Private m_Connection As IConnection

    ''' <summary>
    ''' Passes the cancel request to the attached storage. It does nothing when no storage is
    ''' attached. Any exception here is routed to General.gStop instead of propagating to the
    ''' caller.
    ''' </summary>
    Public Sub CancelIdReply(ByVal idReply As Integer)
        m_mutextStorage.WaitOne()
        Try
            If m_storageAttached IsNot Nothing Then
                m_storageAttached.CancelReplyId(idReply)
            End If
        Catch ex As Exception
            General.gStop()
        End Try
        m_mutextStorage.ReleaseMutex()
    End Sub

    ''' <summary>
    ''' Registers the reply id with the storage before a long operation starts, so that a later
    ''' CancelIdReply with the same id can reach it. OpenSession and ChangeDataDesign call this
    ''' first and then handle a CancelledByUser result.
    ''' </summary>
    Public Sub SetCancellableReplyId(ByVal idReply As Integer)
        m_mutextStorage.WaitOne()
        If m_storageAttached IsNot Nothing Then
            m_storageAttached.SetCancellableReplyId(idReply)
        End If
        m_mutextStorage.ReleaseMutex()

    End Sub

    ''' <summary>
    ''' Disconnects the database only when it exists and reports itself connected, then drops the
    ''' reference. A full attachment falls back to NotAttached, because it no longer has a database.
    ''' Partial states are left as they are.
    ''' </summary>
    Public Sub EnsureDbClosed()
        m_mutextStorage.WaitOne()
        If m_db IsNot Nothing AndAlso m_db.p_bIsConnected Then
            m_db.Disconnect_WithoutStop("", IXTETO.Element.EVolume.Quiet, IXTETO.Element.ERaiseDisconnectedEvent.Yes)
            m_db = Nothing
            If m_AttachResult = IXTETO.Storage.EAttachState.Attatched_Full Then
                m_AttachResult = IXTETO.Storage.EAttachState.NotAttached
            End If
        End If
        m_mutextStorage.ReleaseMutex()
    End Sub

    ''' <summary>
    ''' Starts an elective disconnect of the storage with the given reason and forgets it. The
    ''' disconnect is begun, not awaited, so the storage object may still be shutting down after
    ''' this returns.
    ''' </summary>
    Public Sub EnsureStorageClosed(ByVal sReason As String)
        m_mutextStorage.WaitOne()
        If m_storageAttached IsNot Nothing Then
            m_storageAttached.BeginDisconnect(sReason, ECause.Elective)
            m_storageAttached = Nothing
        End If
        m_mutextStorage.ReleaseMutex()
    End Sub

    ''' <summary>
    ''' Closes the database before the storage, then forces the state to NotAttached whatever
    ''' partial state was held before.
    ''' </summary>
    Public Sub Disconnect()
        m_mutextStorage.WaitOne()
        EnsureDbClosed()
        EnsureStorageClosed("")
        m_AttachResult = IXTETO.Storage.EAttachState.NotAttached
        m_mutextStorage.ReleaseMutex()
    End Sub

    ''' <summary>
    ''' Creates a storage server with an environment that has no database yet, labels it with this
    ''' connection's id, and asks it to attach to the database shell and infrastructure. The
    ''' returned state decides how much of the attachment to keep.
    ''' </summary>
    Public Function AttachToShellAndInfrastructure_io(ByVal sPath As String, ByVal sName As String) As EAttachState
        m_mutextStorage.WaitOne()
        Try
        m_storageAttached = New CStorage_File_Server(New IXTETO.Element.CDb_Env(Nothing), sPath, sName, m_Connection)
        m_storageAttached.m_sLabel = "Server" & m_connectionParent.p_idConnection.ToString
        m_AttachResult = m_storageAttached.AttachToDatabaseShellAndInfrastructure_io(m_db)
        ' Example: a partial result keeps the storage but closes the database. NotAttached also
        ' closes the storage with a reason message.
        If m_AttachResult <> EAttachState.Attatched_Full Then
            EnsureDbClosed()
        End If
        If m_AttachResult = EAttachState.NotAttached Then
            EnsureStorageClosed("Could not attach to database.")

        End If
        Finally
            ' Releasing in Finally frees the lock even when the storage constructor or the attach
            ' call throws. The state is returned after release.
            m_mutextStorage.ReleaseMutex()
        End Try
        Return m_AttachResult
    End Function

    ''' <summary>
    ''' Replies with the available backups, or with an error text in their place. It needs an
    ''' attached storage, and it refuses while a database read session is open. sSqlUserFields is
    ''' filled by the storage as an error message, not as field data.
    ''' </summary>
    Public Sub ProcessCall_Db_GetListOfBackups_io(ByVal idReply As Integer)
        General.g_Log.Log("Coms", General.ell.MoreInfo, "Server" & m_connectionParent.p_idConnection.ToString & " : Call --- GetListOfBackups")
        Dim sSqlUserFields As String = ""
        Dim a() As IXTETO.Backup.CBackup
        If m_AttachResult = EAttachState.NotAttached Then
            Throw New System.IO.IOException
        End If
        If m_AttachResult = EAttachState.Attatched_Full AndAlso m_db.p_ReadbleSession IsNot Nothing Then
            Throw New System.IO.IOException
        End If
        Dim eor As IXTETO.General.EOpenResult = m_storageAttached.GetListOfAvailableBackups(a, sSqlUserFields)

        ' If the listing fails without giving a message, a generic message is supplied. A
        ' non-empty text always produces an error reply instead of the array.
        If eor <> IXTETO.General.EOpenResult.OK AndAlso sSqlUserFields = "" Then
            sSqlUserFields = "Error getting list of backups"

        End If
        Dim info As CInfo_GetListOfBackups_Ret
        If sSqlUserFields <> "" Then
            info = New CInfo_GetListOfBackups_Ret(sSqlUserFields)
        Else
            info = New CInfo_GetListOfBackups_Ret(a)

        End If
        SendReplyToClient(idReply, info)
    End Sub


    ''' <summary>
    ''' Asks the open writable session to back up. The call requires a full attachment and a
    ''' writable session interface. Any failed step throws, so the client only receives a reply when
    ''' the backup reports OK.
    ''' </summary>
    Public Sub ProcessCall_Db_Backup_io(ByVal idReply As Integer)
        General.g_Log.Log("Coms", General.ell.MoreInfo, "Server" & m_connectionParent.p_idConnection.ToString & " : Call --- Backup")

        If m_AttachResult <> EAttachState.Attatched_Full Then
            Throw New System.IO.IOException
        End If
        If m_db.p_WriteableSessionIterface Is Nothing Then
            Throw New System.IO.IOException
        End If
        If m_db.p_WriteableSessionIterface.Backup_val() <> General.EOpenResult.OK Then
            Throw New System.IO.IOException
        End If
        Dim info As CInfo_Ret
        Dim s As String
        info = New CInfo_Ret(s)
        SendReplyToClient(idReply, info)
    End Sub

    ''' <summary>
    ''' Reads the restore folder from the call arguments and asks the storage to restore from it.
    ''' Like the backup listing, it is refused when nothing is attached or a read session is open.
    ''' </summary>
    Public Sub ProcessCall_Db_Restore_io(ByVal brInfo As System.IO.BinaryReader, ByVal idReply As Integer)
        General.g_Log.Log("Coms", General.ell.MoreInfo, "Server" & m_connectionParent.p_idConnection.ToString & " : Call --- Restore")

        If m_AttachResult = EAttachState.NotAttached Then
            Throw New System.IO.IOException
        End If
        If m_AttachResult = EAttachState.Attatched_Full AndAlso m_db.p_ReadbleSession IsNot Nothing Then
            Throw New System.IO.IOException
        End If
        Dim info As New CInfo_Restore_Call
        info.Load_io(New IXTETO.calc.CNullEnv, brInfo)

        Dim infoRet As CInfo_Ret
        Dim s As String
        Dim eor As IXTETO.General.EOpenResult = m_storageAttached.RestoreFrom_val(info.m_sRestoreFromFolder, s)
        ' Only a Disconnected result aborts the call. Any other result, success or failure, is
        ' sent back as a plain return carrying the storage's message text.
        If eor = IXTETO.General.EOpenResult.Disconnected Then
            Throw New System.IO.IOException
        End If

        infoRet = New CInfo_Ret(s)
        SendReplyToClient(idReply, infoRet)

    End Sub

    ''' <summary>
    ''' Stores the calculation environment, the owning connection that replies are sent through, and
    ''' the connection handed to the storage on attach.
    ''' </summary>
    Public Sub New(ByVal envContext As IXTETO.calc.IEnv, ByVal connectionParent As CConnection_ToClient, ByVal Connection As IConnection)
        m_envContext = envContext
        m_connectionParent = connectionParent
        m_Connection = Connection
    End Sub

    ''' <summary>
    ''' Every reply goes through the parent connection, tagged with the client's reply id so the
    ''' client can match it to its request.
    ''' </summary>
    Public Sub SendReplyToClient(ByVal iReply As Integer, ByVal info As CInfo)
        m_connectionParent.SendReplyToClient(iReply, info)
    End Sub

    Public Function SendSequenceToClient(ByVal Sequence As CSequence) As Boolean
        Return m_connectionParent.SendSequence(Sequence)
    End Function

    Public Function SendSequenceToClient(ByVal iReply As Integer, ByVal sCmd As String, ByVal info As CInfo) As Boolean
        Return m_connectionParent.SendSequence(iReply, sCmd, info)

    End Function

    ''' <summary>
    ''' A "Return" sequence whose text is empty signals success. Otherwise the text is the error
    ''' shown to the client.
    ''' </summary>
    Public Sub SendPlainRetSequenceToClient(ByVal idReply As Integer, ByVal sError As String)
        SendSequenceToClient(idReply, "Return", New CInfo_Ret(sError))

    End Sub

    ''' <summary>
    ''' A "Cancelled" sequence with empty text answers a call that ended with CancelledByUser.
    ''' </summary>
    Public Sub SendCancelRetSequenceToClient(ByVal idReply As Integer)
        SendSequenceToClient(idReply, "Cancelled", New CInfo_Ret(""))

    End Sub

    ''' <summary>
    ''' Opens a read or write session on the attached database. The database must be connected with
    ''' a system element present, and no read session may already be open.
    ''' </summary>
    Public Sub ProcessCall_Db_OpenSession_io(ByVal brInfo As System.IO.BinaryReader, ByVal idReply As Integer)
        General.g_Log.Log("Coms", General.ell.MoreInfo, "Server" & m_connectionParent.p_idConnection.ToString & " : Call --- OpenSession")
        SetCancellableReplyId(idReply)
        Dim sSqlUserFields As String = ""
        If p_bIsConnectedToInfrastructure() = False Then
            Throw New System.IO.IOException
        End If
        If m_db.p_ReadbleSession IsNot Nothing Then
            Throw New System.IO.IOException
        End If

        Dim info As New CInfo_OpenSession_Call
        info.Load_io(m_envContext, brInfo)

        Dim ios As Integer = 0
        ' Both start methods return an integer session result. idSessionToEor maps it to an open
        ' result, so both paths share one outcome switch.
        If info.m_SessionType = General.ESessionType.Write Then
            ios = m_db.StartWriteSession(True)
        Else
            ios = m_db.StartReadSessionNow()
        End If
        Dim eor As IXTETO.General.EOpenResult = IXTETO.General.idSessionToEor(ios)
        Select Case eor
            Case IXTETO.General.EOpenResult.OK
                Dim r As CInfo
                r = New CInfo_Ret("Error")
                ' When the client's data design version differs from the database's dictionary
                ' version, the dictionary is serialised into memory and sent with the new version
                ' so the client can update. Example: client version 3 and database version 4 gives
                ' a reply that carries the dictionary bytes and version 4. Equal versions send
                ' only the session id and fields version.
                If info.m_iDataDesignVersion <> m_db.p_iDataDictionaryVersion Then
                    Dim m As System.IO.MemoryStream = New System.IO.MemoryStream
                    Dim c As New IXTETO.General.CChangor_Seekable(m)
                    m_db.m_DataDictionary.SynchronizeToDisk_io(c)
                    c.SeekTo_io(0)
                    r = New CInfo_OpenSession_Ret(m_db.p_ReadbleSession.p_iSessionID, m_db.m_eSystem.m_iFieldsVersion, m.GetBuffer, m_db.p_iDataDictionaryVersion)
                Else
                    r = New CInfo_OpenSession_Ret(m_db.p_ReadbleSession.p_iSessionID, m_db.m_eSystem.m_iFieldsVersion)
                End If
                SendReplyToClient(idReply, r)
                ' Active mode is turned on only after a successful open. The two close calls turn
                ' it off again as their first step.
                m_connectionParent.EnableMustBeActiveMode_mu(EEnableState.Enable)
            Case General.EOpenResult.CancelledByUser
                SendCancelRetSequenceToClient(idReply)
            Case Else
                Throw New System.IO.IOException
        End Select

    End Sub

    ''' <summary>
    ''' Commits the client's element file changes and ends the write session. The session id in the
    ''' request must match the open writable session, or the call throws.
    ''' </summary>
    Public Sub ProcessCall_Db_CloseWriteSession_io(ByVal brInfo As System.IO.BinaryReader, ByVal idReply As Integer)
        General.g_Log.Log("Coms", General.ell.MoreInfo, "Server" & m_connectionParent.p_idConnection.ToString & " : Call --- CloseWriteSession")

        ' Turned off before any check, so it stays off even if the close then fails with an
        ' exception.
        m_connectionParent.EnableMustBeActiveMode_mu(EEnableState.Dissable)
        Dim sError As String = "Problem at the server end."
        If p_bIsConnectedToInfrastructure() = False Then
            Throw New System.IO.IOException
        End If
        Dim info As New CInfo_CloseWriteSession_Call
        info.Load_io(m_envContext, brInfo)
        If m_db.p_WriteableSession Is Nothing Then
            Throw New System.IO.IOException
        End If
        If m_db.p_WriteableSession.p_iSessionID <> info.m_iSessionID Then
            Throw New System.IO.IOException
        End If
        ' The writable session is primed with the client's changes before EndWriteSession, which
        ' is what applies them. A False result from ending the session aborts with an IOException.
        m_db.p_WriteableSessionIterface.PrimeWithWritables(info.m_zElementFileChanges)
        If m_db.EndWriteSession(-1) = False Then
            Throw New System.IO.IOException
        End If
        SendPlainRetSequenceToClient(idReply, "")

    End Sub

    ''' <summary>
    ''' Applies a new data design with validation and reports the outcome.
    ''' </summary>
    Public Sub ProcessCall_Db_ChangeDataDesign_io(ByVal brInfo As System.IO.BinaryReader, ByVal idReply As Integer)
        General.g_Log.Log("Coms", General.ell.MoreInfo, "Server" & m_connectionParent.p_idConnection.ToString & " : Call --- ChangeDataDesign")

        SetCancellableReplyId(idReply)
        Dim bClosed As Boolean = True
        If p_bIsConnectedToInfrastructure() = False Then
            Throw New System.IO.IOException
        End If

        ' The design info is loaded against an environment built on the current database, not on
        ' the stored context, so the incoming design is read relative to this database.
        Dim env As New IXTETO.Element.CDb_Env(m_db)

        Dim info As New CInfo_ChangeDataDesign_Call()
        info.Load_io(env, brInfo)
        bClosed = False
        Dim sError As String = ""
        ' OK sends an empty return and CancelledByUser sends "Cancelled". Disconnected throws. Any
        ' other result returns the validation message in sError to the client.
        Select Case m_db.ChangeDataDesign_val(info.m_ddi, IXTETO.Element.CDataBase.EWithValidation.Yes, sError)
            Case Is = IXTETO.General.EOpenResult.OK
                SendPlainRetSequenceToClient(idReply, "")
            Case Is = IXTETO.General.EOpenResult.CancelledByUser
                SendCancelRetSequenceToClient(idReply)

            Case Is = IXTETO.General.EOpenResult.Disconnected
                Throw New System.IO.IOException

            Case Else
                SendPlainRetSequenceToClient(idReply, sError)

        End Select
    End Sub

    ''' <summary>
    ''' Ends the open read session. The session must exist, be of the read type, and carry the
    ''' session id given in the request.
    ''' </summary>
    Public Sub ProcessCall_Db_CloseReadSession_io(ByVal brInfo As System.IO.BinaryReader, ByVal idReply As Integer)
        General.g_Log.Log("Coms", General.ell.MoreInfo, "Server" & m_connectionParent.p_idConnection.ToString & " : Call --- CloseReadSession")

        m_connectionParent.EnableMustBeActiveMode_mu(EEnableState.Dissable)
        Dim sError As String = "Problem at the server end."
        If p_bIsConnectedToInfrastructure() = False Then
            Throw New System.IO.IOException
        End If
        Dim info As New CInfo_CloseReadSession_Call
        info.Load_io(m_envContext, brInfo)

        If m_db.p_ReadbleSession Is Nothing Then
            Throw New System.IO.IOException
        End If
        If m_db.p_ReadbleSession.p_SessionType <> IXTETO.General.ESessionType.REad Then
            Throw New System.IO.IOException
        End If
        If m_db.p_ReadbleSession.p_iSessionID <> info.m_iSessionId Then
            Throw New System.IO.IOException
        End If

        If m_db.EndReadSession_att(-1) = False Then
            Throw New System.IO.IOException
        End If

        SendPlainRetSequenceToClient(idReply, "")
    End Sub

    ''' <summary>
    ''' Reads the requested field values through the open read session and returns them as one
    ''' record values object.
    ''' </summary>
    Public Sub ProcessCall_Db_GetFieldValues_io(ByVal brInfo As System.IO.BinaryReader, ByVal idReply As Integer)
        General.g_Log.Log("Coms", General.ell.MoreInfo, "Server" & m_connectionParent.p_idConnection.ToString & " : Call --- GetFieldValues")

        Dim sError As String = "Problem at the server end."
        If p_bIsConnectedToInfrastructure() = False Then
            Throw New System.IO.IOException
        End If
        Dim info As New CInfo_GetFieldValues_Call
        info.Load_io(m_envContext, brInfo)

        If m_db.p_ReadbleSession Is Nothing Then
            Throw New System.IO.IOException
        End If
        sError = ""
        Dim rv As IXTETO.Element.CRecValues = m_db.p_ReadbleSession.GetRecValues_io(info.m_FieldRequest)
        Dim r As CInfo_GetFieldValues_Ret = New CInfo_GetFieldValues_Ret(rv)
        SendReplyToClient(idReply, r)
    End Sub

    ''' <summary>
    ''' Checks the client's list of deletions against stored data. The reply lists each deletion
    ''' whose record is still loaded with the same unique id, meaning the stored record has not been
    ''' deleted.
    ''' </summary>
    Public Sub ProcessCall_Db_VerifyDeletedRecs_io(ByVal brInfo As System.IO.BinaryReader, ByVal idReply As Integer)
        General.g_Log.Log("Coms", General.ell.MoreInfo, "Server" & m_connectionParent.p_idConnection.ToString & " : Call --- VerifyDeletedRecs")

        Dim sError As String = "Problem at the server end."
        If p_bIsConnectedToInfrastructure() = False Then
            Throw New System.IO.IOException
        End If
        Dim info As New CInfo_VerifyDeletedRecs_Call
        info.Load_io(m_envContext, brInfo)
        If m_db.p_ReadbleSession Is Nothing Then
            Throw New System.IO.IOException
        End If
        If m_db.p_ReadbleSession.p_iSessionID <> info.m_iSessionId Then
            Throw New System.IO.IOException
        End If
        sError = ""
        Dim zerr As New Collection
        Dim iChunk As Integer
        Dim iDel As Integer
        Dim et As IXTETO.Element.CElementType
        Dim hd As IXTETO.Element.CHeaderData = New IXTETO.Element.CHeaderData
        Dim iUniqueId As Integer
        For Each del As IXTETO.Element.CDeletion In info.m_zDeletions
            et = m_db.GetElememtType(del.m_uidEt)
            ' Deletions naming an unknown element type, or a record that does not read back as
            ' Loaded, are silently left out of the reply.
            If et IsNot Nothing Then
                Dim iStartRecHead As IXTETO.Element.ERecType = et.DoReadElementRecHeaderData_io(del.m_iRec, iChunk, iDel, hd, iUniqueId, ECacheOlderSiblngs.No)
                If iStartRecHead = IXTETO.Element.ERecType.Loaded Then
                    If iUniqueId = del.m_iUniqueId Then
                        zerr.Add(New IXTETO.Element.CERef(et.m_uid, del.m_iRec, del.m_iUniqueId))
                    End If
                End If
            End If
        Next
        Dim r As CInfo_VerifyDeletedRecs_Ret = New CInfo_VerifyDeletedRecs_Ret(zerr)
        SendReplyToClient(idReply, r)

    End Sub

    ''' <summary>
    ''' Decides which record parts to send and returns their byte length for the element type. The
    ''' header is always added. The body is added when the type's full record is under 5000 bytes or
    ''' older siblings are cached. Example: a header-only request for a 3000-byte type is widened to
    ''' header plus body. For an 8000-byte type without caching it stays header only.
    ''' </summary>
    Private Shared Function GetRequiredRecResultBufferLen(ByVal et As IXTETO.Element.CElementType, ByVal CacheOlderSiblngs As ECacheOlderSiblngs, ByVal recbitsRequested As IXTETO.Element.ERecBits, ByRef recbitsSending As IXTETO.Element.ERecBits) As Integer
        recbitsSending = (recbitsRequested Or IXTETO.Element.ERecBits.Header)
        If et.p_iRecTotLen < 5000 Or CacheOlderSiblngs = ECacheOlderSiblngs.Yes Then
            recbitsSending = (recbitsSending Or IXTETO.Element.ERecBits.Body)
        End If
        Dim iLen As Integer = 0
        Dim iStart As Integer = 0
        et.GetRecbitsOffesetStartAndLen(recbitsSending, iStart, iLen)
        Return iLen
    End Function

    ''' <summary>
    ''' Builds tree data for one element type from the client's side record. The log line is built
    ''' before the connectivity check, so the type lookup tolerates a missing database.
    ''' </summary>
    Public Sub ProcessCall_Db_GetTreeData_io(ByVal brInfo As System.IO.BinaryReader, ByVal idReply As Integer)

        Dim info As New IXTETO.Element.CInfo_RequestData_SideTreeCach_Call
        info.Load_io(m_envContext, brInfo)
        Dim et As IXTETO.Element.CElementType = If(m_db Is Nothing, Nothing, m_db.m_DataDictionary.GetElementType(info.m_uidEt))
        Dim sEtNamePlusExp As String = "Not Recognized"
        If et IsNot Nothing Then
            sEtNamePlusExp = et.p_sName
            If info.m_SideRec IsNot Nothing Then
                sEtNamePlusExp = sEtNamePlusExp & " iRec" & info.m_SideRec.m_iRec.ToString & "," & info.m_SideRec.m_iUniqueid.ToString
            End If
        End If

        General.g_Log.Log("Coms", General.ell.MoreInfo, "Server" & m_connectionParent.p_idConnection.ToString & " : Call --- GetTreeData -" & sEtNamePlusExp & "'")
        If p_bIsConnectedToInfrastructure() = False Then
            Throw New System.IO.IOException
        End If

        If m_db.p_ReadbleSession Is Nothing Then
            Throw New System.IO.IOException
        End If
        Dim r As CInfo = New CInfo_Ret("Error")
        Dim zerr As New Collection
        If General.g_Log.IsLevel("Coms", IXTETO.general.ell.Verbose) AndAlso info.m_SideRec IsNot Nothing Then
            info.m_SideRec.Log()
        End If

        Dim der As CDataEtReply
        ' For an unknown element type the reply stays the "Error" return. Otherwise it holds one
        ' reply for the type, filled with dirty items from the side record, with 1000000 passed as
        ' the limit argument.
        If et IsNot Nothing Then

            der = New CDataEtReply(info.m_uidEt)
            zerr.Add(der)
            If info.m_SideRec IsNot Nothing Then
                info.m_SideRec.AddDirtyItems_io(der, m_db.p_ReadbleSession, et, 1000000)
            End If
            If General.g_Log.IsLevel("Coms", IXTETO.general.ell.Verbose) Then
                der.Log()
            End If

            r = New CInfo_RequestData_Ret(zerr)
        End If

        SendReplyToClient(idReply, r)
    End Sub
    ''' <summary>
    ''' Answers a batch of data item requests through the open read session. Replies are grouped by
    ''' element type in a collection keyed by the type uid string, so every type gets a single
    ''' CDataEtReply however many requests name it.
    ''' </summary>
    Public Sub ProcessCall_Db_GetData_io(ByVal brInfo As System.IO.BinaryReader, ByVal idReply As Integer)

        Dim info As New CInfo_RequestData_Call
        info.Load_io(m_envContext, brInfo)

        Dim r As CInfo = New CInfo_Ret("Error")
        Dim sterr As String = ""
        General.g_Log.Log("Coms", General.ell.MoreInfo, "Server" & m_connectionParent.p_idConnection.ToString & " : Call --- GetData " & sterr)
        sterr = ""

        If p_bIsConnectedToInfrastructure() = False Then
            Throw New System.IO.IOException
        End If
        If m_db.p_ReadbleSession Is Nothing Then
            Throw New System.IO.IOException
        End If

        Dim zerr As New Collection
        Dim zCDR As CDataEtReply
        Dim ref As CDataItemRequest
        Dim dita As CDataItemReply
        Dim dita2 As CDataItemReply
        Dim et As IXTETO.Element.CElementType
        Dim recs As IXTETO.General.CAccessor_Seekable
        Dim reca As IXTETO.General.CAccessor
        Dim iStart As Long
        Dim recbits As IXTETO.Element.ERecBits
        Dim recbitsSent As IXTETO.Element.ERecBits
        For Each ref In info.m_zDataItemRequests
            et = m_db.m_DataDictionary.GetElementType(ref.m_uidEt)

            ' Requests for element types missing from the dictionary are skipped and produce no
            ' reply item.
            If et Is Nothing Then
            Else
                If zerr.Contains(ref.m_uidEt.ToString) Then
                    zCDR = zerr(ref.m_uidEt.ToString)
                Else
                    zCDR = New CDataEtReply(ref.m_uidEt)
                    zerr.Add(zCDR, zCDR.m_uidEt.ToString)
                End If
                recbits = ref.m_RecBits
                Select Case ref.m_ItemRequest
                    Case EItemRequest.Header
                        reca = m_db.p_ReadbleSession.GetElementFileHeaderAccessor_io(et)
                        dita = zCDR.AddDataItemReply(ref.m_iRequestId, ref.m_ItemRequest)
                        ' A header request returns the first 22 bytes read from the element file's
                        ' header accessor.
                        dita.m_bufferRecResult = reca.m_BinaryReader.ReadBytes(22)
                    Case EItemRequest.Rec
                        Dim iLen As Integer = GetRequiredRecResultBufferLen(et, ref.m_CacheOlderSiblngs, recbits, recbitsSent)
                        recs = m_db.p_ReadbleSession.GetElementRecAccessor_io(et, ref.m_iRec, recbitsSent, ECacheOlderSiblngs.No)
                        ' The restore point marks the record start, so the same record can be read
                        ' into the reply and then parsed again for its order-up reference.
                        recs.SetRestorePoint()
                        dita = zCDR.AddDataItemReply(ref.m_iRequestId, ref.m_ItemRequest, ref.m_iRec, recbitsSent)
                        dita.m_bufferRecResult = recs.m_BinaryReader.ReadBytes(iLen)
                        ' With sibling caching, the chain of order-up references is followed
                        ' upward from the requested record. Each parent record is added under a
                        ' synthetic request id counting up from 1000000, until a reference with
                        ' uid 0 is reached.
                        If ref.m_CacheOlderSiblngs = ECacheOlderSiblngs.Yes Then
                            Dim hd As New IXTETO.Element.CHeaderData
                            Dim iUnique As Integer
                            Dim sEtUid As String = ""
                            Dim recstat As IXTETO.Element.ERecType
                            recs.ResetToRestorePoint()
                            recstat = IXTETO.Element.CElementType.ReadRec_io(recs, iUnique, hd, 0, 0)
                            If recstat = IXTETO.Element.ERecType.Empty Then
                                Throw New System.IO.IOException
                            End If
                            Dim iTotLen As Integer = 0
                            Dim bend As Boolean
                            bend = hd.m_refOrderUp.m_uid = 0
                            Dim iNode As Integer = 0
                            Dim iList As Integer
                            While bend = False
                                iList = hd.m_refOrderUp.m_iRec
                                et = m_db.m_DataDictionary.GetElementType(hd.m_refOrderUp.m_uid)
                                If et Is Nothing Then
                                    Throw New System.IO.IOException("List type not recognized.")
                                End If
                                sEtUid = et.m_uid.ToString
                                iLen = GetRequiredRecResultBufferLen(et, ref.m_CacheOlderSiblngs, recbits, recbitsSent)
                                recs = m_db.p_ReadbleSession.GetElementRecAccessor_io(et, iList, recbitsSent, ECacheOlderSiblngs.No)
                                If zerr.Contains(sEtUid) Then
                                    zCDR = zerr(sEtUid)
                                Else
                                    zCDR = New CDataEtReply(et.m_uid)
                                    zerr.Add(zCDR, sEtUid)
                                End If
                                ' Each parent record is read from its own restore point, both for
                                ' the reply bytes and for the next order-up reference.
                                recs.SetRestorePoint()
                                dita2 = zCDR.AddDataItemReply(iNode + 1000000, EItemRequest.Rec, iList, recbitsSent)
                                ' When the body is sent, the length is recomputed from the stored
                                ' record. Example: with the header included, 120 header bytes are
                                ' skipped and counted, and the integer read there, say 300, is
                                ' added, so 420 bytes are read from the restore point.
                                If CBool(recbitsSent And IXTETO.Element.ERecBits.Body) = True Then
                                    iLen = 0
                                    iStart = recs.Position
                                    If CBool(recbitsSent And IXTETO.Element.ERecBits.Header) = True Then
                                        iStart = iStart + 120
                                        iLen = iLen + 120
                                    End If
                                    recs.SeekTo_io(iStart)

                                    Dim leni As Integer
                                    recs.Read_io(leni)
                                    iLen = iLen + leni
                                End If
                                recs.ResetToRestorePoint()
                                dita2.m_bufferRecResult = recs.m_BinaryReader.ReadBytes(iLen)
                                iTotLen += iLen
                                iNode = iNode + 1
                                ' The walk stops once the running total plus one more record of
                                ' the current type would pass 10,000,000 bytes, so a long chain
                                ' cannot produce an unbounded reply.
                                If iTotLen + et.p_iRecTotLen > 10000000 Then
                                    bend = True
                                Else
                                    recs.ResetToRestorePoint()
                                    recstat = IXTETO.Element.CElementType.ReadRec_io(recs, iUnique, hd, 0, 0)
                                    If recstat = IXTETO.Element.ERecType.Empty Then
                                        Throw New System.IO.IOException("List element is deleted.")
                                    End If
                                    ' Otherwise the walk continues with this record's own order-up
                                    ' reference. A deleted parent record aborts the whole call.
                                    bend = (hd.m_refOrderUp.m_uid = 0 Or iTotLen > 90000000)
                                End If
                            End While
                        End If
                    Case Else
                End Select
            End If
        Next
        r = New CInfo_RequestData_Ret(zerr)
        SendReplyToClient(idReply, r)
    End Sub

    ''' <summary>
    ''' True only when the database exists, reports itself connected, and has its system element
    ''' loaded. Every session and data call checks this before touching m_db.
    ''' </summary>
    Function p_bIsConnectedToInfrastructure() As Boolean
        If m_db Is Nothing Then
            Return False
        Else
            If m_db.p_bIsConnected = False Then
                Return False
            Else
                If m_db.m_eSystem Is Nothing Then
                    Return False
                End If

            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Wraps the sequence's argument bytes in a reader and dispatches on the exact command string.
    ''' The strings must match the sender's spelling character for character. Any unrecognised
    ''' command throws an IOException.
    ''' </summary>
    Public Sub ProcessSequence_io(ByVal sequence As CSequence)
        Dim memorystreamInfoArgs As System.IO.MemoryStream = New System.IO.MemoryStream(sequence.m_bufferBinaryArgs)
        Dim brInfo As System.IO.BinaryReader = New System.IO.BinaryReader(memorystreamInfoArgs)
        Select Case sequence.m_sCmd
            Case "OpentSessions"
                ProcessCall_Db_OpenSession_io(brInfo, sequence.m_idReply)
            Case "CloseReadSession"
                ProcessCall_Db_CloseReadSession_io(brInfo, sequence.m_idReply)
            Case "CloseWritesSession"
                ProcessCall_Db_CloseWriteSession_io(brInfo, sequence.m_idReply)
            Case "GetData"
                ProcessCall_Db_GetData_io(brInfo, sequence.m_idReply)

            Case "VerifyDeletedRecs"
                ProcessCall_Db_VerifyDeletedRecs_io(brInfo, sequence.m_idReply)

            Case "ChangeDataDesign"
                ProcessCall_Db_ChangeDataDesign_io(brInfo, sequence.m_idReply)

            Case "GetFieldValues"
                ProcessCall_Db_GetFieldValues_io(brInfo, sequence.m_idReply)
            ' Backup and the backup listing take no arguments, so the reader is not passed to
            ' them.
            Case "BackupNow"
                ProcessCall_Db_Backup_io(sequence.m_idReply)
            Case "Restore"
                ProcessCall_Db_Restore_io(brInfo, sequence.m_idReply)
            Case "GetRestoreList"
                ProcessCall_Db_GetListOfBackups_io(sequence.m_idReply)
            Case "GetTreeData"
                ProcessCall_Db_GetTreeData_io(brInfo, sequence.m_idReply)
            Case Else
                'COuld be out of band sysemt call.
                Throw New System.IO.IOException
        End Select

    End Sub
End Class

''' <summary>
''' Test double of the client connection. It is built from a server setup for the given path and
''' password, and it captures outgoing sequences instead of transmitting them.
''' </summary>
Friend Class CConnection_ToClient_mock
    Inherits CConnection_ToClient
    Private m_sequenceReply As CSequence
    Public Sub New(ByVal sPath As String, ByVal sPassword As String)
        MyBase.New(New CServerSetup(sPath, sPassword, 0), 1)
    End Sub

    ''' <summary>
    ''' Keeps the last sequence passed to this overload and reports success, because nothing is
    ''' queued or sent.
    ''' </summary>
    Friend Overrides Function SendSequence(ByVal Sequence As CSequence) As Boolean
        m_sequenceReply = Sequence
        Return True 'no need to check queue - there is no real connection
    End Function
    ''' <summary>
    ''' Clears the captured sequence, processes the given one, and hands back the argument bytes of
    ''' any sequence captured during processing. If nothing was sent through the overridden
    ''' overload, bufferBinaryReply is left unchanged.
    ''' </summary>
    Public Sub MockProccessSequence(ByRef Sequence As CSequence, ByRef bufferBinaryReply() As Byte)
        m_sequenceReply = Nothing
        ProcessSequence(Sequence)
        If m_sequenceReply IsNot Nothing Then
            bufferBinaryReply = m_sequenceReply.m_bufferBinaryArgs
        End If
    End Sub
    ''' <summary>
    ''' Adds no behaviour. It passes the disconnect reason straight to the base connection.
    ''' </summary>
    Friend Overrides Sub BeginDisconnect(ByVal sReason As String)
        MyBase.BeginDisconnect(sReason)

    End Sub
End Class
End Namespace
