' A form whose cancel button sets a Friend stop flag that callers can read; loading forces an
' immediate repaint.
Namespace test
Public Class WElementCreationProgress
    Inherits System.Windows.Forms.Form

    Friend m_bStopped As Boolean = False

    Private Sub c_btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_btnCancel.Click
        m_bStopped = True
    End Sub

    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        MyBase.OnLoad(e)
        Me.Refresh()
    End Sub


End Class
End Namespace
