''' <summary>
''' Shows an activation request code for manual seat activation, then hands off to a completion
''' dialog and closes with OK only once IsSeatActivated reports success, otherwise reappearing for
''' another try.
''' </summary>
Public Class UnA_WManualActivationDlg
    Private m_sLicenceKey As String = ""
    ''' <summary>
    ''' Call before showing the dialog so the request code box is filled.
    ''' </summary>
    Public Sub Setup(ByVal sArk As String, ByVal sLicenceKey As String)
        Me.c_tbActvationRequestCode.Text = sArk
        Me.m_sLicenceKey = sLicenceKey
    End Sub


    Private Sub c_btnSubmit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_btnSubmit.Click
        ' Hidden, not closed, so it can be shown again if activation fails.
        Me.Hide()
        Dim fEnterActivation As New WManualActivation_Completion
        fEnterActivation.ShowDialog(Me.ParentForm)

        If IsSeatActivated() Then
            Me.DialogResult = System.Windows.Forms.DialogResult.OK
            Me.Close()
        Else
            Me.Show()
        End If
    End Sub

    Private Sub c_btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_btnClose.Click
        Me.Close()
    End Sub

    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        MyBase.OnLoad(e)
    End Sub

    Private Sub LinkLabel1_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabel1.LinkClicked
        Try
            ' Any failure to start the browser is swallowed, leaving the dialog open.
            System.Diagnostics.Process.Start("http://www.Brabevik.com/Activate")
        Catch ex As Exception
        End Try
    End Sub
End Class
