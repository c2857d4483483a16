Imports System.Net
Imports System.Net.Sockets
Imports IXTETO.Storage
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
End Class
