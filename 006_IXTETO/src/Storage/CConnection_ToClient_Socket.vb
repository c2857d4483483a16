' Serves one client over a socket. Sequences received by m_SequenceConnection are marked as
' activity. A CancelFunction sequence is acted on at once; every other sequence, the
' socket-disconnected notice and the one-shot validation check are queued to the thread pool. Each
' pool item posts its sequence to m_ctqSequences, then under m_mutexInCall fetches one command and
' processes it, so only one sequence runs at a time. Activity timestamps are shared under
' m_mutextMustBeActive. Disconnection moves forward only, from None to BegunDisconnection to
' DisconnectCompleted, and starts at most once.
Option Explicit On

#If Not DOTNETVER = "NET11" Then
Imports System.Diagnostics
Imports IXTETO.general
Imports IXTETO.general.modGenerlPublic
Imports IXTETO.general.modGeneral

Namespace Storage
Friend Class CConnection_ToClient_Socket : Inherits CConnection_ToClient

    Private WithEvents m_SequenceConnection As CSequenceConnection
    Private m_serverParent As CServer
    Private m_MustBeActiveMode As EEnableState = EEnableState.Dissable
    Private m_datetimeLastActivity As Date
    Private m_datetimeLastMustBeActivStarted As Date
    Private m_mutextMustBeActive As New Threading.Mutex
    Private m_mutexInCall As New Threading.Mutex(False)
    Private m_ctqSequences As New CThreadCmdQue

    Friend Overrides Sub DoTearDown()
        MyBase.DoTearDown()
        ' The timer field is cleared before Dispose, so code that runs later sees Nothing rather
        ' than a disposed timer.
        Dim Deleteme As Threading.Timer = m_timerConnectonVAlidatoinCheck
        m_timerConnectonVAlidatoinCheck = Nothing
        If Not Deleteme Is Nothing Then Deleteme.Dispose()
    End Sub

    Friend Overloads Sub Event_SequenceActivity_mu()

        ' Takes the same mutex that GetInactivyStatus_mu reads under, so a reader never sees a
        ' half-updated timestamp.
        m_mutextMustBeActive.WaitOne()
        m_datetimeLastActivity = Now
        m_mutextMustBeActive.ReleaseMutex()


    End Sub
    Friend Sub ResetActivityPolicingTimers()

        ' EnableMustBeActiveMode_mu calls this while it already holds this mutex. A Mutex lets its
        ' owning thread wait on it again, so this does not block.
        m_mutextMustBeActive.WaitOne()
        m_datetimeLastActivity = Now
        ' TimeOfDay carries only the clock time, while m_datetimeLastActivity gets the full date
        ' and time from Now.
        m_datetimeLastMustBeActivStarted = TimeOfDay
        m_mutextMustBeActive.ReleaseMutex()

    End Sub

    Friend Overrides Sub EnableMustBeActiveMode_mu(ByVal EnableState As EEnableState)

        m_mutextMustBeActive.WaitOne()

        ' Timers are reset only when the mode goes from Dissable to Enable. Enabling again while
        ' already enabled keeps the original start time.
        If EnableState = EEnableState.Enable And m_MustBeActiveMode = EEnableState.Dissable Then
            ResetActivityPolicingTimers()
        End If

        m_MustBeActiveMode = EnableState
        m_mutextMustBeActive.ReleaseMutex()
    End Sub

    Overrides Sub Event_FinishedProcessingSequnece()
        MyBase.Event_FinishedProcessingSequnece()
        'Assume that a sequence that has finished processing has passed activity on to the client
        ResetActivityPolicingTimers()
    End Sub

    Function GetInactivyStatus_mu(ByRef datetimeLastMustBeActivStarted As Date, ByRef timespanDelay As TimeSpan) As EEnableState

        ' While a sequence is being processed this returns Dissable, so processing time is never
        ' counted as inactivity. The ByRef outputs are set only when the mode is Enable. For
        ' example, last activity 10:00:00 and Now 10:00:30 give timespanDelay of 30 seconds.
        GetInactivyStatus_mu = EEnableState.Dissable
        m_mutextMustBeActive.WaitOne()
        If Not m_bProcessingSequence Then
            GetInactivyStatus_mu = m_MustBeActiveMode
            If m_MustBeActiveMode = EEnableState.Enable Then
                datetimeLastMustBeActivStarted = m_datetimeLastMustBeActivStarted
                timespanDelay = Now.Subtract(m_datetimeLastActivity)
            End If
        End If
        m_mutextMustBeActive.ReleaseMutex()

    End Function

    Public ReadOnly Property p_sConnectionKey() As String
        Get
            ' The key is the connection id as text. DisconnectionComplete passes it to the server
            ' to identify this handler.
            Return m_iConnectionId.ToString
        End Get
    End Property

    Public Overrides ReadOnly Property p_Conneciton() As IConnection
        Get
            Return m_SequenceConnection
        End Get
    End Property

    Public Sub New(ByVal serverParent As CServer, ByVal iConnectionKey As Int32, ByVal socketConnection As Net.Sockets.Socket)
        MyBase.New(serverParent.m_ServerSetup, iConnectionKey)
        m_serverParent = serverParent
        m_iConnectionId = iConnectionKey
        ' The id also names the sequence connection, so key 7 gives "SerSeq(7)".
        m_SequenceConnection = New CSequenceConnection("SerSeq(" & iConnectionKey.ToString & ")", socketConnection, Nothing)
    End Sub


    Friend Overrides Function SendSequence(ByVal Sequence As CSequence) As Boolean
        g_Log.Log("Coms", ell.MoreInfo, "SerCon(" & m_iConnectionId.ToString & ") : Send Sequence - " & Sequence.m_sCmd)
        Return m_SequenceConnection.Send(Sequence)
    End Function

    Function Start() As Boolean
        Dim b As Boolean
        b = m_SequenceConnection.Start
        Return b

    End Function

    ''' <summary>
    ''' A period of -1 makes the timer fire once, 2000 ms after this instance is built.
    ''' </summary>
    Private WithEvents m_timerConnectonVAlidatoinCheck As New Threading.Timer(AddressOf TimedConnectonVAlidatoinCheck, Nothing, 2000, -1)
    Private Sub TimedConnectonVAlidatoinCheck(ByVal state As System.Object)

        ' The check uses zero serial and zero id and goes through the same serial path as received
        ' sequences.
        Dim Sequence As New CSequence(0, 0, "CheckValidation", New CInfo_Empty, 0)
        Threading.ThreadPool.QueueUserWorkItem(AddressOf ProcessSequence_ThreadPool, Sequence) 'ProcessSequence nned to possibly ask the client for a response.

    End Sub


    ''' <summary>
    ''' Guards only the queuing call. Ordering is kept by m_ctqSequences, not by which pool thread
    ''' runs first.
    ''' </summary>
    Private m_mutexSequenceThreadPool As New Threading.Mutex
    Private Sub m_SequenceConnection_Event_SequenceReceived(ByVal sender As Object, ByVal e As CEventArgs_SequenceReceived) Handles m_SequenceConnection.Event_SequenceReceived
        Event_SequenceActivity_mu()

        With e.m_sequence
            Select Case .m_sCmd
                ' This is handled on the receiving thread instead of being queued, so it can act
                ' while another sequence holds m_mutexInCall. A packet that cannot be decoded ends
                ' the connection.
                Case "CancelFunction"
                    Dim info As New CInfo_CancelFucncitonCall(New calc.CNullEnv, New IO.BinaryReader(New IO.MemoryStream(.m_bufferBinaryArgs)))
                    If (Not info.m_bIsMalfored) Then
                        CancelReplyId(info.m_idreplyCancel)
                    Else
                        BeginDisconnect("Malformed packet.")
                    End If
                Case Else
                    QueSequenceForSerialProcessing_mu(e.m_sequence)
            End Select
        End With
    End Sub

    Private Sub m_SequenceConnection_Event_Disconnected(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_SequenceConnection.Event_Disconnected
        ' The disconnect is turned into a sequence, so it is processed after the sequences queued
        ' before it.
        QueSequenceForSerialProcessing_mu(New CSequence(0, 0, "SocketDisconnected", New CInfo_Empty, 0))
    End Sub

    Sub QueSequenceForSerialProcessing_mu(ByVal sequence As CSequence)

        m_mutexSequenceThreadPool.WaitOne()
        Threading.ThreadPool.QueueUserWorkItem(AddressOf ProcessSequence_ThreadPool, sequence)
        m_mutexSequenceThreadPool.ReleaseMutex()

    End Sub

    Sub ProcessSequence_ThreadPool(ByVal objectSequence As Object)
        Dim Sequence As CSequence = DirectCast(objectSequence, CSequence)
        'Serialize threads using client server socket
        'Que up the command - When the socket is availible remove the first command and process 'it.
        m_ctqSequences.Post(New CThreadCmd(EThreadCmd.Sequence, Sequence))

        ' Each pool item posts one command and then fetches one. The command it processes may
        ' therefore be one posted by another item, but the queue is drained one command per post.
        m_mutexInCall.WaitOne()
        Try

            Dim threadcmd As CThreadCmd
            threadcmd = m_ctqSequences.Fetch
            ' Once disconnection has completed, the fetched command is discarded, which still
            ' keeps posts and fetches in balance.
            If Not threadcmd Is Nothing And Not p_bIsDisconnected Then
                If threadcmd.m_ThreadCmd = EThreadCmd.Sequence Then
                    Sequence = DirectCast(threadcmd.m_subCmdArgs, CSequence)
                    If Not Sequence Is Nothing Then
                        ProcessSequence(Sequence)
                    End If
                End If
            End If
        Catch ex As Exception
            gStop()
            g_Log.Log("Coms", ell.Er, "'ProcessSequence' threw an exception - " & SafeExMsg(ex, "Internal Error."))
            ' The exception is swallowed, so the pool thread survives and m_mutexInCall is still
            ' released below.
            Event_FinishedProcessingSequnece() 'What ever the error make sure the socket is readId
        End Try
        m_mutexInCall.ReleaseMutex()
    End Sub

    Public ReadOnly Property p_bIsDisconnected() As Boolean
        Get
            Dim b As Boolean
            m_mutextDisconnect.WaitOne()
            ' This is True only after DisconnectionComplete. During BegunDisconnection, sequences
            ' are still processed.
            b = m_DisconnectionState = EDisconnectionState.DisconnectCompleted
            m_mutextDisconnect.ReleaseMutex()
            Return b
        End Get
    End Property

    Private m_DisconnectionState As EDisconnectionState = EDisconnectionState.None    ' Double disconnect possible, race between 
    Private m_mutextDisconnect As New Threading.Mutex(False)

    Enum EDisconnectionState
        None
        BegunDisconnection
        DisconnectCompleted
    End Enum

    ''' <summary>
    ''' Is used to signal to kill of all the remote objects used by the client, called by the client-server socket, and by the
    ''' client is it is ending directly
    ''' </summary>
    Friend Overrides Sub BeginDisconnect(ByVal sReason As String)

        ' Check and set happen under m_mutextDisconnect, so only the first caller proceeds. Later
        ' calls from the socket or the client do nothing.
        Dim bDoDisconnect As Boolean = False
        m_mutextDisconnect.WaitOne()
        If m_DisconnectionState = EDisconnectionState.None Then
            m_DisconnectionState = EDisconnectionState.BegunDisconnection
            bDoDisconnect = True
        End If
        m_mutextDisconnect.ReleaseMutex()

        If bDoDisconnect Then
            g_Log.Log("Coms", ell.MoreInfo, "Server" & m_iConnectionId.ToString & " : Begining disconnection - " & sReason)
            ' Waiting on m_mutexInCall makes Quit wait until any sequence in progress finishes. A
            ' call made from inside ProcessSequence on the same thread already owns the mutex and
            ' does not block.
            m_mutexInCall.WaitOne()
            Try
                m_SequenceConnection.Quit()
                MyBase.BeginDisconnect(sReason)
            Catch exep As Exception

                gStop()
            End Try
            m_mutexInCall.ReleaseMutex()
        End If

    End Sub

    ''' <summary>
    ''' called by the client-server socket, indicating its work is done on a disconnection requests
    ''' </summary>
    Overrides Sub DisconnectionComplete()
        ' The base completion runs first. The state is then set without m_mutextDisconnect, and
        ' the server is told last.
        MyBase.DisconnectionComplete()
        m_DisconnectionState = EDisconnectionState.DisconnectCompleted
        m_serverParent.Event_ConnectionHandlerClosing(p_sConnectionKey)
    End Sub

End Class
End Namespace
#End If
