' Keeps an in-memory list of logged comments and passes each one to listeners through a background
' worker. Log stores the comment under a mutex and posts a CommentLogged command to a command
' queue. The worker started in the constructor takes commands off that queue and reports each one
' through ReportProgress, so Event_CommentAdded is raised from the ProgressChanged handler and not
' inside Log. GetComments and ClearLog share the list and its mutex with Log.
Imports System.Threading
Imports IXTETO.Storage

Public Class CLogTarget_Thread
    Inherits general.CLogTarget

    Private m_zComments As New Collection
    Private m_mutexComments As New Mutex
    Private m_tcgLog As New CThreadCmdQue
    Private WithEvents m_BackgroundWorker As New System.ComponentModel.BackgroundWorker

    ''' <summary>
    ''' Copies the strings into a new Collection while holding the mutex, so callers can enumerate
    ''' the result while other threads call Log or ClearLog.
    ''' </summary>
    Friend Function GetComments() As Collection
        Dim sComment As String
        Dim zcolReturn As New Collection

        m_mutexComments.WaitOne()
        For Each sComment In m_zComments
            zcolReturn.Add(sComment)
        Next
        m_mutexComments.ReleaseMutex()

        Return zcolReturn
    End Function

    ''' <summary>
    ''' BackgroundWorker raises this through the synchronization context captured when
    ''' RunWorkerAsync ran, so on a UI thread the Event_CommentAdded listeners run on that thread.
    ''' </summary>
    Private Sub m_BackgroundWorker_ProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles m_BackgroundWorker.ProgressChanged
        OnCommentAdded(e.UserState.ToString)
    End Sub

    Public Overrides Sub StopLogging()
        MyBase.StopLogging()

        Me.m_tcgLog.Close(CThreadCmdQue.EClearNow.No)
    End Sub

    Public Sub New()
        Me.m_BackgroundWorker.WorkerReportsProgress = True
        Me.m_BackgroundWorker.RunWorkerAsync()
    End Sub

    Private Sub m_BackgroundWorker_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles m_BackgroundWorker.DoWork
        Dim tcCmd As CThreadCmd

        While (True)
            ' Blocks on the queue. Any command other than CommentLogged ends the loop and the
            ' worker; after that, Log still stores comments but no event is raised for them.
            tcCmd = m_tcgLog.WaitForCmd(-1)
            Select Case tcCmd.m_ThreadCmd
                Case EThreadCmd.CommentLogged
                    m_BackgroundWorker.ReportProgress(0, tcCmd.m_subCmdArgs)
                Case Else
                    Exit While
            End Select
        End While
    End Sub

    Public Sub ClearLog()
        Me.m_mutexComments.WaitOne()
        ' Swaps in a fresh Collection rather than emptying the old one. Event_ListCleared is
        ' raised on the calling thread after the mutex is released.
        Me.m_zComments = New Collection
        Me.m_mutexComments.ReleaseMutex()
        OnListCleared()
    End Sub

    Public Event Event_CommentAdded As general.EventType_ObjReturn
    Protected Overridable Sub OnCommentAdded(ByVal sComment As String)
        RaiseEvent Event_CommentAdded(Me, New general.CEventArgs_ObjReturn(sComment))
    End Sub

    Public Event Event_ListCleared As general.EventType_NoArgs
    Protected Overridable Sub OnListCleared()
        RaiseEvent Event_ListCleared(Me, New EventArgs)
    End Sub

    ''' <summary>
    ''' Prefixes the comment in place with the day, abbreviated month name and time. hh gives a
    ''' 12-hour hour with no AM/PM marker.
    ''' </summary>
    Public Overrides Sub QualifyComemnt(ByRef sComment As String)
        ' Overrides so that we can update the comment test in itself - which is necesary if we want to be 
        ' able to log information in a manner suitable for TestScript Exe. (and other front ends that may
        ' develop in the future.
        sComment = Format(Date.Now, "dd/MMM hh:mm:ss") & " - " & sComment
    End Sub

    Public Overrides Sub Log(ByVal sComment As String)
        Me.m_mutexComments.WaitOne()
        ' The comment is stored before it is posted, so GetComments can return it before
        ' Event_CommentAdded has fired for it.
        Me.m_zComments.Add(sComment)
        Me.m_mutexComments.ReleaseMutex()

        Me.m_tcgLog.Post(New CThreadCmd(EThreadCmd.CommentLogged, sComment))
    End Sub

    Public Overrides Function StartLogging(ByRef sError As String) As Boolean
        ClearLog()
        Return True
    End Function

End Class
