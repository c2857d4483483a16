' Stand-in for the master, the test driver that records and plays back macros, which is not
' among the project's files. A console program over CmdMessaging, at the address "master":
'   Master.exe record FILE        stores each act that a recording instance sends ("RecAct") in
'                                 FILE, in the format CActt writes, until Enter is pressed;
'   Master.exe play FILE SLAVE    sends each act of FILE to the playback instance SLAVE as a
'                                 "DoAct" command, printing each ack and each check-state result.
Module modMaster

    ''' <summary>
    ''' Mono's RabbitMQ messaging writes a line to standard output at each read of the queue, so
    ''' standard output is silenced and the master's own lines go to the one it had before.
    ''' </summary>
    Private ReadOnly m_twOut As TextWriter = Console.Out

    Sub Main(ByVal zArgs() As String)
        Dim iExitCode As Integer = 0
        Console.SetOut(TextWriter.Null)
        If zArgs.Length = 2 AndAlso zArgs(0) = "record" Then
            Record(zArgs(1))
        ElseIf zArgs.Length = 3 AndAlso zArgs(0) = "play" Then
            Play(zArgs(1), zArgs(2))
        Else
            m_twOut.WriteLine("Usage: Master.exe record FILE | Master.exe play FILE SLAVE")
            iExitCode = 1
        End If
        ' The queue's connection threads would keep the process running.
        Environment.Exit(iExitCode)
    End Sub

    Private Sub Record(ByVal sFile As String)
        modReceiver.SetLocalAddress(CmdMessaging.CmdMessaging.k_sAddress_Master)
        modReceiver.StartRecieveing()
        Dim tEnter As New Thread(Sub() Console.ReadLine())
        tEnter.IsBackground = True
        tEnter.Start()
        m_twOut.WriteLine("Recording to " & sFile & ". Press Enter to stop.")
        Using bw As New BinaryWriter(File.Create(sFile))
            Do While tEnter.IsAlive
                Dim cm As CCmdMsg = modReceiver.GetWaitingCmdMsg()
                If cm Is Nothing Then
                    Thread.Sleep(100)
                ElseIf cm.m_sCmd = "RecAct" Then
                    ' The buffer may run past the act, so the act is read and written again.
                    Dim act As New CActt(New BinaryReader(New MemoryStream(cm.m_buffer)))
                    act.WritToBw(bw)
                    bw.Flush()
                    m_twOut.WriteLine("recorded from " & cm.m_sFrom & ": " & act.p_sDescription)
                End If
            Loop
        End Using
        modReceiver.StopReceving()
    End Sub

    ''' <summary>
    ''' Acts that need no ack are only sent; a check state is compared with the state in its ack;
    ''' a dialog's opening is not sent.
    ''' Playback stops when the user aborts the script in the check error dialog.
    ''' </summary>
    Private Sub Play(ByVal sFile As String, ByVal sSlave As String)
        modReceiver.SetLocalAddress(CmdMessaging.CmdMessaging.k_sAddress_Master)
        modReceiver.StartRecieveing()
        Using fs As FileStream = File.OpenRead(sFile)
            Dim br As New BinaryReader(fs)
            Do While fs.Position < fs.Length
                Dim act As New CActt(br)
                If act.m_idAct = "OpenDlg" Then
                    ' Notes a dialog that the act before it opened; that act, played, opens it again.
                    m_twOut.WriteLine("not sent: " & act.p_sDescription)
                    Continue Do
                End If
                Dim ms As New MemoryStream
                act.WritToBw(New BinaryWriter(ms))
                Dim cm As New CCmdMsg(CmdMessaging.CmdMessaging.k_sAddress_Master, sSlave, "DoAct", "", ms.ToArray())
                m_twOut.WriteLine("play " & cm.m_id & ": " & act.p_sDescription)
                If act.m_bAckRequired Then
                    Dim bufferAck As Byte() = Nothing
                    m_twOut.WriteLine("ack " & cm.m_id & ": '" & CmdMessaging.CmdMessaging.SendCmdAndWaitForAck(cm, bufferAck) & "'")
                    If act.m_idAct = "CheckState" Then
                        Dim arg As New CActArg_CheckState(act.m_textArg, New BinaryReader(New MemoryStream(act.m_bufferArg)))
                        Dim cr As ECompareResult = CompareCheckState(arg, bufferAck)
                        ' Under Mono a closed dialog's window goes only when its thread next reads
                        ' its window messages, which this console loop otherwise never does.
                        System.Windows.Forms.Application.DoEvents()
                        m_twOut.WriteLine("check state '" & arg.p_sText0 & "': " & cr.ToString)
                        If cr = ECompareResult.Failed_Abort Then Exit Do
                    End If
                Else
                    CmdMessaging.CmdMessaging.SendCmdMsg(cm)
                End If
            Loop
        End Using
        modReceiver.StopReceving()
    End Sub

End Module
