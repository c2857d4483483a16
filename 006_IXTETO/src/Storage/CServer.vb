' Runs a TCP server that accepts client connections, tracks them and disconnects them when
' listening stops. Settings come from explicit values, from a `CServerSetup`, or from command-line
' arguments and script files that are parsed into a `CServerSetup`. `StartListning` validates the
' settings, binds a listener to the host's first IPv4 address, runs the accept loop on a
' `BackgroundWorker` and starts a policing thread. The accept loop, the policing thread and
' `Event_ConnectionHandlerClosing` all use the handler collection under
' `m_mutexCollectionHandlers`. `Begin_StopListning` stops policing and closes the listener; when
' `SafeAccept` returns Nothing, the worker completes and `RunWorkerCompleted` disconnects the
' remaining connections and raises `Event_StoppedListing`.
Imports IXTETO.general

Namespace Storage
Public Class CServer
    Public Event Event_Listing As IXTETO.general.EventType_NoArgs
    Public Event Event_StoppedListing As IXTETO.general.EventType_NoArgs
    Public m_ServerSetup As CServerSetup
    ''' <summary>
    ''' Holds connection handlers keyed by `p_sConnectionKey`. The accept loop, the policing thread
    ''' and the closing callback run on different threads, so every access takes
    ''' `m_mutexCollectionHandlers`.
    ''' </summary>
    Private m_zConnectionHandlers As New Collection
    Private m_mutexCollectionHandlers As New Threading.Mutex
    ''' <summary>
    ''' Incremented only inside the mutex in the accept loop, so keys start at 1 and are not reused
    ''' within one server instance.
    ''' </summary>
    Private m_iNextConnectionKey As Integer = 1
    Private m_bLockedDebug As Boolean = False

    Private m_socketListner As Net.Sockets.Socket

    Private WithEvents m_BackgroundWorker As System.ComponentModel.BackgroundWorker
    Private WithEvents m_threadPolice As Threading.Thread
    ''' <summary>
    ''' Set to 1 while policing and 0 otherwise. It is changed with `Interlocked.Exchange` and
    ''' polled by `PoliceThread` once a second.
    ''' </summary>
    Private m_iPolicing As Integer = 0
    Const k_sDefaultDatabaseFolder As String = "BrabeVikDabases"

    ''' <summary>
    ''' Number of active connections (informational)
    ''' </summary>
    Public ReadOnly Property p_iNumConnections() As Integer
        Get
            Dim iRet As Integer = 0
            ' The count is read under the mutex because the accept loop may be adding a handler at
            ' the same moment.
            m_mutexCollectionHandlers.WaitOne()
            iRet = m_zConnectionHandlers.Count
            m_mutexCollectionHandlers.ReleaseMutex()
            Return iRet
        End Get
    End Property


#Region "Connection Closure Policing"
    ''' <summary>
    ''' Start policing connection activity to tear-down inactive connections
    ''' </summary>
    Public Sub StartPolicing()
        ' The flag is set before the thread starts, so the thread's first check after sleeping
        ' sees 1.
        Threading.Interlocked.Exchange(m_iPolicing, 1)
        m_threadPolice = New Threading.Thread(AddressOf PoliceThread)
        m_threadPolice.Start()
    End Sub

    ''' <summary>
    ''' Stop policing the connects threre is no gurantee that all connections will close 
    ''' (Inactivty is determined by the connection objec)
    ''' </summary>
    Public Sub StopPolicing()
        ' Clearing the flag lets `PoliceThread` exit after its current one-second sleep, so `Join`
        ' can wait up to about a second; any exception from `Join` is swallowed.
        Threading.Interlocked.Exchange(m_iPolicing, 0)
        If m_threadPolice IsNot Nothing AndAlso m_threadPolice.IsAlive = True Then
            Try
                m_threadPolice.Join()
            Catch ex As Exception

            End Try
        End If
    End Sub

    ''' <summary>
    ''' Is policing running
    ''' </summary>
    Public Function IsPolicing() As Boolean
        Return m_iPolicing = 1
    End Function

    Public Overridable Sub DebugLock()
    End Sub

#End Region


#Region "Setup"

    Public ReadOnly Property p_iPort() As Integer
        Get
            ' Before any setup these properties return 0 or "" rather than throwing.
            If m_ServerSetup IsNot Nothing Then
                Return m_ServerSetup.p_iPort
            End If
            Return 0
        End Get
    End Property

    Public ReadOnly Property p_sSystemFolder() As String
        Get
            If m_ServerSetup IsNot Nothing Then
                Return m_ServerSetup.p_sSystemPath
            End If
            Return ""
        End Get
    End Property
    Public ReadOnly Property p_sPassword() As String
        Get
            If m_ServerSetup IsNot Nothing Then
                Return m_ServerSetup.p_sPassword
            End If
            Return ""
        End Get
    End Property

    Public ReadOnly Property p_bIsSetup() As Boolean
        Get
            Return m_ServerSetup IsNot Nothing
        End Get
    End Property


    ''' <summary>
    ''' Returns "" if ok else returns error message.  Checks that all parameters are valid.
    ''' </summary>
    Public Shared Function ValidateServerSettings(ByVal sSystemFolder As String, _
                                                  ByVal iPort As Integer, _
                                                  ByVal sPassword As String) As String
        ' The checks run in order and the first failure is returned; for example, password "a b"
        ' with port 0 reports the spaces message. Valid ports are 1 to 65535.
        If sPassword.Length > 30 Then
            Return "Password is too long"
        End If
        If sPassword.IndexOf(" "c) >= 0 Then
            Return "Password may not contain spaces "
        End If

        If iPort <= 0 Or iPort > 65535 Then
            Return "Port number is invalid."
        End If
        If My.Computer.FileSystem.DirectoryExists(sSystemFolder) = False Then
            Return "Databases folder does not exist - '" + sSystemFolder + "'"
        End If
        Return ""
    End Function


#End Region


    Public Sub OnListning()
        RaiseEvent Event_Listing(Me, New System.EventArgs())
    End Sub
    Public Sub OnStopedListning()
        RaiseEvent Event_StoppedListing(Me, New System.EventArgs())
    End Sub


    Public ReadOnly Property p_bIsListning() As Boolean
        Get
            Return m_socketListner IsNot Nothing
        End Get
    End Property

    Public Function SetupFromCmdLineArgs(ByVal sCmdLineArgs As ObjectModel.ReadOnlyCollection(Of String), _
                                         ByRef sError As String) As Boolean
        ' Copied into an array so both overloads share one parser. The array overload skips
        ' element 0, so the arguments are copied from element 1 onward.
        Dim sArray(sCmdLineArgs.Count) As String
        sArray(0) = ""
        ' For example, arguments ("port=9000", "C:\Db") become the array {"", "port=9000",
        ' "C:\Db"}.
        Dim i As Integer = 1
        For Each s As String In sCmdLineArgs
            sArray(i) = s
            i += 1
        Next

        Return SetupFromCmdLineArgs(sArray, sError)

    End Function

    Public Shared Sub GuaranteedApplicaitonDatabaseFolderExists()
        ' The folder sits under the common application data folder. A failure to create it is
        ' swallowed, so callers still have to handle a missing folder.
        Dim sDir As String = GetApplicaitonDatabaseFolder()
        If sDir <> "" Then
            If My.Computer.FileSystem.DirectoryExists(sDir) = False Then
                Try
                    My.Computer.FileSystem.CreateDirectory(sDir)
                Catch ex As Exception

                End Try
            End If
        End If
    End Sub

    Public Shared Function GetApplicaitonDatabaseFolder() As String
        Return System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) + "\" + k_sDefaultDatabaseFolder
    End Function

    Private Function GetSetupPropertiesFromStringColleciton(ByVal zCmdLineArgs As Collection, _
                                                            ByVal ServerSetup As CServerSetup) As String
        Dim sError As String = ""
        For Each sArg As String In zCmdLineArgs
            ' Arguments of five characters or fewer are skipped entirely, for example "C:\D". Only
            ' the prefix is lower-cased, so "PORT=8080" still matches.
            If sArg.Length > 5 Then
                Select Case sArg.Substring(0, 5).ToLower()
                    Case "port="
                        Dim iPort As Integer = k_iServerPort_Default
                        Try
                            ' Text that is not numeric sets the error and stops processing the
                            ' remaining arguments. Settings already applied to `ServerSetup` stay
                            ' in place.
                            iPort = CInt(sArg.Substring(5))
                        Catch ex As Exception
                            sError = "Cound not parse port number -'" + sArg.Substring(5) + "'"
                            Exit For
                        End Try
                        ' For example, "port=70000" parses but is rejected here.
                        If iPort <= 0 Or iPort > 65535 Then
                            sError = "Listening port number out of range -'" + iPort.ToString() + "'"
                            Exit For
                        End If
                        ServerSetup.p_iPort = iPort
                    Case "pswd="
                        Dim sPassword As String = sArg.Substring(5)
                        ' Only the length is checked here; spaces in the password are rejected
                        ' later by `ValidateServerSettings` when listening starts.
                        If sPassword.Length > 30 Then
                            sError = "Password too long - must be 30 characters or less. '" + sPassword + "'"
                            Exit For
                        End If
                        ServerSetup.p_sPassword = sPassword
                    Case "apsc="
                        Dim sAppScriptFile As String = sArg.Substring(5)
                        ' One leading and one trailing double quote are stripped independently,
                        ' and only from strings longer than one character. For example, "app.txt"
                        ' in quotes becomes app.txt, which is then resolved against `StartupPath`.
                        If sAppScriptFile.Length > 1 Then
                            If sAppScriptFile.Chars(0) = """"c Then
                                sAppScriptFile = sAppScriptFile.Substring(1)
                            End If
                        End If
                        If sAppScriptFile.Length > 1 Then
                            If sAppScriptFile.Chars(sAppScriptFile.Length - 1) = """"c Then
                                sAppScriptFile = sAppScriptFile.Substring(0, sAppScriptFile.Length - 1)
                            End If
                        End If
                        ' Each line of the script file is parsed through this same method, so a
                        ' script can itself hold port=, pswd=, apsc= or scrp= lines.
                        sError = GetSetupPropertiesFromScriptFile(IXTETO.general.PubGen.g_AppData.StartupPath + "\" + sAppScriptFile, ServerSetup)
                        If sError <> "" Then
                            Exit For
                        End If
                    Case "scrp="
                        ' Unlike apsc=, the path is used as given, without quote stripping or a
                        ' startup-folder prefix.
                        sError = GetSetupPropertiesFromScriptFile(sArg.Substring(5), ServerSetup)
                        If sError <> "" Then
                            Exit For
                        End If
                    Case Else
                        ' Any other argument longer than five characters is taken as the database
                        ' folder; the last such argument wins.
                        If sArg <> "" Then ServerSetup.p_sSystemPath = sArg
                End Select

            End If
        Next
        Return sError
    End Function

    Public Function GetSetupPropertiesFromScriptFile(ByVal sScriptFile As String, _
                                                     ByVal ServerSetup As CServerSetup) As String
        Dim sError As String = ""
        Dim sr As System.IO.StreamReader = Nothing
        Try
            ' If the file cannot be opened, `sError` is set and every later step is skipped, so
            ' `sr` is never used while it is Nothing.
            sr = New System.IO.StreamReader(sScriptFile)
        Catch ex As Exception
            sError = SafeExMsg(ex, "Internal Error.")
        End Try
        Dim zCmdLineArgs As New Collection
        If sError = "" Then
            ' Every line becomes one argument, including blank ones, which the length check then
            ' ignores.
            Do While (sr.EndOfStream = False)
                zCmdLineArgs.Add(sr.ReadLine)
            Loop
        End If
        If sError = "" Then
            Try
                sr.Close()
            Catch ex As Exception
                sError = SafeExMsg(ex, "Internal Error.")
            End Try
        End If
        If sError = "" Then
            sError = GetSetupPropertiesFromStringColleciton(zCmdLineArgs, ServerSetup)
        End If
        Return sError
    End Function

    Public Function SetupFromCmdLineArgs(ByVal sCmdLineArgs() As String, _
                                         ByRef sError As String) As Boolean
        ' Starts from the application database folder, an empty password and the default port;
        ' parsed arguments override these.
        Dim ServerSetup As New CServerSetup(GetApplicaitonDatabaseFolder(), "", k_iServerPort_Default)

        ' Element 0 is always skipped, so an array of length 1 leaves the defaults unchanged.
        If sCmdLineArgs.Length > 1 Then
            Dim zCmdLineArgs As New Collection
            For i As Integer = 1 To sCmdLineArgs.Length - 1
                zCmdLineArgs.Add(sCmdLineArgs(i))
            Next
            sError = GetSetupPropertiesFromStringColleciton(zCmdLineArgs, ServerSetup)
        End If

        If ServerSetup.p_sSystemPath = "" Then
            sError = "No folder was specified to contain the databases."
        End If


        If sError = "" Then
            ' This overload replaces the setup without the listening check that the three-value
            ' `Setup` makes.
            Setup(ServerSetup)
        End If
        Return sError = ""
    End Function

    Public Sub Setup(ByVal sSystemFolder As String, _
                     ByVal sPassword As String, _
                     ByVal iPort As Integer)
        ' Calls made while listening are silently ignored.
        If p_bIsListning() = False Then
            m_ServerSetup = New CServerSetup(sSystemFolder, sPassword, iPort)
        End If
    End Sub

    Public Sub Setup(ByVal ServerSetup As CServerSetup)
        m_ServerSetup = New CServerSetup(ServerSetup)
    End Sub


    Public Sub New()
    End Sub
    Friend Sub New(ByVal ServerSetup As CServerSetup)
        m_ServerSetup = New CServerSetup(ServerSetup)
    End Sub


    Public Function StartListning(Optional ByRef sError As String = "") As Boolean
        g_Log.Log("Coms", ell.SparseInfo, "Start Listening.")

        sError = ""
        ' If the server is already listening, the method does nothing and returns True with an
        ' empty `sError`.
        If p_bIsListning() = False Then
            If m_ServerSetup IsNot Nothing Then
                sError = ValidateServerSettings(m_ServerSetup.p_sSystemPath, _
                                                m_ServerSetup.p_iPort, _
                                                m_ServerSetup.p_sPassword)


                If sError = "" Then
                    ' If `SafeGetHostEntry` returns Nothing, the error "Can not resolve host
                    ' address" is reported.
                    Dim ipHostInfo As System.Net.IPHostEntry = SafeGetHostEntry(System.Net.Dns.GetHostName)

                    If ipHostInfo IsNot Nothing Then
                        ' Uses the first IPv4 address resolved for the host name, not all interfaces.
                        ' The socket below is InterNetwork, so this address has to be IPv4 for the
                        ' bind to work. An empty AddressList would throw here.
                        Dim ipAddress As System.Net.IPAddress = ipHostInfo.AddressList(0)
                        ' If no address is IPv4, the first entry in the list is kept.
                        For Each ipCandidate As System.Net.IPAddress In ipHostInfo.AddressList
                            If ipCandidate.AddressFamily = System.Net.Sockets.AddressFamily.InterNetwork Then
                                ipAddress = ipCandidate
                                Exit For
                            End If
                        Next
                        Dim ipLocalEndPoint As New System.Net.IPEndPoint(ipAddress, m_ServerSetup.p_iPort)

                        m_socketListner = New System.Net.Sockets.Socket(System.Net.Sockets.AddressFamily.InterNetwork, _
                                                               System.Net.Sockets.SocketType.Stream, _
                                                               System.Net.Sockets.ProtocolType.Tcp)
                        If SafeBindAndListn(m_socketListner, ipLocalEndPoint) = False Then
                            sError = "Can not bind to socket."
                        End If

                        If sError = "" Then
                            m_BackgroundWorker = New System.ComponentModel.BackgroundWorker()
                            ' The worker is handed its own `CServerSetup` instance, while the
                            ' accept loop uses `m_socketListner` directly.
                            m_BackgroundWorker.RunWorkerAsync(New CServerSetup(m_ServerSetup))
                            ' Policing starts only once the socket is bound and the accept loop
                            ' has been started.
                            StartPolicing()
                        End If
                    Else
                        sError = "Can not resolve host address"
                    End If
                End If

            Else
                sError = "Server has not been set up."
            End If

            If sError <> "" Then
                ' On any failure, a listener created by this call is shut down and cleared, so
                ' `p_bIsListning` stays False and a retry creates a new socket.
                If m_socketListner IsNot Nothing Then
                    SafeShutDownAndClose(m_socketListner)
                    m_socketListner = Nothing
                End If
            End If

            If sError = "" Then
                ' `Event_Listing` is raised synchronously on the calling thread.
                OnListning()
            Else
                g_Log.Log("Coms", ell.Er, "Failed to start listening.")
            End If
        End If
        Return sError = ""

    End Function

    Public Sub PoliceThread()
        While True
            ' The thread sleeps before each check, so the flag is first examined one second after
            ' the thread starts.
            Threading.Thread.Sleep(1000)
            If IsPolicing() = False Then
                Exit While
            End If
            Dim zTearDown As New Collection
            m_mutexCollectionHandlers.WaitOne()
            Try
                ' Each item is cast to `CConnection_ToClient_Socket`, which is the only type the
                ' accept loop adds.
                For Each conn As CConnection_ToClient_Socket In m_zConnectionHandlers
                    Dim dtLast As DateTime
                    Dim sp_inactivity As TimeSpan
                    ' Only connections that report `EEnableState.Enable` are checked against the
                    ' 5000 ms threshold. For example, a connection idle for 6 seconds is added to
                    ' `zTearDown`, while one idle for 4 seconds is not.
                    Dim eInactive As EEnableState = conn.GetInactivyStatus_mu(dtLast, sp_inactivity)

                    If eInactive = EEnableState.Enable Then
                        g_Log.Log("Coms", ell.Info, conn.p_sConnectionKey + " - policing connection activity.")
                        If sp_inactivity.CompareTo(TimeSpan.FromMilliseconds(5000)) > 0 Then
                            zTearDown.Add(conn)
                        End If
                    End If
                Next
            Catch ex As Exception
                ' On an exception `gStop` is called. The mutex is still released, because the
                ' release sits after the Try block.
                gStop()
                zTearDown = Nothing
            End Try
            m_mutexCollectionHandlers.ReleaseMutex()
        End While
    End Sub

    Friend m_mutextStopListing As New Threading.Mutex
    Public Sub Begin_StopListning()
        ' Serializes concurrent stop calls. Policing is joined before the listener is closed.
        m_mutextStopListing.WaitOne()

        Me.StopPolicing()

        If m_socketListner IsNot Nothing Then
            ' The field is not cleared here. `RunWorkerCompleted` sets it to Nothing, so
            ' `p_bIsListning` stays True until the accept loop has ended.
            SafeShutDownAndClose(m_socketListner)
        End If
        m_mutextStopListing.ReleaseMutex()
    End Sub


    Public Sub Event_ConnectionHandlerClosing(ByVal sConnectionKey As String)
        m_mutexCollectionHandlers.WaitOne()
        Try
            ' An unknown key only produces the log entry. For a known key, the handler is removed
            ' and `DoTearDown` runs while the mutex is held.
            If m_zConnectionHandlers.Contains(sConnectionKey) = True Then
                Dim conn As CConnection_ToClient = m_zConnectionHandlers(sConnectionKey)
                m_zConnectionHandlers.Remove(sConnectionKey)

                conn.DoTearDown()
            End If
            g_Log.Log("Coms", ell.SparseInfo, "Server : Connection Removed - " + m_zConnectionHandlers.Count.ToString)
        Catch ex As Exception
            gStop()
        End Try
        ' `GC.Collect` also runs while the mutex is held, so the accept loop and the policing
        ' thread wait for it to finish.
        GC.Collect()
        m_mutexCollectionHandlers.ReleaseMutex()

    End Sub

    Private Sub m_BackgroundWorker_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles m_BackgroundWorker.DoWork


        Dim newConn As Net.Sockets.Socket = Nothing
        Dim CurrentHandler As CConnection_ToClient_Socket = Nothing

        Dim ServerSetup As CServerSetup = e.Argument
        While True
            ' `SafeAccept` waits for the next client. A Nothing result ends the loop, which
            ' completes the worker.
            newConn = SafeAccept(m_socketListner)
            If newConn Is Nothing Then
                Exit While
            Else
                m_mutexCollectionHandlers.WaitOne()
                Try
                    ' The handler takes the current key, and the counter is advanced afterwards.
                    ' The handler is added to the collection before `Start`, and the mutex is
                    ' still held during `Start`, so a closing callback from another thread waits
                    ' until the handler can be found.
                    CurrentHandler = New CConnection_ToClient_Socket(Me, m_iNextConnectionKey, newConn)
                    If m_bLockedDebug = True Then
                        CurrentHandler.DebugLock()
                    End If
                    m_iNextConnectionKey += 1
                    m_zConnectionHandlers.Add(CurrentHandler, CurrentHandler.p_sConnectionKey)
                    g_Log.Log("Coms", ell.SparseInfo, "Server : Connection Added - " + m_zConnectionHandlers.Count.ToString)
                    CurrentHandler.Start()
                Catch ex As Exception
                    gStop()
                End Try
                m_mutexCollectionHandlers.ReleaseMutex()
            End If
        End While
    End Sub
    Private Sub m_BackgroundWorker_ProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles m_BackgroundWorker.ProgressChanged

    End Sub
    Private Sub m_BackgroundWorker_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles m_BackgroundWorker.RunWorkerCompleted
        ' The handlers are copied into a snapshot under the mutex. `BeginDisconnect` is then
        ' called after the mutex is released, so the lock is not held while each handler
        ' disconnects.
        Dim zRemainingConnections As New Collection
        m_mutexCollectionHandlers.WaitOne()
        Try
            For Each ConnectionHandler As CConnection_ToClient In m_zConnectionHandlers
                zRemainingConnections.Add(ConnectionHandler)
            Next
        Catch ex As Exception
            gStop()
        End Try
        m_mutexCollectionHandlers.ReleaseMutex()

        For Each ConnectionHandler As CConnection_ToClient In zRemainingConnections
            ConnectionHandler.BeginDisconnect("Server closed.")
        Next

        ' Clearing the listener makes `p_bIsListning` False before `Event_StoppedListing` is
        ' raised. This handler runs on the context captured when `RunWorkerAsync` was called.
        m_socketListner = Nothing

        OnStopedListning()

    End Sub


End Class
End Namespace
