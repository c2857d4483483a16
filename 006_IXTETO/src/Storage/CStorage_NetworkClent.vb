Imports IXTETO.Element
Imports IXTETO.backup
Imports IXTETO.general

Namespace Storage
  ''' <summary>
  ''' This is a storage object that is connected to the network object (that is connected to the server)
  ''' </summary>
  Friend Class CStorage_NetworkClent
    Inherits CStorage

    'This class serves as a frontend to the Connection_ToServer Object.
    
#Region "Events"
    Public Event Event_CmdSequenceReceived As EventType_SequenceRecieved
#End Region

#Region "Declarations"
#Region "Communications"
    ''' <summary>
    ''' Declared WithEvents so the handlers below receive this connection's sequence and disconnect
    ''' events once the field is assigned.
    ''' </summary>
    Private WithEvents m_ConnectionToServer As CConnection_ToServer
#End Region
#End Region

#Region "Properties"
#Region "GrandPath"
    Public Overrides ReadOnly Property p_GrandPath() As CGrandPath
      Get
        ' With no connection, an empty grand path is returned instead of Nothing, so callers can
        ' always read it.
        If m_ConnectionToServer Is Nothing Then Return New CGrandPath("", "", 0)
        Return m_ConnectionToServer.p_GrandPath
      End Get
    End Property
#End Region
#End Region

#Region "Events"
    Public Sub OnCmdSequenceReceived(ByVal sequence As CSequence)
      RaiseEvent Event_CmdSequenceReceived(Me, New CEventArgs_SequenceReceived(sequence))
    End Sub
#End Region

#Region "Outside funtions"
#Region "Info"
#Region "Volume"
    Public Overrides ReadOnly Property p_Volume() As EVolume
      Get
        Return EVolume.Load
      End Get
    End Property
#End Region
#End Region

#Region "Functions"
    ''' <summary>Fucntion that sends a command to the server and waits for a reply.</summary>
    ''' <param name="sCmd">Command to send.</param>
    ''' <param name="infoArgs">Argument structure to send (will disconnect)</param>
    ''' <param name="brRet">Returns a binary reader back that is the reply.</param>
    ''' <returns>True - OK.
    ''' False - failure.</returns>
    ''' <remarks>Will block the calling thread until a reply is reveived and we know the command succeeded</remarks>
    Public Overloads Function SendCmd(ByVal sCmd As String, _
                             ByVal infoArgs As CInfo, _
                             ByRef brRet As System.IO.BinaryReader) As EOpenResult
      ' This overload passes no disconnector and always waits for a reply, which is returned
      ' unparsed in brRet.
      Return M_ConnectionToServer.SendCmd(sCmd, infoArgs, brRet, EReply.Yes)
    End Function

    ''' <summary>Fucntion that sends a command to the server and waits for a reply.</summary>
    ''' <param name="Disconector">What to disconnect if the socket is lost.  
    ''' If nothing then connection is not disconnected if the socket is lost.</param>
    ''' <param name="sCmd">Command to send.</param>
    ''' <param name="infoArgs">Argument structure to send (will disconnect)</param>
    ''' <returns>True - OK.
    ''' False - failure.</returns>
    ''' <remarks>Will block the calling thread until a reply is reveived and we know the command succeeded</remarks>
    Public Overloads Function SendCmd(ByVal Disconector As IDisconector, _
                             ByVal sCmd As String, _
                             ByVal infoArgs As CInfo, _
                             Optional ByVal Reply As EReply = EReply.No) As EOpenResult
      ' With a reply, success means the send succeeded and the reply parsed as a well-formed
      ' CInfo_Ret with m_bOK set. The server's error text is discarded.
      If Reply = EReply.Yes Then
        Dim iRet As EOpenResult
        Dim br As System.IO.BinaryReader
        iRet = SendCmd(Disconector, sCmd, infoArgs, br, EReply.Yes)
        ' An OK send with no reader counts as failure, so CInfo_Ret is never built over Nothing.
        If iRet = EOpenResult.OK AndAlso br Is Nothing Then iRet = EOpenResult.GeneralFailure
        If iRet = EOpenResult.OK Then
          Dim info As New CInfo_Ret(m_envContext, br)
          If info.m_bIsMalfored Or Not info.m_bOK Then iRet = EOpenResult.GeneralFailure
        End If

        Return iRet
      Else
        ' Without a reply, the result reflects only the send.
        Return SendCmd(Disconector, sCmd, infoArgs, Nothing, EReply.No)
      End If
    End Function

    ''' <summary>Fucntion that sends a command to the server and waits for a reply.</summary>
    ''' <param name="Disconector">What to disconnect if the socket is lost.  
    ''' If nothing then connection is not disconnected if the socket is lost.</param>
    ''' <param name="sCmd">Command to send.</param>
    ''' <param name="infoArgs">Argument structure to send (will disconnect)</param>
    ''' <param name="binaryreaderRet">Returns a binary reader back that is the reply.</param>
    ''' <returns>True - OK.
    ''' False - failure.</returns>
    ''' <remarks>Will block the calling thread until a reply is reveived and we know the command succeeded</remarks>
    Public Overloads Function SendCmd(ByVal Disconector As IDisconector, _
                             ByVal sCmd As String, _
                             ByVal infoArgs As CInfo, _
                             ByRef binaryreaderRet As System.IO.BinaryReader, _
                             Optional ByVal Reply As EReply = EReply.Yes) As EOpenResult
      Return M_ConnectionToServer.SendCmd(Disconector, sCmd, infoArgs, binaryreaderRet, Reply)
    End Function
#End Region
#End Region

#Region "Constructor"
    ''' <summary>Constructor.</summary>
    ''' <param name="ConnectionToServer">Connection Object that is connected to the server.</param>
    ''' <remarks>Note: Once this is made, the CConnection_ToServer will keep the database alive.
    ''' Also note, the CStorage_NetworkClient will trigger the disconnection of the database if it
    ''' is disconnected.</remarks>
    Public Sub New(ByVal ConnectionToServer As CConnection_ToServer, _
                   ByVal envContext As calc.IEnv, _
                   ByVal sName As String)
      ' ConnectionToServer must not be Nothing, because its p_sPath is read before the field is
      ' set.
      MyBase.New(ConnectionToServer.p_sPath, sName, envContext)

      ' Assigning the WithEvents field hooks the event handlers in this class.
      m_ConnectionToServer = ConnectionToServer
    End Sub
#End Region

#Region "Overrided Fundtions"
#Region "MakeNewWriteSession"
    ''' <summary>Make a write session for this storage type.</summary>
    ''' <param name="db">database to give to the session.</param>
    ''' <returns>Returned object is database specific to this storage type.</returns>
    Public Overrides Function MakeNewWriteSession(ByVal db As CDataBase) As CSession
      Return New CSession_NetClientWrite(m_envContext, db, Me)
    End Function
#End Region

#Region "MakeReadSession"
    ''' <summary>Make a read session for this storage type.</summary>
    ''' <param name="db">database to give to the session.</param>
    ''' <returns>Returned object is database specific to this storage type.</returns>
    Public Overrides Function MakeReadSession(ByVal db As CDataBase) As CSession
      Return New CSession_NetClientRead(m_envContext, db, Me)
    End Function
#End Region

#Region "ChangeDataDesign"
    ''' <summary>Change data design.</summary>
    ''' <param name="ddi">The image of the new data design.</param>
    ''' <param name="sError">Returns the error, if any occurred.</param>
    ''' <returns>True if changed.</returns>
    Friend Overrides Function ChangeDataDesign(ByVal db As CDataBase, ByVal ddi As UI_DataDesign.CDataDictionaryImg, ByRef sError As String) As EOpenResult
      Dim br As System.IO.BinaryReader
      br = Nothing
      Dim iRet As EOpenResult
      ' The database is the disconnector, so losing the socket during this call disconnects it.
      iRet = SendCmd(db, "ChangeDataDesign", New CInfo_ChangeDataDesign_Call(ddi), br, EReply.Yes)

      If iRet = EOpenResult.OK Then
        Dim info As New CInfo_Ret(m_envContext, br)
        ' A malformed reply is treated as a communications failure: the database is dropped and
        ' Disconnected is returned rather than GeneralFailure.
        If info.m_bIsMalfored Then
          db.Disconnect("Communications error.")
          iRet = EOpenResult.Disconnected
        ElseIf Not info.m_bOK Then
          ' sError is only written when the server reports a failure. Otherwise it keeps the
          ' caller's value.
          sError = info.m_sError
          iRet = EOpenResult.GeneralFailure
        End If
      End If

      Return iRet
    End Function
#End Region

#Region "DoBeginDisconnect"
    Public Overrides Sub DoBeginDisconnect()
      ' Base first, so m_sReasonForDisconnection is set before being passed on. The connection's
      ' Event_Disconnected later completes the disconnection.
      MyBase.DoBeginDisconnect()
      
      If M_ConnectionToServer Is Nothing = False Then
        m_ConnectionToServer.BeginDisconnect(m_sReasonForDisconnection)
      End If
    End Sub
#End Region

#Region "DoAttachToDatabase"
    ''' <summary>Attaches to the database on the server and returns the attach state.</summary>
    Protected Overrides Function DoAttachToDatabaseShellAndInfrastructure_io(ByRef dbAttached As CDataBase) As EAttachState

      Dim atachstateRet As EAttachState = EAttachState.NotAttached

      Dim br As System.IO.BinaryReader
      ' No disconnector, because no database exists yet to drop if the socket is lost. The storage
      ' name picks the database on the server.
      Dim iRet As EOpenResult = SendCmd(Nothing, "AttachToDatabase", New CInfo_AttatchToDb_Call(Me.m_sName), br, EReply.Yes)

      If iRet = EOpenResult.OK Then
        Dim infoRet As New CInfo_AttatchToDb_Ret
        infoRet.Load_io(m_envContext, br)
        ' m_bOK False here means the reply could not be read, so the attach is treated as failed.
        If infoRet.m_bOK = False Then
          atachstateRet = EAttachState.NotAttached 'Mal-formed
        Else
          atachstateRet = infoRet.m_AttachResult
        End If
      Else
        atachstateRet = EAttachState.NotAttached 'Mal-formed
      End If

      ' Only a full attach builds a shell database. Any other state is returned with dbAttached
      ' left untouched.
      If atachstateRet = EAttachState.Attatched_Full Then
        'Make a shell database.
        dbAttached = New CDataBase(Me, m_envContext)

        Dim sError As String = ""
        'Logging on cannot be full on as another user might be logged on.
        Dim eor As EOpenResult = dbAttached.ConnectToInfrastructure(sError)
        ' Any error text rejects the attach even with an OK result, and dbAttached is cleared so
        ' the caller never gets a half-connected database.
        If eor <> EOpenResult.OK Or sError <> "" Then
          dbAttached = Nothing
          atachstateRet = EAttachState.NotAttached
        End If
      End If

      Return atachstateRet
    End Function
#End Region
#End Region

#Region "Functions"
    ''' <summary>
    ''' Relays server-sent sequences to this storage's listeners, with this storage as sender.
    ''' </summary>
    Private Sub m_ConnectionToServer_Event_CmdSequenceReceived(ByVal sender As Object, ByVal e As CEventArgs_SequenceReceived) Handles m_ConnectionToServer.Event_CmdSequenceReceived
      OnCmdSequenceReceived(e.m_sequence)
    End Sub

    ''' <summary>Get the list of backups that is avaliable to restore from.</summary>
    ''' <param name="sError">Returns the error, if any.</param>
    ''' <param name="aBackups">The backups avaliable.</param>
    ''' <returns>False if an error occured.</returns>
    Friend Overrides Function GetListOfAvailableBackups(ByRef aBackups() As CBackup, ByRef sError As String) As EOpenResult
      Dim br As System.IO.BinaryReader
      ' Transport failures and malformed replies give "Failed". Only a server-reported failure
      ' gives the server's own message.
      Dim iRet As EOpenResult = SendCmd("GetRestoreList", New CInfo_Empty(), br)
      If iRet <> EOpenResult.OK Then
        sError = "Failed"
      Else
        Dim info As New CInfo_GetListOfBackups_Ret(New calc.CNullEnv(), br)
        If info.m_bIsMalfored Then
          iRet = EOpenResult.GeneralFailure
          sError = "Failed"
        Else
          If info.m_bOK Then
            ' aBackups is only assigned on success. On failure it keeps whatever the caller passed
            ' in.
            aBackups = info.m_aBackups
          Else
            iRet = EOpenResult.GeneralFailure
            sError = info.m_sError
          End If
        End If
      End If
      Return iRet
    End Function

    ''' <summary>Tell the server to restore from selected folder.</summary>
    ''' <param name="sSelectedFolder">The directory to restore from.</param>
    ''' <param name="sError">Returns the error, if any.</param>
    ''' <returns>False if it failed.</returns>
    Friend Overrides Function RestoreFrom_val(ByVal sSelectedFolder As String, ByRef sError As String) As EOpenResult
      Dim br As System.IO.BinaryReader
      ' The folder string is sent as given, and the server performs the restore.
      Dim iRet As EOpenResult = SendCmd("Restore", New CInfo_Restore_Call(sSelectedFolder), br)
      If iRet <> EOpenResult.OK Then
        sError = "Failed"
      Else
        Dim info As New CInfo_Ret(New calc.CNullEnv(), br)
        If info.m_bIsMalfored Then
          iRet = EOpenResult.GeneralFailure
          sError = "Failed"
        Else
          If Not info.m_bOK Then
            iRet = EOpenResult.GeneralFailure
            sError = info.m_sError
          End If
        End If
      End If
      Return iRet
    End Function
#End Region

#Region "Event Handlers"

    Private Sub m_ConnectionToServer_Event_Disconnected(ByVal sender As Object, ByVal e As general.CEventArgs_ObjReturn) Handles m_ConnectionToServer.Event_Disconnected
      ' Raised both after DoBeginDisconnect and when the connection drops on its own.
      DisconnectionComplete()
    End Sub

#End Region
  End Class
End Namespace
