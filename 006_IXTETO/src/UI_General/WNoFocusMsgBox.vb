Namespace UI_General
''' <summary>
''' Plain message form with a centred label above a single OK button.
''' </summary>
Public Class WNoFocusMsgBox
    Inherits System.Windows.Forms.Form

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    Private Sub c_lblMsg_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_lblMsg.Click

    End Sub

End Class
End Namespace
