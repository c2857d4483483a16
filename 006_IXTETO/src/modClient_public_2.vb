' Checks the program's running rights. When they are below Full and a parent form is given, it
' shows the activation options dialog with the days remaining, then reads the rights again so the
' returned value reflects the state after the dialog.
Imports Microsoft.Win32
Imports System.Security
Imports System.Security.Permissions


Public Module modClient_public_2

    Public Enum EAllowQuit_Act
        Yes
        No
    End Enum

    Public Function EvaluateRunningRightsWithUser(ByVal formParent As Form, ByVal AllowQuit As EAllowQuit_Act, ByRef bQuit As Boolean, ByVal datetimeNow As Date) As CActivationInfo

        Dim daysToGo As Integer = 0
        Dim info As CActivationInfo = modClient_public.GetRunningRights(daysToGo, datetimeNow)

        If Not (info.m_RunningRights = ERunningRights.Full) Then 'If we're limited then check every time the user does something
            ' Without a parent form no dialog is shown and bQuit keeps the caller's value.
            If Not formParent Is Nothing Then
                Dim activationOptionsDlg As New WActivationOptionsDlg
                activationOptionsDlg.AllowQuit(AllowQuit)
                activationOptionsDlg.SetDaysTogo(daysToGo)
                activationOptionsDlg.ShowDialog(formParent)
                bQuit = activationOptionsDlg.m_bQuit
            End If
        End If

        ' The day count from this second read is discarded.
        Dim remove As Integer = 0
        Return modClient_public.GetRunningRights(remove, datetimeNow)

    End Function

End Module
