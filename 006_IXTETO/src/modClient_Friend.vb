''' <summary>
''' Keeps the client's activation state in the per-user settings store through SaveSetting and
''' GetSetting, and decides whether the program runs fully licensed, in a 30-day evaluation, or not
''' at all. GetCurrentRunningRights first asks IsSeatActivated, which needs a stored licence key and
''' activation key and tests them against a fresh machine fingerprint, the installation id and the
''' stored request id. Failing that, the evaluation start date is read, or created on first use, and
''' the days left are counted from it. Dates are stored as the string form of Date.ToBinary. Missing
''' or unreadable values fall back to Date.MinValue or 0, which cause new values to be generated.
''' </summary>
Module modClient_Friend
    Friend Const k_sAppName As String = "Intel_686" ' The Registry Dat Base "Parrent Key"
    Friend Const k_sRegSection_InputSettings As String = "PipeSub"
    Friend Const k_sRegSection_Activation As String = "Cache"
    Friend Const k_sRegSection_Fake As String = "BusControl"
    Friend Const k_sRegSection_General As String = "General"
    Friend Const k_sRegKey_InstallationId As String = "Optimization"
    Friend Const k_sRegKey_ActivationKey As String = "Bus"
    Friend Const k_sRegKey_LicenceKey As String = "Synch"
    Friend Const k_sRegKey_ActivationReqId As String = "OP12"
    Friend Const k_sRegKey_EvaluationStartDate As String = "OpSynch"
    Friend Const k_sRegKey_MacDescCached As String = "BusWidth"
    ' Register key stuff for cleaning
    Friend Const k_sRegKey_RowTypeDisplay As String = "Frequency"
    Friend Const k_sRegKey_FP_FakeMacDetailsSaved As String = "LongBusWidth"
    Friend Const k_sRegKey_Mac_Installation As String = "StrongAddressing"
    ' Cleaning Special keys
    Friend Const k_sRegKey_FakeNow As String = "RepeatFreq"
    Friend Const k_sRegKey_ProductId As String = "RepeatDepth"
    Friend Const k_sRegKey_FakeNewActReqId As String = "DuplexFreq"

    Friend Const k_sActivatedMsg As String = "Thankyou." & vbCrLf + vbCrLf + "PLEASE NOTE. You must use the de-activation command on the tools menu to de-activate this seat if you want to move it to a different computer."

    Friend Const k_ProductId_Brabevik As Integer = 1

    ''' <summary>
    ''' When the seat is activated this returns Full and leaves iEvaluationDaysTogo untouched;
    ''' otherwise it always sets it. The future-date check uses the system clock, while the day
    ''' count uses datetimeQualifiedNow.
    ''' </summary>
    Public Function GetCurrentRunningRights(ByRef iEvaluationDaysTogo As Integer, ByVal datetimeQualifiedNow As Date) As ERunningRights
        If IsSeatActivated() = True Then
            GetCurrentRunningRights = ERunningRights.Full
        Else
            ' Check Evaluation
            Dim dateInstall As Date
            Dim dateNow As Date
            dateInstall = GetInstallationDate()
            dateNow = datetimeQualifiedNow
            ' This the version that catches re-set notes on the regestry.
            If dateInstall.Subtract(Now).Days > 30 Then
                iEvaluationDaysTogo = 0
                GetCurrentRunningRights = ERunningRights.None
                Return GetCurrentRunningRights
            End If

            ' OK we are evaluating
            iEvaluationDaysTogo = 30 - dateNow.Subtract(dateInstall).Days
            If (iEvaluationDaysTogo < 0) Or (iEvaluationDaysTogo > 30) Then
                iEvaluationDaysTogo = 0
                GetCurrentRunningRights = ERunningRights.None
                Return GetCurrentRunningRights
            Else
                GetCurrentRunningRights = ERunningRights.Evaluation
            End If
        End If
    End Function
    ''' <summary>
    ''' Only the activation section is touched. Once these values are blank, GetInstallationId and
    ''' GetInstallationDate create and save new values, and GetRegistredActivationRequestId returns
    ''' 0.
    ''' </summary>
    Public Sub Debug_ResetAllActivationRegestryKeys()
        SaveSetting(k_sAppName, k_sRegSection_Activation, k_sRegKey_InstallationId, "")
        SaveSetting(k_sAppName, k_sRegSection_Activation, k_sRegKey_ActivationKey, "")
        SaveSetting(k_sAppName, k_sRegSection_Activation, k_sRegKey_LicenceKey, "")
        SaveSetting(k_sAppName, k_sRegSection_Activation, k_sRegKey_ActivationReqId, "")
        SaveSetting(k_sAppName, k_sRegSection_Activation, k_sRegKey_EvaluationStartDate, "")
        SaveSetting(k_sAppName, k_sRegSection_Activation, k_sRegKey_MacDescCached, "")
    End Sub
    Friend Function IsSeatActivated() As Boolean

        Dim macpac As IXTETO.Act_Shared.CMacPac
        Dim sLicenceKey As String
        Dim sActivationKey As String
        sLicenceKey = GetLicenceKeyFromTheRegistry()
        If sLicenceKey = "" Then
            Return False
        End If

        sActivationKey = GetActivationKeyFromTheRegistry()
        If sActivationKey = "" Then
            Return False
        End If

        macpac = Act_Shared.MakeMacDescFromMachine(IXTETO.Act_Shared.EFingerprintCaching.AllowCache).MakeMacPac()

        ' Test now the activation key
        Return IXTETO.Act_Shared.TestActivationCodeAgainstMAchine(sActivationKey, _
                                             sLicenceKey, _
                                             macpac, _
                                             GetInstallationId(), _
                                             k_ProductId_Brabevik, _
                                             GetRegistredActivationRequestId(), _
                                             0)
    End Function
    Friend Function GetInstallationId() As Integer
        Dim sInstallationId As String
        sInstallationId = GetSetting(k_sAppName, k_sRegSection_Activation, k_sRegKey_InstallationId, "0")

        GetInstallationId = 0
        ' A non-numeric value makes CInt throw. The catch keeps 0, so a new id is generated below.
        Try
            GetInstallationId = CInt(sInstallationId)
        Catch ex As Exception
        End Try

        If GetInstallationId = 0 Then
            ' Either no reg entry or a bad one,
            ' prepare a new one
            Dim dateNow As Date
            ' NOT CACHING THE DATE IT MAY NOT BE SET
            dateNow = Now
            ' Takes the milliseconds since year 1 and masks them to their low 20 bits, so the id
            ' lies between 0 and 1048575. For example, a millisecond count of &H12345678 gives
            ' &H45678, which is 284280. A result of 0 is saved, but a new id is generated on the
            ' next call.
            GetInstallationId = CInt(CLng(dateNow.Ticks / 10000) And Not &HFFF00000) ' that is the lower 20 bits
            SaveSetting(k_sAppName, k_sRegSection_Activation, k_sRegKey_InstallationId, GetInstallationId.ToString())
        End If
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
    ' Important, in order to process the next function we need the real date of the computer
    ' not one cached card form i. e. the registery
    Public Sub SaveLastMacDescUpdateDateToTheRegistry(ByVal dateCached As Date)
        ' ToBinary keeps the ticks and the date kind, so GetDateFromActivationRegistry can rebuild
        ' the value with Date.FromBinary.
        SaveSetting(k_sAppName, k_sRegSection_Activation, k_sRegKey_MacDescCached, dateCached.ToBinary().ToString())
    End Sub
    Public Sub SaveActivationRequestId(ByVal idActivationReq As Integer)
        SaveSetting(k_sAppName, k_sRegSection_Activation, k_sRegKey_ActivationReqId, idActivationReq.ToString())
    End Sub
    ''' <summary>
    ''' Uses the same low-20-bit derivation as a new installation id but saves nothing.
    ''' SaveActivationRequestId must be called before IsSeatActivated can see the id.
    ''' </summary>
    Public Function MakeActivationRequestId() As Integer
        Return CInt(CLng(Now.Ticks / 10000) And Not &HFFF00000) ' that is the lower 20 bits
    End Function
    Public Function GetRegistredActivationRequestId() As Integer
        Dim sActReqId As String
        GetRegistredActivationRequestId = 0
        sActReqId = GetSetting(k_sAppName, k_sRegSection_Activation, k_sRegKey_ActivationReqId, "")
        ' A missing or non-numeric value gives 0.
        If sActReqId <> "" Then
            Try
                GetRegistredActivationRequestId = CInt(sActReqId)
            Catch ex As Exception
            End Try
        End If
    End Function
    ''' <summary>
    ''' Date.MinValue means no usable date. An empty value, a non-numeric value, a stored 0, or a
    ''' value FromBinary rejects all end there.
    ''' </summary>
    Public Function GetDateFromActivationRegistry(ByVal sRegKey As String, Optional ByVal sRegSection As String = k_sRegSection_Activation) As Date
        Dim sRegValue As String
        sRegValue = GetSetting(k_sAppName, sRegSection, sRegKey, "")
        GetDateFromActivationRegistry = Date.MinValue

        If sRegValue <> "" Then
            Dim iRegValue As Long = 0
            Try
                iRegValue = CLng(sRegValue)
            Catch ex As Exception
                iRegValue = 0
            End Try
            If iRegValue <> 0 Then
                Try
                    GetDateFromActivationRegistry = Date.FromBinary(iRegValue)
                Catch ex As Exception
                    ' Date validation failed!
                    ' Ensuring this just in case an error ocurs!
                    GetDateFromActivationRegistry = Date.MinValue
                End Try
            End If
        End If
        Return GetDateFromActivationRegistry
    End Function
    Public Function GetInstallationDate() As Date
        Dim dateInstailation As Date
        dateInstailation = GetDateFromActivationRegistry(k_sRegKey_EvaluationStartDate)
        ' On the first call, or when the stored value can't be read, the evaluation starts now and
        ' that date is saved so later calls count from it.
        If dateInstailation = Date.MinValue Then
            dateInstailation = Now
            SaveSetting(k_sAppName, k_sRegSection_Activation, k_sRegKey_EvaluationStartDate, dateInstailation.ToBinary().ToString())
        End If
        GetInstallationDate = dateInstailation
    End Function
End Module
' Shared Class!
Public Class CActivationInfo
    ''' <summary>
    ''' All five fields are set together by GetRunningRights.
    ''' </summary>
    Public m_sLicenceKey As String = ""
    Public m_idInstalationId As Integer
    Public m_dateInstalation As Date
    Public m_RunningRights As ERunningRights
    Public m_macdesc As Act_Shared.CMacDesc
End Class
