' Keeps activation state in per-user settings through GetSetting and SaveSetting under one app
' name and section. From that state it derives whether the program may run fully, in evaluation,
' or not at all. IsSeatActivated needs both a licence key and an activation key; with the machine
' test it also checks the activation key against the current fingerprint, installation id and
' request id. The installation id and evaluation start date are created and saved the first time
' they are read, so reading them has side effects. modClient_public bundles rights, ids and the
' fingerprint into CActivationInfo and opens the deactivation dialog.
#Region "Imports"

Imports CustomActions.Act_Shared

#End Region

Friend Module modClient_Friend
    ' These constants must match those used in the activation engine
    Friend Const k_sAppName As String = "Intel_686"
    Friend Const k_sRegSection_Activation As String = "Cache"
    Friend Const k_sRegSection_Fake As String = "BusControl"

    Friend Const k_sRegKey_InstallationId As String = "Optimization"
    Friend Const k_sRegKey_ActivationKey As String = "Bus"
    Friend Const k_sRegKey_LicenceKey As String = "Synch"
    Friend Const k_sRegKey_ActivationReqId As String = "OP12"
    Friend Const k_sRegKey_EvaluationStartDate As String = "OpSynch"
    Friend Const k_sRegKey_MacDescCached As String = "BusWidth"

    Friend Const k_sRegKey_FP_FakeMacDetailsSaved As String = "LongBusWidth"
    Friend Const k_sRegKey_Mac_Installation As String = "StrongAddressing"

    Friend Const k_sRegKey_FakeNow As String = "RepeatFreq"
    Friend Const k_sRegKey_ProductId As String = "RepeatDepth"
    Friend Const k_sRegKey_FakeNewActReqId As String = "DuplexFreq"

    Friend Const k_sActivatedMsg As String = "Thankyou." & vbCrLf & vbCrLf & "PLEASE NOTE. You must use the de-activation command on the tools menu to de-activate this seat if you want to move it to a different computer."

    Friend Const k_ProductId_Brabevik As Integer = 1

#Region "Determining Runing Rights"
    ''' <summary>
    ''' Evaluation lasts 30 days from the stored installation date. For example, 10 days after that
    ''' date there are 20 days to go, on day 30 it gives 0 and still Evaluation, and on day 31 it
    ''' gives -1 and None. iEvaluationDaysTogo is left untouched when the seat is fully activated.
    ''' </summary>
    Public Function GetCurrentRunningRights(ByRef iEvaluationDaysTogo As Integer, ByVal datetimeNow As Date) As ERunningRights
        If IsSeatActivated(EWithMacTest.Yes) Then
            ' Standard (need current MAcs changed so it won't restand etc)
            Return ERunningRights.Full
        Else
            Dim dateInstallation As Date = GetInstallationDate()
            iEvaluationDaysTogo = 30 - datetimeNow.Subtract(dateInstallation).Days
            If iEvaluationDaysTogo < 0 Then
                Return ERunningRights.None
            End If

            Return ERunningRights.Evaluation
        End If
    End Function
#End Region

#Region "Tools on Tools menu - Move Activation"

    ''' <summary>
    ''' Blanks the values rather than deleting them. The readers treat an empty or unparsable value
    ''' like a missing one, so the id and date are regenerated on the next read.
    ''' </summary>
    Public Sub Debug_ResetAllActivationRegestryKeys()
        SaveSetting(k_sAppName, k_sRegSection_Activation, k_sRegKey_InstallationId, "")
        SaveSetting(k_sAppName, k_sRegSection_Activation, k_sRegKey_ActivationKey, "")
        SaveSetting(k_sAppName, k_sRegSection_Activation, k_sRegKey_LicenceKey, "")
        SaveSetting(k_sAppName, k_sRegSection_Activation, k_sRegKey_ActivationReqId, "")
        SaveSetting(k_sAppName, k_sRegSection_Activation, k_sRegKey_EvaluationStartDate, "")
        SaveSetting(k_sAppName, k_sRegSection_Activation, k_sRegKey_MacDescCached, "")
    End Sub

#End Region

    Public Enum EWithMacTest
        Yes
        No
    End Enum
    ' If there is no full match - then FALSE
    Friend Function IsSeatActivated(ByVal WithMacTest As EWithMacTest) As Boolean
        ' have we been fully activated at some time?
        Dim sLicenceKey As String = GetLicenceKeyFromTheRegistry()
        If sLicenceKey = "" Then
            Return False
        End If

        Dim sActivationKey As String = GetActivationKeyFromTheRegistry()
        If sActivationKey = "" Then
            Return False
        End If

        ' Without the machine test, only the presence of both keys counts. The uninstaller uses
        ' that form to decide whether to offer deactivation.
        If WithMacTest = EWithMacTest.Yes Then
            ' Yes - make sure we use can an License for which we have a matching deactivation code (and was not deactivated BY us)
            Dim macpac As CMacPac = MakeMacDescFromMachine(EFingerprintCaching.AllowCache).MakeMacPac()
            Return TestActivationCodeAgainstMAchine(sActivationKey, sLicenceKey, macpac, GetInstallationId(), k_ProductId_Brabevik, GetRegistredActivationRequestId(), 0)
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' A missing, non-numeric or zero stored value is replaced by a new id and saved, so later
    ''' calls return the same id.
    ''' </summary>
    Friend Function GetInstallationId() As Integer
        Dim sNum As String
        sNum = GetSetting(k_sAppName, k_sRegSection_Activation, k_sRegKey_InstallationId, "0")

        Dim idInstall As Integer = 0

        Try
            idInstall = CInt(sNum)
        Catch e As Exception
        End Try

        If idInstall = 0 Then
            ' Now.Ticks / 10000 is milliseconds, and masking with 1048575 keeps the low 20 bits,
            ' so the id falls in 0 to 1048575.
            idInstall = CInt(CLng(Now.Ticks / 10000) And 1048575)
            SaveSetting(k_sAppName, k_sRegSection_Activation, k_sRegKey_InstallationId, idInstall.ToString())
        End If

        Return idInstall
    End Function

    Public Sub SaveActivationKeyToTheRegistry(ByVal sActivationKey As String)
        SaveSetting(k_sAppName, k_sRegSection_Activation, k_sRegKey_ActivationKey, sActivationKey)
    End Sub

    Public Sub SaveLicenceKeyToTheRegistry(ByVal sLicenceKey As String)
        SaveSetting(k_sAppName, k_sRegSection_Activation, k_sRegKey_LicenceKey, sLicenceKey)
    End Sub


    Public Function GetActivationKeyFromTheRegistry() As String
        Return GetSetting(k_sAppName, k_sRegSection_Activation, k_sRegKey_ActivationKey, "")
    End Function

    Public Function GetLastMacDescUpdateDateFromTheRegistry() As Date
        Return GetDateFromActivationRegistry(k_sRegKey_MacDescCached)
    End Function

    Public Sub SaveLastMacDescUpdateDateToTheRegistry(ByVal dateCached As Date)
        ' Stored as the ToBinary number in text form, so GetDateFromActivationRegistry can restore
        ' the date together with its Kind.
        SaveSetting(k_sAppName, k_sRegSection_Activation, k_sRegKey_MacDescCached, dateCached.ToBinary.ToString)
    End Sub

    Public Sub SaveActivationRequestId(ByVal idActivationReq As Integer)
        SaveSetting(k_sAppName, k_sRegSection_Activation, k_sRegKey_ActivationReqId, idActivationReq.ToString())
    End Sub

    ''' <summary>
    ''' Uses the same 20-bit millisecond derivation as the installation id but is not saved here.
    ''' SaveActivationRequestId persists it.
    ''' </summary>
    Public Function MakeActivationRequestId() As Integer
        Return CInt(CLng(Now.Ticks / 10000) And 1048575)
    End Function

    Public Function GetRegistredActivationRequestId() As Integer
        Dim idActivationReq As Integer = 0
        ' Returns 0 when nothing is stored or the value is not numeric.
        Dim sNum As String = GetSetting(k_sAppName, k_sRegSection_Activation, k_sRegKey_ActivationReqId, "")
        If sNum <> "" Then
            Try
                idActivationReq = CInt(sNum)
            Catch e As Exception
            End Try
        End If

        Return idActivationReq
    End Function

    ''' <summary>
    ''' A missing, non-numeric, zero or out-of-range value gives Date.MinValue, which callers read
    ''' as "not set".
    ''' </summary>
    Public Function GetDateFromActivationRegistry(ByVal sRegKey As String, Optional ByVal sRegSection As String = k_sRegSection_Activation) As Date
        Dim sDate As String = GetSetting(k_sAppName, sRegSection, sRegKey, "")

        GetDateFromActivationRegistry = Date.MinValue

        If sDate <> "" Then
            Dim lDateBinary As Long = 0

            Try
                lDateBinary = CLng(sDate)
            Catch ex As Exception
                lDateBinary = 0
            End Try
            If lDateBinary <> 0 Then
                Try
                    GetDateFromActivationRegistry = Date.FromBinary(lDateBinary)
                Catch ex As Exception
                    GetDateFromActivationRegistry = Date.MinValue
                End Try
            End If
        End If
    End Function

    Public Function GetInstallationDate() As Date
        GetInstallationDate = GetDateFromActivationRegistry(k_sRegKey_EvaluationStartDate)
        ' When no date is stored, the current time is saved here, so the evaluation period starts
        ' at the first query rather than at installation.
        If GetInstallationDate = Date.MinValue Then
            GetInstallationDate = Now
            SaveSetting(k_sAppName, k_sRegSection_Activation, k_sRegKey_EvaluationStartDate, GetInstallationDate.ToBinary.ToString)
        End If
    End Function
End Module

''' <summary>
''' Snapshot of the activation state, filled in by GetRunningRights.
''' </summary>
Public Class CActivationInfo
    Public m_sLicenceKey As String = ""
    Public m_idInstalationId As Integer
    Public m_dateInstalation As Date
    Public m_RunningRights As ERunningRights
    Public m_macdesc As CMacDesc
End Class

Public Module modClient_public

    Friend m_sIconFolder As String = ""

    ' Purpose : Look for settings in the registry and work out what state our product is in
    Public Function GetLicenceKeyFromTheRegistry() As String
        Return GetSetting(k_sAppName, k_sRegSection_Activation, k_sRegKey_LicenceKey, "")
    End Function

    Public Sub SetInstallatinDate(ByVal dateInstallation As Date)
        SaveSetting(k_sAppName, k_sRegSection_Activation, k_sRegKey_EvaluationStartDate, dateInstallation.ToBinary.ToString)
    End Sub

    ''' <summary>
    ''' Reading the date and id first creates them if they are missing. That way
    ''' GetCurrentRunningRights and the snapshot see the same stored installation date.
    ''' </summary>
    Public Function GetRunningRights(ByRef iEvaluationDaysTogo As Integer, ByVal datetimeNow As Date) As CActivationInfo
        Dim ActivationInfo As New CActivationInfo
        ActivationInfo.m_dateInstalation = GetInstallationDate()
        ActivationInfo.m_idInstalationId = GetInstallationId()
        ActivationInfo.m_RunningRights = GetCurrentRunningRights(iEvaluationDaysTogo, datetimeNow)
        ActivationInfo.m_sLicenceKey = GetLicenceKeyFromTheRegistry()
        ActivationInfo.m_macdesc = MakeMacDescFromMachine(EFingerprintCaching.AllowCache)
        Return ActivationInfo
    End Function

    Public Function GetWaspIcon() As System.Drawing.Icon
        ' Returns Nothing until SetIconFolder has stored a non-empty folder. If main.ico is
        ' missing from that folder, the Icon constructor throws.
        If m_sIconFolder <> "" Then
            Return New System.Drawing.Icon(m_sIconFolder & "\main.ico")
        End If

        Return Nothing
    End Function

    Public Sub SetIconFolder(ByVal sIconFolder As String)
        m_sIconFolder = sIconFolder
    End Sub

    Public Sub DeactivateThisClient(ByVal formParent As System.Windows.Forms.Form)
        Dim WDeactivationDlg As Un_WDeactivationDlg
        WDeactivationDlg = New Un_WDeactivationDlg
        WDeactivationDlg.ShowDialog(formParent)
    End Sub

    ''' <summary>
    ''' Deletes every section under the app name, unlike Debug_ResetAllActivationRegestryKeys, which
    ''' only blanks selected values.
    ''' </summary>
    Public Sub Debug_ClearActivatinoRegistry()
        DeleteSetting(modClient_Friend.k_sAppName)
    End Sub
End Module
