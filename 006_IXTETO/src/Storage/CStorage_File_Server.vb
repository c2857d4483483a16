' Server-side file storage whose waiting open retries until the file opens, the connection drops
' or the current reply is cancelled. A mutex guards the pair of reply ids that
' SetCancellableReplyId, CancelReplyId and IsCancelled share between threads.
Imports IXTETO.general.modGeneral
Imports IXTETO.Element
Imports System.Threading
Imports System.IO
Namespace Storage
Friend Class CStorage_File_Server
    Inherits CStorage_File


    ''' <summary>
    ''' The start values differ, so nothing counts as cancelled until CancelReplyId is called.
    ''' </summary>
    Dim m_idReply As Integer = -1
    Dim m_idReplyCancelled As Integer = -2

    Dim m_mutextReply As New System.Threading.Mutex(False)
    Dim m_Connection As IConnection
    Public Overrides ReadOnly Property p_Volume() As EVolume
        Get
            Return EVolume.Quiet
        End Get
    End Property
    Public Sub SetCancellableReplyId(ByVal idReply As Integer)
        m_mutextReply.WaitOne()
        m_idReply = idReply
        m_mutextReply.ReleaseMutex()
    End Sub

    Public Sub CancelReplyId(ByVal idReply As Integer)
        m_mutextReply.WaitOne()
        m_idReplyCancelled = idReply
        m_mutextReply.ReleaseMutex()
    End Sub


    Public Function IsCancelled() As Boolean
        Dim bCancelled As Boolean = False
        m_mutextReply.WaitOne()
        ' Example: after SetCancellableReplyId(7), CancelReplyId(7) makes this True while
        ' CancelReplyId(8) does not; cancelling Integer.MaxValue cancels any reply.
        bCancelled = m_idReplyCancelled = m_idReply Or m_idReplyCancelled = Integer.MaxValue
        m_mutextReply.ReleaseMutex()
        Return bCancelled
    End Function
    Public Sub New(ByVal envContext As calc.IEnv, ByVal sPath As String, ByVal sDataBaseName As String, ByVal Connection As IConnection)

        MyBase.New(sPath, sDataBaseName, envContext)
        m_Connection = Connection
    End Sub


    Friend Overrides Function WaitOpen(ByVal sFile As String, ByVal mode As FileMode, ByVal access As FileAccess, ByVal share As FileShare, ByRef fsRet As FileStream) As EDoOpenResult
        Dim rslt As EDoOpenResult = EDoOpenResult.OK
        Do
            rslt = MyOpenFile(sFile, mode, access, share, fsRet)
            Select Case rslt
                Case EDoOpenResult.OK
                    Exit Do

                Case EDoOpenResult.Failed
                    ' Waits 500 ms after each failed attempt, then stops with Failed if the
                    ' connection dropped. On cancellation the reply id goes back to -1, so the
                    ' same cancelled id no longer matches.
                    System.Threading.Thread.Sleep(500)
                    If m_Connection.p_bIsConnected Then

                        If IsCancelled() Then
                            SetCancellableReplyId(-1)

                            Return EDoOpenResult.CancelledByUser
                        End If
                    Else
                        Return EDoOpenResult.Failed
                    End If

                ' Cancellation and disconnectable errors from a single attempt end the wait as
                ' plain Failed.
                Case EDoOpenResult.CancelledByUser
                    rslt = EDoOpenResult.Failed
                    Exit Do

                Case EDoOpenResult.DisonnectableError
                    rslt = EDoOpenResult.Failed
                    Exit Do
            End Select
        Loop
        Return rslt
    End Function


End Class
End Namespace
