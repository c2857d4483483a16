Imports IXTETO.General
Imports System.Threading
Imports System.Net.Sockets
Imports System.IO
Imports IXTETO.calc

Imports IXTETO.Element

Namespace Storage
    Friend Class CConnection_ToClient
        Inherits CConnection
        Implements ITearDown

        ''' <summary>
        ''' Takes its own copy of the setup through the CServerSetup copy constructor, so later
        ''' changes to the caller's object do not reach this connection. It then raises the shared
        ''' count of client connections while holding the shared mutex, so concurrent constructors
        ''' cannot lose an increment.
        ''' </summary>
        Sub New(ByVal ServerSetup As CServerSetup, ByVal iConnectionId As Integer)
            MyBase.New(Nothing)
            m_ServerSetup = New CServerSetup(ServerSetup)
            m_iConnectionId = iConnectionId
            IXTETO.Element.modElement.m_mutextNumberCliCnsInstanciate.WaitOne()
            IXTETO.Element.modElement.m_iNumberCliCnsInstanciate += 1
            IXTETO.Element.modElement.m_mutextNumberCliCnsInstanciate.ReleaseMutex()
        End Sub

        ''' <summary>
        ''' Shared by every connection in the process. Its keys are the decimal text of each random
        ''' value that VallidateRandom has accepted, so each value is accepted once. It is only read
        ''' or changed while m_mutexUsedVallidations is held.
        ''' </summary>
        Private Shared m_zUsedVallidations As New Microsoft.VisualBasic.Collection
        Private Shared m_mutexUsedVallidations As New Threading.Mutex()

        ''' <summary>
        ''' Holds Nothing while no database is attached. Every assignment to it happens while
        ''' m_mutexDbAttachLife is held, and CancelReplyId uses that same mutex before it calls into
        ''' the attachment.
        ''' </summary>
        Protected WithEvents m_dbcAttached As CDBAttachment

        Private m_mutexDbAttachLife As New Mutex(False)
        ''' <summary>
        ''' Starts as None. ProcessCall_Ad_Validate_io changes it once, to either Validated or
        ''' Failed. ProcessSequence dispatches ordinary commands only while it is Validated.
        ''' </summary>
        Private m_ValidationStatus As EValidationStatus = EValidationStatus.None
        ''' <summary>
        ''' ProcessSequence asserts this flag is false on entry and sets it, so sequences must be
        ''' handed in one at a time. Event_FinishedProcessingSequnece clears it again.
        ''' </summary>
        Protected m_bProcessingSequence As Boolean = False
        Private m_ServerSetup As CServerSetup
        Private m_bDebugLocked As Boolean = False

        Public Sub CancelReplyId(ByVal idReply As Integer)
            ' Holding the mutex means EnsureDataUNattached or a failed attach cannot set the
            ' attachment to Nothing between the check and the call. Exceptions go to gStop, and
            ' the mutex is released only after the Catch block.
            m_mutexDbAttachLife.WaitOne()
            Try
                If m_dbcAttached IsNot Nothing Then m_dbcAttached.CancelIdReply(idReply)
            Catch ex As Exception
                gStop()
            End Try
            m_mutexDbAttachLife.ReleaseMutex()
        End Sub

        Public ReadOnly Property p_sPassword() As String
            Get
                Return m_ServerSetup.p_sPassword()
            End Get
        End Property


        ''' <summary>
        ''' The reply travels as a sequence whose command is "Return" and which carries the caller's
        ''' reply id, so the client can match it to its request.
        ''' </summary>
        Public Overridable Sub SendReplyToClient(ByVal iReply As Integer, ByVal info As CInfo)
            SendSequence(iReply, "Return", info)
        End Sub

        ''' <summary>
        ''' Returns Nothing in this class. The value is passed on to CStorage_File_Server and
        ''' CDBAttachment, and subclasses can override it.
        ''' </summary>
        Public Overridable ReadOnly Property p_Conneciton() As IConnection
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' A database is a top-level folder S under the system path that holds both a subfolder
        ''' whose name starts with S and a file named S plus an extension. For example, with the
        ''' path "C:\Data\", the folder "C:\Data\Sales" counts if it holds "Sales_x\" and
        ''' "Sales.db". The list is sent back even when it is empty.
        ''' </summary>
        Public Sub ProcessCall_Db_GetListOfDatabases_io(ByVal idReply As Integer)
            g_Log.Log("Coms", ell.MoreInfo, "Server" & m_iConnectionId.ToString & " : Call --- GetListOfDatabases")
            Dim iSystemPathLen As Integer
            Dim ret As CInfo_GetDbList_Ret
            Dim sSub As String
            Dim rgsSearch(0) As String
            Dim rgsDirectories As System.Collections.ObjectModel.ReadOnlyCollection(Of String)
            Dim colReeturn As New Microsoft.VisualBasic.Collection
            Try
                ' A missing folder or a file-system error leaves rgsDirectories as Nothing, and in
                ' that case an empty list is returned.
                If My.Computer.FileSystem.DirectoryExists(m_ServerSetup.p_sSystemPath) Then rgsDirectories = My.Computer.FileSystem.GetDirectories(m_ServerSetup.p_sSystemPath, FileIO.SearchOption.SearchTopLevelOnly)
            Catch ex As Exception
            End Try


            iSystemPathLen = m_ServerSetup.p_sSystemPath.Length()
            If rgsDirectories IsNot Nothing Then
                For Each sDirectory As String In rgsDirectories
                    ' The name can be sliced off this way because CServerSetup keeps the system
                    ' path ending in "\". For example, "C:\Data\Sales".Substring(8) gives "Sales".
                    sSub = sDirectory.Substring(iSystemPathLen)
                    If Not sSub = "" Then
                        Dim zrgsDirectory As System.Collections.ObjectModel.ReadOnlyCollection(Of String) = Nothing
                        Dim zrgsfiles As System.Collections.ObjectModel.ReadOnlyCollection(Of String) = Nothing

                        Try
                            zrgsDirectory = My.Computer.FileSystem.GetDirectories(sDirectory & "\", FileIO.SearchOption.SearchTopLevelOnly, sSub & "*")
                            zrgsfiles = My.Computer.FileSystem.GetFiles(sDirectory & "\", FileIO.SearchOption.SearchTopLevelOnly, sSub & ".*")
                        Catch ex As Exception
                        End Try

                        ' Both lookups must have succeeded and both must have found something. A
                        ' folder that has only matching files, or only matching subfolders, is
                        ' left out.
                        If Not zrgsDirectory Is Nothing And Not zrgsfiles Is Nothing Then
                            If zrgsDirectory.Count > 0 And zrgsfiles.Count > 0 Then
                                colReeturn.Add(sSub)
                            End If
                        End If
                    End If
                Next
            End If

            ret = New CInfo_GetDbList_Ret(colReeturn)
            SendReplyToClient(idReply, ret)

        End Sub

        Public Sub DebugLock()
        End Sub

        ''' <summary>
        ''' Dispatches one client sequence. SocketDisconnected is handled whatever the validation
        ''' state. CheckValidation only checks that validation has taken place. Validate runs the
        ''' handshake. Every other command needs Validated status and a connection id that matches
        ''' this connection. The three admin commands are handled here, and the rest go to the
        ''' attached database. Only an IOException is caught, and it becomes BeginDisconnect.
        ''' </summary>
        Public Sub ProcessSequence(ByVal sequence As CSequence)
            gAssert(Not m_bProcessingSequence, "")
            m_bProcessingSequence = True
            If m_bDebugLocked Then Thread.Sleep(5000)

            ' The handler that is chosen reads its arguments from br using its own Load_io.
            Dim ms As New MemoryStream(sequence.m_bufferBinaryArgs)
            Dim br As New BinaryReader(ms)

            Try
                If sequence.m_sCmd = "SocketDisconnected" Then
                    g_Log.Log("Coms", ell.Info, "Server" & m_iConnectionId.ToString & " : Call --- SocketDisconnected")
                    If Not m_dbcAttached Is Nothing Then m_dbcAttached.Disconnect()
                    DisconnectionComplete()
                Else

                    If sequence.m_sCmd = "CheckValidation" Then
                        If Not m_ValidationStatus = EValidationStatus.Validated Then
                            g_Log.Log("Coms", ell.Crit, "!!! Unvalidated Connection time out !!!")
                            ' A check that arrives while the connection is not Validated ends it
                            ' through the IOException handler below.
                            Throw New IOException
                        End If
                    Else
                        If sequence.m_sCmd = "Validate" Then
                            ProcessCall_Ad_Validate_io(br, sequence.m_idReply)
                        Else
                            If m_ValidationStatus = EValidationStatus.Validated And sequence.m_iConnectionId = m_iConnectionId Then

                                Select Case sequence.m_sCmd
                                    Case "AttachToDatabase"
                                        ProcessCall_Ad_AttachToDatabase_io(br, sequence.m_idReply)

                                    Case "CreateNewDatabase"
                                        ProcessCall_Db_MakeNewDatabase_io(br, sequence.m_idReply)

                                    Case "GetListOfDatabases"
                                        ProcessCall_Db_GetListOfDatabases_io(sequence.m_idReply)

                                    Case Else
                                        If m_dbcAttached IsNot Nothing Then
                                            m_dbcAttached.ProcessSequence_io(sequence)
                                        Else
                                            ' A database command sent while nothing is attached
                                            ' counts as a bad sequence and disconnects the client.
                                            Throw New IOException
                                        End If
                                End Select

                            Else
                                g_Log.Log("Coms", ell.Crit, "!!! Attempted communication on unvalidated connection. !!!")
                                Throw New IOException
                            End If
                        End If
                    End If
                End If
            Catch ac As IOException
                BeginDisconnect("Bad sequence received.")
            End Try

            ' This runs after both normal completion and a caught IOException. It clears
            ' m_bProcessingSequence so that the next call passes the assert.
            Event_FinishedProcessingSequnece()
        End Sub

        Public Overridable Sub Event_FinishedProcessingSequnece()
            If m_bProcessingSequence Then m_bProcessingSequence = False

        End Sub

        ''' <summary>
        ''' Disconnect is called before the mutex is taken. Only the clearing of the field happens
        ''' under the mutex, which keeps it in step with CancelReplyId and the attach path.
        ''' </summary>
        Public Sub EnsureDataUNattached()
            If Not m_dbcAttached Is Nothing Then
                m_dbcAttached.Disconnect()
                m_mutexDbAttachLife.WaitOne()
                m_dbcAttached = Nothing
                m_mutexDbAttachLife.ReleaseMutex()
            End If
        End Sub

        Friend Overrides Sub BeginDisconnect(ByVal sReason As String)
            MyBase.BeginDisconnect(sReason)
        End Sub

        Public Overrides Sub DisconnectionComplete()
            ' The database is detached first, and only then does the base class finish the
            ' disconnection.
            EnsureDataUNattached()
            MyBase.DisconnectionComplete()
        End Sub

        Public Sub Suicide(ByVal sReason As String)
            BeginDisconnect(sReason)
        End Sub

        ''' <summary>
        ''' The request is refused with a text reply if a database is already attached. It returns
        ''' GeneralFailure if the name would resolve outside the system path. Otherwise it creates
        ''' the shell file and then the infrastructure. A result that is not OK, or any error text,
        ''' turns the outcome into GeneralFailure.
        ''' </summary>
        Public Sub ProcessCall_Db_MakeNewDatabase_io(ByVal brInfo As BinaryReader, ByVal idReply As Integer)
            g_Log.Log("Coms", ell.MoreInfo, "Server" & m_iConnectionId.ToString & " : Call --- MakeNewDatabase")
            Dim ret As CInfo = New CInfo_Ret("Error")
            Dim res As EOpenResult = EOpenResult.OK
            Dim sDescribeError As String = ""

            Dim info As New CInfo_MakeNewDatabase_Call
            ' The arguments are read from the stream before any check, so the reader is always
            ' fully consumed.
            info.Load_io(New CNullEnv, brInfo)
            If m_dbcAttached IsNot Nothing Then
                ret = New CInfo_Ret("Already attached to a database.")
            Else
                Dim eRes As ECreationResult = ECreationResult.GeneralFailure
                If IsNameInsideSystemPath(info.m_sName) Then
                    Dim pthSchema As CGrandPath = CStorage_File.EnforeceSystemPathEnding(New CGrandPath(m_ServerSetup.p_sSystemPath, EStorage.Disk), info.m_sName)

                    Dim f As New CStorage_File_Server(New CDb_Env(Nothing), pthSchema.m_sPath, info.m_sName, Me.p_Conneciton)
                    f.m_sLabel = "Creat"
                    eRes = f.CreateNewDatabaseShell(info.m_Overwrite)
                    If eRes = ECreationResult.OK Then
                        Dim db As CDataBase = New CDataBase(f, Nothing)
                        res = db.CreateInfrastructure(sDescribeError)
                        ' Error text alone is enough to mark failure, even when
                        ' CreateInfrastructure returned OK.
                        If Not res = EOpenResult.OK Or Not sDescribeError = "" Then
                            eRes = ECreationResult.GeneralFailure
                        End If
                    End If
                End If
                ret = New CInfo_MakeNewDatabase_Ret(eRes)
            End If
            SendReplyToClient(idReply, ret)
        End Sub

        Public Sub ProcessCall_Ad_AttachToDatabase_io(ByVal brInfo As BinaryReader, ByVal idReply As Integer)
            g_Log.Log("Coms", ell.MoreInfo, "Server" & m_iConnectionId.ToString & " : Call --- AttachToDatabase")
            Dim ret As CInfo = New CInfo_AttatchToDb_Ret(EAttachState.NotAttached)
            Dim res As EOpenResult = EOpenResult.OK
            ' Taking the mutex and releasing it at once makes this call wait until any other
            ' current holder, such as CancelReplyId, has finished.
            m_mutexDbAttachLife.WaitOne()
            m_mutexDbAttachLife.ReleaseMutex()

            Dim info As New CInfo_AttatchToDb_Call
            info.Load_io(New CNullEnv, brInfo)

            ' There are three cases. Not attached with a name outside the system path gives
            ' NotAttached. Not attached with a valid name makes an attempt to attach. Already
            ' attached gives a text reply.
            If m_dbcAttached Is Nothing AndAlso Not IsNameInsideSystemPath(info.m_sName) Then
                ret = New CInfo_AttatchToDb_Ret(EAttachState.NotAttached)
            ElseIf m_dbcAttached Is Nothing Then
                m_mutexDbAttachLife.WaitOne()
                ' The attachment is stored before the attach is tried. If the attempt reports
                ' NotAttached, the field is set back to Nothing under the mutex.
                m_dbcAttached = New CDBAttachment(New CNullEnv, Me, Me.p_Conneciton)
                m_mutexDbAttachLife.ReleaseMutex()

                Dim eAttach As EAttachState
                Dim pthSchema As CGrandPath = CStorage_File.EnforeceSystemPathEnding(New CGrandPath(m_ServerSetup.p_sSystemPath, EStorage.Disk), info.m_sName)
                eAttach = m_dbcAttached.AttachToShellAndInfrastructure_io(pthSchema.m_sPath, info.m_sName)

                If eAttach = EAttachState.NotAttached Then
                    m_mutexDbAttachLife.WaitOne()
                    m_dbcAttached = Nothing
                    m_mutexDbAttachLife.ReleaseMutex()
                End If

                ret = New CInfo_AttatchToDb_Ret(eAttach)
            Else
                ret = New CInfo_Ret("Already attached to a database.")
            End If
            SendReplyToClient(idReply, ret)
        End Sub

        Public ReadOnly Property m_sPassword() As String
            Get
                Return m_ServerSetup.p_sPassword()
            End Get
        End Property

        ''' <summary>
        ''' Resolves both the base and base+name to absolute paths. It requires the result to begin
        ''' with the base followed by one separator, ignoring case. With base "C:\Data\", the name
        ''' "Sales" gives True, "..\Other" gives "C:\Other" and False, and "." gives "C:\Data" and
        ''' False. A null or empty name, or any exception, gives False. An empty base means the
        ''' current folder.
        ''' </summary>
        Private Function IsNameInsideSystemPath(ByVal sName As String) As Boolean
            If String.IsNullOrEmpty(sName) Then Return False
            Try
                Dim sBase As String = m_ServerSetup.p_sSystemPath
                If sBase = "" Then sBase = "."
                ' Trimming the base and adding back exactly one separator makes "C:\Data" and
                ' "C:\Data\" compare the same. It also stops "C:\DataX\..." from counting as
                ' inside "C:\Data".
                Dim sFullBase As String = System.IO.Path.GetFullPath(sBase).TrimEnd(System.IO.Path.DirectorySeparatorChar, System.IO.Path.AltDirectorySeparatorChar) & System.IO.Path.DirectorySeparatorChar
                Dim sFull As String = System.IO.Path.GetFullPath(System.IO.Path.Combine(sBase, sName))
                Return sFull.StartsWith(sFullBase, StringComparison.OrdinalIgnoreCase)
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Returns True only the first time a given value is seen in this process. The lookup and
        ''' the add both happen under one mutex, so two connections cannot both accept the same
        ''' value.
        ''' </summary>
        Public Shared Function VallidateRandom(ByVal iRandom As Long) As Boolean
            Dim fRets As Boolean = False

            m_mutexUsedVallidations.WaitOne()
            If Not m_zUsedVallidations.Contains(iRandom.ToString) Then
                m_zUsedVallidations.Add(iRandom, iRandom.ToString)
                fRets = True
            End If
            m_mutexUsedVallidations.ReleaseMutex()

            Return fRets
        End Function

        ''' <summary>
        ''' The order of checks is: load the arguments, check the random values, use up the one-time
        ''' random, require None status, then compare the password without regard to case, so
        ''' "Secret" matches "SECRET". Every failure throws an IOException, which ProcessSequence
        ''' turns into a disconnect. The random value is used up even when the password later fails.
        ''' </summary>
        Public Sub ProcessCall_Ad_Validate_io(ByVal brInfo As BinaryReader, ByVal idReply As Integer)
            g_Log.Log("Coms", ell.MoreInfo, "Server" & m_iConnectionId.ToString & " : Call --- Validate")
            Dim infoValidate As New CInfo_Validate_call
            infoValidate.Load_io(New CNullEnv, brInfo)
            If Not infoValidate.DoRandomValuesCheckout() Then
                g_Log.Log("Coms", ell.Crit, "!!! Connection failed validation !!!")
                Throw New IOException()
            End If
            If Not VallidateRandom(infoValidate.m_iRandomOne) Then
                g_Log.Log("Coms", ell.Crit, "!!! Connection failed validation !!!")
                Throw New IOException()
            End If

            ' A second Validate on the same connection throws, even if the first one succeeded.
            If m_ValidationStatus = EValidationStatus.None Then
                If m_sPassword.ToLower = infoValidate.m_sPassword.ToLower Then
                    m_ValidationStatus = EValidationStatus.Validated
                    ' The reply carries this connection's id. ProcessSequence later requires that
                    ' id on every ordinary sequence.
                    SendReplyToClient(idReply, New CInfo_Validate_ret(m_iConnectionId))
                Else
                    m_ValidationStatus = EValidationStatus.Failed
                    Throw New IOException()
                End If
            Else : Throw New IOException()
            End If
        End Sub

#Region "ITear Down"

        ''' <summary>
        ''' Does nothing in this class. Subclasses may override it.
        ''' </summary>
        Friend Overridable Sub EnableMustBeActiveMode_mu(ByVal EnableState As EEnableState)
        End Sub

        ''' <summary>
        ''' The ITearDown implementation does nothing here. Subclasses may override it.
        ''' </summary>
        Friend Overridable Sub DoTearDown() Implements general.ITearDown.DoTearDown
        End Sub

#End Region

    End Class
End Namespace
