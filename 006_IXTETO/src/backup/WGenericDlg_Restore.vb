' Puts a WRestore panel, built from the given backups, inside a fixed-size OK/Cancel dialog. OK
' stays disabled until the panel raises its selection event. After the dialog closes, the caller
' reads the chosen backup through p_bkSelected. The window name set for UI automation is passed on
' to the panel, and both names are cleared on close.
Option Strict Off
Option Explicit On 

Imports IXTETO.UI_General
Imports IXTETO.general
Imports IXTETO.UI_Help
Imports IXTETO.UI_Page
Imports IXTETO.Store

Namespace backup
''' -----------------------------------------------------------------------------
''' Project	 : IXTETO
''' Class	 : WGenericDlg_Restore
''' -----------------------------------------------------------------------------
Friend Class WGenericDlg_Restore
	Inherits WGenericDlg
	#Region "Class Properties:"
	Private WithEvents c_restore As WRestore
	#End Region
	#Region "Ctor:"
	Public Sub New(ByVal store As CStore, ByVal aBackups As CBackup())
		MyBase.New(store, "", "")
		c_restore = New WRestore(store, aBackups)
		' Page content:
		SetNameAndHint("Restore", "")
		SetButtonPackage(EButtonPackage.OKCancel)
		SetButtonEnableState(False, True, False, False)	' no OK at start
		SetPanel(c_restore, EAutoPosition.Centre)			' the content panel that holds the data entry controls
		SetDlgSizeAndPosition(340, 420, ESizingPolicy.FixedSize, 0, -1)

		' Help stuff:
		AddHelpLink(modHelp.k_linkdescHelpLink_Backup_Intro)
		SetWinName("RestoreDlg")
	End Sub
	#End Region
	#Region "Handle deactivation of controls, settings of buttons, etc."
	Protected Overrides Sub OnClosed(ByVal e As EventArgs)
		MyBase.OnClosed (e)
		ClearWinName
	End Sub
	Private Sub c_restore_Event_SelectedBackupChanged(ByVal sender As Object, ByVal e As EventArgs) Handles c_restore.Event_SelectedBackupChanged
		' OK is enabled only while the panel has a backup selected. The other button states repeat
		' the constructor's values.
		SetButtonEnableState(c_restore.p_bkSelected IsNot Nothing, True, False, False)
	End Sub
	#End Region
	#Region "Utils for UI Automation tests:"
	Friend Overrides Sub SetWinName(ByVal sWinName As String)
		MyBase.SetWinName(sWinName)
		' The panel's name comes from the dialog's, so "RestoreDlg" becomes "RestoreDlg.Restore".
		c_restore.SetWinName(sWinName & ".Restore")
	End Sub
	Friend Overrides Sub ClearWinName
		MyBase.ClearWinName
		c_restore.ClearWinName
	End Sub
	#End Region
	Public ReadOnly Property p_bkSelected As CBackup
		Get
			' Read live from the panel. It is Nothing when no backup is selected.
			Return c_restore.p_bkSelected
		End Get
	End Property
End Class

End Namespace
