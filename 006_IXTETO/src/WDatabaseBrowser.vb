' Lets the user pick a server (path, port, password) and a database name, keeps recently used
' servers and database locators in the store, and asks a server for its database list. Picking a
' server or pressing the fetch button goes through RequestDbListFromCurrentGrandPath, which opens
' an asynchronous socket connection; the connection's events either fill the list box or show a
' message, and each then disconnects. Picking a row in the list box copies it into the database
' name box, and every edit raises Event_SettingsChanged. m_bInhibitConnection keeps the
' constructor's loading of remembered entries from starting fetches, and m_bListShowsMessage keeps
' message rows from being taken as database names.
Imports IXTETO.general.modGeneral
Imports IXTETO.Storage


Friend Partial Class WDatabaseBrowser ' Functions
    ''' <summary>
    ''' Raised through OnSettingsChanged whenever the server, port, password or database text
    ''' changes or a port or password radio button is clicked.
    ''' </summary>
    Public Event Event_SettingsChanged As IXTETO.general.EventType_NoArgs
    ''' <summary>
    ''' Store keys under which the recently used lists are kept; the same key must be used to update
    ''' a list and to read it back.
    ''' </summary>
    Private Const k_sRegkey_PreviousDbLocators As String = "PreviousDbLocators"
    Private Const k_sRegkey_PreviousGrandPaths As String = "PreviousGrandPaths"

    ''' <summary>
    ''' Passes the name down to each child control as the given name plus a dot and the control's
    ''' own name; ClearWinName undoes the same set, so a control added to the form needs a line in
    ''' both methods.
    ''' </summary>
    Public Overrides Sub SetWinName(ByVal sWinName As String)
        MyBase.SetWinName(sWinName)
        Me.GroupBox1.SetWinName(sWinName + ".GroupBox1")
        Me.c_cbServerAddress.SetWinName(sWinName + ".c_cbServerAddress")
        Me.c_lbDatabases.SetWinName(sWinName + ".c_lbDatabases")
        Me.c_btnFetchDatabaseList.SetWinName(sWinName + ".btnFetchDatabaseList")
        Me.c_gbPort.SetWinName(sWinName + ".gbPort")
        Me.c_rbSpecifyPort.SetWinName(sWinName + ".rbSpecifyPort")
        Me.c_rbDefaultPort.SetWinName(sWinName + ".rbDefaultPort")
        Me.c_tbPort.SetWinName(sWinName + ".tbPort")
        Me.Label1.SetWinName(sWinName + ".Label1")
        Me.GroupBox2.SetWinName(sWinName + ".GroupBox2")
        Me.c_rbSpecifyPassword.SetWinName(sWinName + ".rbSpecifyPassword")
        Me.c_rbNoPassword.SetWinName(sWinName + ".rbNoPassword.")
        Me.c_tbPassword.SetWinName(sWinName + ".tbPassword")
        Me.c_cbDatabase.SetWinName(sWinName + ".cbDatabase")
        Me.Label2.SetWinName(sWinName + ".Label2")
        Me.GroupBox3.SetWinName(sWinName + ".GroupBox3")
    End Sub
    Public Overrides Sub ClearWinName()
        MyBase.ClearWinName()
        Me.GroupBox1.ClearWinName()
        Me.c_cbServerAddress.ClearWinName()
        Me.c_lbDatabases.ClearWinName()
        Me.c_btnFetchDatabaseList.ClearWinName()
        Me.c_gbPort.ClearWinName()
        Me.c_rbSpecifyPort.ClearWinName()
        Me.c_rbDefaultPort.ClearWinName()
        Me.c_tbPort.ClearWinName()
        Me.Label1.ClearWinName()
        Me.GroupBox2.ClearWinName()
        Me.c_rbSpecifyPassword.ClearWinName()
        Me.c_rbNoPassword.ClearWinName()
        Me.c_tbPassword.ClearWinName()
        Me.c_cbDatabase.ClearWinName()
        Me.Label2.ClearWinName()
        Me.GroupBox3.ClearWinName()
    End Sub


    ''' <summary>
    ''' True only when both the server path (trimmed, leading slashes removed) and the database name
    ''' are non-blank; port and password do not count.
    ''' </summary>
    Public ReadOnly Property p_bIsLoaded() As Boolean
        Get
            Return p_GrandPath.m_sPath <> "" And p_sName <> ""
        End Get
    End Property


    Public Sub OnSettingsChanged()
        RaiseEvent Event_SettingsChanged(Me, New System.EventArgs())
    End Sub

    '=========================================================================================
    '
    '-----------
    Public Sub New(ByVal store As IXTETO.Store.CStore)
        ' Runs InitializeComponent first, so the controls exist before the dropdowns are filled.
        Me.New()
        'prevent connections while loading
        m_store = store
        ' Both dropdowns read from m_store, so they can only be filled after the field is set.
        EnsurePreviuosGrandPathsDropDown()
        EnsurePreviuosDbLocatorsDropDown()
        ' While the flag is set, RequestDbListFromCurrentGrandPath and the server selection
        ' handler return at once, so copying in the first remembered entries starts no connection.
        m_bInhibitConnection = True
        If c_cbServerAddress.Items.Count > 0 Then p_GrandPath = c_cbServerAddress.Items(0)
        ' The cast holds because EnsurePreviuosDbLocatorsDropDown only ever adds CDbLocator items;
        ' only the name is taken here, since the server settings came from the other dropdown.
        If c_cbDatabase.Items.Count > 0 Then p_sName = CType(c_cbDatabase.Items(0), IXTETO.CDbLocator).m_sName
        m_bInhibitConnection = False
    End Sub
    '=========================================================================================
    '
    Private m_store As IXTETO.Store.CStore
    ''' <summary>
    ''' Set only by the constructor while it loads the first remembered entries.
    ''' </summary>
    Private m_bInhibitConnection As Boolean = False
    ''' <summary>
    ''' True while the list box holds the rows written by SetMessageInListBox rather than database
    ''' names; cleared when a real list is loaded.
    ''' </summary>
    Private m_bListShowsMessage As Boolean = False

    '=========================================================================================
    '
    Public Sub EnsurePreviuosDbLocatorsDropDown()
        ' Rebuilds the dropdown from scratch each time; the loop reads positions 1 through nH of
        ' the array, so position 0 is never shown.
        c_cbDatabase.Items.clear()
        Dim aDbLocators(10) As CDbLocator
        Dim nH As Integer
        GetPreviuosDbLocators(aDbLocators, nH)
        Dim ih As Integer
        For ih = 1 To nH
            c_cbDatabase.Items.Add(aDbLocators(ih))
        Next ih
    End Sub
    ''' <summary>
    ''' Records the locator in the store's list under its key, passing the factory the store uses to
    ''' rebuild CDbLocator objects, then refreshes the dropdown so it shows the new list.
    ''' </summary>
    Public Sub UpdatePreviousDbLocators(ByVal DbLocator As CDbLocator)
        m_store.UpdatePreviouss(k_sRegkey_PreviousDbLocators, DbLocator, AddressOf CDbLocator.BrFactory)
        EnsurePreviuosDbLocatorsDropDown()
    End Sub
    '=========================================================================================
    '
    Public Sub UpdatePreviousGrandPaths(ByVal GrandPath As IXTETO.Storage.CGrandPath)
        ' Same as UpdatePreviousDbLocators but for server paths, feeding the server address
        ' dropdown.
        m_store.UpdatePreviouss(k_sRegkey_PreviousGrandPaths, GrandPath, AddressOf IXTETO.Storage.CGrandPath.BrFactory)
        EnsurePreviuosGrandPathsDropDown()
    End Sub
    ''' <summary>
    ''' Reads the remembered locators and their count from the store under the locator key.
    ''' </summary>
    Public Sub GetPreviuosDbLocators( _
            ByRef aDbLocators As CDbLocator(), _
            ByRef iNumDbLocators As Integer _
            )
        m_store.GetPreviuos(k_sRegkey_PreviousDbLocators, aDbLocators, iNumDbLocators, AddressOf CDbLocator.BrFactory)
    End Sub
    Public Sub EnsurePreviuosGrandPathsDropDown()
        c_cbServerAddress.Items.clear()
        Dim aGrandPaths(10) As IXTETO.Storage.CGrandPath
        Dim nH As Integer
        GetPreviuosGrandPaths(aGrandPaths, nH)
        Dim ih As Integer
        For ih = 1 To nH
            c_cbServerAddress.Items.Add(aGrandPaths(ih))
        Next ih
    End Sub
    Public Sub GetPreviuosGrandPaths( _
            ByRef aGrandPaths As IXTETO.Storage.CGrandPath(), _
            ByRef iNumGrandPaths As Integer _
            )
        m_store.GetPreviuos(k_sRegkey_PreviousGrandPaths, aGrandPaths, iNumGrandPaths, AddressOf IXTETO.Storage.CGrandPath.BrFactory)
    End Sub
    '=========================================================================================
    '
    Public Property p_iPort() As Integer
        Get
            ' Falls back to k_iServerPort_Default when the default radio is checked, when the box
            ' is blank, or when CInt throws: " 5000 " gives 5000, while "abc" or "99999999999"
            ' (overflow) give the default.
            If c_rbDefaultPort.Checked Then Return k_iServerPort_Default
            Dim sPort As String = c_tbPort.Text.Trim
            If sPort = "" Then Return k_iServerPort_Default
            Dim iPort As Integer
            Try
                iPort = CInt(sPort)
            Catch ex As Exception ' CInt already gives syntax errors.
                iPort = k_iServerPort_Default
            End Try
            Return iPort
        End Get
        Set(ByVal iPort As Integer)
            ' Both the default port and 0 select the default radio with an empty box, so setting 0
            ' and reading back gives k_iServerPort_Default, not 0.
            If iPort = k_iServerPort_Default Or iPort = 0 Then
                c_rbDefaultPort.Checked = True
                c_tbPort.Text = ""
                c_tbPort.Enabled = False
            Else
                c_rbSpecifyPort.Checked = True
                c_tbPort.Text = iPort.ToString()
                c_tbPort.Enabled = True
            End If
            ' Keeps the text boxes' enabled state in line with the radio buttons just set.
            ReviewEnablings()
        End Set
    End Property
    '=========================================================================================
    '
    Public Property p_sPassword() As String
        Get
            ' With the no-password radio checked the typed text is ignored and an empty password
            ' is returned.
            If c_rbNoPassword.Checked Then Return ""
            Return c_tbPassword.Text.Trim
        End Get
        Set(ByVal sPassword As String)
            ' A blank password clears the box and selects the no-password radio; any other value
            ' is stored trimmed and selects the specify radio.
            sPassword = sPassword.Trim
            If sPassword <> "" Then
                c_tbPassword.Text = sPassword
                c_rbSpecifyPassword.Checked = True
            Else
                c_tbPassword.Text = ""
                c_rbNoPassword.Checked = sPassword = ""
            End If
            ReviewEnablings()
        End Set
    End Property
    '=========================================================================================
    '
    Public Property p_sPath() As String
        Get
            ' Strips every leading slash or backslash: "\\server\db" gives "server\db", and "/" or
            ' "\\" gives an empty path; trailing slashes are kept.
            Dim sPath As String = c_cbServerAddress.Text.Trim
            While sPath.Length >= 1
                If sPath(0) <> "\" And sPath(0) <> "/" Then Exit While
                If sPath.Length = 1 Then
                    sPath = ""
                    Exit While
                End If
                sPath = sPath.Substring(1)
            End While
            Return sPath
        End Get
        Set(ByVal sPath As String)
            ' Only trims; leading slashes stay visible in the box and are removed when the getter
            ' reads it.
            c_cbServerAddress.Text = sPath.Trim
        End Set
    End Property
    '=========================================================================================
    '
    Friend Property p_GrandPath() As IXTETO.Storage.CGrandPath
        Get
            ' Builds a new object from the current control values on each read, so later edits to
            ' the controls do not change an object already returned.
            Return New IXTETO.Storage.CGrandPath(p_sPath, p_sPassword, p_iPort)
        End Get
        Set(ByVal GrandPath As IXTETO.Storage.CGrandPath)
            ' Nothing resets the controls to a blank path, the default port and no password.
            If GrandPath IsNot Nothing Then
                p_sPath = GrandPath.m_sPath
                p_iPort = GrandPath.m_iPort
                p_sPassword = GrandPath.m_sPassword
            Else
                p_sPath = ""
                p_iPort = 0
                p_sPassword = ""
            End If
        End Set
    End Property
    '=========================================================================================
    '
    Public Property p_sName() As String
        Get
            ' Whatever is typed or selected in the database box, trimmed.
            Return c_cbDatabase.Text.Trim
        End Get
        Set(ByVal sDatabaseName As String)
            c_cbDatabase.Text = sDatabaseName.Trim
        End Set
    End Property
    '=========================================================================================
    '
    Friend Property p_DbLocator() As CDbLocator
        Get
            ' Combines the server path, port and password with the database name typed or
            ' selected.
            Return New CDbLocator(p_sPath, p_sName, p_iPort, p_sPassword)
        End Get
        Set(ByVal DbLocator As CDbLocator)
            ' Only the server path, port and password are copied; the database name box is left as
            ' it is.
            p_sPath = DbLocator.m_GrandPath.m_sPath
            p_iPort = DbLocator.m_GrandPath.m_iPort
            p_sPassword = DbLocator.m_GrandPath.m_sPassword
        End Set
    End Property
    '=========================================================================================
    '
    Private Sub RequestDbListFromCurrentGrandPath()
        ' Drops any earlier connection first, so only one fetch is outstanding at a time.
        If m_bInhibitConnection Then Return
        EnsureDisconnected("")
        ' Placeholder shown until one of the connection events replaces it.
        SetMessageInListBox("Fetching list of databases from '" & p_sPath & "'")
        m_Connection_ToServer_Socket = New CConnection_ToServer_Socket(m_store)
        ' Returns before the outcome is known; the result arrives as Event_FailedToConnect or
        ' Event_FulluyConnectd.
        m_Connection_ToServer_Socket.Connect_Async(p_sPath, p_sPassword, p_iPort)
    End Sub
    ''' <summary>
    ''' Declared WithEvents so the handlers below run; assigning Nothing in EnsureDisconnected
    ''' detaches them from the old connection.
    ''' </summary>
    Private WithEvents m_Connection_ToServer_Socket As IXTETO.Storage.CConnection_ToServer_Socket
    '=========================================================================================
    '
    Private Sub m_Connection_ToServer_Socket_Event_FailedToConnect(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_Connection_ToServer_Socket.Event_FailedToConnect
        SetMessageInListBox("Unable to connect to '" & p_sPath & "'")
        ' Drops the connection after a failed attempt, passing the reason on to BeginDisconnect.
        EnsureDisconnected("Failed to connect.")
    End Sub
    '=========================================================================================
    '
    Private Sub m_Connection_ToServer_Socket_Event_FulluyConnectd(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_Connection_ToServer_Socket.Event_FulluyConnectd
        ' The reply reader starts as Nothing and is handed to SendCmd with EReply.Yes; it is
        ' parsed into CInfo_GetDbList_Ret only when SendCmd returns OK.
        Dim rd As System.IO.BinaryReader = Nothing
        If m_Connection_ToServer_Socket.SendCmd( _
                "GetListOfDatabases", _
                New CInfo_Empty, _
                rd, EReply.Yes _
                ) = IXTETO.general.EOpenResult.OK Then
            Dim m As New CInfo_GetDbList_Ret(New IXTETO.calc.CNullEnv, rd)
            ' The list is replaced only when the reply is well formed and reports success; any
            ' other outcome shows the failure message instead.
            If Not m.m_bIsMalfored And m.m_bOK Then
                ' Clear.
                c_lbDatabases.items.Clear()
                ' From here on, rows picked in the list are real database names.
                m_bListShowsMessage = False
                ' Fill it with databases.
                Dim sDb As String
                For Each sDb In m.m_zDatabases
                    c_lbDatabases.items.Add(sDb)
                Next
            Else
                SetMessageInListBox("Unable to connect to '" & p_sPath & "'")
            End If
        Else
            SetMessageInListBox("Unable to connect to '" & p_sPath & "'")
        End If
        ' The connection is closed after every reply, whatever the outcome, so each fetch opens a
        ' fresh one.
        EnsureDisconnected("")
    End Sub
    '=========================================================================================
    '
    Public Sub SetMessageInListBox(ByVal sMessage As String)
        ' Writes a blank row and then the message, and marks the list as showing a message so
        ' picking these rows does not overwrite the database name; Refresh repaints at once.
        c_lbDatabases.items.Clear()
        m_bListShowsMessage = True
        c_lbDatabases.items.Add("")
        c_lbDatabases.items.Add(sMessage)
        c_lbDatabases.Refresh()
    End Sub
    ''' <summary>
    ''' Same as the one-line overload, with a second message row after the first.
    ''' </summary>
    Public Sub SetMessageInListBox(ByVal sMessage As String, ByVal s2 As String)
        c_lbDatabases.items.Clear()
        m_bListShowsMessage = True
        c_lbDatabases.items.Add("")
        c_lbDatabases.items.Add(sMessage)
        c_lbDatabases.items.Add(s2)
        c_lbDatabases.Refresh()
    End Sub
    '=========================================================================================
    '
    Friend Sub EnsureDisconnected(ByVal sReason As String)
        ' Does nothing when no connection exists; otherwise starts the disconnect and clears the
        ' field so events from the old connection are no longer handled.
        If m_Connection_ToServer_Socket IsNot Nothing Then
            m_Connection_ToServer_Socket.BeginDisconnect(sReason)
            m_Connection_ToServer_Socket = Nothing
        End If
    End Sub
    '=========================================================================================
    '
    Private Sub c_btnFetchDatabaseList_Click( _
            ByVal sender As System.Object, _
            ByVal e As System.EventArgs _
            ) Handles c_btnFetchDatabaseList.Click
        ' Records the current server in the remembered list before fetching, so it is added even
        ' if the connection then fails.
        UpdatePreviousGrandPaths(p_GrandPath)
        RequestDbListFromCurrentGrandPath()
    End Sub
    '=========================================================================================
    '
    Private Sub c_cbServerAddress_SelectedIndexChanged( _
            ByVal sender As System.Object, _
            ByVal e As System.EventArgs) _
        Handles c_cbServerAddress.SelectedValueChanged
        ' If nothing is selected the typed settings stay as they are and the fetch still runs with
        ' them.
        If m_bInhibitConnection Then Return
        Dim GrandPath As IXTETO.Storage.CGrandPath = c_cbServerAddress.SelectedItem
        If GrandPath IsNot Nothing Then p_GrandPath = GrandPath
        RequestDbListFromCurrentGrandPath()
    End Sub
    '=========================================================================================
    '
    Private Sub c_cbDatabase_DropDownClosed( _
            ByVal sender As System.Object, _
            ByVal e As System.EventArgs _
            ) Handles c_cbDatabase.Event_DropDownClosed
        ' Only an actual choice from the dropdown copies that locator's server settings and starts
        ' a new fetch.
        Dim DbLocator As CDbLocator = c_cbDatabase.SelectedItem
        If DbLocator IsNot Nothing Then
            p_DbLocator = DbLocator
            RequestDbListFromCurrentGrandPath()
        End If
    End Sub



    ''' <summary>
    ''' Raised by OnNameDoubleClicked when a list row is double-clicked while a database name is
    ''' filled in.
    ''' </summary>
    Friend Event Event_NameDoubleClicked As IXTETO.general.EventType_NoArgs
    '=========================================================================================
    '
    Public Sub OnNameDoubleClicked()
        RaiseEvent Event_NameDoubleClicked(Me, New System.EventArgs())
    End Sub
    '=========================================================================================
    '
    Private Sub c_lbDatabases_DoubleClick( _
            ByVal sender As System.Object, _
            ByVal e As System.EventArgs _
            ) Handles c_lbDatabases.DoubleClick
        ' A double-click is ignored while the database name box is blank, including when the list
        ' shows only messages.
        If p_sName = "" Then Return
        OnNameDoubleClicked()
        Return
    End Sub

    Private Sub c_lbDatabases_SelectedIndexChanged( _
            ByVal sender As System.Object, _
            ByVal e As System.EventArgs _
            ) Handles c_lbDatabases.Event_SelectedIndexChanged
        If c_lbDatabases.SelectedItem IsNot Nothing And Not m_bListShowsMessage Then
            ' The blank and message rows written by SetMessageInListBox are not taken as a
            ' database name.
            p_sName = c_lbDatabases.SelectedItem.ToString()
        End If
    End Sub

    ''' <summary>
    ''' Each text box is enabled only while its "specify" radio button is checked.
    ''' </summary>
    Public Sub ReviewEnablings()
        c_tbPassword.Enabled = c_rbSpecifyPassword.Checked
        c_tbPort.Enabled = c_rbSpecifyPort.Checked
    End Sub
    ''' <summary>
    ''' Each text change only forwards to OnSettingsChanged; the enabled state does not depend on
    ''' text.
    ''' </summary>
    Private Sub c_cbDatabase_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_cbDatabase.TextChanged
        OnSettingsChanged()
    End Sub
    Private Sub c_cbServerAddress_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_cbServerAddress.TextChanged
        OnSettingsChanged()
    End Sub
    Private Sub c_tbPassword_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_tbPassword.TextChanged
        OnSettingsChanged()
    End Sub

    ''' <summary>
    ''' Radio clicks refresh the text box enabled state before telling listeners the settings
    ''' changed.
    ''' </summary>
    Private Sub c_rbDefaultPort_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_rbDefaultPort.Click
        ReviewEnablings()
        OnSettingsChanged()
    End Sub

    Private Sub c_rbNoPassword_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_rbNoPassword.Click
        ReviewEnablings()
        OnSettingsChanged()
    End Sub

    Private Sub c_rbSpecifyPassword_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_rbSpecifyPassword.Click
        ReviewEnablings()
        OnSettingsChanged()
    End Sub

    Private Sub c_rbSpecifyPort_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_rbSpecifyPort.Click
        ReviewEnablings()
        OnSettingsChanged()
    End Sub

    Private Sub c_tbPort_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_tbPort.TextChanged
        OnSettingsChanged()
    End Sub

    ''' <summary>
    ''' Used directly by the designer and called first by the constructor that takes a store.
    ''' </summary>
    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub
End Class
