' Decides when this machine backs up the connected database and keeps per-database backup state in
' the registry. The participation flag lives in the application settings. The last acknowledged
' backup id and the time of the last local backup live under the current database's key.
' Event_Connected records the database's latest backup id and restarts the periodic timer, and
' Event_Disconnected clears that id. ReviewBackupAcknowledgement notices a backup made by another
' machine and moves the local timestamp forward, so that ReviewBackup_val, throttled by
' ReviewPeriodicBackup_val, does not back up again within twelve hours.
Imports IXTETO.Generic
Imports IXTETO.Element
Imports IXTETO.UI_General
Imports Microsoft.win32
Imports IXTETO.general

Namespace backup
Class CBackupManager_Local

    Dim m_store As Store.CStore
    Dim m_utcPeriodicBackupBase As DateTime
    ''' <summary>
    ''' -1 means no backup id has been observed since the last connect, for example while coming
    ''' online.
    ''' </summary>
    Dim m_HackupIdObserved As Integer = -1

    Const k_sRegkey_LastLocallyRecordedBackup As String = "LastLocallyRecordedBackup"
    Const k_sRegkey_LastLocallyAcknoledgedBackyupId As String = "LastLocallyAcknoledgedBackyupId"
    Const k_sRegKey_BackupParticipation As String = "BackupParticipation" 'No longer logical. to be removed later.

    ''' <summary>
    ''' This one twelve-hour span is used both to throttle ReviewPeriodicBackup_val and as the
    ''' required age of the last local backup.
    ''' </summary>
    Dim k_tsPeriodicBackupPeriod As TimeSpan = TimeSpan.FromHours(12)

    Friend Sub Event_Disconnected()
        m_HackupIdObserved = -1
    End Sub
    Friend Sub Event_Connected()
        ' Only a full attach records the id and restarts the timer. Before any full attach the
        ' base keeps its default minimum value, so the first periodic review triggers at once.
        If m_store.p_AttachState = Storage.EAttachState.Attatched_Full Then
            m_HackupIdObserved = m_store.p_DbInfo.p_Backup_Latest_id
            m_utcPeriodicBackupBase = Now.ToUniversalTime()
        End If
    End Sub
    Public Sub UserEditBackupOptions_val(ByVal formParent As System.Windows.Forms.Form)

        Dim sOtherDb As String = ""
        If Me.m_store.p_AttachState = Storage.EAttachState.Attatched_Full Then sOtherDb = Me.m_store.p_db.m_sName
        Dim dlg As New WGenericDlg_BackupOptions(Me.m_store, Me.m_store.p_DbInfo.p_bIsBackup_Enabled, Me.p_bIsLocalMachineParticipatingInAuotBackup, sOtherDb)
        dlg.ShowDialog(formParent)
        If dlg.p_Result = EGenericDlgResult.OK Then
            ' If no write session is granted (a negative handle), neither the database setting nor
            ' the local participation flag is changed.
            Dim iHandle As Integer = Me.m_store.p_db.StartWriteSession(True)
            If iHandle >= 0 Then
                Me.m_store.p_DbInfo.SetBackupProperties_AW(dlg.p_bIsAutoBackupEnabled)
                Me.p_bIsLocalMachineParticipatingInAuotBackup = dlg.p_bIsLocalParticipating
                Me.m_store.p_db.EndWriteSession(iHandle)
            End If
        End If
    End Sub

    Sub New(ByVal store As Store.CStore)

        m_store = store
    End Sub


    Friend Property p_bIsLocalMachineParticipatingInAuotBackup() As Boolean
        Get
            ' With no stored setting the default is "T", so a machine participates unless it was
            ' opted out. Any stored value other than "T" reads as False.
            Dim sPartcipation As String = GetSetting(IXTETO.GenericUI.[Global].g_sAppName, IXTETO.GenericUI.[Global].g_sRegSecGeneral, Me.k_sRegKey_BackupParticipation, "T")
            Return sPartcipation = "T"
        End Get
        Set(ByVal value As Boolean)
            Dim svalue As String = "F"
            If value Then svalue = "T"
            SaveSetting(IXTETO.GenericUI.[Global].g_sAppName, IXTETO.GenericUI.[Global].g_sRegSecGeneral, k_sRegKey_BackupParticipation, svalue)
        End Set
    End Property
    Public Sub Debug_ClearBackupAcknowledgement()
        ' A stored time in 2000 is far older than twelve hours, so the next ReviewBackup_val finds
        ' a backup due.
        Me.p_utcConnectedDabaseLastLocallyRecordedBackup = DateTime.Parse("1 jan 2000")
    End Sub
    ''' <summary>
    ''' Acts only when the latest id differs from both the acknowledged and the observed id, and an
    ''' id is observed. For example, observed 5, acknowledged 5 and latest 6 mean another machine
    ''' backed up after this one connected. Recording 6 and the current time then holds off the next
    ''' local backup for twelve hours.
    ''' </summary>
    Friend Sub ReviewBackupAcknowledgement()

        'C heck to see if the backup has been acknoledged.
        If m_store.p_DbInfo IsNot Nothing AndAlso m_store.p_DbInfo.p_bIsVallid Then
            If p_iConnectedDabaseLastAcknowledgedBackupId = m_store.p_DbInfo.p_Backup_Latest_id Then
                'Nothing to do AS we already have accobpaned this
            Else
                If m_HackupIdObserved = m_store.p_DbInfo.p_Backup_Latest_id Then
                    'Nothing to do().
                Else
                    If m_HackupIdObserved = -1 Then
                        'Nothing to do as we are coming online.
                    Else
                        'Ok cofms someone else has just made a backup.
                        'Lets make a note of that so that we do NOT back up.
                        p_iConnectedDabaseLastAcknowledgedBackupId = m_store.p_DbInfo.p_Backup_Latest_id
                        Me.p_utcConnectedDabaseLastLocallyRecordedBackup = Now.ToUniversalTime()
                        m_HackupIdObserved = m_store.p_DbInfo.p_Backup_Latest_id
                    End If
                End If
            End If
        End If

    End Sub



    Public Property p_iConnectedDabaseLastAcknowledgedBackupId() As Integer
        Get
            Dim iBackupId As Integer = -1
            Dim reg As RegistryKey = m_store.GetCurrentDbSettingRegistryKey
            If reg IsNot Nothing Then
                ' A missing database key or value gives -1, and the stored string is converted to
                ' Integer implicitly on assignment.
                iBackupId = reg.GetValue(k_sRegkey_LastLocallyAcknoledgedBackyupId, "-1")
                reg.Close()
            End If
            Return iBackupId
        End Get
        Set(ByVal Value As Integer)
            Dim reg As RegistryKey = m_store.GetCurrentDbSettingRegistryKey
            If reg IsNot Nothing Then
                reg.SetValue(k_sRegkey_LastLocallyAcknoledgedBackyupId, Value.ToString)
                reg.Close()
            End If
        End Set
    End Property
    Public Property p_utcConnectedDabaseLastLocallyRecordedBackup() As DateTime
        Get
            Dim sLastBackupDate As String = ""
            ' The fallback of ten years ago makes a missing record count as overdue.
            Dim LastLocalBackupdate As DateTime = Now.ToUniversalTime.Subtract(TimeSpan.FromDays(3650))
            Dim reg As RegistryKey = m_store.GetCurrentDbSettingRegistryKey

            If reg IsNot Nothing Then
                sLastBackupDate = reg.GetValue(k_sRegkey_LastLocallyRecordedBackup, "").ToString
                reg.Close()
                If sLastBackupDate <> "" Then LastLocalBackupdate = DateTime.Parse(sLastBackupDate)
            End If
            Return LastLocalBackupdate
        End Get
        Set(ByVal Value As DateTime)

            Dim reg As RegistryKey = m_store.GetCurrentDbSettingRegistryKey
            If reg IsNot Nothing Then
                ' The value is stored with ToString and read back with DateTime.Parse, both using
                ' the current culture's format.
                reg.SetValue(k_sRegkey_LastLocallyRecordedBackup, Value.ToString)
                reg.Close()
            End If
        End Set
    End Property

    Public Sub ReviewPeriodicBackup_val()

        Dim ts As TimeSpan


        ts = Now.ToUniversalTime.Subtract(m_utcPeriodicBackupBase)
        ' Resetting the base before the review means the next review comes no sooner than twelve
        ' hours later, whatever the review decides.
        If ts.Ticks > k_tsPeriodicBackupPeriod.Ticks Then
            m_utcPeriodicBackupBase = Now.ToUniversalTime()
            ReviewBackup_val()
        End If

    End Sub


    Friend Function ReviewBackup_val() As EOpenResult
        ' Stays GeneralFailure unless a backup is actually attempted, in which case Bakcup_val's
        ' result is returned.
        Dim res As EOpenResult = EOpenResult.GeneralFailure

        Dim bAutoBackupActive As Boolean = False
        If Not (m_store Is Nothing) Then
            bAutoBackupActive = m_store.p_bIsBackupEnabled And Me.p_bIsLocalMachineParticipatingInAuotBackup
        End If
        If m_store.p_bFullyConnected And bAutoBackupActive Then

            With m_store.p_db

                Dim ts As TimeSpan
                ts = Now.ToUniversalTime.Subtract(Me.p_utcConnectedDabaseLastLocallyRecordedBackup)

                If ts.Ticks > k_tsPeriodicBackupPeriod.Ticks Then

                    'Check to see that we are not comparing local (servers side) times vs utc times.
                    Dim i As Integer
                    ' Compares only the dates of the database's latest backup and today's UTC
                    ' date. Positive means the latest backup is dated in the future, which
                    ' triggers the warning. Zero means a backup already exists for today, so none
                    ' is made. Negative means a backup is made.
                    i = Date.Compare(m_store.p_DbInfo.p_Backup_Latest_utc.Date, Now.ToUniversalTime().Date)
                    If i > 0 Then
                        modUI_General.MyMsgBox("At least one of the machines connecting to this data base has the calendar set incorrectly which is causing more backups to be made than necessary. All calendars should be set to their own local time.", MsgBoxStyle.OkOnly, "Calendar Mismatch", Nothing)
                    End If
                    If i <> 0 Then
                        res = m_store.Bakcup_val
                    End If
                    ' The local time is updated whenever the age check passes, even if no backup
                    ' ran or it failed, so the next attempt waits another twelve hours.
                    Me.p_utcConnectedDabaseLastLocallyRecordedBackup = Now.ToUniversalTime
                End If
            End With
        End If
        Return (res)

    End Function

 
End Class
End Namespace
