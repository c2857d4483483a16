' Passes commands between threads through a mutex-guarded FIFO queue and a manual-reset event that
' stays signalled while commands wait, so WaitForCmd blocks until Post adds one or the timeout
' passes. A QueueClosing command, posted directly or through Close, shuts the queue to later
' posts. Once it is the only item left, Fetch returns a new QueueClosing each time without
' removing it, so every later wait ends at once.
Namespace Storage


Friend Class CThreadCmd


    Friend m_ThreadCmd As EThreadCmd = EThreadCmd.None
    Friend m_subCmdArgs As Object

    Sub New(ByVal ThreadCmd As EThreadCmd)
        m_ThreadCmd = ThreadCmd
    End Sub

    Sub New(ByVal ThreadCmd As EThreadCmd, ByVal subCmdArgs As Object)
        m_ThreadCmd = ThreadCmd
        m_subCmdArgs = subCmdArgs
    End Sub

End Class

Friend Class CThreadCmdQue


    Private m_Waiter As New System.Threading.ManualResetEvent(False)

    Private m_mutex As New System.Threading.Mutex(False)
    Private m_que As New Queue
    Private m_bClosed As Boolean = False

    Public ReadOnly Property p_iCount() As Integer

        Get
            Dim iCount As Integer = 0
            m_mutex.WaitOne()
            iCount = m_que.Count
            m_mutex.ReleaseMutex()

            Return iCount

        End Get

    End Property

    Public Sub Post(ByVal ThreadCmd As CThreadCmd)

        m_mutex.WaitOne()

        If m_bClosed = False Then

            If ThreadCmd.m_ThreadCmd = EThreadCmd.QueueClosing Then
                m_bClosed = True
            End If

            m_que.Enqueue(ThreadCmd)

            ' The event is set only when the queue goes from empty to one item; with more items it
            ' is already set, since Fetch resets it only when it empties the queue.
            If m_que.Count = 1 Then
                m_Waiter.Set()
            End If


            ThreadCmd = Nothing

        End If

        m_mutex.ReleaseMutex()

    End Sub


    Friend Function Fetch() As CThreadCmd

        m_mutex.WaitOne()

        If m_bClosed = True And m_que.Count = 1 Then

            Fetch = New CThreadCmd(EThreadCmd.QueueClosing)

        Else

            Dim bWasOpen As Boolean = m_que.Count > 0

            ' An empty queue leaves the result Nothing, as when another thread fetched between the
            ' wait and this call.
            If m_que.Count > 0 Then
                Fetch = m_que.Dequeue()
            End If

            If (bWasOpen = True) And (m_que.Count = 0) Then
                m_Waiter.Reset()
            End If

        End If

        m_mutex.ReleaseMutex()

    End Function

    Public Function WaitForCmd(Optional ByVal milisecondsWait As Integer = -1) As CThreadCmd

        ' A timeout returns Nothing; the default -1 waits indefinitely.
        If m_Waiter.WaitOne(milisecondsWait, False) = True Then

            Return Fetch()
        End If

    End Function


    Public Sub Clear()


        m_mutex.WaitOne()

        Dim bWasOpen As Boolean = m_que.Count > 0

        m_que.Clear()

        If bWasOpen Then

            m_Waiter.Reset()

        End If

        m_mutex.ReleaseMutex()

    End Sub

    Enum EClearNow

        Yes
        No

    End Enum

    Public Sub Close(ByVal ClearNow As EClearNow)

        ' A Mutex is re-entrant for its owning thread, so Clear and Post can take it again here,
        ' and holding it makes clearing and closing one step.
        m_mutex.WaitOne()

        If ClearNow = EClearNow.Yes Then

            Clear()

        End If

        Post(New CThreadCmd(EThreadCmd.QueueClosing))


        m_mutex.ReleaseMutex()

    End Sub

End Class

End Namespace
