Namespace general

    ''' <summary>
    ''' A small modal window that shows what is being waited for, with a Cancel button. The work
    ''' ends it through Finished; Cancel ends it with CanelledByUser.
    ''' </summary>
    Friend Class WCancellable
        Inherits Form

        Friend m_result As ECancelableResult = ECancelableResult.CanelledByUser
        Private m_bFinished As Boolean = False
        Private c_lblMessage As New Label
        Private WithEvents c_btnCancel As New Button

        Public Sub New(ByVal sMessage As String)
            MyBase.New()
            Text = ""
            FormBorderStyle = FormBorderStyle.FixedDialog
            StartPosition = FormStartPosition.CenterParent
            ControlBox = False
            ShowInTaskbar = False
            ClientSize = New Size(400, 80)
            c_lblMessage.Text = sMessage
            c_lblMessage.SetBounds(10, 10, 380, 30)
            c_lblMessage.Anchor = AnchorStyles.Left Or AnchorStyles.Right Or AnchorStyles.Top
            c_btnCancel.Text = "Cancel"
            c_btnCancel.SetBounds(310, 45, 80, 25)
            c_btnCancel.Anchor = AnchorStyles.Right Or AnchorStyles.Bottom
            Controls.Add(c_lblMessage)
            Controls.Add(c_btnCancel)
            CancelButton = c_btnCancel
        End Sub

        ''' <summary>
        ''' May come from another thread, and before the window is shown.
        ''' </summary>
        Friend Sub Finished(ByVal result As ECancelableResult)
            If InvokeRequired Then
                BeginInvoke(New Action(Of ECancelableResult)(AddressOf Finished), result)
                Return
            End If
            If m_bFinished Then Return
            m_bFinished = True
            m_result = result
            If Visible Then Close()
        End Sub

        Protected Overrides Sub OnShown(ByVal e As System.EventArgs)
            MyBase.OnShown(e)
            If m_bFinished Then Close()
        End Sub

        Private Sub c_btnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_btnCancel.Click
            Finished(ECancelableResult.CanelledByUser)
        End Sub
    End Class

End Namespace
