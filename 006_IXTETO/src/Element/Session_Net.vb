' Network-client database sessions that talk to a storage server. The write session holds one
' write buffer per element type, created on first use and keyed by the type's uid. The buffers
' collect in-memory record and file-header edits that callers make through the changors it
' returns. On close, the write session commits pending element changes, marks the committed
' elements clean and sends the session id with every collected buffer in a single
' "CloseWritesSession" command. Any failure ends in a database disconnect. The read session only
' tells the server its session id is closed, and disconnects if the reply is not OK. Unique-key
' bookkeeping is handed to a CUniqueKeyHandler and flushed before the base close steps.
#Region "Imports"

Imports System.IO
Imports IXTETO.general.modGeneral
Imports IXTETO.general

#End Region

#Region "Description"

'This namespace contains all the classes and modules required for communication 
'betweent the workstation and server.

#End Region

Namespace Element

#Region "CSession_NetClientWrite"

''' <summary>
''' Write session for a network client. It routes record and header edits into per-type write
''' buffers and ships them all to the server when the session closes.
''' </summary>
Friend Class CSession_NetClientWrite
    Inherits CSession_Net
    Implements IWritableSession

    ''' <summary>
    ''' Element-type write buffers keyed by the element type's uid as a string, so each type has at
    ''' most one buffer per session.
    ''' </summary>
    Private m_zElementTypeWriteBuffers As New Collection

    Private m_UniqueKeyHandler As New CUniqueKeyHandler


    Friend Overrides Sub PreCloseActions()
        ' Flushes pending unique-key requests before the base class runs its own close steps, so
        ' they are handled first.
        FlushListOfEiidsRequiringUniueKey_AW()

        MyBase.PreCloseActions()
    End Sub
    Friend Overrides Function Att_DoOpen(ByVal iOldDataDictionaryVersion As Integer, ByRef iSystemElementFieldsVersion As Integer, ByRef accseekNewDataDictionary As CAccessor_Seekable, ByRef sError As String) As EOpenResult
        Return MyBase.Att_DoOpen(iOldDataDictionaryVersion, iSystemElementFieldsVersion, accseekNewDataDictionary, sError)
    End Function
    Public Sub New(ByVal envContext As IXTETO.calc.IEnv, ByVal db As CDataBase, ByVal Storage_NetworkClent As IXTETO.Storage.CStorage_NetworkClent)
        MyBase.New(envContext, db, Storage_NetworkClent)
    End Sub
    Public Overrides ReadOnly Property p_SessionType() As ESessionType
        Get
            Return ESessionType.Write
        End Get
    End Property

    ''' <summary>
    ''' Returns the existing buffer for this type, or creates and registers a new one. Repeated
    ''' calls for the same type share one buffer, which lets edits to several records of that type
    ''' accumulate together.
    ''' </summary>
    Public Function EnsureElementTypeWriteBuffer(ByVal et As CElementType) As CElementTypeWriteBuffer
        Dim etwb As CElementTypeWriteBuffer
        Dim sKey As String = et.m_uid.ToString
        If Me.m_zElementTypeWriteBuffers.Contains(sKey) Then
            etwb = CType(Me.m_zElementTypeWriteBuffers(sKey), CElementTypeWriteBuffer)
        Else
            etwb = New CElementTypeWriteBuffer(et)
            Me.m_zElementTypeWriteBuffers.Add(etwb, sKey)
        End If
        Return etwb
    End Function

    ''' <summary>
    ''' Closes the write session. It returns True only when the commit and the server call finish
    ''' without an IOException or a disconnection and the server reports OK. On any of those failures
    ''' it disconnects the database and returns False.
    ''' </summary>
    Protected Overrides Function Att_DoClose(ByRef sError As String) As Boolean
        Dim eReturnCode As EOpenResult = EOpenResult.OK

        ' Precondition: the data dictionary must hold no unsaved changes when a write session
        ' closes.
        gAssert(Not m_dbs.m_DataDictionary.p_bDirty, "")
        g_Log.Log("Write", ell.Info, "CSession_Disk_Write.DoClose - Start")

        Try
            g_bPass1 = True

            Dim rv As New Collection
            ' rv receives the committed elements. They are marked clean only after the commit and
            ' the dictionary cleanup have both run without throwing.
            m_dbs.PrepareAndCommitElementInstanceChanges_ex(rv, New Collection)
            m_dbs.m_DataDictionary.CleanAll()
            For Each el As CElement In rv
                el.SetRecAsClean()
            Next
            ' The close call carries the session id and every buffer filled through
            ' GetElementRecChangor_ex and GetElmentFileHeaderChangor_ex.
            Dim CloseWriteSessionCall As New IXTETO.Storage.CInfo_CloseWriteSession_Call(m_iSessionID, m_zElementTypeWriteBuffers)
            eReturnCode = Me.m_Storage_NetworkClent.SendCmd(CType(Me.m_dbs, IDisconector), "CloseWritesSession", CloseWriteSessionCall, IXTETO.Storage.EReply.Yes)

        Catch ex As IOException
            ' Both caught failures end at EndGame, which calls Disconnect as well, so the method
            ' returns False on these paths.
            m_dbs.Disconnect("Disk access error")
            eReturnCode = EOpenResult.Disconnected
            GoTo EndGame

        Catch ex As CException_DbDisconnected
            gAssert(Not m_dbs.p_bIsConnected, "")
            eReturnCode = EOpenResult.Disconnected
            GoTo EndGame

        End Try

        ' A non-OK reply from the server takes the same failure path as an exception.
        If Not (eReturnCode = EOpenResult.OK) Then GoTo EndGame

        ' Changes to the data dictionary are allowed again only when the close succeeded.
        m_dbs.m_DataDictionary.p_bChangesAllowed = True
        Return True


EndGame:
        m_dbs.Disconnect("Disk Access Error")
        Return False


    End Function


    ''' <summary>
    ''' Forwards to the unique-key handler; the list is later flushed explicitly or by
    ''' PreCloseActions.
    ''' </summary>
    Public Sub AddToListOfEiidsRequiringUniueKey_AW(ByVal eiid As CEIID) Implements IWritableSession.AddToListOfEiidsRequiringUniueKey_AW
        Me.m_UniqueKeyHandler.AddToListOfEiidsRequiringUniueKey_AW(eiid)
    End Sub
    Public Sub FlushListOfEiidsRequiringUniueKey_AW() Implements IWritableSession.FlushListOfEiidsRequiringUniueKey_AW
        Me.m_UniqueKeyHandler.FlushListOfEiidsRequiringUniueKey_AW()
    End Sub

    ''' <summary>
    ''' Gets or creates the type's buffer, then the per-record buffer, and returns a changor
    ''' positioned according to Bits.
    ''' </summary>
    Public Function GetElementRecChangor_ex(ByVal et As CElementType, ByVal iRec As Integer, ByVal Bits As ERecBits) As CChangor_Seekable Implements IWritableSession.GetElementRecChangor_ex
        Dim etwb As CElementTypeWriteBuffer
        etwb = EnsureElementTypeWriteBuffer(et)
        If Not etwb Is Nothing Then
            Return etwb.GetElementRecChangor_ex(iRec, Bits)
        End If
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns the type's file-header changor, always rewound to offset 0.
    ''' </summary>
    Public Function GetElmentFileHeaderChangor_ex(ByVal et As CElementType) As CChangor Implements IWritableSession.GetElmentFileHeaderChangor_ex
        Dim etwb As CElementTypeWriteBuffer
        etwb = EnsureElementTypeWriteBuffer(et)
        If Not etwb Is Nothing Then
            Return etwb.GetFileHeaderChangor_ex()
        End If
        Return Nothing
    End Function

    Public Sub PrimeWithWritables(ByVal zElementFileChanges As Collection) Implements IWritableSession.PrimeWithWritables
        gStop()
    End Sub

    ''' <summary>
    ''' Asks the server to back up now. A transport result other than OK is returned unchanged. An
    ''' OK transport result becomes GeneralFailure when the reply cannot be parsed or reports not
    ''' OK.
    ''' </summary>
    Public Function Backup_val() As EOpenResult Implements IWritableSession.Backup_val
        Dim brRet As BinaryReader
        Dim EOpenResult As EOpenResult
        EOpenResult = Me.m_Storage_NetworkClent.SendCmd("BackupNow", New IXTETO.Storage.CInfo_Empty, brRet)
        If EOpenResult = EOpenResult.OK Then
            Dim InfoRet As New IXTETO.Storage.CInfo_Ret(New IXTETO.calc.CNullEnv, brRet)
            If Not InfoRet.m_bIsMalfored Then
                If Not InfoRet.m_bOK Then
                    EOpenResult = EOpenResult.GeneralFailure
                End If
            Else
                EOpenResult = EOpenResult.GeneralFailure
            End If
        End If
        Return EOpenResult
    End Function

    Public Sub SetDataDesignChanger(ByVal ddiChanger As IXTETO.UI_DataDesign.CDataDictionaryImg) Implements IWritableSession.SetDataDesignChanger
        gStop()
    End Sub
End Class

#End Region

#Region "CSession_NetClientRead"

''' <summary>
''' Read session for a network client; on close it only tells the server the session id is finished.
''' </summary>
Friend Class CSession_NetClientRead
    Inherits CSession_Net


    Public Sub New(ByVal envContext As IXTETO.calc.IEnv, ByVal db As CDataBase, ByVal Storage_NetworkClent As IXTETO.Storage.CStorage_NetworkClent)
        MyBase.New(envContext, db, Storage_NetworkClent)
    End Sub
    Public Overrides ReadOnly Property p_SessionType() As ESessionType
        Get
            Return ESessionType.REad
        End Get
    End Property

    ''' <summary>
    ''' Returns True only when the server answers OK. Any other result disconnects the database and
    ''' reports Disconnected, which makes the return value False.
    ''' </summary>
    Protected Overrides Function Att_DoClose(ByRef sError As String) As Boolean
        Dim eReturnCode As EOpenResult = EOpenResult.OK
        Dim CloseReadSession As New IXTETO.Storage.CInfo_CloseReadSession_Call(m_iSessionID)
        eReturnCode = Me.m_Storage_NetworkClent.SendCmd(CType(Me.m_dbs, IDisconector), "CloseReadSession", CloseReadSession, IXTETO.Storage.EReply.Yes)
        If Not (eReturnCode = EOpenResult.OK) Then
            Me.m_dbs.Disconnect("Communication problem.")
            eReturnCode = EOpenResult.Disconnected
        End If
        Return (eReturnCode = EOpenResult.OK)
    End Function

End Class

#End Region

End Namespace
