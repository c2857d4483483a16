' A Windows form for setting up and driving a CServer. The user picks a system folder, a port and
' a password, then starts or stops listening. A log pane is fed by CLogTarget_Thread events: new
' comments are buffered and a timer appends them in batches. The constructor loads the settings
' and the log, then assigns the WithEvents log target last, so log events are handled only from
' then on. An autostart option copies a shortcut into the user's Startup folder, and on close it
' writes a settings script next to the application.
Imports System.IO
Imports CmdMessaging
Imports IXTETO.GenericUI
Imports IXTETO.GenericUI.[Global]
Imports IXTETO.general.CEventArgs_ObjReturn
Imports IXTETO.general.modGeneral
Imports IXTETO.general.PubGen
Imports IXTETO.Storage
Imports IXTETO.UI_General.modPublicUI_General
Imports IXTETO.UI_General.modUI_General


Public Class WServer


    ''' <summary>
    ''' OnQuit only raises this event, so whatever handles it decides what quitting does.
    ''' </summary>
    Public Event Event_Quit As general.EventType_NoArgs
    ''' <summary>
    ''' SetEnabling reads this server's listening state, so it must be set before SetEnabling first
    ''' runs. It is released on close.
    ''' </summary>
    Dim m_server As CServer

    ''' <summary>
    ''' Because this field is declared WithEvents, assigning it attaches the CommentAdded and
    ''' ListCleared handlers below, and setting it to Nothing detaches them.
    ''' </summary>
    Private WithEvents m_LogTarget As CLogTarget_Thread

    Const k_sAutostartScripFileName As String = "Autostart.txt"
    Const k_sAutostartShortcutSourceFileName As String = "Autostart.lnk"
    Const k_sAutostartShortcutDestFileName As String = "BrabeVik.lnk"

    ''' <summary>
    ''' Set each time a log comment arrives; the timer measures the quiet time since the last
    ''' comment from it.
    ''' </summary>
    Private m_dateLastAction As Date = Now
    ''' <summary>
    ''' Registry value name under the general section. It is passed to the file picker and is
    ''' updated after each successful log save.
    ''' </summary>
    Const k_sRegKey_LastLogFile As String = "LastLogFile"

#Region "Handle Quit requests"
    Protected Overridable Sub OnQuit()

        RaiseEvent Event_Quit(Me, New System.EventArgs())

    End Sub
    Private Sub c_btnQuit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_btnQuit.Click

        OnQuit()

    End Sub
#End Region

#Region "Event handling"
    ''' <summary>
    ''' Runs SetEnabling again once the form is loaded, so the buttons, title and icon match the
    ''' server's current state.
    ''' </summary>
    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        MyBase.OnLoad(e)
        SetEnabling()
    End Sub
    ''' <summary>
    ''' Clearing m_LogTarget detaches the log handlers from the closed form. Clearing the message
    ''' box parent undoes SetMsgBoxParentForm from the constructor.
    ''' </summary>
    Protected Overrides Sub OnClosed(ByVal e As System.EventArgs)
        MyBase.OnClosed(e)
        m_server = Nothing
        m_LogTarget = Nothing
        ClearMsgBoxParentForm(Me)
    End Sub
    ''' <summary>
    ''' Autostart counts as on exactly when the shortcut file exists in the Startup folder; its
    ''' contents are not checked.
    ''' </summary>
    Public Function IsAutostartShortCutInPlace() As Boolean
        Dim sAutostartDestination As String = GetAutoStartShortcutFileDestinationPath()
        If My.Computer.FileSystem.FileExists(sAutostartDestination) Then
            Return True
        End If
        Return False
    End Function
    Private Function GetAutoStartShortcutFileDestinationPath() As String
        ' Environment.SpecialFolder.Startup is the current user's Startup folder, and Windows runs
        ' the shortcuts in it at logon.
        Dim sAutostartLinkDir As String = Environment.GetFolderPath(Environment.SpecialFolder.Startup)
        Return sAutostartLinkDir & "\" & k_sAutostartShortcutDestFileName
    End Function
    Private Function GetAutoStartShortcutFileSourcePath() As String
        Dim sAutostartLinkDir As String = g_AppData.StartupPath
        Return sAutostartLinkDir & "\" & k_sAutostartShortcutSourceFileName

    End Function

    Private Function GetAutoStartScriptFilePath() As String
        Dim sAutostartLinkDir As String = g_AppData.StartupPath
        Return sAutostartLinkDir & "\" & k_sAutostartScripFileName
    End Function
    ''' <summary>
    ''' Deletes only when the shortcut is present, so unchecking autostart with no shortcut does
    ''' nothing.
    ''' </summary>
    Private Function EnsureAutoStartShortcutRemoved() As Boolean
        If IsAutostartShortCutInPlace() Then
            My.Computer.FileSystem.DeleteFile(GetAutoStartShortcutFileDestinationPath())
        End If

    End Function
    ''' <summary>
    ''' Copies only when the shortcut is missing, so an existing shortcut is kept as it is. Copy
    ''' exceptions are not caught here.
    ''' </summary>
    Private Sub EnsureAutostartShortcutInPlace()

        If Not IsAutostartShortCutInPlace() Then
            My.Computer.FileSystem.CopyFile(GetAutoStartShortcutFileSourcePath, GetAutoStartShortcutFileDestinationPath)
        End If
    End Sub
    ''' <summary>
    ''' Runs only when autostart is checked. The shortcut is copied first, then the script is
    ''' rewritten. Any error is shown with OK and Cancel.
    ''' </summary>
    Protected Overrides Sub OnClosing(ByVal e As System.ComponentModel.CancelEventArgs)
        MyBase.OnClosing(e)
        If Me.c_chAutostart.Checked Then
            EnsureAutostartShortcutInPlace()

            ' Autostart is checked, set up the startup script file
            Dim sError As String = ""
            Dim swAutoStartScript As System.IO.StreamWriter
            ' With no folder the script is not written, though the shortcut has already been
            ' copied.
            If p_sSystemFolder = "" Then
                sError = "User must specify a folder to contain the database."
            End If

            ' Set up the file writer
            If sError = "" Then
                Try
                    ' False means overwrite, so each close rewrites the script from scratch.
                    swAutoStartScript = New System.IO.StreamWriter(GetAutoStartScriptFilePath, False)
                Catch ex As Exception
                    sError = SafeExMsg(ex, "Internal Error.")
                    swAutoStartScript = Nothing
                End Try
            End If
            ' Write file
            If Not swAutoStartScript Is Nothing Then
                ' Write out the server settings
                swAutoStartScript.WriteLine(p_sSystemFolder)
                ' With folder D:\Data, password abc and the default port, the script holds two
                ' lines: D:\Data, then pswd=abc.
                If p_sPassword <> "" Then
                    swAutoStartScript.WriteLine("pswd=" & p_sPassword)
                End If
                If p_iPort <> k_iServerPort_Default Then
                    swAutoStartScript.WriteLine("port=" & p_iPort.ToString)
                End If

                ' close the file
                Try
                    swAutoStartScript.Close()
                Catch ex As Exception
                    sError = SafeExMsg(ex, "Internal Error.")
                End Try

            End If
            If sError <> "" Then
                ' Cancel keeps the form open so the user can correct the settings; OK lets the
                ' close go ahead anyway.
                If MsgBox(sError, MsgBoxStyle.OkCancel, "Unable to setup autostart.") = MsgBoxResult.Cancel Then
                    e.Cancel = True
                End If
            End If
        End If

    End Sub
#End Region

    ''' <summary>
    ''' LogTarget must not be Nothing, because GetComments is called on it. The settings are copied
    ''' only when both the server and its m_ServerSetup exist.
    ''' </summary>
    Public Sub New(ByVal server As CServer, ByVal LogTarget As CLogTarget_Thread)

        SetMsgBoxParentForm(Me)
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        m_server = server
        ' Get the starting values from the server
        If (Not m_server Is Nothing) AndAlso (Not m_server.m_ServerSetup Is Nothing) Then
            ' The property setters also choose the matching radio buttons and enable the text
            ' boxes.
            p_sSystemFolder = m_server.m_ServerSetup.p_sSystemPath
            p_iPort = m_server.m_ServerSetup.p_iPort
            p_sPassword = m_server.m_ServerSetup.p_sPassword
        End If

        ' Initialize empty Log 
        c_tbLog.Text = ""

        ' Preload the Log
        Dim sComment As String = ""
        ' Comments that exist at this point go straight into the text box and bypass the timer's
        ' buffer.
        For Each sComment In LogTarget.GetComments
            c_tbLog.AppendText(sComment & vbCrLf)
        Next

        ' Make sure the most recent is visible.
        EnsureEndOfLogVisible()

        ' Set check box appropriately
        c_chAutostart.Checked = IsAutostartShortCutInPlace()

        ' Enable everything
        SetEnabling()

        ' From here on, new comments reach m_zUnaddedLogComments through the CommentAdded handler.
        m_LogTarget = LogTarget

    End Sub

#Region "Settings properties"
    ''' <summary>
    ''' If the default radio is checked or the text is blank, the getter returns the default port.
    ''' Otherwise it parses the text with CInt, and text that cannot be parsed yields 0. For example
    ''' "8080" gives 8080, "12.6" rounds to 13, and "abc" gives 0.
    ''' </summary>
    Public Property p_iPort() As Integer
        Get
            If c_rbDefaultPort.Checked Then
                Return k_iServerPort_Default
            End If
            Dim sPort As String = c_tbPort.Text.Trim
            Dim iPort As Integer
            If sPort = "" Then
                Return k_iServerPort_Default
            Else
                Try
                    iPort = CInt(sPort)
                Catch ex As Exception
                    iPort = 0
                End Try

                Return iPort
            End If
        End Get
        Set(ByVal Value As Integer)
            ' 0 is treated like the default, so a port that failed to parse comes back in as the
            ' default selection.
            If Value = k_iServerPort_Default Or Value = 0 Then
                c_rbDefaultPort.Checked = True
                c_tbPort.Text = ""
                c_tbPort.Enabled = False
            Else
                c_rbSpecifyPort.Checked = True
                c_tbPort.Text = Value.ToString
                c_tbPort.Enabled = True
            End If
        End Set
    End Property
    Private Sub c_rbSpecifyPort_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_rbSpecifyPort.Click
        ReviewEnabling()

    End Sub
    Private Sub c_rbDefaultPort_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_rbDefaultPort.Click
        ReviewEnabling()

    End Sub
    ''' <summary>
    ''' Each text box is enabled only while its "specify" radio is checked; every radio's Click
    ''' handler calls this.
    ''' </summary>
    Sub ReviewEnabling()
        c_tbPort.Enabled = c_rbSpecifyPort.Checked
        c_tbPassword.Enabled = c_rbSpecifyPassword.Checked

    End Sub
    ''' <summary>
    ''' The getter returns an empty string for "no password". Otherwise it returns the trimmed text,
    ''' which can still be empty if the box is blank. The setter trims its value, and a non-empty
    ''' value selects the specify radio.
    ''' </summary>
    Public Property p_sPassword() As String
        Get
            If c_rbNoPassword.Checked Then
                Return ""
            Else
                Return c_tbPassword.Text.Trim
            End If
        End Get
        Set(ByVal vNewValue As String)
            ' Make sure text is trimmed
            vNewValue = vNewValue.Trim
            If vNewValue <> "" Then
                c_tbPassword.Text = vNewValue
                c_tbPassword.Enabled = True
                c_rbSpecifyPassword.Checked = True
            Else
                c_tbPassword.Text = ""
                c_tbPassword.Enabled = False
                ' vNewValue is always empty in this branch, so this always checks the no-password
                ' radio.
                c_rbNoPassword.Checked = (vNewValue = "")
            End If
        End Set
    End Property
    Public Property p_sSystemFolder() As String
        Get
            ' Returns the raw text, untrimmed; ValidateServerSettings decides whether it is
            ' acceptable.
            Return c_tbSystemPath.Text
        End Get
        Set(ByVal Value As String)
            c_tbSystemPath.Text = Value
        End Set
    End Property
    ''' <summary>
    ''' An empty string means the settings are valid; anything else is the message to show.
    ''' </summary>
    Public Function IsVallid() As String
        Return CServer.ValidateServerSettings(p_sSystemFolder, p_iPort, p_sPassword)
    End Function
#End Region

    ''' <summary>
    ''' Validates first, then passes the values on the controls to Setup, then starts listening. A
    ''' False from StartListning becomes a generic message. SetEnabling runs either way, so the
    ''' controls reflect whatever state resulted.
    ''' </summary>
    Private Sub c_btnListen_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_btnListen.Click
        Dim sError As String = IsVallid()
        If sError = "" Then
            m_server.Setup(p_sSystemFolder, p_sPassword, p_iPort)
            If sError = "" Then
                If Not m_server.StartListning("") Then
                    sError = "Error starting socket."
                End If
            End If
        End If
        If sError <> "" Then
            MsgBox(sError, , "Can not start the server.")
        End If
        SetEnabling()
    End Sub
    ''' <summary>
    ''' Only requests the stop and does not call SetEnabling, so the buttons keep showing the
    ''' listening state until SetEnabling runs again.
    ''' </summary>
    Private Sub c_btnStopListening_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_btnStopListening.Click
        If Not m_server Is Nothing Then
            m_server.Begin_StopListning()
        End If
    End Sub
    ''' <summary>
    ''' While listening, the settings groups are locked so the shown values stay the ones the server
    ''' was set up with. The title shows the port read back from the controls.
    ''' </summary>
    Public Sub SetEnabling()
        Dim bListnning As Boolean = m_server.p_bIsListning

        Me.c_btnListen.Enabled = Not bListnning
        Me.c_btnStopListening.Enabled = bListnning
        Me.c_gbPort.Enabled = Not bListnning
        Me.c_gbPassword.Enabled = Not bListnning
        Me.c_gbSystemFolder.Enabled = Not bListnning
        If bListnning Then
            Me.Text = "BrabeVik Server - Listening on " & p_iPort.ToString
            Me.Icon = GetServerActiveIcon()
        Else
            Me.Text = "BrabeVik Server - Idle"
            Me.Icon = GetServerInactiveIcon()
        End If
    End Sub
    Private Sub c_rbNoPassword_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_rbNoPassword.Click
        ReviewEnabling()

    End Sub
    Private Sub c_rbSpecifyPassword_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_rbSpecifyPassword.Click
        ReviewEnabling()
    End Sub

    ''' <summary>
    ''' Placing the caret at the end and scrolling to it brings the newest line into view.
    ''' </summary>
    Public Sub EnsureEndOfLogVisible()
        c_tbLog.SelectionStart = c_tbLog.TextLength
        c_tbLog.ScrollToCaret()
    End Sub

    ''' <summary>
    ''' Comments received but not yet shown. After each flush and on a clear it is replaced with a
    ''' new Collection rather than emptied.
    ''' </summary>
    Private m_zUnaddedLogComments As New Collection
    ''' <summary>
    ''' Buffering instead of appending at once lets bursts of comments reach the text box in one
    ''' timer flush. The scroll here happens before the buffered text is added.
    ''' </summary>
    Private Sub m_LogTarget_Event_CommentAdded(ByVal sender As Object, ByVal e As general.CEventArgs_ObjReturn) Handles m_LogTarget.Event_CommentAdded
        m_zUnaddedLogComments.Add(CStr(e.m_objReturn))

        EnsureEndOfLogVisible()
        m_dateLastAction = Now
    End Sub

    ''' <summary>
    ''' Clears the shown text and the pending buffer together, so stale comments cannot reappear on
    ''' the next flush.
    ''' </summary>
    Private Sub m_LogTarget_Event_ListCleared(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_LogTarget.Event_ListCleared
        c_tbLog.Text = ""
        m_zUnaddedLogComments = New Collection

    End Sub

    Private Sub WServer_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.DoubleClick

    End Sub

    ''' <summary>
    ''' Writes every comment held by the log target, one per line, rather than the text box
    ''' contents. An empty file name skips saving. FileMode.Create replaces an existing file.
    ''' </summary>
    Private Sub c_btnSaveLog_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_btnSaveLog.Click
        Dim sDirectory As String = ""
        Dim sFileName As String = GetStandardFileNameFromUser("Text(*.txt)|*.txt", k_sRegKey_LastLogFile, EFileStreamType.Write, Me, sDirectory)
        If sFileName <> "" Then
            Dim sError As String = ""
            ' Create replaces an existing file; any failure comes back in sError and is
            ' shown below.
            Dim fsReportFile As FileStream = SafeOpenFileStream(sFileName, FileMode.Create, FileAccess.Write, FileShare.None, sError)
            If Not fsReportFile Is Nothing Then
                Dim swLogFile As New StreamWriter(fsReportFile)
                Dim sComment As String
                For Each sComment In m_LogTarget.GetComments
                    swLogFile.WriteLine(sComment)
                Next
                swLogFile.Close()
                ' Save the file name
                SaveSetting(g_sAppName, g_sRegSecGeneral, k_sRegKey_LastLogFile, sFileName)
            Else
                MyMsgBox(sError, , "Could not open '" & sFileName & "'")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only asks the log target to clear; the text box empties when the target raises
    ''' Event_ListCleared.
    ''' </summary>
    Private Sub c_btnClearLog_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_btnClearLog.Click
        m_LogTarget.ClearLog()
    End Sub

    Private Sub c_timerLog_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_timerLog.Tick
        ' Flushes when more than 100 comments are pending or when more than 2000 ticks (0.2 ms)
        ' have passed since the last comment. For example, 150 pending comments flush at once, and
        ' 10 pending flush on any tick that comes after that short quiet gap.
        If m_zUnaddedLogComments.Count > 100 Or Now.Subtract(m_dateLastAction).CompareTo(TimeSpan.FromTicks(2000)) > 0 Then
            Dim sText As String
            For Each sText In m_zUnaddedLogComments
                c_tbLog.AppendText(sText & vbCrLf)
            Next
            m_zUnaddedLogComments = New Collection
        End If
    End Sub

    Private Sub c_btnDatabasePath_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_btnDatabasePath.Click
        ' The dialog opens at the current folder, and the folder changes only when the user
        ' confirms with OK.
        Dim fbdBrowse As New FolderBrowserDialog

        fbdBrowse.RootFolder = Environment.SpecialFolder.MyComputer
        fbdBrowse.SelectedPath = p_sSystemFolder
        If fbdBrowse.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
            p_sSystemFolder = fbdBrowse.SelectedPath
        End If

    End Sub

    ''' <summary>
    ''' Unchecking removes the shortcut at once. Checking does nothing until the form closes, when
    ''' OnClosing copies the shortcut and writes the script.
    ''' </summary>
    Private Sub c_chAutostart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_chAutostart.Click
        If Not c_chAutostart.Checked Then
            ' Remove the autostart shortcut from the user's Startup folder
            EnsureAutoStartShortcutRemoved()
        End If
    End Sub
End Class
