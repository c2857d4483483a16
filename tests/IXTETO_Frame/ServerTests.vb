Imports System.Net
Imports System.Net.Sockets
Imports IXTETO
Imports IXTETO.Element
Imports IXTETO.general
Imports IXTETO.Storage
Imports IXTETO.Store
Imports IXTETO.UI_DataDesign
Imports Xunit

''' <summary>
''' The database server as BrabeVikServer runs it: set up from the command line, listening on the
''' host's address, and a client connecting to it by the host name with the server's password.
''' </summary>
Public Class ServerTests

    Private Shared Function FreePort() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim iPort As Integer = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Return iPort
    End Function

    ''' <summary>
    ''' The store of a new main window, with its running rights reviewed as at a start.
    ''' </summary>
    Private Shared Function NewStore() As CStore
        Dim w As New GenericUI.WMain
        GenericUI.[Global].g_wMain = w
        w.SuspendViewUpdate()
        w.g_store.ReviewRunningRights(Now)
        Return w.g_store
    End Function

    ''' <summary>
    ''' Starts BrabeVikServer on the folder and port and waits until it takes a client.
    ''' </summary>
    Private Shared Function StartServer(ByVal sFolder As String, ByVal iPort As Integer) As Process
        Dim server As Process = Process.Start(New ProcessStartInfo("mono", "BrabeVikServer.exe """ & sFolder & """ port=" & iPort.ToString) With {.UseShellExecute = False, .WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory})
        Dim dtEnd As Date = Date.Now.AddSeconds(20)
        Dim conn As New CConnection_ToServer_Socket(Nothing)
        Do Until conn.Connect(Dns.GetHostName(), "", iPort) OrElse Date.Now > dtEnd
            Threading.Thread.Sleep(200)
            conn = New CConnection_ToServer_Socket(Nothing)
        Loop
        conn.BeginDisconnect("")
        Return server
    End Function

    ''' <summary>
    ''' Closes the wait for a reply if it ever shows, so a lost reply fails the test instead of
    ''' blocking it.
    ''' </summary>
    Private Shared Function CloseReplyWaitWhenShown() As Timer
        Dim t As New Timer With {.Interval = 5000}
        AddHandler t.Tick, Sub()
                               For Each f As Form In Application.OpenForms.OfType(Of WRemoteFunctionWarning)().ToArray()
                                   f.Close()
                               Next
                           End Sub
        t.Start()
        Return t
    End Function

    <Fact>
    Public Sub ServerListensAndClientConnects()
        Dim sFolder As String = modTestApp.InitAppData()
        Dim iPort As Integer = FreePort()
        Dim server As New CServer
        Dim sError As String = ""
        Assert.True(server.SetupFromCmdLineArgs({"BrabeVikServer.exe", sFolder, "port=" & iPort.ToString, "pswd=Secret"}, sError), sError)
        Assert.Equal(iPort, server.p_iPort)
        Using CloseReplyWaitWhenShown()
            Try
                Assert.True(server.StartListning(sError), sError)
                Assert.True(server.p_bIsListning)

                Dim conn As New CConnection_ToServer_Socket(Nothing)
                Assert.True(conn.Connect(Dns.GetHostName(), "secret", iPort))
                Assert.Equal(1, server.p_iNumConnections)
                conn.BeginDisconnect("")

                Dim connBad As New CConnection_ToServer_Socket(Nothing)
                Assert.False(connBad.Connect(Dns.GetHostName(), "wrong", iPort))
            Finally
                server.Begin_StopListning()
            End Try
        End Using
        Dim dtEnd As Date = Date.Now.AddSeconds(10)
        Do While server.p_bIsListning And Date.Now < dtEnd
            Threading.Thread.Sleep(50)
        Loop
        Assert.False(server.p_bIsListning)
    End Sub

    ''' <summary>
    ''' A bad port or a missing folder refuses the setup or the start, keeping the server stopped.
    ''' </summary>
    <Fact>
    Public Sub BadSettingsAreRefused()
        Dim sFolder As String = modTestApp.InitAppData()
        Dim server As New CServer
        Dim sError As String = ""
        Assert.False(server.SetupFromCmdLineArgs({"BrabeVikServer.exe", sFolder, "port=70000"}, sError))
        Assert.Equal("Listening port number out of range -'70000'", sError)
        Assert.False(server.p_bIsSetup)
        Assert.True(server.SetupFromCmdLineArgs({"BrabeVikServer.exe", sFolder & "_missing", "port=" & FreePort().ToString}, sError))
        Assert.False(server.StartListning(sError))
        Assert.StartsWith("Databases folder does not exist", sError)
        Assert.False(server.p_bIsListning)
    End Sub
    ''' <summary>
    ''' A database made through BrabeVikServer, started as the README says, gets a table of two
    ''' rows, which are there again after the client disconnects and connects.
    ''' </summary>
    <Fact>
    Public Sub TableRowsOverTcp_KeptAcrossReconnect()
        Dim sFolder As String = modTestApp.InitAppData()
        Dim iPort As Integer = FreePort()
        Dim sError As String = ""
        Using server As Process = StartServer(sFolder, iPort)
            Try
                Dim store As CStore = NewStore()
                Dim GrandPath As New CGrandPath(Dns.GetHostName(), "", iPort)
                Assert.True(store.CreateNewDatabase_Att(GrandPath, "TcpDb", Nothing, EUserFeedBack.Quiet, "User1", EAutoLogonType.Silent))

                Dim ddi As New CDataDictionaryImg(store.p_dd, store.m_dbs)
                Dim etiPerson As CElementTypeImg = ddi.AddElementTypeDefImg(New CElementTypeImg("Person", 7740001))
                etiPerson.AddFieldDefImg(New CFieldDefImg(New CFieldDescImg("Name", calc.EDataType.Str, 32), 1))
                ddi.p_ElementTypeDefImg(modNodes.k_uidEt_UserObjectRoot).AddFieldDefImg(New CFieldDefImg(New CFieldDescImg("People", calc.EDataType.CompRefCol, etiPerson), 98001))
                Assert.Equal(EOpenResult.OK, store.m_dbs.ChangeDataDesign_val(ddi, CDataBase.EWithValidation.Yes, sError))
                Dim idSession As Integer = store.m_dbs.StartWriteSession(True)
                For Each sName As String In {"Ann", "Bob"}
                    store.p_eUserObjectRoot.CreateNewChildElement_AW(store.p_dd.GetElementType(7740001), "People", -999).p_fval_str("Name") = sName
                Next
                Assert.True(store.m_dbs.EndWriteSession(idSession))
                store.LogOffAndDisconect_val(EVolume.Quiet)

                Assert.Equal(EOpenResult.OK, store.ConnectToDatabase_att(GrandPath, "TcpDb", "User1", EAutoLogonType.Silent))
                Dim sNames As String = ""
                Dim ePerson As CElement = Nothing
                Dim i As Integer = 0
                idSession = store.m_dbs.StartReadSession_att()
                Do While store.p_eUserObjectRoot.TryGetChildElement("People", i, ePerson) = ETryOpenResult.OK
                    sNames &= ePerson.p_fval_str("Name") & ";"
                    i += 1
                Loop
                store.m_dbs.EndReadSession_att(idSession)
                Assert.Equal("Ann;Bob;", sNames)
                store.LogOffAndDisconect_val(EVolume.Quiet)
            Finally
                server.Kill()
            End Try
        End Using
    End Sub
    ''' <summary>
    ''' A restore asked of the server from a backup folder that is not there fails on the server,
    ''' and the client is told so with the server's error.
    ''' </summary>
    <Fact>
    Public Sub RestoreOverTcp_FromMissingBackup_ReportsFailure()
        Dim sFolder As String = modTestApp.InitAppData()
        Dim iPort As Integer = FreePort()
        Using server As Process = StartServer(sFolder, iPort)
            Try
                Dim store As CStore = NewStore()
                Assert.True(store.CreateNewDatabase_Att(New CGrandPath(Dns.GetHostName(), "", iPort), "TcpDb", Nothing, EUserFeedBack.Quiet, "User1", EAutoLogonType.Silent))
                Dim sError As String = ""
                Assert.Equal(EOpenResult.GeneralFailure, store.m_storageAttached.RestoreFrom_val("NoSuchBackup", sError))
                Assert.NotEqual("", sError)
                store.LogOffAndDisconect_val(EVolume.Quiet)
            Finally
                server.Kill()
            End Try
        End Using
    End Sub
    ''' <summary>
    ''' A sequence on its way takes memory for the bytes come so far, not for the whole length its
    ''' header gives.
    ''' </summary>
    <Fact>
    Public Sub SequenceOnItsWay_TakesMemoryForTheBytesCome()
        modTestApp.InitAppData()
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Using client As New TcpClient
            client.Connect(IPAddress.Loopback, CType(l.LocalEndpoint, IPEndPoint).Port)
            Dim conn As New CSequenceConnection("Test", l.AcceptSocket())
            l.Stop()
            Dim lMemory As Long = GC.GetTotalMemory(True)
            Assert.True(conn.Start())
            Dim bw As New IO.BinaryWriter(client.GetStream())
            bw.Write(CShort(1234)) : bw.Write(200000000) : bw.Write(CShort(4321)) : bw.Write(New Byte(8 + 1000 - 1) {})
            Dim dtEnd As Date = Date.Now.AddSeconds(10)
            Do While conn.m_iNumBytesReceivedInSequence < 16 + 1000 And Date.Now < dtEnd
                Threading.Thread.Sleep(50)
            Loop
            Assert.Equal(16 + 1000, conn.m_iNumBytesReceivedInSequence)
            Assert.True(GC.GetTotalMemory(False) - lMemory < 100000000)
            conn.Quit()
        End Using
    End Sub
End Class
