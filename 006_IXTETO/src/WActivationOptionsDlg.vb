' Modal dialog that offers activation choices while the evaluation period runs. The caller sets it
' up through AllowQuit and SetDaysTogo before showing it, then reads m_bQuit afterwards. Only the
' Exit button sets that flag, which lets the caller tell Exit apart from Continue. Both activation
' buttons hide this dialog and run a child dialog modally. They then close this dialog if the seat
' is activated, or show it again so the user can pick another option.
Imports IXTETO.GenericUI.[Global]
Public Class WActivationOptionsDlg

    Friend m_bQuit As Boolean = False
  
    ''' <summary>
    ''' Exit is enabled only for EAllowQuit_Act.Yes, so every other value blocks quitting from here.
    ''' </summary>
    Sub AllowQuit(ByVal AllowQuit As EAllowQuit_Act)
        Me.c_btnExit.Enabled = (AllowQuit = EAllowQuit_Act.Yes)
    End Sub

    ''' <summary>
    ''' Zero or a negative count shows the finished message rather than a count that is not
    ''' positive.
    ''' </summary>
    Sub SetDaysTogo(ByVal iEvaluationDaysTogo As Integer)

        If iEvaluationDaysTogo <= 0 Then
            Me.c_lbDaysTogo.Text = "Evalutaion period finished. Readonly available."
        Else
            Me.c_lbDaysTogo.Text = "Days to go in evaluation period = " & iEvaluationDaysTogo.ToString
        End If

    End Sub

    Private Sub c_btnActivateNow_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_btnActivateNow.Click
        ' Hiding first leaves only the child dialog visible, and the activation check afterwards
        ' decides whether this dialog comes back.
        Me.Hide()
        Dim dlg As New UnA_WActivationDlg
        dlg.ShowDialog(Me.ParentForm)

        If (IsSeatActivated()) Then
            Me.Close()
        Else
            Me.Show()
        End If

    End Sub

    Private Sub c_btnContinue_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_btnContinue.Click
        Me.Close()
    End Sub


    Private Sub c_btnExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_btnExit.Click
        m_bQuit = True
        Me.Close()
    End Sub

    Private Sub c_btnCompleteManualActivation_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_btnCompleteManualActivation.Click

        Me.Hide()
        Dim dlg As New WManualActivation_Completion
        dlg.ShowDialog(Me.ParentForm)
        If (IsSeatActivated()) Then
            Me.Close()
        Else
            Me.Show()
        End If

    End Sub

    Private Sub c_btnOpenSite_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_btnOpenSite.Click
        Try
            ' Any failure to start the browser is swallowed, so the dialog stays open and usable.
            System.Diagnostics.Process.Start("http://www.brabevik.com")
        Catch ex As Exception
        End Try
    End Sub

    Private Sub WActivationOptionsDlg_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
 
    End Sub

    Private Sub TransImage2_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TransImage2.Load

    End Sub
End Class
