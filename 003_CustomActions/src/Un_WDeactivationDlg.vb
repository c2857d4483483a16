' Deactivates this computer's licence. OK builds a deactivation code, reads the licence key from
' the registry or asks the user for it, and asks for confirmation before going online. It then
' calls the web service through SafeDeactivationWebCall, and the result's enum picks the outcome.
' Success clears the stored activation key and closes the dialog with OK, and failure shows the
' server's comment. An unreachable server offers DeactivateManually, which the extra button also
' opens directly.
Imports CustomActions.Act_Shared

Partial Friend Class Un_WDeactivationDlg

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
        Me.Cursor = Cursors.WaitCursor

        Dim sDeactivationCode As String = mod_Act_Shared.MakeDeactivationCode
        Me.Cursor = Cursors.Default
        Dim sLicencekey As String = GetLicenceKeyFromTheRegistry()

        ' An empty registry value means the user is asked for the key. A cancelled prompt leaves
        ' the key empty, so the handler warns and then exits below.
        If sLicencekey = "" Then
            ' ask for the key.
            Dim d As New Un_WAskForLicenceKey
            d.ShowDialog(Me.ParentForm)
            If d.DialogResult = Windows.Forms.DialogResult.OK Then
                sLicencekey = d.p_sLicenceKey
            End If
        End If

        If sLicencekey = "" Then
            MsgBox("Please enter the licence key used to activate this computer.", , "Need valid licence key.")
        ElseIf (sLicencekey.Length < 5) Or (sLicencekey.Length < 5) Then
            MsgBox("Licence key is wrong length.", , "Need valid licence key.")
            sLicencekey = ""
        End If


        Dim r As CDeactivationResult = Nothing
        If sLicencekey = "" Then Exit Sub ' cancel.

        If MsgBox("Brabevik will now contact the activation service over the web.", MsgBoxStyle.OkCancel, "Notification") = MsgBoxResult.Cancel Then Exit Sub
        ' Never returns Nothing, because a failed call comes back as a ServerNotFound result.
        r = SafeDeactivationWebCall(sLicencekey, sDeactivationCode)

        Select Case r.m_DeActivationResult
            Case EDeActivationResult.DeActivated
                MsgBox("Deactivation was successful.", , "Success.")
                Me.DialogResult = Windows.Forms.DialogResult.OK
                ' The stored activation key is cleared only after the service confirms
                ' deactivation.
                SaveActivationKeyToTheRegistry("")
                Me.Close()
            Case EDeActivationResult.None, EDeActivationResult.DeActivationFailed
                If r.m_sComment = "" Then
                    r.m_sComment = "Could not deactivate."
                End If
                r.m_sComment &= " Deactivation may fail if the date is set wrongly on you computer."
                MsgBox(r.m_sComment, , "Deactivation failed.")

            Case EDeActivationResult.ServerNotFound
                If MsgBox("Could not connect to the activation server." & vbCrLf & "Do you want to deactivate manually?", MsgBoxStyle.YesNo, "Failed.") = MsgBoxResult.Yes Then
                    DeactivateManually()

                End If
        End Select

    End Sub

    Public Sub DeactivateManually()
        Me.Cursor = Cursors.WaitCursor
        Dim d As New Un_WManualDeactivationDlg
        d.SetDeactivationCode(mod_Act_Shared.MakeDeactivationCode)
        ' The stored key is cleared before the manual dialog opens, whatever that dialog returns.
        SaveActivationKeyToTheRegistry("")
        Me.Cursor = Cursors.Default
        If d.ShowDialog(Me.ParentForm) = Windows.Forms.DialogResult.OK Then
            Me.DialogResult = Windows.Forms.DialogResult.OK
            Me.Close()
        End If

    End Sub

    ''' <summary>
    ''' Any exception or empty reply becomes a ServerNotFound result. A non-empty reply is parsed by
    ''' CDeactivationResult's string constructor. Because the catch swallows the error, the cursor
    ''' is always reset.
    ''' </summary>
    Private Function SafeDeactivationWebCall(ByVal sLicenceKey As String, ByVal sDeactivationCode As String) As CDeactivationResult
        Me.Cursor = Cursors.WaitCursor
        ' send the web server the details.
        Dim s As New com.torritia.www.Service
        Dim sResult As String = ""

        Try

            sResult = s.DeActivate(sLicenceKey, sDeactivationCode)

        Catch ex As Exception
            sResult = ""

        End Try

        Me.Cursor = Cursors.Default
        If sResult <> "" Then
            Return New CDeactivationResult(sResult)
        Else
            Return New CDeactivationResult("Unable to contact activation server", EDeActivationResult.ServerNotFound)
        End If

    End Function

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        DeactivateManually()

    End Sub
End Class
