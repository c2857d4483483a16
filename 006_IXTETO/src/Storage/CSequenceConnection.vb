Option Strict On
Option Explicit On

Imports IXTETO.general
Imports IXTETO.general.modGenerlPublic
Imports System.IO
Imports System.Net.Sockets

Namespace Storage
''' <summary>
''' Frames sequences over a connected TCP socket and rebuilds received bytes into sequences. Each
''' frame is a 16-byte header (a short marker, an Int32 total length, a second short marker, then
''' padding), the serialized sequence, and a trailing short marker. Send builds this layout, and
''' ReceiveCallback reassembles it across any number of partial receives, keeping header and body
''' progress in fields between callbacks. Start must be called once to arm the first receive, and
''' each callback then arms the next. Parsed sequences go to the command queue if one was given,
''' otherwise to the SequenceReceived event. Any framing or socket failure runs Quit, which closes
''' once and raises Disconnected.
''' </summary>
Friend Class CSequenceConnection
    Implements IConnection

    Public Event Event_Disconnected As EventType_NoArgs
    Public Event Event_SequenceReceived As EventType_SequenceRecieved

    ''' <summary>
    ''' Size of each receive chunk, and the largest starting size of the body buffer for a big
    ''' message.
    ''' </summary>
    Public Const BufferSize As Integer = 1024
    Private m_socket As Socket
    Private m_buffer As Byte() = New Byte(BufferSize) {}
    ''' <summary>
    ''' Counts both header and body bytes of the frame in progress, so a value below 16 means the
    ''' header is still incomplete; it is reset to 0 after each complete frame.
    ''' </summary>
    Friend m_iNumBytesReceivedInSequence As Integer = 0
    Friend m_bufferSequenceHeader As Byte() = New Byte(k_iSequenceHeaderLen) {}
    ''' <summary>
    ''' Body buffer for the frame in progress; Nothing while the header is incomplete or after a
    ''' frame has been handed off.
    ''' </summary>
    Friend m_bufferUnfinishedSequence As Byte() = Nothing
    ''' <summary>
    ''' Body length taken from the header: total length minus the 16 header bytes, so it includes
    ''' the trailing two-byte marker.
    ''' </summary>
    Friend m_iMsgLen As Integer = 0

    ''' <summary>
    ''' When set, received sequences and the closing notice are posted here instead of being handled
    ''' on the receive callback's thread.
    ''' </summary>
    Friend m_ThreadCmdQue As CThreadCmdQue
    ''' <summary>
    ''' Guards m_bQuit so that when several threads call Quit, only the first one closes the socket
    ''' and raises Disconnected.
    ''' </summary>
    Private m_mutexQuiting As New System.Threading.Mutex
    Private m_bQuit As Boolean = False
    Private m_sName As String = ""

    Public ReadOnly Property p_bIsQuit() As Boolean
        Get
            Dim bRet As Boolean
            Me.m_mutexQuiting.WaitOne()
            bRet = Me.m_bQuit
            Me.m_mutexQuiting.ReleaseMutex()

            Return (bRet)

        End Get
    End Property

    ''' <summary>
    ''' The flag is tested and set under the mutex, but the shutdown, queue post and event run after
    ''' the mutex is released, so other threads reading p_bIsQuit are not held up while the socket
    ''' closes.
    ''' </summary>
    Public Sub Quit()
        Dim bWasAlreadyQuit As Boolean = False
        Me.m_mutexQuiting.WaitOne()
        bWasAlreadyQuit = Me.m_bQuit
        If Not (bWasAlreadyQuit) Then
            Me.m_bQuit = True
        End If
        Me.m_mutexQuiting.ReleaseMutex()
        If Not (bWasAlreadyQuit) Then
            modComs.SafeShutDownAndClose_ConnectedSocket(Me.m_socket)
            If (Not (Me.m_ThreadCmdQue Is Nothing)) Then
                Me.m_ThreadCmdQue.Post(New CThreadCmd(EThreadCmd.ConnectionClosing, Me.m_sName))
            End If
            Me.OnDisconnected()
        End If
    End Sub

    Public Sub OnSequenceReceived(ByVal sequence As CSequence)
        RaiseEvent Event_SequenceReceived(Me, New CEventArgs_SequenceReceived(sequence))
    End Sub

    Public Sub OnDisconnected()
        RaiseEvent Event_Disconnected(Me, New EventArgs())
    End Sub

    Friend Sub New(ByVal socketHandler As Socket, Optional ByVal ThreadCmdQue As CThreadCmdQue = Nothing)
        Me.m_socket = socketHandler
        Me.m_ThreadCmdQue = ThreadCmdQue
    End Sub

    Friend Sub New(ByVal sName As String, ByVal socketHandler As Socket, Optional ByVal ThreadCmdQue As CThreadCmdQue = Nothing)
        Me.New(socketHandler, ThreadCmdQue)
        Me.m_sName = sName
    End Sub

    ''' <summary>
    ''' Arms the first asynchronous receive into m_buffer; returns False without starting if the
    ''' socket is not connected or BeginReceive throws.
    ''' </summary>
    Friend Function Start() As Boolean
        'Start reading off the port
        Return (modComs.SafeBeginReceive(Me.m_socket, Me.m_buffer, AddressOf Me.ReceiveCallback, Me))
    End Function

    Private Const k_iSequenceHeaderLen As Integer = 16
    Private Const k_i16FirstTest As Short = 1234
    Private Const k_i16SecondTest As Short = 4321
    Private Const k_i16TerminalTest As Short = 9999

    ''' <summary>
    ''' Runs once per completed receive, and iLen is the chunk size; 0 (peer closed or receive
    ''' failed) goes straight to Quit. The loop consumes the chunk header first, then body, for each
    ''' frame, and it can finish several frames or stop partway through one, leaving field state for
    ''' the next callback.
    ''' </summary>
    Public Sub ReceiveCallback(ByVal ar As IAsyncResult)
        Dim iLen As Integer = modComs.SafeEndReceive(Me.m_socket, ar)
        Dim bConnectionError As Boolean = False
        g_Log.Log("Coms", ell.Verbose, Me.m_sName & " : Received " & iLen.ToString)
        If iLen > 0 Then
            Try
                Dim ms As New MemoryStream(Me.m_buffer)

                ' Only the first iLen bytes of m_buffer are valid, so the loop is bounded by iLen
                ' rather than by the stream length.
                Do While ((iLen - ms.Position) > 0) And Not (bConnectionError)

                    If (Me.m_iNumBytesReceivedInSequence < k_iSequenceHeaderLen) Then
                        ' Takes only what the header still needs; e.g. with 10 header bytes
                        ' already held and 100 bytes left in the chunk, 6 are copied.
                        Dim iCountCopy As Long = k_iSequenceHeaderLen - Me.m_iNumBytesReceivedInSequence
                        If (iLen - ms.Position) < iCountCopy Then
                            iCountCopy = iLen - ms.Position
                        End If
                        ms.Read(Me.m_bufferSequenceHeader, Me.m_iNumBytesReceivedInSequence, CInt(iCountCopy))
                        Me.m_iNumBytesReceivedInSequence += CInt(iCountCopy)

                        If (Me.m_iNumBytesReceivedInSequence = k_iSequenceHeaderLen) Then

                            ' Only the first 8 header bytes are read (marker, Int32 total length,
                            ' marker); the remaining 8 are ignored.
                            Dim br As New BinaryReader(New MemoryStream(Me.m_bufferSequenceHeader))
                            Dim i16First As Short = br.ReadInt16()
                            Dim i16Second As Short
                            Dim iTotalLen As Integer = br.ReadInt32()
                            Dim iMsgLen As Integer = 0
                            i16Second = br.ReadInt16()
                            If (Not (i16First = k_i16FirstTest) Or Not (i16Second = k_i16SecondTest)) Then
                                bConnectionError = True
                            End If
                            ' The total must cover the header plus at least the 2-byte terminal
                            ' marker; e.g. a total of 50 gives a body length of 34.
                            If (iTotalLen < k_iSequenceHeaderLen + 2) Then
                                bConnectionError = True
                            Else
                                iMsgLen = iTotalLen - k_iSequenceHeaderLen
                            End If
                            If Not (bConnectionError) Then
                                ' The buffer grows as the bytes come, up to the length the header gives.
                                Me.m_iMsgLen = iMsgLen
                                ' E.g. a declared body of 5000 starts with a 1024-byte buffer, so
                                ' a large length does not allocate everything up front.
                                Me.m_bufferUnfinishedSequence = DirectCast(Array.CreateInstance(GetType(Byte), Math.Min(iMsgLen, BufferSize)), Byte())
                            End If
                        End If
                    End If

                    ' Also reached in the same pass right after the header completes, so body
                    ' bytes that arrived in the same chunk are consumed now.
                    If Not (Me.m_bufferUnfinishedSequence Is Nothing) And ((iLen - ms.Position) > 0) And Not (bConnectionError) Then
                        'We have an Length count read copy into growing Sequence
                        Dim iStartWriteIndex As Integer = Me.m_iNumBytesReceivedInSequence - k_iSequenceHeaderLen
                        ' The write position and remaining count are derived from the shared byte
                        ' counter, which is why that counter includes the header bytes.
                        Dim iNumLeftToCopy As Integer = Me.m_iMsgLen - iStartWriteIndex
                        Dim iCountCopy As Integer = iNumLeftToCopy
                        If (iCountCopy > (iLen - ms.Position)) Then
                            iCountCopy = CInt(CInt(iLen) - ms.Position)
                        End If
                        If (iCountCopy > 0) Then
                            If (iStartWriteIndex + iCountCopy > Me.m_bufferUnfinishedSequence.Length) Then
                                ' Grows to twice the needed size, capped at the body length; e.g.
                                ' with body 5000 and buffer 1024, needing 1500 grows it to 3000,
                                ' and a later need of 3500 grows it to 5000.
                                Array.Resize(Me.m_bufferUnfinishedSequence, CInt(Math.Min(CLng(Me.m_iMsgLen), 2L * (iStartWriteIndex + iCountCopy))))
                            End If
                            ms.Read(Me.m_bufferUnfinishedSequence, iStartWriteIndex, iCountCopy)
                            iNumLeftToCopy -= iCountCopy
                            iStartWriteIndex += iCountCopy
                            Me.m_iNumBytesReceivedInSequence += iCountCopy
                        End If


                        ' A frame that completes after Quit has begun is discarded as an error;
                        ' Quit then finds the flag already set and does nothing more.
                        If iNumLeftToCopy = 0 AndAlso Me.p_bIsQuit Then
                            bConnectionError = True
                        ElseIf iNumLeftToCopy = 0 Then

                            ' CSequence reads its own bytes, and the next two must be the terminal
                            ' marker; if the body is too short, ReadInt16 throws
                            ' EndOfStreamException, an IOException, which is caught below as a
                            ' connection error.
                            Dim br As New BinaryReader(New MemoryStream(Me.m_bufferUnfinishedSequence))
                            Dim sequence As New CSequence(br)
                            Dim i16 As Short = br.ReadInt16
                            If Not (sequence.m_bWellFormed) Or Not (i16 = k_i16TerminalTest) Then
                                bConnectionError = True
                            Else
                                g_Log.Log("Coms", ell.Verbose, Me.m_sName & " Sequence Received - " & sequence.m_sCmd)
                                If (Me.m_ThreadCmdQue Is Nothing) Then
                                    'Process the Sequence locally can knock out thread used to connect
                                    Me.OnSequenceReceived(sequence)
                                Else
                                    Me.m_ThreadCmdQue.Post(New CThreadCmd(EThreadCmd.Sequence, sequence))
                                End If

                            End If
                            ' Reset so the next pass of the loop starts a new header with whatever
                            ' bytes remain in the chunk.
                            Me.m_bufferUnfinishedSequence = Nothing
                            Me.m_iNumBytesReceivedInSequence = 0
                        End If

                    End If
                Loop

            Catch ioE As IOException
                bConnectionError = True
            End Try

            ' The next receive is armed only after the whole chunk has been parsed, so m_buffer is
            ' not refilled while it is still being read.
            If (bConnectionError) Then
                Me.Quit()    'Force a disconnected
            Else
                If Not (modComs.SafeBeginReceive(Me.m_socket, Me.m_buffer, AddressOf Me.ReceiveCallback, Me)) Then
                    Me.Quit()    'Force a disconnected
                End If
            End If
        Else
            Me.Quit()    'Force a disconnected
        End If
    End Sub

    'Send - reads sequence turns to bytes and sends (can not call from ConnectionThread - need to syncronize to connection socket)
    Friend Function Send(ByVal Sequence As CSequence) As Boolean
        ' Builds the frame in memory: 16 zero placeholder bytes, the sequence body and the
        ' terminal marker, then seeks back to overwrite the first 8 header bytes with the markers
        ' and the total length, which counts the header itself; e.g. a 30-byte body gives 16 + 30
        ' + 2 = 48.
        Dim bRet As Boolean = True
        Dim bytesExported() As Byte
        Dim iNumberOfBytesExported As Integer
        Dim ms As New MemoryStream
        Dim bw As New BinaryWriter(ms)
        For k As Integer = 1 To k_iSequenceHeaderLen
            bw.Write(CByte(0))
        Next

        Sequence.WriteToBw_io(bw)
        bw.Write(k_i16TerminalTest)

        iNumberOfBytesExported = CInt(ms.Position)

        ms.Seek(0, SeekOrigin.Begin)
        bw.Write(k_i16FirstTest)
        bw.Write(iNumberOfBytesExported)
        bw.Write(k_i16SecondTest)
        ms.Seek(iNumberOfBytesExported, SeekOrigin.Begin)

        ' GetBuffer returns the stream's internal array, which can be longer than the frame, so
        ' the exact byte count is passed to the send.
        bytesExported = ms.GetBuffer()
        'Now send the bytes using BeginSend Callback if no error
        g_Log.Log("Coms", ell.Verbose, Me.m_sName & " : Sending bytes - " & iNumberOfBytesExported.ToString)
        ' Failure to start the send closes the connection and returns False; True only means the
        ' send was started, and its completion is checked in SendCallback.
        If Not (modComs.SafeBeginSend(Me.m_socket, bytesExported, iNumberOfBytesExported, AddressOf Me.SendCallback, Me)) Then
            'SHUSTDOWN AND NOTIFY CLOSING
            Me.Quit()    'Force a disconnected

            bRet = False
        End If

        Return (bRet)
    End Function

    'SendCallback - will be called when a send command completes
    Private Sub SendCallback(ByVal ar As IAsyncResult)
        ' A zero count covers both a failed EndSend and a socket that no longer reports connected.
        Dim iLen As Integer = modComs.SafeEndSend(Me.m_socket, ar)
        If (iLen <= 0) Then
            'SHUSTDOWN AND NOTIFY CLOSING
            Me.Quit()    'Force a disconnected
        End If
    End Sub

    Public ReadOnly Property p_bIsConnected() As Boolean Implements IConnection.p_bIsConnected
        Get
            ' Reflects Socket.Connected, which gives the state as of the last socket operation
            ' rather than probing the peer.
            p_bIsConnected = modComs.IsSocketOK(Me.m_socket)
        End Get
    End Property

End Class
End Namespace
