''' <summary>
''' Modal dialog that reports OK or Cancel through DialogResult and exposes the typed licence key.
''' </summary>
Public Class Un_WAskForLicenceKey
    Private Sub c_btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_btnOK.Click
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub c_btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_btnCancel.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Public ReadOnly Property p_sLicenceKey() As String
        Get
            ' Only outer whitespace is removed; inner spaces and dashes are kept.
            Return Me.c_tbLicenceKey.Text.Trim
        End Get
    End Property
End Class
