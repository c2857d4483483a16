Imports System.IO
Imports System.Messaging
Imports System.Threading
Imports CmdMessaging
Imports Xunit

''' <summary>
''' Runs the command messages through the real queue (.\private$\testcommands on the local RabbitMQ
''' server). This instance listens as "TestSelf"; a peer thread answers commands sent to "TestPeer".
''' </summary>
Public Class CmdMessagingTests
    Private Const k_sSelf As String = "TestSelf"

    ''' <summary>
    ''' Receiving stops while the queue is flushed, so no message is held by a peek meanwhile.
    ''' </summary>
    Public Sub New()
        modReceiver.StopReceving()
        modReceiver.FlushCmdMessageQueue()
        modReceiver.SetLocalAddress(k_sSelf)
        modReceiver.StartRecieveing()
    End Sub

    Private Shared Function WaitForCmdMsg() As CCmdMsg
        Dim dtEnd As Date = Date.Now.AddSeconds(10)
        Do
            Dim cm As CCmdMsg = modReceiver.GetWaitingCmdMsg()
            If cm IsNot Nothing OrElse Date.Now > dtEnd Then Return cm
            Thread.Sleep(50)
        Loop
    End Function

    Private Shared m_sTextPeerGot As String

    ''' <summary>
    ''' Acks the first command sent to "TestPeer" with sAck, as another instance would, and keeps
    ''' its text in m_sTextPeerGot.
    ''' </summary>
    Private Shared Function StartPeer(ByVal sAck As String) As Thread
        Dim t As New Thread(Sub()
                                Using q As New MessageQueue(".\private$\testcommands")
                                    Dim dtEnd As Date = Date.Now.AddSeconds(10)
                                    Do While Date.Now < dtEnd
                                        Dim cm As CCmdMsg = Nothing
                                        Try
                                            Dim msg As Message = q.Peek(TimeSpan.FromMilliseconds(200))
                                            msg.BodyStream.Position = 0
                                            cm = New CCmdMsg(New BinaryReader(msg.BodyStream))
                                        Catch ex As MessageQueueException
                                        End Try
                                        If cm IsNot Nothing AndAlso cm.m_sTo = "TestPeer" Then
                                            q.Receive()
                                            m_sTextPeerGot = cm.m_sText
                                            CmdMessaging.CmdMessaging.SendAck(cm.m_id, cm.m_sFrom, sAck, Nothing)
                                            Exit Do
                                        End If
                                    Loop
                                End Using
                            End Sub)
        t.Start()
        Return t
    End Function

    <Fact>
    Public Sub MessageToLocalAddressIsReadBackIntact()
        CmdMessaging.CmdMessaging.SendCmdMsg(New CCmdMsg("Other", k_sSelf, "DoAct", "some text", New Byte() {1, 2, 3}, 42))
        Dim cm As CCmdMsg = WaitForCmdMsg()
        Assert.NotNull(cm)
        Assert.Equal("Other", cm.m_sFrom)
        Assert.Equal("DoAct", cm.m_sCmd)
        Assert.Equal("some text", cm.m_sText)
        Assert.Equal(42, cm.m_id)
        Assert.Equal(New Byte() {1, 2, 3}, cm.m_buffer)
    End Sub

    <Fact>
    Public Sub SendCmdAndWaitForAckReturnsAckText()
        Dim tPeer As Thread = StartPeer("done")
        Dim buffer As Byte() = Nothing
        Assert.Equal("done", CmdMessaging.CmdMessaging.SendCmdAndWaitForAck(New CCmdMsg(k_sSelf, "TestPeer", "DoAct", "", Nothing), buffer))
        tPeer.Join()
        ' Another command that reaches this instance while it waits is no ack.
        CmdMessaging.CmdMessaging.SendCmdMsg(New CCmdMsg("Other", k_sSelf, "RecAct", "some text", Nothing))
        tPeer = StartPeer("done again")
        Assert.Equal("done again", CmdMessaging.CmdMessaging.SendCmdAndWaitForAck(New CCmdMsg(k_sSelf, "TestPeer", "DoAct", "", Nothing), buffer))
        tPeer.Join()
    End Sub

    ''' <summary>
    ''' Another instance's receiver, in an application domain of its own so that it has its own
    ''' address and receiving thread.
    ''' </summary>
    Private Shared Sub StartOtherInstance()
        modReceiver.SetLocalAddress("TestPeer")
        modReceiver.StartRecieveing()
    End Sub

    Private Shared Sub StopOtherInstance()
        modReceiver.StopReceving()
    End Sub

    ''' <summary>
    ''' Messages sent in bursts to this instance arrive in the order sent while another instance
    ''' also reads the queue, as a recording instance does beside the master.
    ''' </summary>
    <Fact>
    Public Sub MessagesArriveInOrderWhileAnotherInstanceReads()
        Dim peer As AppDomain = AppDomain.CreateDomain("Peer", Nothing, AppDomain.CurrentDomain.SetupInformation)
        peer.DoCallBack(AddressOf StartOtherInstance)
        Try
            Thread.Sleep(500)
            For i As Integer = 0 To 29
                CmdMessaging.CmdMessaging.SendCmdMsg(New CCmdMsg("Other", k_sSelf, "RecAct", i.ToString, Nothing))
                If i Mod 2 = 1 Then Thread.Sleep(5)
            Next
            For i As Integer = 0 To 29
                Assert.Equal(i.ToString, WaitForCmdMsg().m_sText)
            Next
        Finally
            peer.DoCallBack(AddressOf StopOtherInstance)
            AppDomain.Unload(peer)
        End Try
    End Sub

    <Fact>
    Public Sub AddressAndSendStrSendsItsTextAndWaitsForTheAck()
        Dim tPeer As Thread = StartPeer("done")
        Assert.True(CmdMessaging.CmdMessaging.AddressAndSendStrAndWaitForAck("TestPeer", "DoAct", "some text", Nothing))
        tPeer.Join()
        Assert.Equal("some text", m_sTextPeerGot)
        ' Another command that reaches this instance while it waits is no ack.
        CmdMessaging.CmdMessaging.SendCmdMsg(New CCmdMsg("Other", k_sSelf, "RecAct", "", Nothing))
        Assert.False(CmdMessaging.CmdMessaging.AddressAndSendStrAndWaitForAck("Nobody", "DoAct", "", Nothing, 1))
    End Sub

    <Fact>
    Public Sub AckPollLeavesAnotherCommandWaiting()
        CmdMessaging.CmdMessaging.SendCmdMsg(New CCmdMsg("Other", k_sSelf, "RecAct", "some text", Nothing))
        Dim buffer As Byte() = Nothing
        Dim idAcked As Integer = -1
        For i As Integer = 1 To 20
            Assert.Null(modReceiver.GetAckFromQueue(buffer, idAcked))
            Thread.Sleep(100)
        Next
        Assert.Equal("some text", WaitForCmdMsg().m_sText)
    End Sub

    <Fact>
    Public Sub WaitWithNobodyAnsweringTimesOut()
        Dim buffer As Byte() = Nothing
        Assert.Equal("Timed out waiting for Cmd Ack", CmdMessaging.CmdMessaging.SendCmdAndWaitForAck(New CCmdMsg(k_sSelf, "Nobody", "DoAct", "", Nothing), buffer, 1))
        Assert.False(CmdMessaging.CmdMessaging.p_bIsWaitingForAck)
    End Sub
End Class
