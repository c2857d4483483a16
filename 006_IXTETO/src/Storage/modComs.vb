Option Strict On
Option Explicit On

Imports IXTETO.general.modGenerlPublic
Imports IXTETO.general.CResult
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Namespace Storage
''' <summary>
''' Wraps socket, DNS and thread calls so that each listed exception becomes a False, zero or
''' Nothing result instead of propagating, and callers check that result and close the connection on
''' failure. The begin, end, receive and connected-shutdown wrappers first test IsSocketOK, so a
''' Nothing or disconnected socket yields the failure result without touching the socket. Sockets
''' returned by SafeAccept get TCP keep-alive set through SetKeepAlive. The separate public module
''' holds the default server port.
''' </summary>
Public Module modComsPublic
    Public Const k_iServerPort_Default As Integer = 11000
End Module

Module modComs

    ''' <summary>
    ''' Each keep-alive field is a 4-byte value, and the shifts below use these two constants to
    ''' split it into bytes.
    ''' </summary>
    Private Const bytesperlong As Integer = 4
    Private Const bitsperbyte As Integer = 8

    ''' <summary>
    ''' Binds and listens with a backlog of 10; a Nothing socket or any caught exception leaves the
    ''' result False.
    ''' </summary>
    Friend Function SafeBindAndListn(ByVal socketListner As Socket, ByVal localEndPoint As IPEndPoint) As Boolean
        Dim bSuccess As Boolean = False
        If Not (socketListner Is Nothing) Then
            Try
                socketListner.Bind(localEndPoint)
                socketListner.Listen(10)
                bSuccess = True
            Catch eSocket As SocketException
            Catch eArgumentEx As ArgumentException
            Catch eSecurity As System.Security.SecurityException
            End Try
        End If
        Return (bSuccess)
    End Function

    ''' <summary>
    ''' Blocks until a client connects. On a Nothing listener or a caught exception, the function
    ''' result stays at its default of Nothing. Keep-alive is set with time and interval 3000, and
    ''' its result is ignored.
    ''' </summary>
    Friend Function SafeAccept(ByVal socketListner As Socket) As Socket
        If Not (socketListner Is Nothing) Then
            Try
                SafeAccept = socketListner.Accept()
                If Not (SafeAccept Is Nothing) Then
                    SetKeepAlive(SafeAccept, 3000, 3000)
                End If
            Catch eSocket As SocketException
            Catch eDisposed As ObjectDisposedException
            Catch eArgumentEx As ArgumentException
            Catch eSecurity As System.Security.SecurityException
            End Try
        End If
    End Function

    Private Function SetKeepAlive(ByVal sock As Socket, ByVal time As UInt64, ByVal interval As UInt64) As Boolean
        Dim input As Byte()
        Dim inValue As UInt64()
        Dim inOrOutValue As Byte()
        Try
            ' Three 4-byte fields, 12 bytes in all: the on flag, the keep-alive time and the
            ' interval, the layout KeepAliveValues takes.
            input = New Byte(BytesPerLong * 3 - 1) {}
            inValue = New UInt64(2) {}
            ' If either value is zero, the flag is set to 0, which turns keep-alive off.
            If time = 0 Or interval = 0 Then
                inValue(0) = 0
            Else
                inValue(0) = 1
            End If
            inValue(1) = time
            inValue(2) = interval
            For i As Integer = 0 To inValue.Length - 1
                ' Shifts of 24, 16, 8 and 0 put the low byte first, so each field is a
                ' little-endian 32-bit value; e.g. 3000 (0x0BB8) becomes B8 0B 00 00, and bits
                ' above 32 are dropped.
                input(i * BytesPerLong + 3) = CByte(inValue(i) >> ((BytesPerLong - 1) * BitsPerByte) And 255UL)
                input(i * BytesPerLong + 2) = CByte(inValue(i) >> ((BytesPerLong - 2) * BitsPerByte) And 255UL)
                input(i * BytesPerLong + 1) = CByte(inValue(i) >> ((BytesPerLong - 3) * BitsPerByte) And 255UL)
                input(i * BytesPerLong + 0) = CByte(inValue(i) >> ((BytesPerLong - 4) * BitsPerByte) And 255UL)
            Next

            ' A 4-byte output buffer for IOControl; its contents are not used afterwards.
            inOrOutValue = BitConverter.GetBytes(0)
            ' Any exception here, including a platform that does not support this control code,
            ' makes the function return False.
            sock.IOControl(IOControlCode.KeepAliveValues, input, inOrOutValue)
        Catch e As Exception
            Return (False)
        End Try
        Return (True)
    End Function

    ''' <summary>
    ''' Reverse DNS lookup; returns Nothing on a socket or argument error.
    ''' </summary>
    Friend Function SafeGetHostEntry(ByVal address As IPAddress) As IPHostEntry
        SafeGetHostEntry = Nothing
        Try
            SafeGetHostEntry = System.Net.Dns.GetHostEntry(address)
        Catch eSocket As SocketException
        Catch eArgument As ArgumentException
        End Try
    End Function

    ''' <summary>
    ''' Forward lookup by name or address string; it also catches SecurityException, unlike the
    ''' IPAddress overload.
    ''' </summary>
    Friend Function SafeGetHostEntry(ByVal address As String) As IPHostEntry
        SafeGetHostEntry = Nothing
        Try
            SafeGetHostEntry = System.Net.Dns.GetHostEntry(address)
        Catch eSocket As SocketException
        Catch eArgument As ArgumentException
        Catch eSecurity As System.Security.SecurityException
        End Try
    End Function

    ''' <summary>
    ''' Blocking connect that returns False on the caught exceptions; unlike the wrappers below, it
    ''' does not test IsSocketOK first.
    ''' </summary>
    Friend Function SafeConnect(ByVal socket As Socket, ByVal remoteEP As System.Net.EndPoint) As Boolean
        Dim bRet As Boolean = True
        Try
            socket.Connect(remoteEP)
        Catch eSocket As SocketException
            bRet = False
        Catch eObjectDisposed As ObjectDisposedException
            bRet = False
        Catch eSecurity As System.Security.SecurityException
            bRet = False
        End Try

        Return (bRet)

    End Function

    ''' <summary>
    ''' Asks for up to the full buffer length, and the callback reports how many bytes arrived. It
    ''' returns False if the socket is not connected or BeginReceive throws.
    ''' </summary>
    Friend Function SafeBeginReceive(ByVal socketReceiver As Socket, ByVal buffer As Byte(), ByVal callback As AsyncCallback, ByVal state As Object) As Boolean

        Dim bRet As Boolean = True

        If (modComs.IsSocketOK(socketReceiver)) Then
            Try
                socketReceiver.BeginReceive(buffer, 0, buffer.Length, SocketFlags.None, callback, state)
            Catch eSocket As SocketException
                bRet = False
            Catch eObjectDisposed As ObjectDisposedException
                bRet = False
            Catch eSecurity As System.Security.SecurityException
                bRet = False
            End Try
        Else
            bRet = False
        End If

        Return (bRet)
    End Function

    Function IsSocketOK(ByVal socket As Socket) As Boolean
        IsSocketOK = False
        If Not (socket Is Nothing) Then
            ' A connected socket is bound; Mono reports IsBound False for an accepted one.
            IsSocketOK = socket.Connected
        End If
    End Function

    ''' <summary>
    ''' Sends only the first iLen bytes, because callers may pass an array larger than the data,
    ''' such as a MemoryStream's internal buffer.
    ''' </summary>
    Function SafeBeginSend(ByVal socketSender As Socket, ByVal buffer As Byte(), iLen As Integer, ByVal callback As AsyncCallback, ByVal state As Object) As Boolean
        Dim bRet As Boolean = True
        If (IsSocketOK(socketSender)) Then
            Try
                socketSender.BeginSend(buffer, 0, iLen, SocketFlags.None, callback, state)
            Catch eSocket As SocketException
                bRet = False
            Catch eObjectDisposed As ObjectDisposedException
                bRet = False
            Catch eSecurity As System.Security.SecurityException
                bRet = False
            End Try
        Else
            bRet = False
        End If
        Return (bRet)
    End Function

    ''' <summary>
    ''' Returns 0 when the socket is not connected or EndReceive throws, so callers treat every
    ''' failure the same as the peer closing.
    ''' </summary>
    Function SafeEndReceive(ByVal socketReceiver As Socket, ByVal ar As IAsyncResult) As Integer
        Dim iRet As Integer = 0
        If (IsSocketOK(socketReceiver)) Then
            Try
                iRet = socketReceiver.EndReceive(ar)
            Catch eInvalidOp As InvalidOperationException
                iRet = 0
            Catch eSocket As SocketException
                iRet = 0
            Catch eSecurity As System.Security.SecurityException
                iRet = 0
            End Try

        End If
        Return (iRet)
    End Function

    Function SafeEndSend(ByVal socketSender As Socket, ByVal ar As IAsyncResult) As Integer
        Dim iRet As Integer = 0
        If (IsSocketOK(socketSender)) Then
            Try
                iRet = socketSender.EndSend(ar)
            Catch eInvalidOp As InvalidOperationException
                iRet = 0
            Catch eSocket As SocketException
                iRet = 0
            Catch eSecurity As System.Security.SecurityException
                iRet = 0
            End Try
        End If
        Return (iRet)
    End Function

    ''' <summary>
    ''' Blocking receive; if the socket is not OK, the function result stays at its default of 0.
    ''' </summary>
    Function SafeRecieve(ByVal socketReceiver As Socket, ByVal buffer As Byte()) As Integer
        Dim iRet As Integer = 0
        If (IsSocketOK(socketReceiver)) Then
            Try
                iRet = socketReceiver.Receive(buffer)
            Catch eSocket As SocketException
                iRet = 0
            Catch eDisposed As ObjectDisposedException
                iRet = 0
            Catch eSecurity As System.Security.SecurityException
                iRet = 0
            End Try

            Return (iRet)
        End If

    End Function

    ''' <summary>
    ''' Does nothing when the socket is Nothing or no longer reports Connected; SafeShutDownAndClose
    ''' closes regardless of state.
    ''' </summary>
    Sub SafeShutDownAndClose_ConnectedSocket(ByVal s As Socket)
        If (IsSocketOK(s)) Then
            SafeShutDownAndClose(s)
        End If
    End Sub

    Sub SafeShutDownAndClose(ByVal s As Socket)
        If Not (s Is Nothing) Then
            Try
                ' Shutdown and Close are in separate Try blocks, so Close still runs when Shutdown
                ' throws.
                s.Shutdown(SocketShutdown.Both)
            Catch eSocket As SocketException
            Catch eDisposed As ObjectDisposedException
            End Try
            Try
                s.Close()
            Catch eSocket As SocketException
            Catch eDisposed As ObjectDisposedException
            Catch eSecurity As System.Security.SecurityException
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Waits with no timeout for the thread to end; returns False if the thread was never started
    ''' or the waiting thread is interrupted.
    ''' </summary>
    Friend Function SafeJoin(ByVal th As Threading.Thread) As Boolean
        SafeJoin = False
        Try
            th.Join()
            SafeJoin = True
        Catch eThreadState As ThreadStateException
        Catch eThreadInterupt As ThreadInterruptedException
        Catch eSecurity As System.Security.SecurityException
        End Try
    End Function
End Module
End Namespace
