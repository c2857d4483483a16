' Modal dialog shown while a remote function call has not answered, letting the user keep waiting,
' ask the server to cancel, or disconnect. A timer polls the reply queue shared with
' CConnection_ToServer_Socket and closes the dialog with OK as soon as anything is queued, leaving
' the caller to fetch it. The window registers its name with the macro manager on construction,
' unregisters on close, and hands the value from ReneteringMsqQue back to LeftMsqQue when closed.
Imports IXTETO.general
Imports IXTETO.UI_General
Imports IXTETO.Macro.Macro

Namespace Storage
   Friend Class WRemoteFunctionWarning : Implements IWinName
      ''' <summary>
      ''' Defaults to DisonnectableError, so closing the window by any means other than the timer
      ''' reports a disconnect.
      ''' </summary>
      Friend m_result As modGeneral.EDoOpenResult = modGeneral.EDoOpenResult.DisonnectableError
      Dim m_tcqReceiver As CThreadCmdQue
      Dim m_idReplyWaitingFor As Integer = 0

      Protected Overrides Sub OnClosing(ByVal e As System.ComponentModel.CancelEventArgs)
         MyBase.OnClosing(e)
         TearDown_ControlTree(Me)
      End Sub


#Region "Implement Window Naming"
      Private m_sWinName As String = Nothing

      Sub ClearWinName() Implements IWinName.ClearWinName
         g_MacroManager.UnRegisterWindow(m_sWinName)
         Label1.ClearWinName()
         c_btnCancel.ClearWinName()
         c_btnDisconnect.ClearWinName()
      End Sub

      Sub SetWinName(ByVal sWinName As String) Implements IWinName.SetWinName
         m_sWinName = sWinName
         g_MacroManager.RegisterWindow(Me, sWinName)
         Label1.SetWinName(sWinName & ".Label1")
         c_btnCancel.SetWinName(sWinName & ".c_btnCancel")
         c_btnDisconnect.SetWinName(sWinName & ".c_btnDisconnect")
      End Sub
#End Region

      Sub New()
         MyBase.New()


         InitializeComponent()
         SetWinName("SessionWarning")
         g_MacroManager.DialogOpended("SessionWarning", Me)

      End Sub

      Protected Overrides Sub OnClosed(ByVal e As EventArgs)
         MyBase.OnClosed(e)
         c_timer.Stop()
         g_MacroManager.DialogClosed(m_sWinName)
         ClearWinName()
         m_cts.LeftMsqQue(m_isl)
      End Sub

      Sub New(ByVal tcqReceiver As CThreadCmdQue, ByVal cts As CConnection_ToServer_Socket, ByVal idReplyWaitingFor As Integer)
         Me.New()
         m_tcqReceiver = tcqReceiver
         c_timer.Interval = 10
         c_timer.Start()
         m_cts = cts
         m_isl = cts.ReneteringMsqQue
         m_idReplyWaitingFor = idReplyWaitingFor
      End Sub

      ''' <summary>
      ''' The dialog stays open after cancelling; it closes when a reply reaches the queue, which
      ''' the caller then maps by command name.
      ''' </summary>
      Private Sub c_btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_btnCancel.Click
         'Post canceled to sessioncommandhandler
         m_cts.SendCmd("CancelFunction", New CInfo_CancelFucncitonCall(m_idReplyWaitingFor))
      End Sub
      Dim m_bTickInhibited As Boolean = False
      ''' <summary>
      ''' The flag stops a tick from re-entering while Close runs; once a close starts it is never
      ''' cleared, so the result is set only once.
      ''' </summary>
      Private Sub c_timer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_timer.Tick
         If Not m_bTickInhibited Then
            m_bTickInhibited = True
            If (m_tcqReceiver.p_iCount > 0) Then
               m_result = modGeneral.EDoOpenResult.OK
               Me.Close()
            Else
               m_bTickInhibited = False
            End If
         End If
      End Sub

      Private Sub c_btnDisconnect_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_btnDisconnect.Click
         m_result = modGeneral.EDoOpenResult.DisonnectableError
         Me.Close()
      End Sub

      Dim m_cts As CConnection_ToServer_Socket
      Dim m_isl As Integer = 0

   End Class
End Namespace
