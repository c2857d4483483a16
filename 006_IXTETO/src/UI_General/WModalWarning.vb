' A modal wait dialog that keeps retrying MyOpenFile for one file number on a 10 ms timer while
' the user can only cancel. The file-taking constructor stores the open parameters and starts the
' timer. Each tick makes one attempt and closes the dialog on OK or DisonnectableError, or leaves
' it open to try again. The caller reads m_result after the dialog closes. Opening registers the
' window as "SessionWarning" and reports the dialog as "ModalWarning" to g_MacroManager, and
' OnClosed undoes both.
Option Strict Off
Option Explicit On 
Imports IXTETO.general
Imports IXTETO.Macro

Namespace UI_General
Partial Public Class WModalWarning
    Implements IWinName
    ''' <summary>
    ''' Closing by any route other than Cancel leaves the last MyOpenFile result here, or this
    ''' default if no attempt has run yet.
    ''' </summary>
    Friend m_result As EDoOpenResult = EDoOpenResult.DisonnectableError
#Region "both"
    Protected Overrides Sub OnClosing(ByVal e As System.ComponentModel.CancelEventArgs)
        MyBase.OnClosing(e)
        TearDown_ControlTree(Me)
    End Sub
#End Region

#Region "File"
    ''' <summary>
    ''' Stays -1 when only the parameterless constructor is used, and that path does not start the
    ''' timer.
    ''' </summary>
    Private m_iFile As Integer = -1
    Private m_mode As OpenMode
    Private m_access As OpenAccess
    Private m_share As OpenShare
    Private m_sFile As String = ""
#End Region

    Private m_sWinName As String = Nothing
    Protected Overrides Sub OnClosed(ByVal e As System.EventArgs)
        MyBase.OnClosed(e)
        ' Stops the timer first so that no further open attempt fires on a form that is already
        ' closed.
        c_timer.Stop()
        g_MacroManager.DialogClosed("ModalWarning")
        ClearWinName()
    End Sub
    Public Sub ClearWinName() Implements IWinName.ClearWinName
        g_MacroManager.UnRegisterWindow(m_sWinName)
        Label1.ClearWinName()
        c_btnCancel.ClearWinName()
    End Sub

    Public Sub SetWinName(ByVal sWinName As String) Implements IWinName.SetWinName
        m_sWinName = sWinName
        g_MacroManager.RegisterWindow(Me, sWinName)
        Label1.SetWinName(sWinName & ".Label1")
        c_btnCancel.SetWinName(sWinName & ".c_btnCancel")

    End Sub
    Public Sub New()
        MyBase.New()
        InitializeComponent()
        SetWinName("SessionWarning")
        g_MacroManager.DialogOpended("ModalWarning", Me)
    End Sub

    Public Sub New(ByVal iFile As Integer, ByVal sFile As String, ByVal mode As OpenMode, ByVal access As OpenAccess, ByVal share As OpenShare)
        ' Runs the parameterless constructor first, so window registration and the dialog-opened
        ' report happen before the timer starts.
        Me.New()
        m_iFile = iFile
        m_sFile = sFile
        m_mode = mode
        m_access = access
        m_share = share
        c_timer.Interval = 10
        c_timer.Start()
    End Sub

    Private Sub c_btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_btnCancel.Click
        m_result = EDoOpenResult.CancelledByUser
        Close()
    End Sub

    Private m_bTickInhibited As Boolean = False
    Private Sub c_timer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_timer.Tick
        ' Set while an attempt is running, so a tick raised during MyOpenFile (for example while
        ' it pumps messages) cannot start a second, overlapping open.
        If m_bTickInhibited Then Return
        m_bTickInhibited = True
        m_result = MyOpenFile(m_sFile, m_iFile, m_mode, m_access, m_share)
        If m_result = EDoOpenResult.OK Or m_result = EDoOpenResult.DisonnectableError Then
            Close()
        Else
            ' Any other result, such as a retryable failure, re-arms the guard so the next tick 10
            ' ms later tries again.
            m_bTickInhibited = False
        End If
    End Sub
End Class
End Namespace
