' Client side of a command link: it connects, validates with the password, then sends named
' commands wrapped as CSequence objects and, for commands needing an answer, hands the reply bytes
' back as a BinaryReader. Connect stores the address, password and port, calls the overridable
' DoConnect for the transport, then sends a Validate command whose reply supplies the connection
' id used in later sequences. Transport subclasses override DoConnect, SendSequence and
' SendSequenceAndWaitForReply; this class turns their results into EOpenResult values, events and
' disconnects. Commands from the server reach listeners through OnCmdSequenceReceived and
' Event_CmdSequenceReceived.
Imports IXTETO.general
Imports IXTETO.calc

Namespace Storage
   ''' <summary>
   ''' Only deals with Command sequences
   ''' </summary>
   ''' <remarks></remarks>
   Class CConnection_ToServer : Inherits CConnection

#Region "Events"
      Event Event_FulluyConnectd As EventType_NoArgs
      Event Event_FailedToConnect As EventType_NoArgs
      Event Event_CmdSequenceReceived As EventType_SequenceRecieved
#End Region

#Region "Callable functions"
      Sub New(ByVal MsgQueRentryManagement As IMsgQueRentryManagement)
         MyBase.New(MsgQueRentryManagement)
      End Sub

      Overridable Sub OnFullyConected()
         RaiseEvent Event_FulluyConnectd(Me, New EventArgs)
      End Sub

      Overridable Sub OnFailledToConect()
         RaiseEvent Event_FailedToConnect(Me, New EventArgs)
      End Sub

      ''' <summary>
      ''' A new CGrandPath is built from the stored address, password and port on each read, so it
      ''' reflects the last Connect or Connect_Async.
      ''' </summary>
      ReadOnly Property p_GrandPath() As CGrandPath
         Get
            Return New CGrandPath(m_sPath, m_sPassword, m_iPort)
         End Get
      End Property

      Sub OnCmdSequenceReceived(ByVal sequence As CSequence)
         RaiseEvent Event_CmdSequenceReceived(Me, New CEventArgs_SequenceReceived(sequence))
      End Sub

      ReadOnly Property p_sPath() As String
         Get
            Return m_sPath
         End Get
      End Property

      ''' <summary>
      ''' Empty hook; the socket subclass overrides it to forward received sequences to
      ''' OnCmdSequenceReceived.
      ''' </summary>
      Overridable Sub Evemt_SequenceReceived(ByVal sequence As CSequence)

      End Sub

      Friend Sub SetConnectionId(ByVal iConnectionId As Integer)
         m_iConnectionId = iConnectionId
      End Sub

      Friend Overrides Sub BeginDisconnect(ByVal sReason As String)
         MyBase.BeginDisconnect(sReason)
      End Sub

      Overridable Sub Connect_Async(ByVal sAddress As String, ByVal sPassword As String, ByVal iPort As Integer)
         Connect(sAddress, sPassword, iPort)
      End Sub


      Function Connect(ByVal sAddress As String, ByVal sPassword As String, ByVal iPort As Int32) As Boolean
         Dim bRet As Boolean

         ' Stored before DoConnect because validation sends m_sPassword and p_GrandPath reads
         ' these fields.
         m_sPath = sAddress
         m_sPassword = sPassword
         m_iPort = iPort
         bRet = DoConnect(sAddress, sPassword, iPort)
         If bRet Then
            bRet = Event_SequenceSocketConnected()
         Else
            OnFailledToConect()
         End If
         ' Both a transport failure and a failed validation end here, each having already raised
         ' Event_FailedToConnect.
         If Not bRet Then BeginDisconnect("Error during connection.")
         Return bRet
      End Function


#End Region

#Region "Virtual Functions"
      Protected Function Event_SequenceSocketConnected() As Boolean
         Dim bRet As Boolean = True

         Dim binaryreaderRet As System.IO.BinaryReader = Nothing
         ' A result other than OK leaves binaryreaderRet as Nothing, so the Nothing check below
         ' fails validation even though bRet keeps its initial True.
         Select Case SendCmd("Validate", New CInfo_Validate_call(m_sPassword), binaryreaderRet, EReply.Yes)
            Case EOpenResult.OK
               bRet = True
         End Select

         If bRet Then
            If binaryreaderRet Is Nothing Then
               bRet = False
            Else
               Dim argret As New CInfo_Validate_ret(New CNullEnv, binaryreaderRet)
               ' Validation passes only if the reply parsed cleanly and the server accepted it;
               ' only then is the server-assigned connection id adopted for later sequences.
               bRet = Not argret.m_bIsMalfored And argret.m_bOK
               If bRet Then m_iConnectionId = argret.m_iConnectionId

            End If
         End If


         If bRet Then
            OnFullyConected()
         Else
            OnFailledToConect()
         End If

         Return bRet
      End Function

      ''' <summary>
      ''' The base transport does nothing and reports failure, so Connect raises
      ''' Event_FailedToConnect unless a subclass overrides this.
      ''' </summary>
      Overridable Function DoConnect(ByVal sAddress As String, ByVal sPassword As String, ByVal iPort As Integer) As Boolean
         Return False
      End Function
#End Region

#Region "Event Handler Functions"

#End Region

#Region "Private functions"
      Function SendCmd(ByVal Disconector As Element.IDisconector, ByVal sCmd As String, ByVal infoArgs As CInfo) As EOpenResult
         Return SendCmd(Disconector, sCmd, infoArgs, Nothing, EReply.No)
      End Function

      Function SendCmd(ByVal Disconector As Element.IDisconector, ByVal sCmd As String, ByVal infoArgs As CInfo, ByRef binaryreaderRet As System.IO.BinaryReader, Optional ByVal Reply As EReply = EReply.Yes) As EOpenResult
         Dim iRet As EOpenResult = EOpenResult.OK

         iRet = SendCmd(sCmd, infoArgs, binaryreaderRet, Reply)
         Return iRet
      End Function

      Function SendCmd(ByVal sCmd As String, ByVal infoArgs As CInfo) As EOpenResult
         Return SendCmd(sCmd, infoArgs, Nothing, EReply.No)
      End Function


      ''' <summary>
      ''' Pair id 0 marks a sequence needing no reply; reply-expecting sequences take ids from 1
      ''' upward, e.g. calls with Reply Yes, No, Yes get 1, 0, 2. The serial number advances for
      ''' every sequence either way.
      ''' </summary>
      Function MakeSequence(ByVal sCmd As String, ByVal infoArgs As CInfo, Optional ByVal Reply As EReply = EReply.Yes) As CSequence
         Dim iPairId As Integer = 0
         If Reply = EReply.Yes Then
            iPairId = m_iNextPairId
            m_iNextPairId = m_iNextPairId + 1
         End If
         Dim iSerialNumber As Integer = m_iNextSerialNumber
         m_iNextSerialNumber = m_iNextSerialNumber + 1
         Return New CSequence(iSerialNumber, m_iConnectionId, sCmd, infoArgs, iPairId)
      End Function

      Function SendCmd(ByVal sCmd As String, ByVal infoArgs As CInfo, ByRef binaryreaderRet As System.IO.BinaryReader, Optional ByVal Reply As EReply = EReply.Yes) As EOpenResult
         Dim iRet As EOpenResult = EOpenResult.OK

         modGenerlPublic.g_Log.Log("Coms", ell.Verbose, _
             "CliCon : Cmd Send - >>>>>>>>>>>>>>>>>" & sCmd & " " & infoArgs.p_sDescription)


         Dim Sequence As CSequence = MakeSequence(sCmd, infoArgs, Reply)
         ' With a reply expected the call blocks in SendSequenceAndWaitForReply; otherwise the
         ' sequence is sent and OK is returned whatever SendSequence reports.
         If Reply = EReply.Yes Then
            Dim bufferBinaryReply As Byte() = Nothing
            Select Case SendSequenceAndWaitForReply(Sequence, bufferBinaryReply)
               Case modGeneral.EDoOpenResult.CancelledByUser
                  iRet = EOpenResult.CancelledByUser
               ' Transport errors close the link here, so callers only see Disconnected and need
               ' not disconnect themselves.
               Case modGeneral.EDoOpenResult.DisonnectableError
                  BeginDisconnect("Network error")
                  iRet = EOpenResult.Disconnected
               Case modGeneral.EDoOpenResult.Failed
                  iRet = EOpenResult.GeneralFailure
               Case modGeneral.EDoOpenResult.OK
                  iRet = EOpenResult.OK
            End Select

            If iRet = EOpenResult.OK Then
               ' An OK result without bytes is treated as a broken link, so an OK result from a
               ' reply command always comes with a reader.
               If bufferBinaryReply Is Nothing Then
                  BeginDisconnect("No reply received to a function command.")
                  iRet = EOpenResult.Disconnected
               Else
                  binaryreaderRet = New System.IO.BinaryReader(New IO.MemoryStream(bufferBinaryReply))
               End If
            End If
         Else
            SendSequence(Sequence)
         End If

         modGenerlPublic.g_Log.Log("Coms", ell.Verbose, _
             "CliCon : Cmd Complete - " & sCmd)

         Return iRet
      End Function
#End Region


      Overridable Function SendSequenceAndWaitForReply(ByVal Sequence As CSequence, ByRef bufferBinaryReply As Byte()) As modGeneral.EDoOpenResult
         gStop()
      End Function

#Region "Member Variables"
#End Region

#Region "Member Varibles"
      ''' <summary>
      ''' Starts at 1 so that 0 stays reserved for sequences that expect no reply.
      ''' </summary>
      Private m_iNextPairId As Int32 = 1
      Protected m_sPath As String = ""
      Protected m_sPassword As String = ""
      Protected m_iPort As Int32 = 0
#End Region


#Region "Private constants"
#End Region
   End Class

End Namespace
