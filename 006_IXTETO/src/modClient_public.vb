''' <summary>
''' Gives the rest of the program the client's licence state. GetRunningRights gathers the
''' evaluation start date, installation id, running rights, stored licence key and machine
''' fingerprint into one CActivationInfo, creating the start date and id if they are missing. The
''' module also holds the icon folder used by GetWaspIcon and opens the deactivation dialog.
''' </summary>
Public Module modClient_public

    ' Hidden stuff
    Friend m_sIconFolder As String = ""

    ' First what is the current running rights of this client
    ' This is determinged by the reg for the rest kick in.
    Public Function GetLicenceKeyFromTheRegistry() As String
        GetLicenceKeyFromTheRegistry = GetSetting(k_sAppName, k_sRegSection_Activation, k_sRegKey_LicenceKey, "")
    End Function
    Public Sub SetInstallatinDate(ByVal dateInstallation As Date)
        ' Writes to the value that GetLastMacDescUpdateDateFromTheRegistry reads, not the
        ' evaluation start that GetInstallationDate reads.
        SaveSetting(k_sAppName, k_sRegSection_Activation, k_sRegKey_MacDescCached, dateInstallation.ToBinary().ToString())
    End Sub
    Public Function GetRunningRights(ByRef iEvaluationDaysTogo As Integer, ByVal datetimeNow As Date) As CActivationInfo
        GetRunningRights = New CActivationInfo()
        ' Create a activation info class
        GetRunningRights.m_dateInstalation = GetInstallationDate()
        GetRunningRights.m_idInstalationId = GetInstallationId()
        GetRunningRights.m_RunningRights = GetCurrentRunningRights(iEvaluationDaysTogo, datetimeNow)
        GetRunningRights.m_sLicenceKey = GetLicenceKeyFromTheRegistry()
        GetRunningRights.m_macdesc = Act_Shared.MakeMacDescFromMachine(IXTETO.Act_Shared.EFingerprintCaching.AllowCache)
    End Function
    Public Function GetWaspIcon() As System.Drawing.Icon
        If m_sIconFolder <> "" Then
            Return New System.Drawing.Icon(m_sIconFolder + "\main.ico")
        End If
        Return Nothing
    End Function
    Public Sub SetIconFolder(ByVal sIconFolder As String)
        m_sIconFolder = sIconFolder
    End Sub
    Public Sub DeactivateThisClient(ByVal formParent As System.Windows.Forms.Form)
        Dim deactivationdlg As Un_WDeactivationDlg = New Un_WDeactivationDlg()
        deactivationdlg.ShowDialog(formParent)
    End Sub
    Public Sub Debug_ClearActivatinoRegistry()
        ' Removes the whole application key with every section, unlike
        ' Debug_ResetAllActivationRegestryKeys, which only blanks the activation values.
        DeleteSetting(k_sAppName)
    End Sub
End Module
