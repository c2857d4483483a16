' Runs a server as a notification-area icon with a context menu, and optionally a control window
' for it. On load it records the application paths, routes logging to a shared thread log target
' and builds the menu. It then either configures the server from command-line arguments and starts
' listening at once, or applies settings stored between runs and opens the control window.
' ReviewMenuItemEnabling keeps the menu, tooltip and icon in step with whether the window exists
' and whether the server is listening. Window-close and server events call it, and Quit writes the
' settings back.
Imports IXTETO
Imports IXTETO.UI_General
Imports IXTETO.general
Imports IXTETO.GenericUI
Imports IXTETO.Storage

Public Class SysTray
	''' <summary>
	''' Load reads the three keys under this app name and section when there is no command-line
	''' start, and Quit writes them back, so settings carry over between runs.
	''' </summary>
	Private Const k_sServerAppName As String = "DataEaseServer"
	Private Const k_sServerGeneral As String = "general"
	Private Const k_sServerKey_SystemFolder As String = "SystemFolder"
	Private Const k_sServerKey_Port As String = "Port"
	Private Const k_sServerKey_Password As String = "Password"

	Private m_tsiQuit As ToolStripItem
	Private m_tsiShow As ToolStripItem
	Private m_tsiHide As ToolStripItem
	Private m_tsiStopListning As ToolStripItem
	Private m_tsiStartListning As ToolStripItem

    ''' <summary>
    ''' Declared WithEvents so the Handles clauses below receive window and server events. A Nothing
    ''' window means no control window is open.
    ''' </summary>
    Friend WithEvents g_ServerWindow As WServer
    Friend WithEvents g_server As CServer
    ''' <summary>
    ''' The same log target is installed on g_Log at load and handed to every new WServer.
    ''' </summary>
    Private m_LogTarget_List As New CLogTarget_Thread

	Public Sub New()
		MyBase.New()
		InitializeComponent()
	End Sub

	Private Sub g_ServerWindow_Event_Quit(ByVal sender As Object, ByVal e As EventArgs) Handles g_ServerWindow.Event_Quit
		Quit()
	End Sub
	Private Sub g_ServerWindow_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles g_ServerWindow.FormClosed
		' A closed form cannot be shown again, so the reference is cleared and the next
		' EnsureServerControlFormLaunched builds a fresh window.
		g_ServerWindow = Nothing
		ReviewMenuItemEnabling()
	End Sub

	''' <summary>
	''' g_server and the menu items must exist before ReviewMenuItemEnabling runs, because it
	''' dereferences all of them.
	''' </summary>
	Private Sub SysTray_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		Dim AppData As New CAppData

		AppData.ExecutablePath = Application.ExecutablePath
		AppData.LocalUserAppDataPath = Application.LocalUserAppDataPath
		AppData.StartupPath = Application.StartupPath
		AppData.UserAppDataPath = Application.UserAppDataPath

		PubGen.p_AppData = AppData

		SetMsgBoxParentForm(Me)
		g_server = New CServer
        m_LogTarget_List.StartLogging("")
		g_Log.SetLogTarget(m_LogTarget_List)
		g_Log.PushLevel("Coms", ell.Details)
		Storage.CServer.GuaranteedApplicaitonDatabaseFolderExists()
		' Each Add returns the created ToolStripItem, which is kept so its Enabled state can be
		' toggled later.
		m_tsiQuit = c_NotifyIcon.ContextMenuStrip.Items.Add("Quit.", Nothing, AddressOf QuitHandler)
		m_tsiShow = c_NotifyIcon.ContextMenuStrip.Items.Add("Show control dialog.", Nothing, AddressOf ShowControlWindow_Handler)
		m_tsiHide = c_NotifyIcon.ContextMenuStrip.Items.Add("Hide control dialog.", Nothing, AddressOf HideControlWindow_Handler)
		m_tsiStartListning = c_NotifyIcon.ContextMenuStrip.Items.Add("Start 'Listning'", Nothing, AddressOf StartListning_Handler)
		m_tsiStopListning = c_NotifyIcon.ContextMenuStrip.Items.Add("Stop 'Listning'", Nothing, AddressOf StopListning_Handler)

		Dim bDoneCmdStart As Boolean = False
		Dim sLogFileName As String = ""
		' My.Application.CommandLineArgs excludes the executable path, while
		' Environment.GetCommandLineArgs on the next call includes it as element 0.
		Dim nArgsCnt As Integer = My.Application.CommandLineArgs.Count

		If nArgsCnt > 0 Then
			bDoneCmdStart = g_server.SetupFromCmdLineArgs(Environment.GetCommandLineArgs, "")
		End If

		' A successful command-line setup starts listening without showing the window. Otherwise
		' the stored settings are applied and the window is opened so the user can adjust them.
		If bDoneCmdStart Then
            g_server.StartListning("")
		Else
			Dim sPassword As String = ""
			Dim nPort As Integer = k_iServerPort_Default
			Dim sSystemFolder As String = ""

			sSystemFolder = GetSetting(k_sServerAppName, k_sServerGeneral, k_sServerKey_SystemFolder, "")
			' An absent key yields the default port's text, so CInt returns k_iServerPort_Default.
			nPort = CInt(GetSetting(k_sServerAppName, k_sServerGeneral, k_sServerKey_Port, k_iServerPort_Default.ToString))
			sPassword = GetSetting(k_sServerAppName, k_sServerGeneral, k_sServerKey_Password, "")

			g_server.Setup(sSystemFolder, sPassword, nPort)
			EnsureServerControlFormLaunched()
		End If

		If sLogFileName = "" Then sLogFileName = Application.UserAppDataPath & "\BrabeVikServerLogFile"
		ReviewMenuItemEnabling()
	End Sub

	''' <summary>
	''' The base close runs first, then the message-box parent is released and logging stops.
	''' </summary>
	Protected Overrides Sub OnClosed(ByVal e As System.EventArgs)
		MyBase.OnClosed(e)
		ClearMsgBoxParentForm(Me)

		g_Log.StopLogging()
	End Sub

	Private Sub Quit()
		' Hiding first lets FormClosed clear g_ServerWindow. Settings are saved only when the
		' server is set up, so stored values are not overwritten otherwise.
		EnsureServerControlFormHidden()
		g_server.Begin_StopListning()
		If g_server.p_bIsSetup = True Then
			SaveSetting(k_sServerAppName, k_sServerGeneral, k_sServerKey_SystemFolder, g_server.p_sSystemFolder)
			SaveSetting(k_sServerAppName, k_sServerGeneral, k_sServerKey_Port, g_server.p_iPort.ToString)
			SaveSetting(k_sServerAppName, k_sServerGeneral, k_sServerKey_Password, g_server.p_sPassword)
		End If
		' The icon leaves the tray while the display connection is still open.
		c_NotifyIcon.Dispose()
		Close()
		g_server = Nothing
	End Sub
	Public Sub QuitHandler(ByVal sender As Object, ByVal e As EventArgs)
		Quit()
	End Sub
	''' <summary>
	''' Show/Hide and Start/Stop are each mutually exclusive. For example, listening on port 5000
	''' gives the tooltip "Listing on 5000" and the active icon.
	''' </summary>
	Public Sub ReviewMenuItemEnabling()
		m_tsiQuit.Enabled = True
		m_tsiShow.Enabled = (g_ServerWindow Is Nothing)
		m_tsiHide.Enabled = Not (g_ServerWindow Is Nothing)
		m_tsiStartListning.Enabled = Not g_server.p_bIsListning
		m_tsiStopListning.Enabled = g_server.p_bIsListning
		If g_server.p_bIsListning Then
			Me.c_NotifyIcon.Text = "Listing on " & g_server.m_ServerSetup.p_iPort.ToString
			Me.c_NotifyIcon.Icon = GetServerActiveIcon()
		Else
			Me.c_NotifyIcon.Text = "Not Listning"
			Me.c_NotifyIcon.Icon = GetServerInactiveIcon()
		End If

	End Sub
	Public Sub ShowControlWindow_Handler(ByVal sender As Object, ByVal e As EventArgs)
		EnsureServerControlFormLaunched()
		ReviewMenuItemEnabling()
	End Sub
	Public Sub HideControlWindow_Handler(ByVal sender As Object, ByVal e As EventArgs)
		EnsureServerControlFormHidden()
		ReviewMenuItemEnabling()
	End Sub
	Public Sub StartListning_Handler(ByVal sender As Object, ByVal e As EventArgs)
		' A False result means listening did not start. The menu is refreshed either way.
		If g_server.StartListning("") = False Then
			MsgBox("Unable to start the server. Check the server settings.", MsgBoxStyle.OkOnly, "Error")
		End If
		ReviewMenuItemEnabling()
	End Sub
	Public Sub StopListning_Handler(ByVal sender As Object, ByVal e As EventArgs)
		' Only the stop request is made here. The menu is refreshed by the Event_StoppedListing
		' handler below.
		g_server.Begin_StopListning()
	End Sub

	Private Sub c_NotifyIcon_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles c_NotifyIcon.MouseDoubleClick
		EnsureServerControlFormLaunched()
		ReviewMenuItemEnabling()
	End Sub
	Public Sub EnsureServerControlFormLaunched()
		' An existing window is left as it is, so repeated calls do not open duplicates.
		If g_ServerWindow Is Nothing Then	'Create the server window

            g_ServerWindow = New WServer(g_server, m_LogTarget_List)
			g_ServerWindow.Show()
		End If
		ReviewMenuItemEnabling()
	End Sub
	Public Sub EnsureServerControlFormHidden()
		If (g_ServerWindow Is Nothing) = False Then
			' Closing raises FormClosed, which clears the reference before the refresh below.
			g_ServerWindow.Close()
		End If
		ReviewMenuItemEnabling()
	End Sub

	''' <summary>
	''' Server state changes refresh both the tray menu and, if open, the window's controls.
	''' </summary>
	Private Sub g_server_Event_Listing(ByVal sender As Object, ByVal e As System.EventArgs) Handles g_server.Event_Listing
		ReviewMenuItemEnabling()
		If Not g_ServerWindow Is Nothing Then g_ServerWindow.SetEnabling()
	End Sub
	Private Sub g_server_Event_StoppedListing(ByVal sender As Object, ByVal e As System.EventArgs) Handles g_server.Event_StoppedListing
		g_Log.Log("Coms", ell.Details, "Stopped Listening")
		ReviewMenuItemEnabling()
		If Not g_ServerWindow Is Nothing Then g_ServerWindow.SetEnabling()
	End Sub

End Class
