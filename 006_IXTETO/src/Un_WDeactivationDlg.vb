' Deactivates this computer's licence. The OK handler builds a deactivation code and takes the
' licence key from the registry or from the user. It then sends both to the activation web service
' through SafeDeactivationWebCall. On success the stored activation key is cleared and the dialog
' closes with OK; on failure the service's comment is shown. When the server can't be reached it
' offers DeactivateManually, which Button1 also reaches directly, and that path passes
' Un_WManualDeactivationDlg's OK result on as this dialog's result.
Partial Friend Class Un_WDeactivationDlg

    Private Sub OK_Button_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles OK_Button.Click

        Me.Cursor = Cursors.WaitCursor
        ' The code is built before the key is looked up, so the wait cursor covers only this step.
        Dim sDeactivationCode As String = Act_Shared.mod_Act_Shared.MakeDeactivationCode() 'new way is to obscure the code.
        Me.Cursor = Cursors.Default

        Dim sLicenceKey As String = GetLicenceKeyFromTheRegistry()

        ' A stored key is used as it is; only when the registry has none is the user prompted, and
        ' a cancelled prompt leaves the key empty.
        If Not sLicenceKey = "" Then
        Else
            Dim askLicenceKey As New Un_WAskForLicenceKey
            askLicenceKey.ShowDialog(Me.ParentForm)
            If askLicenceKey.DialogResult = Windows.Forms.DialogResult.OK Then
                sLicenceKey = askLicenceKey.p_sLicenceKey
            End If
        End If

        If sLicenceKey = "" Then
            MsgBox("Please enter the licence key used to activate this computer.", MsgBoxStyle.OkOnly, "Need valid licence key.")
        Else
            ' Keys under five characters are rejected and blanked, which skips the web call below.
            If sLicenceKey.Length < 5 Or sLicenceKey.Length < 5 Then
                MsgBox("Licence key is wrong length.", MsgBoxStyle.OkOnly, "Need valid licence key.")
                sLicenceKey = ""
            End If
        End If

        Dim result As Act_Shared.CDeactivationResult = Nothing
        If Not sLicenceKey = "" Then

            If Not _
            MsgBox("Brabevik will now contact the activation service over the web.", MsgBoxStyle.OkCancel, "Notification") = MsgBoxResult.Cancel Then

                ' The result is never Nothing here, because SafeDeactivationWebCall returns a new
                ' object on every path.
                result = SafeDeactivationWebCall(sLicenceKey, sDeactivationCode)

                Select Case result.m_DeActivationResult
                    Case Act_Shared.EDeActivationResult.DeActivated 'success
                        MsgBox("Deactivation was successful.", MsgBoxStyle.OkOnly, "Success.")
                        Me.DialogResult = Windows.Forms.DialogResult.OK
                        ' The stored activation key is cleared only after a confirmed
                        ' deactivation.
                        SaveActivationKeyToTheRegistry("")
                        Me.Close()
                    Case Act_Shared.EDeActivationResult.DeActivationFailed, Act_Shared.EDeActivationResult.None
                        ' An empty comment gets a default text before the date hint is appended.
                        If result.m_sComment = "" Then result.m_sComment = "Could not deactivate."
                        result.m_sComment += " Deactivation may fail if the date is set wrongly on you computer."
                        MsgBox(result.m_sComment, MsgBoxStyle.OkOnly, "Deactivation failed.")
                    Case Act_Shared.EDeActivationResult.ServerNotFound
                        Dim v As MsgBoxResult = MsgBox("Could not connect to the activation server." & vbCrLf & "Do you want to deactivate manually?", MsgBoxStyle.YesNo, "Failed.")
                        If (v = MsgBoxResult.Yes) Then
                            Me.DeactivateManually()
                        End If
                End Select
            End If
        End If

    End Sub

    Sub DeactivateManually()
        Me.Cursor = Cursors.WaitCursor

        Dim d As New Un_WManualDeactivationDlg
        d.SetDeactivationCode(Act_Shared.mod_Act_Shared.MakeDeactivationCode())

        'since they're doing this manually they're assumably deactivating this machine so remove the key.
        modClient_Friend.SaveActivationKeyToTheRegistry("")
        Me.Cursor = Cursors.Default
        ' The key was cleared before this dialog is shown, so it stays cleared even if the user
        ' leaves the manual dialog without OK.
        If d.ShowDialog(Me.ParentForm) = Windows.Forms.DialogResult.OK Then
            Me.DialogResult = Windows.Forms.DialogResult.OK
            Me.Close()
        End If

    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub


    Private Function SafeDeactivationWebCall(ByVal sLicenceKey As String, ByVal sDeactivationCode As String) As Act_Shared.CDeactivationResult
        Me.Cursor = Cursors.WaitCursor
        Dim proxy As New com.torritia.www.Service
        Dim sErrorCode As String = ""
        Try
            ' Any exception from the call is treated like an empty reply.
            sErrorCode = proxy.DeActivate(sLicenceKey, sDeactivationCode)
        Catch ex As System.Exception
            sErrorCode = ""
        End Try
        Me.Cursor = Cursors.Default

        ' An empty reply becomes a ServerNotFound result; any other reply is handed to the
        ' one-argument constructor.
        If Not sErrorCode = "" Then
            Return New Act_Shared.CDeactivationResult(sErrorCode)
        Else
            Return New Act_Shared.CDeactivationResult("Unable to contact activation server", Act_Shared.EDeActivationResult.ServerNotFound)
        End If

    End Function

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        ' Goes straight to manual deactivation without contacting the service.
        DeactivateManually()
    End Sub

End Class
