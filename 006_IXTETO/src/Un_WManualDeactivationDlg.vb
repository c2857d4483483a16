' Shows a deactivation code supplied by the caller in a text box and offers a link that opens a
' web page in the default browser; the close button reports Cancel, and a failed browser launch is
' ignored.
Partial Friend Class Un_WManualDeactivationDlg

    Sub New()
        InitializeComponent()
    End Sub

    Friend Sub SetDeactivationCode(ByVal sDeactivationCode As String)
        c_tbDeactivationCode.Text = sDeactivationCode
    End Sub

    Private Sub c_btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_btnClose.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub LinkLabel1_LinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabel1.LinkClicked
        Try
            Process.Start("http://www.productsite.example/deactivate/index.html")
        Catch ex As Exception
        End Try
    End Sub

End Class
