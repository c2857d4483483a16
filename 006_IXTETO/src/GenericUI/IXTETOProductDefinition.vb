' Keeps the reconnect-to-database option, read once from the saved application settings as "Y" or
' "N" (missing means "N"), written back by SaveSettings and edited in a modal options dialog owned
' by the main window.
Imports IXTETO.General

Namespace GenericUI

Public Class CProducts
End Class
Public Class COptions
Friend m_bReconnectToDataBase As Boolean = (GetSetting(g_sAppName, g_sRegSecOptions, g_sRegKeyOptionReconnectToDB, "N") = "Y")

Sub SaveSettings()
Dim sVal As String = "N"
If m_bReconnectToDataBase Then sVal = "Y"
SaveSetting(g_sAppName, g_sRegSecOptions, g_sRegKeyOptionReconnectToDB, sVal)
End Sub

Sub UpdateFromUser()
Dim dlgOptions As New WOptions()
dlgOptions.Initialize(Me)
dlgOptions.ShowDialog(g_WMain)
End Sub
End Class
End Namespace
