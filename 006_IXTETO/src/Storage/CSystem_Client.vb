' Creates and attaches databases held on a remote server by opening connections to it. Creation
' opens a blocking connection and sends one "CreateNewDatabase" command with the name and
' overwrite choice. It then reads the reply and disconnects. Attaching starts an asynchronous
' connect and shows a modal cancellable dialog; the connection's failed and fully-connected events
' close that dialog with a result, which decides whether a client storage is built around the live
' connection. The two fields hold the pending connection and dialog only while one attach call is
' waiting. The mock subclass swaps in a mock connection by overriding the one factory method.
Imports IXTETO.Macro
Imports IXTETO.UI_Table
Imports IXTETO.Element
Imports IXTETO.General
Imports IXTETO.calc
Imports System.IO
Imports IXTETO.UI_Commands
Imports IXTETO.UI_General
Imports IXTETO.Store

Namespace Storage
  ''' <summary>Implements functionality for a System where there are clients and a server.</summary>
  Friend Class CSystem_Client
    Inherits CSystem

    ''' <summary>
    ''' Declared WithEvents so the handlers below receive the connect-outcome events; it is set only
    ''' while MakeNewEstablishedStorage is waiting, then cleared.
    ''' </summary>
    Private WithEvents m_connectionConnecting As CConnection_ToServer
    Private m_Cancellable As WCancellable
    Public Sub New(ByVal envContext As IEnv)
      MyBase.New(envContext)
    End Sub


    ''' <summary>
    ''' Both create and attach get their connection from here, so overriding this changes the
    ''' transport without touching the rest.
    ''' </summary>
    Public Overridable Function MakeNewConnectionToServer(ByVal MsgQueRentryManagement As IMsgQueRentryManagement) As CConnection_ToServer
      Return New CConnection_ToServer_Socket(MsgQueRentryManagement)
    End Function

    ''' <summary>Create a new database remotely on a server.</summary>
    Public Overrides Function CreateDataBaseShellAndInfrastructure(ByVal MsgQueRentryManagement As IMsgQueRentryManagement, ByVal GrandPath As CGrandPath, ByVal sName As String, ByVal OverWrite As EOverWriteDb, ByRef sGeneralError As String) As ECreationResult
      Dim cr As ECreationResult = ECreationResult.OK
      Dim connection As CConnection_ToServer = MakeNewConnectionToServer(MsgQueRentryManagement)
      ' Connect here gives its outcome directly as a Boolean, unlike the asynchronous connect used
      ' for attaching.
      If connection.Connect(GrandPath.m_sPath, GrandPath.m_sPassword, GrandPath.m_iPort) Then
        Dim [or] As EOpenResult = EOpenResult.OK
        Dim brRet As BinaryReader = Nothing
        [or] = connection.SendCmd(Nothing, "CreateNewDatabase", New CInfo_MakeNewDatabase_Call(sName, OverWrite), brRet, EReply.Yes)
        If [or] = EOpenResult.OK Then
          Dim infoRet As New CInfo_MakeNewDatabase_Ret(m_envContext, brRet)
          ' The server's own creation result (for example AlreadyExists, which the base class
          ' turns into an overwrite prompt) is passed through only when the reply parsed and
          ' reported OK; a bad or malformed reply counts as a general failure.
          If infoRet.m_bOK And Not infoRet.m_bIsMalfored Then
            cr = infoRet.m_CreationResult
          Else
            cr = ECreationResult.GeneralFailure
            sGeneralError = "Networking error."
          End If
        Else
          cr = ECreationResult.GeneralFailure
          sGeneralError = "Networking error."
        End If
        ' Fallback text so the caller's message box has something to show when the server itself
        ' reported GeneralFailure and no message was set here.
        If cr = ECreationResult.GeneralFailure AndAlso sGeneralError = "" Then
          sGeneralError = "Unable to create a new database at this time."
        End If
        ' The connection serves this one command only and is released on every path that
        ' connected.
        connection.BeginDisconnect("")
      Else
        cr = ECreationResult.GeneralFailure
        sGeneralError = "Unable to connect to the server."
      End If
      Return cr
    End Function

    ''' <remarks>Returns a CStorage_MsGlobalNetworkClent and tells the server to make a Storage_Net_CNetworkServerDBInterface ready to attach</remarks>
    Public Overrides Function MakeNewEstablishedStorage(ByVal MsgQueRentryManagement As IMsgQueRentryManagement, ByVal GrandPath As CGrandPath, ByVal sName As String) As CStorage
      ' Stored in the WithEvents field before connecting so the failure and success handlers are
      ' wired when the events fire.
      m_connectionConnecting = MakeNewConnectionToServer(MsgQueRentryManagement)
      Dim dbLocator As New CDbLocator(GrandPath, sName)
      ' The dialog exists before Connect_Async is called, so the event handlers, which skip work
      ' when it is Nothing, can reach it.
      m_Cancellable = New WCancellable("Trying to connect to '" & dbLocator.p_sAddress & "'")
      m_connectionConnecting.Connect_Async(GrandPath.m_sPath, GrandPath.m_sPassword, GrandPath.m_iPort)
      m_Cancellable.Width = 500
      ' Blocks until an event handler calls Finished or the user cancels; m_result then tells
      ' which.
      m_Cancellable.ShowDialog(GetMsgBoxParentForm())
      Dim storage As CStorage_NetworkClent = Nothing
      ' Only on OK is the connection handed to a new client storage; on Failed the user is told
      ' and Nothing is returned.
      If m_Cancellable.m_result = ECancelableResult.OK Then
        storage = New CStorage_NetworkClent(m_connectionConnecting, m_envContext, sName)
        storage.m_sLabel = "Client"
      ElseIf m_Cancellable.m_result = ECancelableResult.Failed Then
        MyMsgBox("Unable to connect to '" & dbLocator.p_sAddress & "'", MsgBoxStyle.OkOnly, "", Nothing)
      End If
      ' A user cancel leaves the connect attempt open, so it is torn down here.
      If m_Cancellable.m_result = ECancelableResult.CanelledByUser Then
        m_connectionConnecting.BeginDisconnect("")
      End If
      ' Clearing both fields unhooks the events and makes the handlers' Nothing check drop any
      ' late outcome.
      m_connectionConnecting = Nothing
      m_Cancellable = Nothing
      Return storage
    End Function

    Private Sub m_connectionConnecting_Event_FailedToConnect(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_connectionConnecting.Event_FailedToConnect
      If m_Cancellable IsNot Nothing Then
        m_Cancellable.Finished(ECancelableResult.Failed)
      End If
    End Sub

    Private Sub m_connectionConnecting_Event_FulluyConnectd(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_connectionConnecting.Event_FulluyConnectd
      If m_Cancellable IsNot Nothing Then
        m_Cancellable.Finished(ECancelableResult.OK)
      End If
    End Sub

  End Class

  ''' <summary>
  ''' Same client behaviour, but every connection is a CConnectionToServer_mock.
  ''' </summary>
  Friend Class CSystem_Client_mock
    Inherits CSystem_Client

    Public Sub New(ByVal envContext As IEnv)
      MyBase.New(envContext)
    End Sub

    Public Overrides Function MakeNewConnectionToServer(ByVal MsgQueRentryManagement As IMsgQueRentryManagement) As CConnection_ToServer
      Return New CConnectionToServer_mock(MsgQueRentryManagement)
    End Function
  End Class


End Namespace
