' Dialog for editing a clip value and its text, kept directly in two text boxes and read or set
' through p_sClip (the URL box) and p_sText. OK and Cancel set DialogResult and call Close.
' OnClosing then checks the result: on OK with either box empty, it asks the user to keep editing
' or to give up.
Imports System.ComponentModel

Namespace Clip
Friend Class WClipProperties

    Private Sub WClipProperties_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load


    End Sub

    Public Property p_sClip() As String
        Get
            Return c_tbURL.Text
        End Get
        Set(ByVal Value As String)
            c_tbURL.Text = Value
        End Set

    End Property
    Public Property p_sText() As String
        Get
            Return c_tbText.Text
        End Get
        Set(ByVal Value As String)
            c_tbText.Text = Value
        End Set

    End Property


    ' Override the OnClosing method.
    Protected Overrides Sub OnClosing(ByVal e As System.ComponentModel.CancelEventArgs)
        MyBase.OnClosing(e)
        If DialogResult = Windows.Forms.DialogResult.OK Then
            If c_tbText.Text = "" Or c_tbURL.Text = "" Then
                ' Answering OK cancels the close so the user can keep editing. Answering Cancel
                ' lets the dialog close, but changes its result to Cancel.
                If MsgBox("You must supply a clip value and Text.", MsgBoxStyle.OkCancel, "Error") = MsgBoxResult.Ok Then
                    e.Cancel = True
                Else
                    DialogResult = Windows.Forms.DialogResult.Cancel
                End If
            End If
        End If
    End Sub

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()

    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub
    Protected Overrides Sub OnActivated(ByVal e As System.EventArgs)

        MyBase.OnActivated(e)
        ' Runs on every activation, not only the first showing, so focus returns to the text box.
        IXTETO.modRtf.modFocus.FocusOn(Me.c_tbText)


    End Sub


End Class
End Namespace
