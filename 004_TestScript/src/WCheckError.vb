''' <summary>
''' Shows one or two check-state trees with a message, and stores the button the user pressed in
''' m_CheckStateErrorResult before closing. The caller calls SetCheckStates before showing the
''' dialog and reads the field after it closes. Each button handler writes one result value and then
''' closes the form.
''' </summary>
Public Class WCheckError
    ''' <summary>
    ''' The default holds if the form closes without a button click, such as through the title bar.
    ''' </summary>
    Friend m_CheckStateErrorResult As ECheckStateErrorResult = ECheckStateErrorResult.AbortCheck_AbortScript
    ''' <summary>
    ''' iLeftPos and iRightPos are zero-based node positions counted in depth-first order, and a
    ''' negative value highlights no node.
    ''' </summary>
    Friend Sub SetCheckStates(ByVal csLeft As CCheckState, ByVal iLeftPos As Integer, ByVal csRight As CCheckState, ByVal iRightPos As Integer, ByVal sMsg As String)
        c_CheckState1.SetCheckState(csLeft, iLeftPos)
        If Not csRight Is Nothing Then
            c_CheckState2.SetCheckState(csRight, iRightPos)
        Else
            ' With no right-hand state, the dialog becomes a notice. Pressing OK still reports
            ' AbortCheck_SaveScriptAndContinue.
            c_btnYes.Text = "OK"
            c_tbnNo.Visible = False
            c_btnAbort.Visible = False
        End If
        ' The message is set on both paths, after the trees are filled.
        c_lbMsg.Text = sMsg
    End Sub


    Private Sub c_btnYes_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_btnYes.Click
        m_CheckStateErrorResult = ECheckStateErrorResult.AbortCheck_SaveScriptAndContinue
        Me.Close()
    End Sub

    Private Sub c_tbnNo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_tbnNo.Click
        m_CheckStateErrorResult = ECheckStateErrorResult.AbortCheck_ContinueWithScript
        Me.Close()
    End Sub

    Private Sub c_btnAbort_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_btnAbort.Click
        m_CheckStateErrorResult = ECheckStateErrorResult.AbortCheck_AbortScript
        Me.Close()
    End Sub

    Private Sub c_btnAccept_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_btnAccept.Click
        m_CheckStateErrorResult = ECheckStateErrorResult.AccceptDifference
        Me.Close()
    End Sub

    Private Sub c_btnAccept_1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_btnAccept_1.Click
        m_CheckStateErrorResult = ECheckStateErrorResult.AccceptDifference_1
        Me.Close()
    End Sub

    Private Sub c_btnAccept_2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_btnAccept_2.Click
        m_CheckStateErrorResult = ECheckStateErrorResult.AccceptDifference_2
        Me.Close()
    End Sub
End Class


Public Enum ECheckStateErrorResult
    AbortCheck_AbortScript
    AbortCheck_ContinueWithScript
    AbortCheck_SaveScriptAndContinue
    AccceptDifference
    AccceptDifference_1
    AccceptDifference_2
    AccceptDifference_3
End Enum
