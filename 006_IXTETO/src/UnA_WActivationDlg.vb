Imports RegVerLib.modRegistry
Imports IXTETO.Act_Shared
Imports IXTETO.com.torritia

Public Class UnA_WActivationDlg

    ''' <summary>
    ''' Any exception from the web service is swallowed and reported as ServerNotFound, so the
    ''' caller offers manual activation whatever the cause.
    ''' </summary>
    Private Function SafeActivate(ByVal sLicenceKey As String, ByVal sArk As String, ByVal sComment As String) As CActivationResult
        Dim hService As New com.torritia.www.Service
        Dim sActivationKey As String = ""
        Try
            sActivationKey = hService.Activate(sLicenceKey, sArk, sComment)
        Catch ex As System.Exception
            sActivationKey = ""
        End Try

        ' An empty reply is treated like a failed connection. How a non-empty key maps to
        ' Activated or ActivationFailed is left to CActivationResult.
        If sActivationKey <> "" Then
            Return New CActivationResult(sActivationKey)
        Else
            Return New CActivationResult("", EActivationResult.ServerNotFound)
        End If
    End Function

    'Firstly validate the licence code (if it's wrong there are a lot of static messages)
    Private Function GetValidatedLicenceKey() As String
        Dim sValidatedLicenceKey As String = c_tbLicenceKey.Text.Trim
        ' The trimmed key must be 5 to 30 characters, inclusive. On failure this returns "", which
        ' both callers treat as the error signal after the message has already been shown.
        If sValidatedLicenceKey.Length > 30 Or sValidatedLicenceKey.Length < 5 Then
            MsgBox("Licence key is the wrong length.", , "Activation failed.")
            sValidatedLicenceKey = ""
        End If
        Return sValidatedLicenceKey
    End Function

    Private Sub c_btnSubmit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_btnSubmit.Click
        Dim sValidatedLicenceKey As String = GetValidatedLicenceKey()
        ' Errors accumulate rather than returning early, so the user sees every failing check in
        ' one pass.
        Dim bHasError As Boolean = (sValidatedLicenceKey = "")

        ' The length checks use the trimmed comment, but the comment is sent to the service as
        ' typed.
        If c_tbComment.Text.Trim.Length < 10 Then
            MsgBox("It is very important that you fill in a meaningful description of " & _
            "this computer in the comment section." & vbNewLine & _
            "The descriptions your supply with each activation can be retrieved later at our web " & _
            "site to help you track down which computers have activated seats and which do not.", , "Warning")
            bHasError = True
        End If

        If c_tbComment.Text.Trim.Length > 256 Then
            MsgBox("Comment is too long. Maximum length is 255.", , "Warning")
            bHasError = True
        End If

        If Not bHasError Then
            Me.Cursor = Cursors.WaitCursor

            'Get a unique request id
            Dim iActivationRequestId As Integer = modClient_Friend.MakeActivationRequestId()

            'Get the realtime ARK
            Dim sArk As String = mod_Act_Shared.ComposeArk(mod_Act_Shared.MakeMacDescFromMachine(mod_Act_Shared.EFingerprintCaching.FromMachineOnly).MakeMacPac(), iActivationRequestId)

            'Contact the activation web site and activate
            If Not MsgBoxResult.Cancel = MsgBox("Brabevik will now contact the activation service over the web.", MsgBoxStyle.OkCancel, "Notification") Then
                ' This blocks the UI thread until the call returns or throws. The wait cursor set
                ' above is the only feedback.
                Dim hActivationResult As CActivationResult = SafeActivate(sValidatedLicenceKey, sArk, c_tbComment.Text)
                Dim sErrorDesc As String = ""

                Select Case (hActivationResult.m_ActivationResult)
                    Case EActivationResult.Activated
                        'Only save the activation request id if we get success (because we may want to re-encode it.
                        modClient_Friend.SaveActivationRequestId(iActivationRequestId)

                        'Save activation data to the registry
                        modClient_Friend.SaveLicenceKeyToTheRegistry(sValidatedLicenceKey)
                        ' The licence key and activation key are written together only on success,
                        ' so a failed attempt leaves earlier registry values alone.
                        modClient_Friend.SaveActivationKeyToTheRegistry(hActivationResult.m_sActivationKey)

                        'Let the user know everything has been saved - that the licence has been activated.
                        MsgBox("Thankyou." & vbNewLine & vbNewLine & _
                                "PLEASE NOTE. You must use the de-activation command on the tools menu to de-activate this seat if you want to move it to a different computer.", , "Activation was succesful.")
                        Me.DialogResult = Windows.Forms.DialogResult.OK
                        p_bIsPaidfor = True
                        Me.Close()
                    Case EActivationResult.ActivationFailed
                        MsgBox(hActivationResult.m_sComment, , "Activation failed.")
                    Case EActivationResult.ServerNotFound
                        If MsgBoxResult.Yes = MsgBox("Unable to connect to the activation server over the internet." & vbNewLine & _
                        "Do you want to activate manually?", MsgBoxStyle.YesNo, "Unable to find the activation server.") Then
                            ' The form stays open under the manual activation dialog, because
                            ' StartManualActivation sets this form's DialogResult and closes it
                            ' itself when activation succeeds; on Close the user is back here.
                            StartManualActivation(sValidatedLicenceKey)
                        End If
                End Select
            End If 'O.K. to activate

            Me.Cursor = Cursors.Default
        End If 'If not error   
    End Sub

    Private Sub c_btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_btnCancel.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' This builds a new request id and ARK, so the online attempt's ARK is never reused. The id
    ''' and licence key are saved before the dialog opens because the completion check reads them
    ''' back from the registry.
    ''' </summary>
    Public Sub StartManualActivation(ByVal sValidatedLicenceKey As String)
        Me.Cursor = Cursors.WaitCursor

        'Get a unique request id
        Dim iActivationRequestId As Integer = modClient_Friend.MakeActivationRequestId()

        'Get the realtime ARK
        Dim sArk As String = mod_Act_Shared.ComposeArk(mod_Act_Shared.MakeMacDescFromMachine(mod_Act_Shared.EFingerprintCaching.FromMachineOnly).MakeMacPac(), iActivationRequestId)

        'Save the details so we can works out which of the talists to use to activate.
        modClient_Friend.SaveActivationRequestId(iActivationRequestId)
        modClient_Friend.SaveLicenceKeyToTheRegistry(sValidatedLicenceKey)

        'Start manual activation
        Dim hManualActivationDlg As New UnA_WManualActivationDlg
        hManualActivationDlg.Setup(sArk, sValidatedLicenceKey)
        hManualActivationDlg.ShowDialog(Me)
        ' Only an OK result closes this form. Cancelling returns the user here to try again.
        If hManualActivationDlg.DialogResult = Windows.Forms.DialogResult.OK Then
            Me.DialogResult = Windows.Forms.DialogResult.OK
            Me.Close()
        End If

        Me.Cursor = Cursors.Default
    End Sub

    Private Sub c_btnManualActivation_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_btnManualActivation.Click
        Dim sValidatedLicenceKey As String = GetValidatedLicenceKey()
        Dim bHasError As Boolean = (sValidatedLicenceKey = "")
        If Not bHasError Then
            StartManualActivation(sValidatedLicenceKey)
        End If
    End Sub

    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        MyBase.OnLoad(e)
    End Sub
End Class
