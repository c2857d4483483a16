''' <summary>
''' Shows a deactivation code in a text box so the user can pass it on by hand, with a link that
''' opens a web page in the default browser. SetDeactivationCode fills the box before the dialog is
''' shown, and Close returns Cancel.
''' </summary>
Friend Class Un_WManualDeactivationDlg
    Public Sub New()
        MyBase.New()
        InitializeComponent()


    End Sub

    Friend Sub SetDeactivationCode(ByVal sDeactivationCode As String)
        c_tbDeactivationCode.Text = sDeactivationCode
    End Sub

    Private Sub c_btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_btnClose.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub LinkLabel1_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs) Handles LinkLabel1.LinkClicked
        System.Diagnostics.Process.Start("http://www.brabevik.com/deactivate/index.html")
    End Sub
End Class
