' Shows a fixed-size OK/Cancel dialog that hosts a WBackupOptions panel and seeds it with the
' auto-backup and local-participation settings. Afterwards it exposes the panel's values through
' read-only properties. Window names set on the dialog are passed on to the panel and cleared
' again when the dialog closes.
Namespace backup
Partial Friend Class WGenericDlg_BackupOptions : Inherits IXTETO.UI_General.WGenericDlg
    Private c_BackupOptions As WBackupOptions

    Friend Overrides Sub SetWinName(ByVal sWinName As String)
        MyBase.SetWinName(sWinName)
        ' The panel's name is the dialog's name with ".BckupOpts" appended, so it can be told
        ' apart from its host.
        c_BackupOptions.SetWinName(sWinName + ".BckupOpts")
    End Sub
    Friend Overrides Sub ClearWinName()
        MyBase.ClearWinName()
        c_BackupOptions.ClearWinName()
    End Sub

    Sub New(ByVal store As IXTETO.Store.CStore, ByVal bIsAutoBackupEnabled As Boolean, ByVal bIsLocalParticipating As Boolean, ByVal sDataBase As String)
        MyBase.New(store, "Automatic backup options", "")
        ' The panel must exist before SetWinName below, because the override passes the name on to
        ' it.
        c_BackupOptions = New WBackupOptions(sDataBase)


        SetWinName("Backup options")
        c_BackupOptions.p_bIsAutoBackupEnabled = bIsAutoBackupEnabled
        c_BackupOptions.p_bIsLocalParticipating = bIsLocalParticipating
        SetButtonPackage(IXTETO.UI_Page.EButtonPackage.OKCancel)
        SetButtonEnableState(True, True, False, False)
        SetPanel(c_BackupOptions, IXTETO.UI_General.EAutoPosition.Centre)
        SetDlgSizeAndPosition(500, 260, IXTETO.UI_General.ESizingPolicy.FixedSize, 0, -1)
        AddHelpLink(IXTETO.UI_Help.modHelp.k_linkdescHelpLink_Backup_Intro)
    End Sub

    Protected Overrides Sub OnClosed(ByVal e As System.EventArgs)
        MyBase.OnClosed(e)
        ClearWinName()
    End Sub

    Public ReadOnly Property p_bIsLocalParticipating() As Boolean
        Get
            Return c_BackupOptions.p_bIsLocalParticipating
        End Get
    End Property
    Public ReadOnly Property p_bIsAutoBackupEnabled() As Boolean
        Get
            Return c_BackupOptions.p_bIsAutoBackupEnabled
        End Get
    End Property
End Class
End Namespace
