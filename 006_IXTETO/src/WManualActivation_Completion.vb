' Completes a manual activation: the typed activation key is length-checked and saved to the
' registry, then the stored values are tested before the form closes.
Imports RegVerLib.modRegistry

Public Class WManualActivation_Completion

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Me.Close()
    End Sub

    Private Sub c_btnFinish_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_btnFinish.Click
        'Firstly validate activation key
        Dim sValidatedActivationKey As String = c_tbActivationKey.Text.Trim
        ' Uses the same 5 to 30 character bounds as the licence key check, so a 4-character key
        ' shows the message and is not saved.
        If sValidatedActivationKey.Length < 5 Or sValidatedActivationKey.Length > 30 Then
            MsgBox("Activation key is the wrong length.", , "Failed.")
        Else
            'Registery activation key.
            modClient_Friend.SaveActivationKeyToTheRegistry(sValidatedActivationKey)
        End If

        'TEST the values stored in the registry.
        If modClient_Friend.IsSeatActivated() Then
            ' The online activation path also sets this shared flag on success.
            p_bIsPaidfor = True
            MsgBox("Thankyou." & vbNewLine & vbNewLine & _
            "PLEASE NOTE. You must use the de-activation command on the tools menu to de-activate this seat if you want to move it to a different computer.", , "Activation succesful.")
            Me.Close()
        Else
            ' The form stays open so the user can correct the key and press Finish again.
            MsgBox("There was a problem with the activation code.", , "Activation failed.")
        End If
    End Sub 'End Finish Click

End Class
