' TCP transport for the server link, built on two BackgroundWorker objects: one connects without
' blocking the caller, the other drains the queue handed to the CSequenceConnection handler. Each
' sequence taken from that queue is either passed to a call waiting in
' SendSequenceAndWaitForReply, when its reply id matches m_idReplyExpected, or reported through
' ProgressChanged and raised as Event_CmdSequenceReceived. Two mutexes coordinate the threads: one
' guards m_idReplyExpected, the other is held by the sequence worker for its whole run so closing
' code can wait for it to finish. When that worker ends, RunWorkerCompleted completes the
' disconnect.
Imports IXTETO.general
Imports IXTETO.UI_General

Namespace Storage
   Class CConnection_ToServer_Socket : Inherits CConnection_ToServer : Implements IConnectionContainer

#Region "BackgroundWorker"


      Friend WithEvents m_backgroundworkerWaitForConnection As New System.ComponentModel.BackgroundWorker
      Friend WithEvents m_backgroundworkerWaitForSequnces As New System.ComponentModel.BackgroundWorker

      ''' <summary>
      ''' Runs off the caller's thread so the blocking resolve and connect do not stall it; only the
      ''' outcome is passed on, as progress 100 for connected and 0 for any failure.
      ''' </summary>
      Private Sub m_backgroundworkerWaitForConnection_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles m_backgroundworkerWaitForConnection.DoWork
         Dim ippoint As System.Net.IPEndPoint = Nothing
         If LoadSocket(ippoint) Then
            If modComs.SafeConnect(m_socket, ippoint) Then
               m_backgroundworkerWaitForConnection.ReportProgress(100)
            Else
               m_backgroundworkerWaitForConnection.ReportProgress(0)
            End If
         Else
            m_backgroundworkerWaitForConnection.ReportProgress(0)
         End If
      End Sub

      ''' <summary>
      ''' Progress is raised through the worker's synchronization context, normally the UI thread
      ''' that started it, so validation, its events and any warning dialog run there.
      ''' </summary>
      Private Sub m_backgroundworkerWaitForConnection_ProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles m_backgroundworkerWaitForConnection.ProgressChanged
         Dim bOK As Boolean = False
         If e.ProgressPercentage = 100 Then
            ' The sequence worker must be running before validation, because the Validate reply
            ' arrives through its queue.
            If StartIncomingSequenceandlerThread() Then
               bOK = Event_SequenceSocketConnected()
            Else
               OnFailledToConect()
            End If
         Else
            OnFailledToConect()
         End If
         If Not bOK Then
            BeginDisconnect("Error during connection")
         End If
      End Sub
#End Region

#Region "Callable functions"
      Sub New(ByVal MsgQueRentryManagement As IMsgQueRentryManagement)
         MyBase.New(MsgQueRentryManagement)
      End Sub

      ''' <summary>
      ''' Until a sequence handler exists only the socket is closed. Before that point the base
      ''' disconnect is not run.
      ''' </summary>
      Friend Overrides Sub BeginDisconnect(ByVal sReason As String)
         If Not m_connectionhanler Is Nothing Then
            MyBase.BeginDisconnect(sReason)
            m_connectionhanler.Quit()
         ElseIf Not m_socket Is Nothing Then
            m_socket.Close()
            m_socket = Nothing
         End If
      End Sub

      Overrides Sub Connect_Async(ByVal sAddress As String, ByVal sPassword As String, ByVal iPort As Integer)
         m_sPath = sAddress
         m_sPassword = sPassword
         m_iPort = iPort
         ' Fields are set first because LoadSocket reads m_sPath and m_iPort on the worker thread;
         ' WorkerReportsProgress must be True or ReportProgress throws.
         m_backgroundworkerWaitForConnection.WorkerReportsProgress = True
         m_backgroundworkerWaitForConnection.RunWorkerAsync()
      End Sub

      ''' <summary>
      ''' Only the first resolved IPv4 address (else the first address) is tried, on a TCP socket of
      ''' its family. Returns False when the host cannot be resolved.
      ''' </summary>
      Private Function LoadSocket(ByRef remoteEP As System.Net.IPEndPoint) As Boolean
         Dim bRet As Boolean = False

         Dim IPHostEntry As System.Net.IPHostEntry
         IPHostEntry = modComs.SafeGetHostEntry(m_sPath)
         If Not (IPHostEntry Is Nothing) Then
            Dim ipAddress As System.Net.IPAddress
            ' Fallback when no IPv4 address is found; e.g. a list of one IPv6 and then one IPv4
            ' address yields the IPv4 one.
            ipAddress = IPHostEntry.AddressList(0)
            For Each addr As System.Net.IPAddress In IPHostEntry.AddressList
               If addr.AddressFamily = Net.Sockets.AddressFamily.InterNetwork Then
                  ipAddress = addr
                  Exit For
               End If
            Next
            remoteEP = New System.Net.IPEndPoint(ipAddress, m_iPort)
            m_socket = New System.Net.Sockets.Socket(ipAddress.AddressFamily, _
                  System.Net.Sockets.SocketType.Stream, _
                  System.Net.Sockets.ProtocolType.Tcp)
            bRet = True
         End If

         Return bRet
      End Function

#End Region

#Region "Virtual Functions"
      ''' <summary>
      ''' Synchronous counterpart of the connect worker, used by the base Connect; the base
      ''' DoConnect result is ignored.
      ''' </summary>
      Overrides Function DoConnect(ByVal sAddress As String, ByVal sPassword As String, ByVal iPort As Integer) As Boolean
         MyBase.DoConnect(sAddress, sPassword, iPort)
         Dim bRet As Boolean = True

         Dim ippoint As System.Net.IPEndPoint = Nothing
         If LoadSocket(ippoint) Then
            If modComs.SafeConnect(m_socket, ippoint) Then
               bRet = StartIncomingSequenceandlerThread()
            Else
               bRet = False
            End If
         Else
            bRet = False
         End If

         Return bRet
      End Function

      Private Function StartIncomingSequenceandlerThread() As Boolean
         Dim bRet As Boolean = True

         m_backgroundworkerWaitForSequnces.WorkerReportsProgress = True
         ' The handler gets the queue the sequence worker drains; the worker is started only if
         ' the handler starts.
         m_connectionhanler = New CSequenceConnection("CliSeq", m_socket, m_tcqToBkWorker)
         bRet = m_connectionhanler.Start
         If bRet Then
            m_backgroundworkerWaitForSequnces.RunWorkerAsync()
         End If
         Return bRet
      End Function

#End Region

#Region "Event Handler Functions"
      ''' <summary>
      ''' Posts ConnectionClosing so the sequence worker leaves its loop, then takes and at once
      ''' releases the worker's mutex, so this returns only after the loop has exited; if the worker
      ''' is not running the mutex is free and it returns at once.
      ''' </summary>
      Sub Event_ConnectionHandlerClosing(ByVal pchCaller As CSequenceConnection) Implements IConnectionContainer.Event_ConnectionHandlerClosing
         m_tcqToBkWorker.Post(New CThreadCmd(EThreadCmd.ConnectionClosing))
         m_mutexWorkerThreadWorking.WaitOne()
         m_mutexWorkerThreadWorking.ReleaseMutex()
      End Sub
#End Region

#Region "Private functions"
      Friend Overrides Function SendSequence(ByVal Sequence As CSequence) As Boolean


         modGenerlPublic.g_Log.Log("Coms", ell.MoreInfo, _
             "CliCon : Send Sequence - " & Sequence.m_sCmd)

         ' When the modDebug.g_bWaitFail flag is set it is reset and a disconnect is begun before
         ' the send is attempted.
         If modDebug.g_bWaitFail Then
            modDebug.g_WTestIXTETO.ResetWaitFail()
            BeginDisconnect("")
         End If

         Return m_connectionhanler.Send(Sequence)
      End Function

      ''' <summary>
      ''' Guards m_idReplyExpected, which the calling thread writes and the sequence worker reads
      ''' and clears.
      ''' </summary>
      Sub ReplyExpected_WaitOne()
         m_mutexReplyExpected.WaitOne()
      End Sub

      Sub ReplyExpected_release()
         m_mutexReplyExpected.ReleaseMutex()
      End Sub

      Private Sub m_backgroundworkerWaitForSequnces_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles m_backgroundworkerWaitForSequnces.DoWork
         ' Held for the worker's whole run; Event_ConnectionHandlerClosing waits on it to know the
         ' loop has ended.
         m_mutexWorkerThreadWorking.WaitOne()
         Dim threadcmd As CThreadCmd
         Dim sequence As CSequence
         Do
            ' A Nothing result just repeats the wait; only ConnectionClosing or QueueClosing end
            ' the loop.
            threadcmd = m_tcqToBkWorker.WaitForCmd(-1)
            If Not threadcmd Is Nothing Then
               Select Case threadcmd.m_ThreadCmd
                  Case EThreadCmd.ConnectionClosing, EThreadCmd.QueueClosing
                     Exit Do
                  Case EThreadCmd.Sequence
                     sequence = CType(threadcmd.m_subCmdArgs, CSequence)
                     ReplyExpected_WaitOne()
                     ' An id of 0 means no call is waiting, so every sequence then goes to the
                     ' event path; clearing the id after a match sends later sequences with the
                     ' same id there too.
                     If m_idReplyExpected <> 0 AndAlso sequence.m_idReply = m_idReplyExpected Then
                        m_idReplyExpected = 0
                        m_tcqToFunctionWaiter.Post(threadcmd)
                     Else
                        m_backgroundworkerWaitForSequnces.ReportProgress(0, sequence)
                     End If
                     ReplyExpected_release()
                  Case Else
                     modGeneral.gStop()
               End Select
            End If
         Loop

         ' Wakes any call still blocked in SendSequenceAndWaitForReply, which maps
         ' ConnectionClosing to DisonnectableError.
         m_tcqToFunctionWaiter.Post(New CThreadCmd(EThreadCmd.ConnectionClosing))
         m_mutexWorkerThreadWorking.ReleaseMutex()
      End Sub

      Private Sub m_backgroundworkerWaitForSequnces_ProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles m_backgroundworkerWaitForSequnces.ProgressChanged
         Evemt_SequenceReceived(CType(e.UserState, CSequence))
      End Sub

      Private Sub m_backgroundworkerWaitForSequnces_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles m_backgroundworkerWaitForSequnces.RunWorkerCompleted
         ' A reason already set is kept; only an unexplained end gets this text.
         If m_sReasonForDisconnection = "" Then
            m_sReasonForDisconnection = "Connection to the server dropped unexpectedly."
         End If
         DisconnectionComplete()
      End Sub


      Overrides Sub Evemt_SequenceReceived(ByVal sequence As CSequence)
         OnCmdSequenceReceived(sequence)
      End Sub

      Overrides Function SendSequenceAndWaitForReply(ByVal sequenceCall As CSequence, ByRef bufferBinaryReply As Byte()) As modGeneral.EDoOpenResult
         Dim iRet As modGeneral.EDoOpenResult = modGeneral.EDoOpenResult.OK
         Dim threadcmd As CThreadCmd

         ' The expected id is registered before sending, so a reply that arrives at once is
         ' already routed to m_tcqToFunctionWaiter.
         ReplyExpected_WaitOne()
         m_idReplyExpected = sequenceCall.m_idReply
         ReplyExpected_release()

         If SendSequence(sequenceCall) Then
            Dim sequenceReply As CSequence
            threadcmd = m_tcqToFunctionWaiter.WaitForCmd(1000)
            ' If nothing arrives in the first wait, a modal dialog keeps waiting; it closes with
            ' OK once the queue holds a command, or with DisonnectableError when the user
            ' disconnects.
            If threadcmd Is Nothing Then
               'Modal window to warn the user that command has faild
               m_RemoteFunctionWarning = New WRemoteFunctionWarning(m_tcqToFunctionWaiter, Me, sequenceCall.m_idReply)
               m_RemoteFunctionWarning.ShowDialog(modPublicUI_General.GetMsgBoxParentForm())
               m_RemoteFunctionWarning.Dispose()
               iRet = m_RemoteFunctionWarning.m_result
               m_RemoteFunctionWarning = Nothing
            End If

            ' After the dialog returns OK the queued command is taken with Fetch, since the dialog
            ' only checks the count.
            If iRet = modGeneral.EDoOpenResult.OK And threadcmd Is Nothing Then
               threadcmd = m_tcqToFunctionWaiter.Fetch
            End If

            If iRet = modGeneral.EDoOpenResult.OK Then
               If threadcmd Is Nothing Then
                  iRet = modGeneral.EDoOpenResult.Failed
               Else
                  ' A command kind not listed below leaves iRet OK with no buffer, which SendCmd
                  ' treats as a missing reply.
                  Select Case threadcmd.m_ThreadCmd
                     Case EThreadCmd.Sequence
                        sequenceReply = CType(threadcmd.m_subCmdArgs, CSequence)
                        ' The reply's command name decides the outcome: Return carries the result
                        ' bytes, Cancelled maps to CancelledByUser, anything else to
                        ' DisonnectableError.
                        If sequenceReply.m_sCmd = "Return" Then
                           bufferBinaryReply = sequenceReply.m_bufferBinaryArgs
                        ElseIf sequenceReply.m_sCmd = "Cancelled" Then
                           iRet = modGeneral.EDoOpenResult.CancelledByUser
                        Else
                           iRet = modGeneral.EDoOpenResult.DisonnectableError
                        End If
                     Case EThreadCmd.QueueClosing, EThreadCmd.ConnectionClosing
                        iRet = modGeneral.EDoOpenResult.DisonnectableError
                  End Select
               End If
            End If
         Else
            iRet = modGeneral.EDoOpenResult.DisonnectableError
         End If

         ReplyExpected_WaitOne()
         ' Cleared on every exit path so later sequences carrying this id are raised as ordinary
         ' events.
         m_idReplyExpected = 0
         ReplyExpected_release()

         Return iRet
      End Function

#End Region

#Region "Member Variables"
      Dim m_socket As System.Net.Sockets.Socket
      ''' <summary>
      ''' Reply id of the call currently waiting, 0 when none; read and written only under
      ''' m_mutexReplyExpected.
      ''' </summary>
      Dim m_idReplyExpected As Integer = 0
      Dim m_mutexReplyExpected As New System.Threading.Mutex
      ''' <summary>
      ''' Carries matched replies and closing notices from the sequence worker to the waiting call
      ''' and the warning dialog.
      ''' </summary>
      Dim m_tcqToFunctionWaiter As New CThreadCmdQue
      ''' <summary>
      ''' Passed to the connection handler and posted to by Event_ConnectionHandlerClosing; drained
      ''' only by the sequence worker.
      ''' </summary>
      Dim m_tcqToBkWorker As New CThreadCmdQue
      Dim m_connectionhanler As CSequenceConnection
      Dim m_mutexWorkerThreadWorking As New System.Threading.Mutex
      Dim m_RemoteFunctionWarning As WRemoteFunctionWarning
#End Region

#Region "Private constants"
#End Region
   End Class
End Namespace
