' Stands in for a real server link by routing each outgoing sequence to an in-process
' CConnection_ToClient_mock created at connect time. Replies come back synchronously, with
' MockProccessSequence filling the reply buffer, so no sockets, threads or reply queues are
' involved. Sends use the instance that DoConnect creates and BeginDisconnect discards.
Imports IXTETO.general

Namespace Storage
   Class CConnectionToServer_mock : Inherits CConnection_ToServer

      Sub New(ByVal MsgQueRentryManagement As IMsgQueRentryManagement)
         MyBase.New(MsgQueRentryManagement)
      End Sub

#Region "Virtual Functions"
      Overrides Function DoConnect(ByVal sAddress As String, ByVal sPassword As String, ByVal iPort As Int32) As Boolean
         ' The base result (False) is ignored; the mock always reports success so Connect goes on
         ' to validation.
         MyBase.DoConnect(sAddress, sPassword, iPort)
         m_MockConnection = New CConnection_ToClient_mock(sAddress, sPassword)
         Return True
      End Function

      Overrides Function SendSequenceAndWaitForReply(ByVal Sequence As CSequence, ByRef bufferBinaryReply As Byte()) As modGeneral.EDoOpenResult
         Dim iRet As modGeneral.EDoOpenResult = modGeneral.EDoOpenResult.OK

         bufferBinaryReply = Nothing
         m_MockConnection.MockProccessSequence(Sequence, bufferBinaryReply)
         ' A missing reply becomes DisonnectableError, which the base SendCmd turns into a
         ' disconnect with result Disconnected.
         If bufferBinaryReply Is Nothing Then iRet = modGeneral.EDoOpenResult.DisonnectableError

         Return iRet
      End Function

      Friend Overrides Function SendSequence(ByVal Sequence As CSequence) As Boolean
         modGenerlPublic.g_Log.Log("Coms", ell.MoreInfo, _
             "ConToC(" & m_iConnectionId.ToString & ") : Send Sequence - " & Sequence.m_sCmd)

         m_MockConnection.MockProccessSequence(Sequence, Nothing)
         Return True
      End Function

      Friend Overrides Sub BeginDisconnect(ByVal sReason As String)
         MyBase.BeginDisconnect(sReason)
         m_MockConnection.BeginDisconnect(sReason)
         m_MockConnection = Nothing
      End Sub
#End Region

#Region "Event Handler Functions"

#End Region

#Region "Private functions"
#End Region

#Region "Member Variables"
      Private m_MockConnection As CConnection_ToClient_mock
#End Region

#Region "Private constants"
#End Region
   End Class
End Namespace
