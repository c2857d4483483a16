' Main application window: it owns the CStore, builds menus and toolbar from command managers, and
' swaps the panel inside c_pnlBrowse between help panels and the connected-database view on store
' events. DoCommand_Val sends menu commands by manager id and number to Cmd_ methods, most of
' which call g_store. The store's events come back to handlers here that rebuild the display,
' command enablings and title. Update_try refreshes the connected view, then the shortcuts tree,
' and records versions that the session-close handler compares to decide on a further update.
' After the constructor registers all commands, OnLoad restores placement, loads previous
' connections, checks licensing and may reconnect.
Option Explicit On

Imports IXTETO.general
Imports IXTETO.test
Imports IXTETO.Storage
Imports IXTETO.UI_General
Imports TestScript

Namespace GenericUI
    Public Class WMain : Inherits System.Windows.Forms.Form : Implements UI_Commands.ICmdHandler, UI_General.IWinName, TestScript.IActor, general.IFocusable

        ''' <summary>
        ''' The store used by every command here. Its events (logon, connect and disconnect, session
        ''' actions, search, links and others) are the path by which connection and session changes
        ''' reach this window.
        ''' </summary>
        Friend WithEvents g_store As New Store.CStore
        ''' <summary>
        ''' The connected-database view, Nothing while no database is fully attached. Most methods
        ''' test it before use, and ClearFrontPanel disposes it and sets it back to Nothing.
        ''' </summary>
        Friend WithEvents c_DbMain As UI_Main.WConnectedDB
        ''' <summary>
        ''' Created in the constructor and handed to the command repository. OnSizeChanged reformats
        ''' it whenever the form is resized.
        ''' </summary>
        Friend WithEvents c_toolbar As UI_Commands.WToolBarWindow

        ''' <summary>
        ''' Shortcuts tree. It is created once in the constructor after g_store.SetMain, renamed
        ''' with the window, and brought up to date by Update_try after the connected view.
        ''' </summary>
        Private WithEvents m_Scratch As UI_Shortcuts.CTreeView_LocationTree
        ''' <summary>
        ''' Holds every command manager. ProcessCmdKey asks it first about shortcut keys, and its
        ''' Event_CmdIssued is raised after each issued command.
        ''' </summary>
        Private WithEvents m_CmdManager_Reposatory As UI_Commands.CCmdManager_Repository

        ''' <summary>
        ''' The same instance as Macro.Macro.g_MacroManager. It is assigned near the end of the
        ''' constructor so that its slave-init and mode-switch events reach the handlers at the
        ''' bottom of this class.
        ''' </summary>
        Private WithEvents m_MacroManager As Macro.CMacroManager
        Private WithEvents m_TipTimer As New Windows.Forms.Timer
        Private WithEvents MainMenu1 As New System.Windows.Forms.MenuStrip
        ''' <summary>
        ''' Host panel that fills the client area. The current front panel is always added inside
        ''' it, and DoCommand_Val acts only when focus can be moved onto it.
        ''' </summary>
        Private c_pnlBrowse As New System.Windows.Forms.Panel
        ''' <summary>
        ''' Whichever control currently fills c_pnlBrowse. Only SetFrontPanel and ClearFrontPanel
        ''' change it.
        ''' </summary>
        Private c_frontpanel As System.Windows.Forms.Control
        ''' <summary>
        ''' Non-Nothing exactly while the shortcuts panel counts as deployed; OpenScratch creates it
        ''' and CloseScratch drops it.
        ''' </summary>
        Private c_splitScratch As UI_General.CSplitter
        ''' <summary>
        ''' m_cmView2, m_cmEdit, m_cmFind and m_cmElementManageemnt are passed to
        ''' modGenericUI.RegisterCmdManagers. m_cmSystem, m_cmTools and m_cmHelp are built by
        ''' RegisterCmdManagers in this class.
        ''' </summary>
        Private m_cmView2, m_cmEdit As UI_Commands.CCmdManager
        Private m_cmSystem, m_cmElementManageemnt As UI_Commands.CCmdManager
        Private m_cmTools As UI_Commands.CCmdManager
        Private m_cmHelp As UI_Commands.CCmdManager
        Private m_cmFind As UI_Commands.CCmdManager
        ''' <summary>
        ''' Bound to g_store. The connect, disconnect, session-close and garbage-timer handlers
        ''' below keep it informed.
        ''' </summary>
        Friend m_BackUpManager As backup.CBackupManager_Local
        Friend m_FeedbackInstrumentation As RegVerLib.CFeedbackInstrumentation
        ''' <summary>
        ''' Page and printer settings shared by page setup, print and preview. The constructor loads
        ''' margins and orientation from the registry, and SavePageAndPrintSettingsToRegistry writes
        ''' them back.
        ''' </summary>
        Private m_PageSetings As System.Drawing.Printing.PageSettings
        Friend m_bTestVallidationEnabled As Boolean = False
        ''' <summary>
        ''' When False, the garbage timer runs neither a collection nor the periodic backup check.
        ''' </summary>
        Friend m_bAutoGargbageCycleEnabled As Boolean = True
        ''' <summary>
        ''' Counts new-database requests during this run. OnClosed adds the count to the registry
        ''' total.
        ''' </summary>
        Friend m_iNumDocsCreated As Integer = 0

        ''' <summary>
        ''' Changed only through Cmd_SetEditMode. SetEditModeToggles mirrors it into the three View
        ''' toggles.
        ''' </summary>
        Private m_EditMode As UI_General.EEditMode = UI_General.EEditMode.Normal
        ''' <summary>
        ''' True from the start of Cmd_Tutorial until the tutorial process exits or fails to launch;
        ''' exposed as p_bTutorialMode.
        ''' </summary>
        Private m_bInTotorial As Boolean = False

        Friend ReadOnly Property p_EditMode() As UI_General.EEditMode
            Get
                Return m_EditMode
            End Get
        End Property

        Public ReadOnly Property p_bTutorialMode() As Boolean
            Get
                Return m_bInTotorial
            End Get
        End Property

        ''' <summary>
        ''' Called from OnClosing. "StartPos_TL" holds X and "StartPos_TR" holds Y, the same keys
        ''' and roles that ReinstateMainWindowPosition reads back.
        ''' </summary>
        Public Sub PreserveMainWindowPosition()

            SaveSetting(g_sAppName, g_sRegSecGeneral, "StartPos_TL", Me.Location.X.ToString)
            SaveSetting(g_sAppName, g_sRegSecGeneral, "StartPos_TR", Me.Location.Y.ToString)
            SaveSetting(g_sAppName, g_sRegSecGeneral, "StartPos_W", Me.Width.ToString)
            SaveSetting(g_sAppName, g_sRegSecGeneral, "StartPos_H", Me.Height.ToString)

        End Sub

        ''' <summary>
        ''' Restores the saved bounds. It falls back to a centred rectangle, half the primary
        ''' working area in each dimension, when the values are absent, not integers, or lie on no
        ''' current screen.
        ''' </summary>
        Public Sub ReinstateMainWindowPosition()

            Dim Screen As System.Drawing.Rectangle
            Dim DefaultScreen, GetScreen As System.Drawing.Rectangle
            Dim bIsOnCurrentScreen As Boolean
            Dim screenn As Windows.Forms.Screen
            Dim sW, sH, sTL, sTR As String
            Dim ex As Exception

            Screen = Windows.Forms.Screen.PrimaryScreen.WorkingArea
            ' The Double quotients are converted to Integer on assignment. For a 1920 x 1040
            ' working area the default is X 480, Y 260, width 960 and height 520.
            DefaultScreen.X = Screen.Width / 4
            DefaultScreen.Y = Screen.Height / 4
            DefaultScreen.Width = Screen.Width / 2
            DefaultScreen.Height = Screen.Height / 2

            ' Each key defaults to the matching part of the default rectangle, so a first run gets
            ' the centred window without going through the catch.
            sTL = GetSetting(g_sAppName, g_sRegSecGeneral, "StartPos_TL", DefaultScreen.X.ToString)
            sTR = GetSetting(g_sAppName, g_sRegSecGeneral, "StartPos_TR", DefaultScreen.Y.ToString)
            sW = GetSetting(g_sAppName, g_sRegSecGeneral, "StartPos_W", DefaultScreen.Width.ToString)
            sH = GetSetting(g_sAppName, g_sRegSecGeneral, "StartPos_H", DefaultScreen.Height.ToString)
            ' CInt throws on a non-numeric stored value. The catch then replaces all four values
            ' together, so saved and default parts are never mixed.
            Try
                GetScreen.X = CInt(sTL)
                GetScreen.Y = CInt(sTR)
                GetScreen.Width = CInt(sW)
                GetScreen.Height = CInt(sH)

            Catch ex
                GetScreen = DefaultScreen

            End Try

            ' The saved rectangle is kept only if it overlaps at least one screen's working area.
            ' This stops the window opening out of sight when its saved monitor is not attached.
            bIsOnCurrentScreen = False
            For Each screenn In Windows.Forms.Screen.AllScreens
                With screenn
                    If GetScreen.IntersectsWith(.WorkingArea) Then
                        bIsOnCurrentScreen = True
                        Exit For
                    End If
                End With
            Next screenn
            If Not bIsOnCurrentScreen Then GetScreen = DefaultScreen

            ' Location and size are both taken from the one chosen rectangle.
            Me.Location = GetScreen.Location
            Me.Size = GetScreen.Size

        End Sub

        Public Sub New()

            Me.Icon = New Drawing.Icon(g_sIconPath() & "/Main.ico")

            RegVerLib.modRegistry.g_RegVerLibReg.SetAppName(g_sAppName)
            m_FeedbackInstrumentation = New RegVerLib.CFeedbackInstrumentation(1, "BrabeVik", 1, "2.0.1")

            SetMsgBoxParentForm(Me)

            My.User.InitializeWithWindowsUser()

            ' Tutorials are read from disk before RegisterCmdManagers runs, because that method
            ' adds one Help item per entry in m_zTutorials.
            MakeListOfTutorials()

            InitializeComponent()

            ' The backup manager gets the same store instance whose connection events are later
            ' forwarded to it.
            m_BackUpManager = New backup.CBackupManager_Local(g_store)

            With MainMenu1
                .Location = New System.Drawing.Point(0, 0)
                .Name = "MainMenu1"
                .Size = New System.Drawing.Size(933, 24)
                .TabIndex = 0
                .Text = "MainMenu1"
                .Dock = DockStyle.Top
            End With

            Dim tsiEdit, tsiHelp, tsiRow, tsiSystem, tsiTools, tsiView As UI_Commands.CTSMenuItem

            ' Of the six drop-downs, only System's is created with Managed visibility; all the
            ' others use AllwaysVisible.
            tsiSystem = New UI_Commands.CTSMenuItem("System", "System", UI_Commands.EEmptyPolicy.Visible)
            tsiSystem.DropDown = New UI_Commands.CMenuStrip(UI_Commands.ECmdItemVibility.Managed)
            tsiView = New UI_Commands.CTSMenuItem("View", "View", UI_Commands.EEmptyPolicy.Visible)
            tsiView.DropDown = New UI_Commands.CMenuStrip(UI_Commands.ECmdItemVibility.AllwaysVisible)
            tsiTools = New UI_Commands.CTSMenuItem("Tools", "Tools", UI_Commands.EEmptyPolicy.Visible)
            tsiTools.DropDown = New UI_Commands.CMenuStrip(UI_Commands.ECmdItemVibility.AllwaysVisible)
            tsiEdit = New UI_Commands.CTSMenuItem("Edit", "Edit", UI_Commands.EEmptyPolicy.Visible)
            tsiEdit.DropDown = New UI_Commands.CMenuStrip(UI_Commands.ECmdItemVibility.AllwaysVisible)
            tsiRow = New UI_Commands.CTSMenuItem("Row", "Row", UI_Commands.EEmptyPolicy.Visible)
            tsiRow.DropDown = New UI_Commands.CMenuStrip(UI_Commands.ECmdItemVibility.AllwaysVisible)
            tsiHelp = New UI_Commands.CTSMenuItem("Help", "Help", UI_Commands.EEmptyPolicy.Visible)
            tsiHelp.DropDown = New UI_Commands.CMenuStrip(UI_Commands.ECmdItemVibility.AllwaysVisible)

            ' The order of these Add calls gives the menu bar order: System, Edit, View, Row,
            ' Tools, Help.
            MainMenu1.Items.Add(tsiSystem)
            MainMenu1.Items.Add(tsiEdit)
            MainMenu1.Items.Add(tsiView)
            MainMenu1.Items.Add(tsiRow)
            MainMenu1.Items.Add(tsiTools)
            MainMenu1.Items.Add(tsiHelp)

            c_toolbar = New UI_Commands.WToolBarWindow
            c_toolbar.Dock = DockStyle.Top

            ' The repository is built on the toolbar. It must exist before every
            ' RegisterCmdManagers call below, because each registers into it.
            m_CmdManager_Reposatory = New UI_Commands.CCmdManager_Repository(c_toolbar)

            Macro.g_MacroManager.SetCmdReposatory(m_CmdManager_Reposatory)

            ' This class's own managers (System, Tools, Help, SubTable) are registered first.
            ' m_cmView2 is still Nothing during this call, which is why ReviewCmdEnablings tests
            ' it.
            RegisterCmdManagers()
            Store.modNodes.RegisterCmdManagers(m_CmdManager_Reposatory)
            ' After this call the code below reads m_sID from m_cmView2, m_cmEdit and
            ' m_cmElementManageemnt and calls m_cmView2.Enable, so this call must leave those
            ' fields set.
            modGenericUI.RegisterCmdManagers(g_store, m_CmdManager_Reposatory, m_cmView2, m_cmEdit, m_cmFind, m_cmElementManageemnt)

            UI_Table.modUITable.RegisterCmdManagers(m_CmdManager_Reposatory, g_store)
            UI_File.modFile.RegisterCmdManagers(g_store, m_CmdManager_Reposatory)
            UI_Ref.modRef.RegisterCmdManagers(g_store, m_CmdManager_Reposatory)
            UI_DocText.modDocText.RegisterDocTextCmdManagers(g_store, m_CmdManager_Reposatory)
            UI_Shortcuts.mod_Locations.RegisterLocationsCommands(g_store, m_CmdManager_Reposatory)

            ' Context menus are built only once all command managers are in the repository they
            ' receive.
            UI_DocText.modDocText.InitContextMenu(g_store, m_CmdManager_Reposatory)
            UI_Table.modUITable.InitializeContextMenu(g_store, m_CmdManager_Reposatory)
            UI_Sparse.sparse.InitializeContextMenu(g_store, m_CmdManager_Reposatory)
            modGenericUI.InitializeSheetContextMenu(g_store, m_CmdManager_Reposatory)
            UI_NodeTree.modNodeTree.InitNodeEiidTreeContextMenu(g_store, m_CmdManager_Reposatory)
            UI_Spin.modSpin.InitSpinTableContextMenu(g_store, m_CmdManager_Reposatory)

            ' Each drop-down is filled from one manager id. Edit gets two, its own manager and
            ' then the "ActionQue" manager, so both sets of commands share that menu.
            m_CmdManager_Reposatory.InitToolStrip(g_store, m_cmView2.m_sID, tsiView.DropDown)
            m_CmdManager_Reposatory.InitToolStrip(g_store, m_cmTools.m_sID, tsiTools.DropDown)
            m_CmdManager_Reposatory.InitToolStrip(g_store, m_cmEdit.m_sID, tsiEdit.DropDown)
            m_CmdManager_Reposatory.InitToolStrip(g_store, "ActionQue", tsiEdit.DropDown)
            m_CmdManager_Reposatory.InitToolStrip(g_store, m_cmHelp.m_sID, tsiHelp.DropDown)
            m_CmdManager_Reposatory.InitToolStrip(g_store, m_cmElementManageemnt.m_sID, tsiRow.DropDown)
            m_CmdManager_Reposatory.InitToolStrip(g_store, m_cmSystem.m_sID, tsiSystem.DropDown)

            ' The store learns its main window before the shortcuts tree is built on it.
            g_store.SetMain(Me)
            m_Scratch = New UI_Shortcuts.CTreeView_LocationTree(g_store)
            m_Scratch.SetCmdManamgerReposotory(m_CmdManager_Reposatory)
            m_Scratch.BackColor = Color.White

            m_Scratch.p_BorderStyle = Windows.Forms.BorderStyle.Fixed3D

            ' Makes this form the handler for View commands, as RegisterCmdManagers does for
            ' System, Tools and Help.
            m_cmView2.Enable(Me)

            ' Start-up shows the disconnected help panel. A later connect or logon event replaces
            ' it.
            SetDisconnectedSheetHelpPanel()

            Controls.Add(c_pnlBrowse)
            c_pnlBrowse.Dock = DockStyle.Fill

            Controls.Add(c_toolbar)

            c_pnlBrowse.Controls.Add(c_DbMain)

            Controls.Add(MainMenu1)
            ' The toolbar is laid out once its commands exist and it is on the form.
            c_toolbar.ReformatToolbars()

            ReviewCmdEnablings()

            ' Other code reaches the store as the suspendable garbage control through this shared
            ' field.
            general.m_SuspendableGarbageControl = g_store
            g_store.SetCmdMangerRepository(m_CmdManager_Reposatory)
            ' Names the window "Main", which also names the store "Main.Store" and the shortcuts
            ' tree "Main.Scratch". It must come after m_Scratch is created, because SetWinName
            ' uses it.
            SetWinName()

            m_PageSetings = New Printing.PageSettings(New Printing.PrinterSettings())

            ' Margins default to 100, in the hundredths of an inch that PageSettings.Margins uses.
            ' A stored value that is not numeric makes CInt throw here.
            m_PageSetings.Margins.Top = CInt(GetSetting(g_sAppName, g_sRegSecGeneral, "TopMargin", "100"))
            m_PageSetings.Margins.Left = CInt(GetSetting(g_sAppName, g_sRegSecGeneral, "LeftMargin", "100"))
            m_PageSetings.Margins.Bottom = CInt(GetSetting(g_sAppName, g_sRegSecGeneral, "BottomMargin", "100"))
            m_PageSetings.Margins.Right = CInt(GetSetting(g_sAppName, g_sRegSecGeneral, "RightMargin", "100"))
            ' Any non-empty stored value means landscape; SavePageAndPrintSettingsToRegistry
            ' writes "true" or "".
            m_PageSetings.Landscape = GetSetting(g_sAppName, g_sRegSecGeneral, "Landscape", "") <> ""

            m_MacroManager = Macro.Macro.g_MacroManager
            ' The macro manager must exist here, since its events are wired through
            ' m_MacroManager.
            gAssert(m_MacroManager IsNot Nothing, "")

            ReviewCmdEnablings()

            ' The test object is created last, once the form is fully built.
            g_WTestIXTETO = New test.WTestIXTETO(Me)
        End Sub

        ''' <summary>
        ''' The default window name used by the constructor.
        ''' </summary>
        Public Sub SetWinName()
            SetWinName("Main")
        End Sub

        ''' <summary>
        ''' The manager's mode is set first, then the background shows it: control colour for None,
        ''' light green for playback, light pink for recording. Any other mode leaves the colour
        ''' unchanged.
        ''' </summary>
        Friend Sub SetMacroMode(ByVal mode As Macro.CMacroManager.EMode)

            Macro.g_MacroManager.SetMode(mode)
            Select Case mode
                Case Macro.CMacroManager.EMode.None
                    Me.BackColor = Color.FromKnownColor(KnownColor.Control)
                Case Macro.CMacroManager.EMode.Playback
                    Me.BackColor = Color.LightGreen
                Case Macro.CMacroManager.EMode.Recording
                    Me.BackColor = Color.LightPink
            End Select
        End Sub

        ''' <summary>
        ''' Sizes and places the window by quarters of the primary working area for scripted
        ''' layouts. It is used by command-line letters and by slave addresses.
        ''' </summary>
        Friend Sub SetPositionsAndSize(ByVal Arrangement As TestScript.EArrangement, ByVal iPos As Integer, ByVal AllOnRight As EOnRight)

            Dim cx, cy, ReverseOffsetX As Integer
            Dim ScreenWidth, ScreenHeight As Integer

            ScreenWidth = System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Width
            ScreenHeight = System.Windows.Forms.Screen.PrimaryScreen.WorkingArea.Height
            ' With a 1920 x 1040 working area, cx is 960 and cy is 520.
            cx = CInt(CDbl(ScreenWidth) / 2)
            cy = CInt(CDbl(ScreenHeight) / 2)

            ' Corner takes a quarter of the area, Bar the full width and half the height, Vertical
            ' half the width and the full height. Any other arrangement keeps the current size.
            Select Case Arrangement
                Case TestScript.EArrangement.Corner
                    Me.Size = New Size(cx, cy)
                Case TestScript.EArrangement.Bar
                    Me.Size = New Size(ScreenWidth, cy)
                Case TestScript.EArrangement.Vertical
                    Me.Size = New Size(cx, ScreenHeight)
            End Select

            ReverseOffsetX = 0
            ' EOnRight.Yes moves every position right by the working-area width less 120, which is
            ' 1800 in the example. Position 2 then lands at x 2760, on whatever display extends to
            ' the right of the primary one.
            If AllOnRight = EOnRight.Yes Then ReverseOffsetX += (ScreenWidth - 120)
            ' Positions 1 to 4 are the top-left, top-right, bottom-left and bottom-right quarter
            ' origins. Any other value, such as 0, leaves the location as it was.
            Select Case iPos
                Case 1
                    Me.Location = New Point(ReverseOffsetX, 0)
                Case 2
                    Me.Location = New Point(ReverseOffsetX + cx, 0)
                Case 3
                    Me.Location = New Point(ReverseOffsetX, cy)
                Case 4
                    Me.Location = New Point(ReverseOffsetX + cx, cy)
            End Select
        End Sub

        Friend Sub SetLocalAddressAndStartReceving(ByVal sLocalAddress As String, ByVal Arrangement As TestScript.EArrangement)

            ' Receiving starts before the timer. Every 100 ms the timer's tick posts the macro
            ' manager's Tick.
            CmdMessaging.modReceiver.SetLocalAddress(sLocalAddress)
            CmdMessaging.modReceiver.StartRecieveing()
            Me.c_RecTimer.Interval = 100
            Me.c_RecTimer.Start()

            Dim iPos As Integer = 0
            ' Only the four slave names map to a quarter. Any other address gives position 0, so
            ' the window is resized but not moved.
            Select Case sLocalAddress
                Case "SlaveOne"
                    iPos = 1
                Case "SlaveTwo"
                    iPos = 2
                Case "SlaveThree"
                    iPos = 3
                Case "SlaveFour"
                    iPos = 4
            End Select

            ' Slaves are laid out on the primary screen itself (EOnRight.No), unlike the
            ' single-letter layouts.
            Me.SetPositionsAndSize(Arrangement, iPos, EOnRight.No)

        End Sub

        ''' <summary>
        ''' With no arguments the window keeps the placement restored in OnLoad.
        ''' </summary>
        Public Sub ProcessCmdLineArgs(ByVal zCmdStrings As System.Collections.ObjectModel.ReadOnlyCollection(Of String))

            If zCmdStrings.Count > 0 Then
                Dim EArrangement As TestScript.EArrangement

                ' A single argument is a layout code. T and B give a half-height bar at top or
                ' bottom, L and R a half-width column, TL, TR, BL and BR a quarter. All of these
                ' use EOnRight.Yes, and unknown codes are ignored.
                If zCmdStrings.Count = 1 Then
                    Select Case zCmdStrings(0)
                        Case "T"
                            Me.SetPositionsAndSize(TestScript.EArrangement.Bar, 1, EOnRight.Yes)
                        Case "B"
                            Me.SetPositionsAndSize(TestScript.EArrangement.Bar, 3, EOnRight.Yes)
                        Case "L"
                            Me.SetPositionsAndSize(TestScript.EArrangement.Vertical, 1, EOnRight.Yes)
                        Case "R"
                            Me.SetPositionsAndSize(TestScript.EArrangement.Vertical, 2, EOnRight.Yes)
                        Case "TL"
                            Me.SetPositionsAndSize(TestScript.EArrangement.Corner, 1, EOnRight.Yes)
                        Case "TR"
                            Me.SetPositionsAndSize(TestScript.EArrangement.Corner, 2, EOnRight.Yes)
                        Case "BL"
                            Me.SetPositionsAndSize(TestScript.EArrangement.Corner, 3, EOnRight.Yes)
                        Case "BR"
                            Me.SetPositionsAndSize(TestScript.EArrangement.Corner, 4, EOnRight.Yes)

                    End Select
                ElseIf zCmdStrings.Count > 1 Then
                    ' With two or more arguments, the first is the local address, the second the
                    ' macro mode and an optional third an arrangement letter; Corner applies
                    ' without a third. For "SlaveThree Record" the window takes the bottom-left
                    ' quarter and starts recording through a remote recorder.
                    EArrangement = TestScript.EArrangement.Corner
                    If zCmdStrings.Count > 2 Then
                        EArrangement = TestScript.TestScript.LetterToArrangement(zCmdStrings(2))
                    End If
                    Me.SetLocalAddressAndStartReceving(zCmdStrings(0), EArrangement)

                    ' A second argument other than Record or Playback leaves the macro mode
                    ' unchanged, although receiving has already started.
                    If zCmdStrings(1) = "Record" Then
                        Me.SetMacroMode(Macro.CMacroManager.EMode.Recording)
                        Macro.g_MacroManager.SetActRecorder(New Macro.CRemoteRecorder())
                    ElseIf zCmdStrings(1) = "Playback" Then
                        Me.SetMacroMode(Macro.CMacroManager.EMode.Playback)

                    End If
                End If
            End If
        End Sub

        Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)

            ' Called after InitializeComponent, whose ClientSize would otherwise overwrite the
            ' restored size, and after the form is scaled to its font (which happens before
            ' OnLoad), so the saved size is not scaled again on every start. The designer sets
            ' StartPosition to Manual so this Location is honoured.
            ReinstateMainWindowPosition()

            ' The base OnLoad, which raises Load, runs only after the saved placement is applied.
            MyBase.OnLoad(e)
            SetWindowText()
            ' The shared main-window reference is published only here, after construction and
            ' placement.
            g_wMain = Me
            g_WTestIXTETO.Initialize()

            ' Tag factories are registered before GetPreviuos rebuilds the stored previous
            ' connections through CPreviousConnection.BrFactory into m_aPrevCons and
            ' m_iNumPreviousConnections.
            gRegisterTVTagFactories()
            gMainRegisterTagFactories()
            g_store.GetPreviuos(k_sRegkey_PreviousConnections, m_aPrevCons, m_iNumPreviousConnections, AddressOf CPreviousConnection.BrFactory)
            ' Run again now that the previous connections are known, so the System menu shows
            ' them.
            ReviewCmdEnablings()

            m_FeedbackInstrumentation.StartupInstrumentaion(Me, New Registration.WRegisterNow(1, "BrabeVik", "2.0.1"))

            Dim bCancelStartup As Boolean = False

            ' A True result cancels start-up. The command line is then not processed and the form
            ' closes.
            bCancelStartup = g_store.ProccessLicenceAndInstallationInformation(Me, EAllowQuit_Act.Yes)
            If Not bCancelStartup Then ProcessCmdLineArgs(My.Application.CommandLineArgs)

            If bCancelStartup Then
                Me.Close()
            ElseIf Macro.Macro.g_MacroManager.p_mode = Macro.CMacroManager.EMode.None _
                    AndAlso GetSetting(g_sAppName, "Ln", "cac", "") <> "" _
                    AndAlso m_iNumPreviousConnections > 0 Then

                Dim Prev As WMain.CPreviousConnection = m_aPrevCons(1)
                If Prev IsNot Nothing Then
                    Att_ConnectToDataBase(Prev.m_DbLocator.m_GrandPath, Prev.m_DbLocator.m_sName, Prev.m_sLogon, Store.EAutoLogonType.Load)
                End If
            End If

        End Sub

        Friend ReadOnly Property p_db() As Element.CDataBase
            Get
                Return g_store.p_db
            End Get
        End Property

        ''' <summary>
        ''' Updates the connected view, opening a write session only when the first attempt reports
        ''' that no readable session exists. Without a connected view it returns GeneralFailure.
        ''' </summary>
        Friend Overloads Function Update_val(ByVal UpdateFlags As calc.EUpdateFlags) As general.EOpenResult

            Dim eor As EOpenResult = EOpenResult.OK
            If Me.c_DbMain IsNot Nothing Then

                Dim tor As ETryOpenResult
                ' The first attempt runs outside any session this method opens.
                Dim ua As New calc.CUpdateArgs(g_store.p_db.GetUpdateCycleId(EWithRecalculation.Yes), UpdateFlags, Nothing)
                tor = Me.Update_try(ua)

                ' Only NoReadableSession leads to the session retry. Every other result, OK
                ' included, is passed through TorToEor.
                If tor = ETryOpenResult.NoReadableSession Then

                    Dim idSession As Integer
                    ' idSessionToEor turns a failed session start into the result, and only OK
                    ' goes on to the retry.
                    idSession = Me.p_db.StartWriteSession(False)
                    eor = idSessionToEor(idSession)

                    If eor = EOpenResult.OK Then

                        ' The connection is checked again inside the session, and new update args
                        ' with a fresh cycle id are built for the retry.
                        If g_store.p_bFullyConnected Then
                            ua = New calc.CUpdateArgs(g_store.p_db.GetUpdateCycleId(EWithRecalculation.Yes), UpdateFlags, Nothing)
                            eor = TorToEor(Me.Update_try(ua))
                        Else
                            eor = EOpenResult.GeneralFailure
                        End If

                        ' A failing EndWriteSession replaces any earlier result with Disconnected.
                        If Not Me.p_db.EndWriteSession(idSession) Then eor = EOpenResult.Disconnected

                    End If

                Else

                    eor = TorToEor(tor)

                End If
            Else

                eor = EOpenResult.GeneralFailure

            End If

            Return eor

        End Function

        Friend Function DisplayConnectedDatabase_val() As EOpenResult
            Dim eor As EOpenResult = EOpenResult.OK

            ' An empty or missing user root means nothing can be shown, which is reported as
            ' Disconnected.
            If Element.modElement.IsEiidEmptyOrNothing(g_store.p_eiidUserObjectRoot) Then
                eor = EOpenResult.Disconnected
            End If

            If eor = EOpenResult.OK Then
                ' c_DbMain is used without a test here, so callers must have set it. The logon
                ' handler sets it just before calling.
                Me.c_DbMain.SetContextEiid(g_store.p_eUserObjectRoot.p_Eiid)
                eor = Update_val(calc.EUpdateFlags.Initial)
            End If
            Return eor

        End Function

        ''' <summary>
        ''' True exactly when c_DbMain is set, whatever control is currently in the front panel.
        ''' </summary>
        Public Function IsFrontPanelAConnectedDb() As Boolean

            Return (Me.c_DbMain IsNot Nothing)

        End Function

        Public Sub SetFrontPanel(ByVal c As Windows.Forms.Control)

            ' Clearing first disposes the previous panel and c_DbMain, so c_frontpanel is Nothing
            ' afterwards and the new control is docked to fill c_pnlBrowse. Callers installing a
            ' connected view must assign c_DbMain after this call.
            Me.ClearFrontPanel()
            If Me.c_frontpanel Is Nothing Then

                c.Dock = DockStyle.Fill
                Me.c_frontpanel = c
                Me.c_pnlBrowse.Controls.Add(c)

            End If

        End Sub

        Public Sub ClearFrontPanel()
            ' When there is no front panel, nothing happens, and c_DbMain is left untouched as
            ' well.
            If Me.c_frontpanel IsNot Nothing Then
                Me.c_pnlBrowse.Controls.Remove(Me.c_frontpanel)
                general.TearDownAndDispose_ControlTree(Me.c_frontpanel)
                Me.c_frontpanel = Nothing

                ' The connected view loses its window name before it is torn down and dropped.
                If Me.c_DbMain IsNot Nothing Then
                    Me.ClearWinName_DbMain()
                    general.TearDownAndDispose_ControlTree(CType(Me.c_DbMain, Control))
                    Me.c_DbMain = Nothing
                End If
            End If

        End Sub

        Private Sub SetRestoreSheetHelpPanel()

            ' Help panel for a partial connection, loaded from "PartialConnection.txt" with a
            ' margin of 10.
            Dim sh As New UI_Help.WHelp(g_store, "PartialConnection.txt", UI_Help.EWithDontShow.No)
            sh.p_iMargin = 10
            Me.SetFrontPanel(sh)


        End Sub

        Private Sub ClearSheetHelpPanel()

            Me.ClearFrontPanel()

        End Sub

        Private Sub SetDisconnectedSheetHelpPanel()

            ' Help panel shown while disconnected; SetDisconnectedSheetHelpPanel is called from
            ' the constructor and on disconnect.
            Dim sh As New UI_Help.WDisconnected(g_store)
            sh.BackColor = Color.White

            Me.SetFrontPanel(sh)

        End Sub

        Private Function MakeStateCheck_UserAndFlatlists() As TestScript.CCheckState

            ' Builds the check state named "Main": flat lists first, then the user root's sheet
            ' when a root exists. DoAct returns it as a buffer for the "ElementTree_UserRoot"
            ' check.
            Dim cs As TestScript.CCheckState = New TestScript.CCheckState("Main", Nothing)

            cs.AddSubState(g_store.MakeSheetCheckState_FlatLists(), 0)
            If g_store.p_eUserObjectRoot IsNot Nothing Then
                cs.AddSubState(g_store.p_eUserObjectRoot.MakeSheetCheckState(), 0)
            End If

            Return cs

        End Function

        Public Function ProcessCmdKey_DbMain(ByVal key As Keys) As Boolean
            Dim bPrcessed As Boolean = False

            ' Without a connected view, no key is claimed.
            If Me.c_DbMain IsNot Nothing Then
                bPrcessed = c_DbMain.ProcessCmdKey_FromForm(key)
            End If
            Return bPrcessed

        End Function


        Protected Overrides Function ProcessCmdKey(ByRef msg As Message, ByVal keyData As Keys) As Boolean

            ' Key priority runs from repository shortcuts, to the connected view, to normal form
            ' handling. The first handler that claims the key ends the search.
            If m_CmdManager_Reposatory.ProcessCmdKeys(keyData) Then Return True
            If Me.ProcessCmdKey_DbMain(keyData) Then Return True

            Return MyBase.ProcessCmdKey(msg, keyData)

        End Function

        Protected Overrides Function ProcessDialogKey(ByVal keyData As System.Windows.Forms.Keys) As Boolean

            ' Returns True exactly when the base handler does, so dialog-key behaviour is the
            ' standard one.
            If Not MyBase.ProcessDialogKey(keyData) Then
            Else : Return True
            End If
            Return False

        End Function


        ''' <summary>
        ''' Builds the System, Tools, Help and SubTable managers, registers all four in the
        ''' repository and makes this form the handler of the first three. The last aAddCommand
        ''' argument is a subject text that several items share.
        ''' </summary>
        Public Sub RegisterCmdManagers()

            Dim cm As UI_Commands.CCmdManager
            Dim sHelp As String

            sHelp = "Connect to Existing Database"
            m_cmSystem = New UI_Commands.CCmdManager(Nothing, "System", "Database Connection", GetType(ECmdsSystem))
            ' Ctrl+O connects to a database on disk; connecting over TCP/IP has no shortcut.
            m_cmSystem.aAddCommand("On Disk", CInt(ECmdsSystem.cinc_ConnectToDisk), -1, UI_Commands.ECmdType.Click, Keys.Control Or Keys.O, sHelp)
            m_cmSystem.aAddCommand("Via TCP/IP", CInt(ECmdsSystem.ConnectToNet), -1, UI_Commands.ECmdType.Click, Keys.None, sHelp)
            m_cmSystem.AddHelpMenuItem(g_store, UI_Help.modHelp.k_linkdescHelpLink_Connections_Connect, CInt(ECmdsSystem.HelpLinkConnectiontoExisting), sHelp, UI_Commands.EEnableType.GlobalHelp)
            m_cmSystem.aAddCommand("Disconnect from Database", CInt(ECmdsSystem.cinc_DisconnectFromDatabase), -1, UI_Commands.ECmdType.Click, Keys.None, "")

            sHelp = "Make New Database"
            m_cmSystem.aAddCommand("On Disk", CInt(ECmdsSystem.NewDatabase), -1, UI_Commands.ECmdType.Click, Keys.None, sHelp)
            m_cmSystem.aAddCommand("via TCP/IP", CInt(ECmdsSystem.NewDatabaseOnNet), -1, UI_Commands.ECmdType.Click, Keys.None, sHelp)
            m_cmSystem.AddHelpMenuItem(g_store, UI_Help.modHelp.k_linkdescHelpLink_Connections_Create, CInt(ECmdsSystem.HelpLinkCreateNewDatabase), sHelp, UI_Commands.EEnableType.GlobalHelp)

            m_cmSystem.AddSeparator("")
            m_cmSystem.aAddCommand("Save Database Template", CInt(ECmdsSystem.SaveTemplate), -1, UI_Commands.ECmdType.Click, Keys.None, "")
            m_cmSystem.aAddCommand("Merge Template into Data Design...", CInt(ECmdsSystem.MergeTemplate), -1, UI_Commands.ECmdType.Click, Keys.None, "")
            m_cmSystem.AddHelpMenuItem(g_store, UI_Help.modHelp.k_linkdescHelpLink_Template_Intro, CInt(ECmdsSystem.HelpLink_Templates), "", UI_Commands.EEnableType.GlobalHelp)

            m_cmSystem.AddSeparator("")
            m_cmSystem.aAddCommand("Page Setup...", CInt(ECmdsSystem.PageSetup), -1, UI_Commands.ECmdType.Click, Keys.None, "")
            m_cmSystem.aAddCommand("Print", CInt(ECmdsSystem.Print), -1, UI_Commands.ECmdType.Click, Keys.None, "")
            m_cmSystem.aAddCommand("Print Preview...", CInt(ECmdsSystem.PrintPreview), -1, UI_Commands.ECmdType.Click, Keys.None, "")
            m_cmSystem.AddSeparator("")

            ' Ten blank items with ids 1 to 10, matching ECmdsSystem.MRU1 to MRU10.
            ' ReviewCmdEnablings gives them the stored connection addresses and hides the unused
            ' ones.
            m_cmSystem.aAddCommand("", 1, -1, UI_Commands.ECmdType.Click, Keys.None, "")
            m_cmSystem.aAddCommand("", 2, -1, UI_Commands.ECmdType.Click, Keys.None, "")
            m_cmSystem.aAddCommand("", 3, -1, UI_Commands.ECmdType.Click, Keys.None, "")
            m_cmSystem.aAddCommand("", 4, -1, UI_Commands.ECmdType.Click, Keys.None, "")
            m_cmSystem.aAddCommand("", 5, -1, UI_Commands.ECmdType.Click, Keys.None, "")
            m_cmSystem.aAddCommand("", 6, -1, UI_Commands.ECmdType.Click, Keys.None, "")
            m_cmSystem.aAddCommand("", 7, -1, UI_Commands.ECmdType.Click, Keys.None, "")
            m_cmSystem.aAddCommand("", 8, -1, UI_Commands.ECmdType.Click, Keys.None, "")
            m_cmSystem.aAddCommand("", 9, -1, UI_Commands.ECmdType.Click, Keys.None, "")
            m_cmSystem.aAddCommand("", 10, -1, UI_Commands.ECmdType.Click, Keys.None, "")
            m_cmSystem.AddSeparator("")
            m_cmSystem.aAddCommand("Quit", CInt(ECmdsSystem.Quit), -1, UI_Commands.ECmdType.Click, Keys.None, "")

            ' Tools uses the g_ilViews image list, but only Refresh has an image. F5 refreshes and
            ' Shift+F4 collects garbage.
            m_cmTools = New UI_Commands.CCmdManager(modGenericUI.g_ilViews, "Tools", "Tools", GetType(ECmdsTools))
            m_cmTools.aAddCommand("Refresh View From Data Base", CInt(ECmdsTools.Refresh), modGenericUI.g_iImgIndex_Refresh, UI_Commands.ECmdType.Click, Keys.F5, "")
            m_cmTools.AddSeparator("")
            m_cmTools.aAddCommand("Collect the Garbage", CInt(ECmdsTools.GarbageCollect), -1, UI_Commands.ECmdType.Click, Keys.F4 Or Keys.Shift, "")

            m_cmTools.aAddCommand("Activate", CInt(ECmdsTools.Activate), -1, UI_Commands.ECmdType.Click, Keys.None, "")
            m_cmTools.aAddCommand("Deactivate", CInt(ECmdsTools.DeActivate), -1, UI_Commands.ECmdType.Click, Keys.None, "")
            m_cmTools.AddSeparator("")
            m_cmTools.aAddCommand("Manage Users", CInt(ECmdsTools.ManageUsers), -1, UI_Commands.ECmdType.Click, Keys.None, "")
            m_cmTools.aAddCommand("Change Password", CInt(ECmdsTools.ChangePassword), -1, UI_Commands.ECmdType.Click, Keys.None, "")
            m_cmTools.AddSeparator("")
            m_cmTools.aAddCommand("Backup Now", CInt(ECmdsTools.BackupNow), -1, UI_Commands.ECmdType.Click, Keys.None, "")
            m_cmTools.aAddCommand("Auto Backup Options", CInt(ECmdsTools.BackupOptions), -1, UI_Commands.ECmdType.Click, Keys.None, "")
            m_cmTools.aAddCommand("Restore from Backup", CInt(ECmdsTools.Restore), -1, UI_Commands.ECmdType.Click, Keys.None, "")
            m_cmTools.AddHelpMenuItem(g_store, UI_Help.modHelp.k_linkdescHelpLink_Backup_Intro, CInt(ECmdsTools.HelpLink_BackupInfo), "", UI_Commands.EEnableType.GlobalHelp)

            m_cmHelp = New UI_Commands.CCmdManager(Nothing, "Help", "Help", GetType(ECmdsHelp))
            m_cmHelp.aAddCommand("Contents", CInt(ECmdsHelp.Contents), -1, UI_Commands.ECmdType.Click, Keys.None, "")
            m_cmHelp.aAddCommand("Index", CInt(ECmdsHelp.Index), -1, UI_Commands.ECmdType.Click, Keys.None, "")

            Dim sSubjectIntroTo As String
            sSubjectIntroTo = "Introduction to"
            m_cmHelp.aAddCommand("Features", CInt(ECmdsHelp.Fearures), -1, UI_Commands.ECmdType.Click, Keys.None, sSubjectIntroTo)
            m_cmHelp.aAddCommand("Getting Started", CInt(ECmdsHelp.GettingStarted), -1, UI_Commands.ECmdType.Click, Keys.None, sSubjectIntroTo)
            m_cmHelp.aAddCommand("Creation and Connection", CInt(ECmdsHelp.CreationAndConnection), -1, UI_Commands.ECmdType.Click, Keys.None, sSubjectIntroTo)
            m_cmHelp.aAddCommand("Data Structure", CInt(ECmdsHelp.BaseStructure), -1, UI_Commands.ECmdType.Click, Keys.None, sSubjectIntroTo)
            m_cmHelp.aAddCommand("Database Design Method", CInt(ECmdsHelp.Methodology), -1, UI_Commands.ECmdType.Click, Keys.None, sSubjectIntroTo)
            m_cmHelp.aAddCommand("Display", CInt(ECmdsHelp.Display), -1, UI_Commands.ECmdType.Click, Keys.None, sSubjectIntroTo)
            m_cmHelp.aAddCommand("Backup And Restore", CInt(ECmdsHelp.BakcupRestore), -1, UI_Commands.ECmdType.Click, Keys.None, sSubjectIntroTo)
            m_cmHelp.aAddCommand("Personalization and Views", CInt(ECmdsHelp.Personalization), -1, UI_Commands.ECmdType.Click, Keys.None, sSubjectIntroTo)
            m_cmHelp.aAddCommand("Calculations", CInt(ECmdsHelp.Calculations), -1, UI_Commands.ECmdType.Click, Keys.None, sSubjectIntroTo)
            m_cmHelp.aAddCommand("Templates", CInt(ECmdsHelp.Templates), -1, UI_Commands.ECmdType.Click, Keys.None, sSubjectIntroTo)
            m_cmHelp.aAddCommand("User Account Management", CInt(ECmdsHelp.Users), -1, UI_Commands.ECmdType.Click, Keys.None, sSubjectIntroTo)

            Dim sSubjectHowTo, sSubjectWhatIs As String
            sSubjectHowTo = "How to"
            sSubjectWhatIs = "What is a"

            m_cmHelp.AddHelpMenuItem(g_store, UI_Help.modHelp.k_ldht_GetStarted, 1012, sSubjectHowTo, UI_Commands.EEnableType.GlobalHelp)
            m_cmHelp.AddSeparator(sSubjectHowTo)
            m_cmHelp.AddHelpMenuItem(g_store, UI_Help.modHelp.k_ldht_AddaNewSubTableToaTable, -1, sSubjectHowTo, UI_Commands.EEnableType.AllwaysOn)
            m_cmHelp.AddHelpMenuItem(g_store, UI_Help.modHelp.k_ldht_AddaNewColumnToaTable, -1, sSubjectHowTo, UI_Commands.EEnableType.AllwaysOn)
            m_cmHelp.AddHelpMenuItem(g_store, UI_Help.modHelp.k_ldht_AddaVirtualTable, -1, sSubjectHowTo, UI_Commands.EEnableType.AllwaysOn)
            m_cmHelp.AddHelpMenuItem(g_store, UI_Help.modHelp.k_ldht_AddAndEditASpinTable, -1, sSubjectHowTo, UI_Commands.EEnableType.AllwaysOn)
            m_cmHelp.AddHelpMenuItem(g_store, UI_Help.modHelp.k_ldht_CreateaNewBlankDatabase, -1, sSubjectHowTo, UI_Commands.EEnableType.AllwaysOn)
            m_cmHelp.AddHelpMenuItem(g_store, UI_Help.modHelp.k_ldht_CreateaDatabaseFromaTemplate, -1, sSubjectHowTo, UI_Commands.EEnableType.AllwaysOn)
            m_cmHelp.AddHelpMenuItem(g_store, UI_Help.modHelp.k_ldht_CreateaTemplate, -1, sSubjectHowTo, UI_Commands.EEnableType.AllwaysOn)
            m_cmHelp.AddHelpMenuItem(g_store, UI_Help.modHelp.k_ldht_InsertFiles, -1, sSubjectHowTo, UI_Commands.EEnableType.AllwaysOn)
            m_cmHelp.AddHelpMenuItem(g_store, UI_Help.modHelp.k_ldht_InsertPicturesAndLinks, -1, sSubjectHowTo, UI_Commands.EEnableType.AllwaysOn)
            m_cmHelp.AddSeparator(sSubjectHowTo)
            m_cmHelp.AddHelpMenuItem(g_store, UI_Help.modHelp.k_ldht_DesignADatabase, -1, sSubjectHowTo, UI_Commands.EEnableType.AllwaysOn)
            m_cmHelp.AddSeparator(sSubjectHowTo)
            m_cmHelp.AddHelpMenuItem(g_store, UI_Help.modHelp.k_ldht_FormatData, -1, sSubjectHowTo, UI_Commands.EEnableType.AllwaysOn)
            m_cmHelp.AddHelpMenuItem(g_store, UI_Help.modHelp.k_ldht_UndoRedoAnEdit, -1, sSubjectHowTo, UI_Commands.EEnableType.AllwaysOn)
            m_cmHelp.AddSeparator(sSubjectHowTo)
            m_cmHelp.AddHelpMenuItem(g_store, UI_Help.modHelp.k_ldht_ChangeUserAccessRights, -1, sSubjectHowTo, UI_Commands.EEnableType.AllwaysOn)
            m_cmHelp.AddHelpMenuItem(g_store, UI_Help.modHelp.k_ldht_ConnectToAnExistingDatabase, -1, sSubjectHowTo, UI_Commands.EEnableType.AllwaysOn)
            m_cmHelp.AddHelpMenuItem(g_store, UI_Help.modHelp.k_ldht_BackupYourDatabase, -1, sSubjectHowTo, UI_Commands.EEnableType.AllwaysOn)
            m_cmHelp.AddHelpMenuItem(g_store, UI_Help.modHelp.k_ldht_FilteraTable, -1, sSubjectHowTo, UI_Commands.EEnableType.AllwaysOn)
            m_cmHelp.AddHelpMenuItem(g_store, UI_Help.modHelp.k_ldht_LockRowsAndFreezeCalculations, -1, sSubjectHowTo, UI_Commands.EEnableType.AllwaysOn)
            m_cmHelp.AddHelpMenuItem(g_store, UI_Help.modHelp.k_ldht_ManageUsers, -1, sSubjectHowTo, UI_Commands.EEnableType.AllwaysOn)
            m_cmHelp.AddHelpMenuItem(g_store, UI_Help.modHelp.k_ldht_SpeedUpTheDatabase, -1, sSubjectHowTo, UI_Commands.EEnableType.AllwaysOn)
            m_cmHelp.AddHelpMenuItem(g_store, UI_Help.modHelp.k_ldht_SortaTable, -1, sSubjectHowTo, UI_Commands.EEnableType.AllwaysOn)
            m_cmHelp.AddHelpMenuItem(g_store, UI_Help.modHelp.k_ldht_SearchaTable, -1, sSubjectHowTo, UI_Commands.EEnableType.AllwaysOn)
            m_cmHelp.AddHelpMenuItem(g_store, UI_Help.modHelp.k_ldht_UseTheServer, -1, sSubjectHowTo, UI_Commands.EEnableType.AllwaysOn)

            m_cmHelp.AddHelpMenuItem(g_store, UI_Help.modHelp.k_ldwi_Table, -1, sSubjectWhatIs, UI_Commands.EEnableType.AllwaysOn)
            m_cmHelp.AddHelpMenuItem(g_store, UI_Help.modHelp.k_ldwi_Database, -1, sSubjectWhatIs, UI_Commands.EEnableType.AllwaysOn)
            m_cmHelp.AddHelpMenuItem(g_store, UI_Help.modHelp.k_ldwi_DataType, -1, sSubjectWhatIs, UI_Commands.EEnableType.AllwaysOn)
            m_cmHelp.AddHelpMenuItem(g_store, UI_Help.modHelp.k_ldwi_SubTable, -1, sSubjectWhatIs, UI_Commands.EEnableType.AllwaysOn)
            m_cmHelp.AddHelpMenuItem(g_store, UI_Help.modHelp.k_ldwi_Paragraph, -1, sSubjectWhatIs, UI_Commands.EEnableType.AllwaysOn)
            m_cmHelp.AddHelpMenuItem(g_store, UI_Help.modHelp.k_ldwi_Row, -1, sSubjectWhatIs, UI_Commands.EEnableType.AllwaysOn)
            m_cmHelp.AddHelpMenuItem(g_store, UI_Help.modHelp.k_ldwi_Column, -1, sSubjectWhatIs, UI_Commands.EEnableType.AllwaysOn)
            m_cmHelp.AddHelpMenuItem(g_store, UI_Help.modHelp.k_ldwi_CalculationColumn, -1, sSubjectWhatIs, UI_Commands.EEnableType.AllwaysOn)
            m_cmHelp.AddHelpMenuItem(g_store, UI_Help.modHelp.k_ldwi_VirtualTable, -1, sSubjectWhatIs, UI_Commands.EEnableType.AllwaysOn)
            m_cmHelp.AddHelpMenuItem(g_store, UI_Help.modHelp.k_ldwi_RowTitle, -1, sSubjectWhatIs, UI_Commands.EEnableType.AllwaysOn)

            m_cmHelp.AddSeparator("")

            ' Each tutorial becomes a Help item with id 100 plus its m_id, under "Populated
            ' Examples" or "One Minute Tutorials" by type. DoCommand_Val maps ids 100 to 199 back
            ' to Cmd_Tutorial, so only the first 100 tutorials can be reached.
            Dim zTutorials As Collections.ObjectModel.Collection(Of CTutorialDesc) = Me.m_zTutorials
            Dim TD As CTutorialDesc
            For Each TD In zTutorials
                If TD.m_Type = ETutorialType.PopulatedExample Then
                    m_cmHelp.aAddCommand(TD.m_sName, 100 + TD.m_id, -1, UI_Commands.ECmdType.Click, Keys.None, "Populated Examples")
                Else
                    m_cmHelp.aAddCommand(TD.m_sName, 100 + TD.m_id, -1, UI_Commands.ECmdType.Click, Keys.None, "One Minute Tutorials")
                End If
            Next

            m_cmHelp.AddSeparator("")
            m_cmHelp.aAddCommand("Show Help Items on Every Menu", CInt(ECmdsHelp.MenuHelpToggle), -1, UI_Commands.ECmdType.Toggle, Keys.None, "")
            m_cmHelp.aAddCommand("Show 'Getting Started' Panel When Disconnected", CInt(ECmdsHelp.GettingStartedToggle), -1, UI_Commands.ECmdType.Toggle, Keys.None, "")
            m_cmHelp.aAddCommand("Unhide All Hidden 1st Time Hints", CInt(ECmdsHelp.Unhide1stTimeHints), -1, UI_Commands.ECmdType.Click, Keys.None, "")
            ' The toggles start from stored preferences. Menu help comes from modHelp, and Getting
            ' Started is the inverse of the stored HideGettingStarted flag.
            m_cmHelp(CInt(ECmdsHelp.MenuHelpToggle)) = UI_Help.modHelp.AreMenuHelpsWantedByUser()
            m_cmHelp(CInt(ECmdsHelp.GettingStartedToggle)) = Not g_reg.ReadSetting_bool(EReg.HideGettingStarted, False)
            m_cmHelp.AddSeparator("")
            m_cmHelp.aAddCommand("About Brabevik", CInt(ECmdsHelp.About), -1, UI_Commands.ECmdType.Click, Keys.None, "")

            ' The SubTable manager is registered here but kept in no field and not enabled on this
            ' form.
            cm = New UI_Commands.CCmdManager(modGenericUI.g_ilViews, "SubTable", "Table", GetType(Store.ECmdsSubTable))
            cm.aAddCommand("New Table", CInt(Store.ECmdsSubTable.AddNew), modGenericUI.g_iImg_Table_new, UI_Commands.ECmdType.Click, Keys.None, "")
            cm.aAddCommand("Table Properties", CInt(Store.ECmdsSubTable.Properties), modGenericUI.g_iImg_Table_Properties, UI_Commands.ECmdType.Click, Keys.Control Or Keys.P, "")
            cm.aAddCommand("Delete Table", CInt(Store.ECmdsSubTable.Delete), modGenericUI.g_iImg_Table_Delete, UI_Commands.ECmdType.Click, Keys.None, "")

            m_CmdManager_Reposatory.RegisterCmdManager(m_cmSystem, "")
            m_CmdManager_Reposatory.RegisterCmdManager(m_cmTools, "")
            m_CmdManager_Reposatory.RegisterCmdManager(m_cmHelp, "")
            m_CmdManager_Reposatory.RegisterCmdManager(cm, "")

            ' This form becomes the handler for System, Tools and Help commands, which arrive in
            ' DoCommand_Val.
            m_cmSystem.Enable(Me)
            m_cmTools.Enable(Me)
            m_cmHelp.Enable(Me)

            ' Runs while m_cmView2 is still Nothing; ReviewCmdEnablings allows for that.
            ReviewCmdEnablings()

        End Sub

        ''' <summary>
        ''' The registry stores the hide flag, so the value written is the negation of the toggle.
        ''' </summary>
        Public Sub SetShowGettingStarted(ByVal value As Boolean)

            Me.m_cmHelp(CInt(ECmdsHelp.GettingStartedToggle)) = value

            g_reg.WriteSetting(EReg.HideGettingStarted, Not value)

        End Sub

        Public ReadOnly Property p_bFullyConnected() As Boolean
            Get
                ' Partial attachment (Attatched_NoInfrastructure) counts as not fully connected.
                Return (p_AttachState = Storage.EAttachState.Attatched_Full)
            End Get
        End Property

        ''' <summary>
        ''' Recomputes every enable state from the attach state, the connected view and the running
        ''' rights. It is called after connects, disconnects, toggles and activation changes.
        ''' </summary>
        Private Sub ReviewCmdEnablings()

            m_cmSystem.SetCmdEnableState(CInt(ECmdsSystem.cinc_ConnectToDisk), True)
            m_cmSystem.SetCmdEnableState(CInt(ECmdsSystem.ConnectToNet), True)
            ' Disconnect is offered for partial as well as full attachment.
            m_cmSystem.SetCmdEnableState(CInt(ECmdsSystem.cinc_DisconnectFromDatabase), p_AttachState <> Storage.EAttachState.NotAttached)
            m_cmSystem.SetCmdEnableState(CInt(ECmdsSystem.NewDatabase), True)
            m_cmSystem.SetCmdEnableState(CInt(ECmdsSystem.NewDatabaseOnNet), True)
            m_cmSystem.SetCmdEnableState(CInt(ECmdsSystem.UpdateTemplate), True)
            ' Merging and saving templates, page setup and most Tools items need full attachment.
            ' Print and preview also need a connected view.
            m_cmSystem.SetCmdEnableState(CInt(ECmdsSystem.MergeTemplate), p_AttachState = Storage.EAttachState.Attatched_Full)
            m_cmSystem.SetCmdEnableState(CInt(ECmdsSystem.SaveTemplate), p_AttachState = Storage.EAttachState.Attatched_Full)
            m_cmSystem.SetCmdEnableState(CInt(ECmdsSystem.Quit), True)

            Dim bConnected As Boolean = False
            If Me.c_DbMain IsNot Nothing Then
                bConnected = Me.IsFrontPanelAConnectedDb
            End If

            m_cmSystem.SetCmdEnableState(CInt(ECmdsSystem.PageSetup), p_AttachState = Storage.EAttachState.Attatched_Full)
            m_cmSystem.SetCmdEnableState(CInt(ECmdsSystem.Print), p_AttachState = Storage.EAttachState.Attatched_Full And bConnected)
            m_cmSystem.SetCmdEnableState(CInt(ECmdsSystem.PrintPreview), p_AttachState = Storage.EAttachState.Attatched_Full And bConnected)

            Dim iCmd As Integer
            Dim s As String = ""
            ' With three stored connections, items 1 to 3 take the short addresses of
            ' m_aPrevCons(1) to (3) and are enabled, and items 4 to 10 are hidden.
            For iCmd = 1 To 10
                If iCmd <= m_iNumPreviousConnections Then
                    m_cmSystem.p_cmd(iCmd).m_text = m_aPrevCons(iCmd).m_DbLocator.p_sShortAddresss
                    m_cmSystem.SetCmdEnableState(iCmd, True)
                Else
                    m_cmSystem.SetCmdMenuItemVisibility(iCmd, False)
                End If
            Next
            ' Lets the manager apply the text and visibility changes made above to its menu items.
            m_cmSystem.OnMenuItemsNeedReview()

            m_cmTools.SetCmdEnableState(CInt(ECmdsTools.GarbageCollect), Me.p_bFullyConnected)
            ' Activate is offered only while running rights are below Full. Deactivate is always
            ' enabled.
            m_cmTools.SetCmdEnableState(CInt(ECmdsTools.Activate), Not (g_store.p_RunninRights = ERunningRights.Full))
            m_cmTools.SetCmdEnableState(CInt(ECmdsTools.DeActivate), True)
            m_cmTools.SetCmdEnableState(CInt(ECmdsTools.Refresh), Me.p_bFullyConnected)
            m_cmTools.SetCmdEnableState(CInt(ECmdsTools.BackupNow), Me.p_bFullyConnected)
            m_cmTools.SetCmdEnableState(CInt(ECmdsTools.Restore), True)
            m_cmTools.SetCmdEnableState(CInt(ECmdsTools.BackupOptions), Me.p_bFullyConnected)
            m_cmTools.SetCmdEnableState(CInt(ECmdsTools.ManageUsers), Me.p_bFullyConnected)
            m_cmTools.SetCmdEnableState(CInt(ECmdsTools.ChangePassword), Me.p_bFullyConnected)

            m_cmHelp.SetAllCmdEnableStates(True)

            ' m_cmView2 is Nothing when this runs from RegisterCmdManagers during construction.
            If Me.m_cmView2 IsNot Nothing Then

                m_cmView2.SetCmdEnableState(CInt(ECmds_View.ViewMode_data), Me.p_bFullyConnected)
                m_cmView2.SetCmdEnableState(CInt(ECmds_View.ViewMode_view), Me.p_bFullyConnected)
                m_cmView2.SetCmdEnableState(CInt(ECmds_View.ViewMode_storage), Me.p_bFullyConnected)

                SetEditModeToggles()
            End If

        End Sub

        Friend ReadOnly Property p_AttachState() As Storage.EAttachState
            Get
                Return g_store.p_AttachState
            End Get
        End Property

        ''' <summary>
        ''' MRU1 to MRU10 are the recent-connection items 1 to 10; no other command uses that range.
        ''' </summary>
        Friend Enum EOnRight
            ''' <summary>
            ''' Yes shifts the positions in SetPositionsAndSize right by the working-area width less
            ''' 120.
            ''' </summary>
            Yes
            No
        End Enum

        ''' <summary>
        ''' MRU1 to MRU10 are 1 to 10, so a recent-connection command id is also its m_aPrevCons
        ''' index. The members that follow run from 11 (cinc_ConnectToDisk) to 25 (Quit).
        ''' </summary>
        Friend Enum ECmdsSystem
            MRU1 = 1
            MRU2
            MRU3
            MRU4
            MRU5
            MRU6
            MRU7
            MRU8
            MRU9
            MRU10
            cinc_ConnectToDisk
            ConnectToNet
            HelpLinkConnectiontoExisting
            cinc_DisconnectFromDatabase
            NewDatabase
            NewDatabaseOnNet
            HelpLinkCreateNewDatabase
            SaveTemplate
            UpdateTemplate
            MergeTemplate
            HelpLink_Templates
            PageSetup
            Print
            PrintPreview
            Quit
        End Enum

        ''' <summary>
        ''' Starts at 0, so Refresh is command 0 of the Tools manager.
        ''' </summary>
        Friend Enum ECmdsTools
            Refresh
            ManageDataTypes
            GarbageCollect
            Activate
            DeActivate
            GarbageCollectAuto
            BackupNow
            BackupOptions
            Restore
            HelpLink_BackupInfo
            ManageUsers
            ChangePassword
        End Enum

        ''' <summary>
        ''' Contents through Methodology take 0 to 14, and About and GettingStartedToggle are fixed
        ''' at 50 and 51. Every member must stay below 100, because DoCommand_Val treats Help ids
        ''' from 100 to 199 as tutorials.
        ''' </summary>
        Friend Enum ECmdsHelp
            Contents
            Index
            MenuHelpToggle
            Unhide1stTimeHints
            Fearures
            GettingStarted
            CreationAndConnection
            BaseStructure
            Display
            BakcupRestore
            Personalization
            Calculations
            Templates
            Users
            Methodology
            About = 50
            GettingStartedToggle = 51
        End Enum

        Public Function MyFocus() As Boolean Implements general.IFocusable.MyFocus
            ' Focus is taken only by the connected view; without one, this returns False.
            If Me.c_DbMain IsNot Nothing AndAlso FocusOn(Me.c_DbMain) Then Return True
            Return False
        End Function

        Public ReadOnly Property p_Focused() As Boolean Implements general.IFocusable.p_Focused
            Get
                If Me.c_DbMain IsNot Nothing AndAlso IsFocused(Me.c_DbMain) Then Return True
                Return False
            End Get
        End Property

        Friend Sub Cmd_ToggleShowHiddenFieldState()

            ' Flips the hidden-field visibility, then updates the views under the user's
            ' recalculation policy and refreshes enablings.
            g_store.p_bHiddenFieldsVisible = Not g_store.p_bHiddenFieldsVisible
            Me.UpdateView_val(ERecalculateInstruction.AsPerUserPolicy)
            Me.ReviewCmdEnablings()

        End Sub

        Public Sub AbortAnyCurrentConnectionQuietly_val()

            ' Called only when some attachment exists, so the store is never asked to abort while
            ' detached.
            If p_AttachState <> EAttachState.NotAttached Then
                g_store.AbortAnyCurrentConnectionQuietly_val()
            End If

        End Sub

        Public ReadOnly Property p_sWinName() As String Implements UI_Commands.ICmdHandler.p_sWinName
            Get
                Return m_sWinName
            End Get
        End Property

        Friend Function p_bIsViewUpdateSuspended() As Boolean
            ' True while SuspendViewUpdate has raised the counter above zero. UpdateViews_Try then
            ' records missed updates instead of updating.
            p_bIsViewUpdateSuspended = m_iViewUpdateSuspendedCounter > 0
        End Function

        Friend m_iViewUpdateSuspendedCounter As Integer = 0

        ''' <summary>
        ''' Returns the new suspension depth. Each call adds one level.
        ''' </summary>
        Friend Function SuspendViewUpdate() As Integer
            m_iViewUpdateSuspendedCounter += 1
            SuspendViewUpdate = m_iViewUpdateSuspendedCounter
        End Function

        Friend ReadOnly Property m_dbs() As Element.CDataBase
            Get
                m_dbs = g_store.m_dbs
            End Get
        End Property

        ''' <summary>
        ''' iPrevCon is the MRU command id, 1 to 10, used directly as the array index. An empty slot
        ''' does nothing; otherwise the stored locator and logon name are used.
        ''' </summary>
        Private Sub Cmd_PreviousConnection(ByVal iPrevCon As Integer)

            Dim Prev As WMain.CPreviousConnection
            Prev = m_aPrevCons(iPrevCon)
            If Prev IsNot Nothing Then
                Att_ConnectToDataBase(Prev.m_DbLocator.m_GrandPath, Prev.m_DbLocator.m_sName, Prev.m_sLogon, Store.EAutoLogonType.Load)
            End If

        End Sub

        Private Sub Cmd_Connect_Net()

            ' Browse dialog for a network database. The chosen locator is added to the dialog's
            ' successful list only when the connection succeeds.
            Dim dlg As New WGenericDlg_DatabaseBrowser(g_store, "Connect to existing database.", Nothing)
            If dlg.GetResult(Me) = EGenericDlgResult.OK Then
                If Me.Att_ConnectToDataBase(dlg.p_GrandPath, dlg.p_sDatabaseName, "", Store.EAutoLogonType.Load) Then
                    dlg.AddPreviousSuccesfullDbLocator(dlg.p_DbLocator)
                End If
            End If

        End Sub

        Private Sub Cmd_ConnectToExistingDataBase()
            Dim sDBPath, sDBName, sMsgBoxText As String

            sMsgBoxText = ""
            ' A locked data dictionary blocks connecting elsewhere. The message is then shown
            ' instead of the file dialog.
            If g_store.p_bDataDictionaryLocked Then
                sMsgBoxText = "Can not connect to one database while you have another one locked."
            End If

            If sMsgBoxText = "" Then
                sDBPath = ""
                sDBName = ""
                ' EInitForReg.Yes opens the dialog at the last database file used.
                If GetDataBaseNameAndPathFromUser(sDBPath, sDBName, EInitForReg.Yes, "Select database to connect to.") Then
                    Att_ConnectToDataBase(New Storage.CGrandPath(sDBPath, Storage.EStorage.Disk), sDBName, "", Store.EAutoLogonType.Load)
                End If

            End If
            If sMsgBoxText <> "" Then MyMsgBox(sMsgBoxText, MsgBoxStyle.OkOnly, "Error loading template.", Nothing)

        End Sub

        Friend Sub Cmd_DisconnectFromDataBase()

            Dim bContinue As Boolean = True

            ' Logs off only when some attachment exists, with Load volume so the user sees
            ' feedback.
            If g_store.p_AttachState <> Storage.EAttachState.NotAttached Then

                If bContinue Then g_store.LogOffAndDisconect_val(Element.EVolume.Load)

            End If

        End Sub


        Friend Function SetFocus(ByVal c As Control) As Boolean
            ' Focus moves only after the currently focused control validates. A failed validation
            ' leaves focus where it is and returns False.
            If Me.Validate Then
                Return FocusOn(c)

            Else
                Return False

            End If
            Return Nothing

        End Function

        Private Function GetDataBaseNameAndPathFromUser(ByRef sDBPath As String, ByRef sDBName As String,
            ByVal InitForReg As EInitForReg, Optional ByVal sTitle As String = "") As Boolean

            Dim bRet As Boolean = False

            Dim DlgRes As System.Windows.Forms.DialogResult
            Dim sDef As String = g_sDefaultDBFile
            ' Yes starts at the last file saved in the registry; No starts at the default database
            ' file.
            If InitForReg = EInitForReg.Yes Then
                sDef = GetSetting(g_sAppName, g_sRegSecGeneral, g_sRegKeyDBFile, g_sDefaultDBFile)
            End If

            If sTitle = "" Then sTitle = "Create New Database"
            OpenFileDialog1.CheckPathExists = True
            ' CheckFileExists is False so that a new name can be typed. The same dialog serves
            ' both creating and connecting.
            OpenFileDialog1.CheckFileExists = False
            ' The default extension, and the only filter, is the database's write-semaphore file
            ' extension.
            OpenFileDialog1.DefaultExt = Element.g_sDataBaseWriteSemaphoreFileExtension

            OpenFileDialog1.InitialDirectory = sDef
            OpenFileDialog1.FileName = sDef
            OpenFileDialog1.Title = sTitle
            OpenFileDialog1.Filter = "DataBaseFiles(*." & Element.g_sDataBaseWriteSemaphoreFileExtension & ")|*." & Element.g_sDataBaseWriteSemaphoreFileExtension
            OpenFileDialog1.AddExtension = True

            DlgRes = OpenFileDialog1.ShowDialog(Me)

            If DlgRes = DialogResult.OK Then
                Dim iPos As Integer
                Dim sFn As String

                sFn = OpenFileDialog1.FileName
                ' The full chosen file name is saved before it is split, and later Yes calls start
                ' from it.
                SaveSetting(g_sAppName, g_sRegSecGeneral, g_sRegKeyDBFile, sFn)

                ' Splits at the last separator ("\" or "/") and the last dot. For "C:\Data\Sales.x",
                ' sDBPath is "C:\Data\" with the trailing separator and sDBName is "Sales". A leading
                ' dot (position 0) is kept.
                iPos = sFn.LastIndexOfAny({"\"c, "/"c})

                sDBPath = Strings.Left(sFn, iPos + 1)
                sDBName = Strings.Right(sFn, Len(sFn) - (iPos + 1))

                iPos = sDBName.LastIndexOf(".")

                If iPos > 0 Then
                    sDBName = Strings.Left(sDBName, iPos)
                End If
                bRet = True
            End If
            Return bRet

        End Function

        ''' <summary>
        ''' Yes makes GetDataBaseNameAndPathFromUser start from the file last saved in the registry.
        ''' </summary>
        Private Enum EInitForReg
            Yes
            No
        End Enum

        Private Sub Cmd_CreateNewDataBase()

            ' Write permission is affirmed with the user first; a refusal ends the command with no
            ' message from here.
            If g_store.AffirmWritePermissions(UI_User.EUserPermissions.none, Store.CStore.EReviewWithUser.Yes) Then

                SetFeedBackFlag(FBrabeVikFeatureFlags.NewDatabase)
                ' Counted as soon as permission is affirmed, before the lock check and the file
                ' dialog.
                m_iNumDocsCreated += 1

                Dim sMsgBoxText As String

                sMsgBoxText = ""

                If g_store.p_bDataDictionaryLocked Then
                    sMsgBoxText = "Can not create one database while you have another one locked."
                End If

                If sMsgBoxText = "" Then
                    Dim sPath, sName As String

                    sPath = ""
                    sName = ""
                    ' EInitForReg.No starts the dialog at the default database file rather than
                    ' the last one used.
                    If Me.GetDataBaseNameAndPathFromUser(sPath, sName, EInitForReg.No, "") Then
                        g_store.CreateNewDatabase_Att(New Storage.CGrandPath(sPath, Storage.EStorage.Disk), sName, Nothing, EUserFeedBack.Load, "", Store.EAutoLogonType.Load)
                    End If
                End If

                If sMsgBoxText <> "" Then MyMsgBox(sMsgBoxText, MsgBoxStyle.OkOnly, "Error loading template.", Nothing)


            End If

        End Sub

        Private Sub Cmd_CreateNewDataBase_Net()

            ' Uses the same browse dialog as connecting over the network. The locator is
            ' remembered only if creation succeeds.
            Dim dlg As New WGenericDlg_DatabaseBrowser(g_store, "Connect to existing database.", Nothing)
            If dlg.GetResult(Me) = EGenericDlgResult.OK Then
                Dim DbLocator As CDbLocator
                DbLocator = dlg.p_DbLocator
                If DbLocator IsNot Nothing Then
                    If g_store.CreateNewDatabase_Att(DbLocator.m_GrandPath, DbLocator.m_sName, Nothing, EUserFeedBack.Load, "", Store.EAutoLogonType.Load) Then
                        dlg.AddPreviousSuccesfullDbLocator(dlg.p_DbLocator)
                    End If
                End If
            End If

        End Sub


        Private Sub EnsureProjectClosed()


        End Sub

        Private Function ReconnectToPreviousProject() As Boolean

            Dim bRet As Boolean = False

            EnsureProjectClosed()
            SetWindowText()

            Return bRet
        End Function

        Friend Function Att_ConnectToDataBase(ByVal GrandPath As Storage.CGrandPath, ByVal sDBName As String,
         Optional ByVal sUser As String = "", Optional ByVal AutoLogonType As Store.EAutoLogonType = Store.EAutoLogonType.Load) As Boolean

            ' The wait cursor is set before the store connects.
            Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
            Dim bRet As Boolean = False

            ' True only for an OK open result; every other result gives False.
            If Me.g_store.ConnectToDatabase_att(GrandPath, sDBName, sUser, AutoLogonType) = EOpenResult.OK Then
                bRet = True

            End If

            Return bRet

        End Function

        Public Sub SetWindowText()

            Dim sMsg As String

            sMsg = ""

            ' Titles look like "Disconnected." or "Connected to <address> as '<user>' ", with the
            ' trailing space kept.
            Select Case g_store.p_AttachState
                Case EAttachState.NotAttached
                    sMsg = "Disconnected."
                Case EAttachState.Attatched_NoInfrastructure
                    sMsg = sMsg & "Partially connected to " & p_DbLocation_Attached.p_sAddress
                Case EAttachState.Attatched_Full
                    sMsg = sMsg & "Connected to " & p_DbLocation_Attached.p_sAddress
            End Select

            ' Without a logged-on local user, the user part is left off.
            If g_store.p_LocalUser Is Nothing Then
                'Do nothing
            Else
                sMsg = sMsg & " as '" & g_store.p_LocalUser.p_sName & "' "
            End If

            Me.Text = sMsg

        End Sub

        Friend Function MakeCurrentRecentString() As String

            Dim sRet As String

            ' Gives "<name> at <path>" followed directly by the root's description, with no
            ' separator.
            sRet = g_store.p_sConnectionName & " at " & g_store.p_sConnectionPath

            If Not Me.p_eRoot Is Nothing Then
                sRet = sRet & Me.p_eRoot.p_Eiid.p_sDescription
            End If

            Return sRet
        End Function

        Friend ReadOnly Property p_eiidRoot() As Element.CEIID
            Get
                ' Nothing when there is no connected view.
                If Me.c_DbMain IsNot Nothing Then
                    Return Me.c_DbMain.p_eiidRoot

                End If
                Return Nothing
            End Get
        End Property

        Friend ReadOnly Property p_eRoot() As Element.CElement
            Get
                ' An element is returned only when the root id is set and occupied.
                If Me.p_eiidRoot IsNot Nothing AndAlso Me.p_eiidRoot.p_bIsOccupied Then
                    Return Me.p_eiidRoot.p_e
                End If
                Return Nothing
            End Get
        End Property

        Friend Sub RecalcRefreshFromDisk_val()

            ' Reached from the Tools Refresh command and from the store's refresh-from-disk event.
            Me.m_dbs.RecalcRefreshFromDisk_val()

        End Sub

        Private Sub Cmd_Refresh()

            RecalcRefreshFromDisk_val()

        End Sub

        Private Sub Cmd_ManageDataTypes()


        End Sub

        Public ReadOnly Property p_bGlobalRecalculateionSuspended() As Boolean
            Get
                Return g_store.p_bGlobalRecalculateionSuspended
            End Get
        End Property

        Friend ReadOnly Property p_iDataDictionaryVersion() As Integer
            Get
                Return g_store.p_dd.p_iVersion
            End Get
        End Property

        Private Function UpdateView_val(ByVal RecalculateInstruction As ERecalculateInstruction) As Boolean
            Dim tor As ETryOpenResult = ETryOpenResult.OK

            ' Partial attachment counts as Disconnected here.
            If Me.p_bFullyConnected Then


                ' Setting m_luvSystem to -1 makes the BeforeClose session check see a changed
                ' version, so the next session close updates the views.
                Me.InvalidateViewUpdateStatus()

                ' Without an open readable session, a read session is opened and closed at once.
                ' The update is then left to the BeforeClose handler, and a failed close gives
                ' Disconnected.
                If g_store.m_dbs.p_ReadbleSession Is Nothing Then

                    Dim idSession As Integer = g_store.m_dbs.StartReadSessionNow()
                    tor = idSessionToTor(idSession)
                    If tor = ETryOpenResult.OK Then
                        If Not g_store.m_dbs.EndReadSession_att(idSession) Then tor = ETryOpenResult.Disconnected

                    End If

                Else

                    ' Inside an existing session, the views are updated directly with an empty tag
                    ' collection.
                    tor = Me.UpdateViews_Try(RecalculateInstruction, New Collection)

                End If

            Else

                tor = ETryOpenResult.Disconnected

            End If

            ' Only Disconnected counts as failure. GeneralFailure and the other results still
            ' return True.
            Return (tor <> ETryOpenResult.Disconnected)

        End Function

        Private Function Search_val(ByVal termSearch As calc.CTerm, ByVal zobjsRange As calc.ZObj _
            ) As calc.ZObj

            ' The tryer carries the term, the range and this form into p_db.Val. Val's Execute_try
            ' fills m_listRet through Search_try.
            Dim Tryer As New CTryer_Seach
            Tryer.m_termSearch = termSearch
            Tryer.m_zobjsRange = zobjsRange
            Tryer.m_main = Me

            ' Nothing is returned for any result other than OK, so callers cannot tell an empty
            ' search from a failed one.
            If Me.p_db.Val(Tryer) = EOpenResult.OK Then
                Return Tryer.m_listRet
            Else
                Return Nothing
            End If

        End Function


        Private Function Search_try(ByVal termSearch As calc.CTerm, ByVal zobjsRange As calc.ZObj, ByVal zEiidRet As calc.ZObj,
        ByVal ua As calc.CUpdateArgs) As ETryOpenResult

            Dim torRet As ETryOpenResult = ETryOpenResult.OK
            Dim bInc As Object = Nothing

            ' Each element in the range is tested by resolving the Boolean search term on it. Only
            ' elements whose result is True are added to zEiidRet.
            For Each eiid As Element.CEIID In zobjsRange
                torRet = termSearch.Resolve_try(eiid, New calc.CResAssist(eiid), ua, "", bInc)
                ' NoReadableSession and unknown results stop the loop and are returned.
                ' GeneralFailure is downgraded to OK, so the search goes on past an element that
                ' cannot be evaluated.
                Select Case torRet
                    Case ETryOpenResult.NoReadableSession
                        Exit For
                    Case ETryOpenResult.GeneralFailure
                        torRet = ETryOpenResult.OK
                    Case ETryOpenResult.OK
                    Case Else
                        Exit For
                End Select
                ' CBool of Nothing is False, so an element whose resolution leaves bInc unset is
                ' not included.
                If torRet = ETryOpenResult.OK AndAlso CBool(bInc) Then
                    zEiidRet.Add(eiid)
                End If
            Next

            Return torRet

        End Function


        Private Sub g_store_Event_AddSearchResults(ByVal sender As Object, ByVal e As Store.CEventArgs_AddSearchResults) _
        Handles g_store.Event_AddSearchResults

            ' Results already found by the store go into a deletable scratch folder titled "Search
            ' - '<name>'".
            Dim sTitle As String = "Search - '" & e.m_sName & "'"
            Me.OpenScratch(Nothing)
            m_Scratch.AddScratchFolder(sTitle, e.m_zEiids, UI_Shortcuts.EDeletable.Yes)

        End Sub

        Private Sub g_store_Event_Search_Val(ByVal sender As Object, ByVal e As Store.CEventArgs_Search_Val) _
        Handles g_store.Event_Search_Val

            Dim zobjsSearch As calc.ZObj
            Dim env As calc.IEnv
            Dim objdef As calc.IObjDef

            ' The dialog edits a Bool-typed expression against the object definition of the
            ' range's reference object. Nothing happens if that definition cannot be found.
            If e.m_ret = EOpenResult.OK Then
                env = e.m_env
                objdef = env.GetObjDef(e.m_zObjs.p_uidRefObj, calc.EGhost.No)
                If objdef IsNot Nothing Then
                    Dim dlg As New UI_calc.WGenericDlg_EditExpression(g_store, env, "Search", Nothing, objdef, e.m_zObjs.p_uidRefObj, New calc.CDataType(calc.EDataType.Bool), "", UI_calc.EForceSymbolic.No)
                    dlg.Text = "Search expression"
                    If dlg.GetResult(Me.FindForm) = EGenericDlgResult.OK Then
                        zobjsSearch = Me.Search_val(dlg.p_term, e.m_zObjs)
                        ' A failed search returns Nothing and adds no folder. A successful one
                        ' adds a folder titled with the expression's syntax.
                        If zobjsSearch IsNot Nothing Then
                            Me.OpenScratch(Nothing)
                            m_Scratch.AddScratchFolder("Search - '" & dlg.p_term.p_syntax & "'", zobjsSearch, UI_Shortcuts.EDeletable.Yes)
                        End If
                    End If
                End If
            End If

        End Sub

        Private Sub g_store_Event_Update_Val(ByVal sender As Object, ByVal e As Store.CEventArgs_Update_Val) _
            Handles g_store.Event_Update_Val

            ' The store reads the outcome back from e.m_bOK.
            e.m_bOK = Me.UpdateViews_val(e.m_RecalculateInstruction, e.m_zUpdateTags)

        End Sub

        Private Function UpdateViews_val(ByVal RecalculateInstruction As ERecalculateInstruction, ByVal zUpdateTags As Collection) As Boolean
            Dim tor As ETryOpenResult = ETryOpenResult.OK

            If g_store.m_dbs IsNot Nothing Then

                ' With a readable session already open, only the recalculation instruction is
                ' stored on it. The views are updated when that session closes, because the
                ' BeforeClose handler reads p_RecalcPolicyOverride.
                If g_store.m_dbs.p_ReadbleSession IsNot Nothing Then

                    g_store.m_dbs.p_ReadbleSession.SetTermincalRecalcPolicyOverride(RecalculateInstruction)

                Else

                    tor = Me.UpdateViews_Try(RecalculateInstruction, zUpdateTags)

                    ' When the direct attempt needs a session, one is opened with the instruction
                    ' set and then closed, so the close-time handler runs the update.
                    If tor = ETryOpenResult.NoReadableSession Then

                        Dim idSession As Integer = g_store.m_dbs.StartReadSessionNow()
                        tor = idSessionToTor(idSession)
                        If tor = ETryOpenResult.OK Then
                            g_store.m_dbs.p_ReadbleSession.SetTermincalRecalcPolicyOverride(RecalculateInstruction)

                            If Not g_store.EndReadSession_att(idSession) Then
                                tor = ETryOpenResult.Disconnected
                            End If

                        End If
                    End If
                End If
            Else

                tor = ETryOpenResult.Disconnected

            End If

            ' As in UpdateView_val, only Disconnected counts as failure.
            Return Not (tor = ETryOpenResult.Disconnected)

        End Function

        Private Function UpdateViews_Try(ByVal RecalculateInstruction As ERecalculateInstruction,
                ByVal zUpdateTags As Collection) As ETryOpenResult

            Dim torRet As ETryOpenResult = ETryOpenResult.OK

            ' While suspended, no update runs. Both missed flags are set and OK is returned.
            If Not Me.p_bIsViewUpdateSuspended Then

                Dim iGlobalRecalculateionSuspensionCounter As Integer
                iGlobalRecalculateionSuspensionCounter = g_store.p_GlobalRecalculateionSuspensionCounter

                ' Without a system element nothing is updated, but torRet stays OK and the missed
                ' flag is still cleared.
                If g_store.p_eSystem IsNot Nothing Then
                    Dim UF As calc.EUpdateFlags = calc.EUpdateFlags.Bind

                    ' Bind is always included. AsPerUserPolicy adds the store's policy flags,
                    ' No_OverridingUserPolicy adds nothing, Yes adds Calculate and ForcedRecalc,
                    ' and Refresh adds Calculate and Refresh.
                    Select Case RecalculateInstruction
                        Case ERecalculateInstruction.AsPerUserPolicy
                            UF = UF Or g_store.p_UpdateFlagsRecalc_Policy
                        Case ERecalculateInstruction.No_OverridingUserPolicy
                        Case ERecalculateInstruction.Yes_OverridingUserPolicy
                            UF = UF Or calc.EUpdateFlags.Calculate Or calc.EUpdateFlags.ForcedRecalc
                        Case ERecalculateInstruction.Refresh
                            UF = UF Or calc.EUpdateFlags.Calculate Or calc.EUpdateFlags.Refresh

                    End Select

                    Dim ua As New calc.CUpdateArgs(Me.p_db.GetUpdateCycleId(EWithRecalculation.Yes), UF, zUpdateTags)

                    torRet = Update_try(ua)

                End If

                If torRet = ETryOpenResult.OK Then
                    ' The global recalculation suspension counter must come out of the update
                    ' unchanged.
                    gAssert(iGlobalRecalculateionSuspensionCounter = g_store.p_GlobalRecalculateionSuspensionCounter, "")

                    m_bViewUpdateMissed = False
                End If
            Else

                m_bViewUpdateMissed = True
                m_bViewUpdateRecalculateMissed = True

            End If

            Return torRet

        End Function

        Private Function Update_try(ByVal ua As calc.CUpdateArgs) As ETryOpenResult

            Dim torRet As ETryOpenResult = ETryOpenResult.OK

            ' m_bViewUpdateRecalculateMissed is set before any update that does not recalculate.
            ' It is cleared only by a recalculating update that succeeds, so a failed
            ' recalculating update keeps the earlier value.
            If Not ua.p_bRecalc Then m_bViewUpdateRecalculateMissed = True


            If Me.c_DbMain IsNot Nothing Then torRet = c_DbMain.Update_try(ua)

            ' After a successful view update, the system's local update version and the data
            ' dictionary version are recorded for the BeforeClose comparison.
            If torRet = ETryOpenResult.OK And g_store.p_eSystem IsNot Nothing Then
                m_luvSystem = g_store.p_eSystem.p_iLocalUpdateVersion
                m_iDataDictionaryVersionAtLastUpdate = p_iDataDictionaryVersion
            End If


            ' The shortcuts tree is updated only after the connected view succeeds, and its result
            ' becomes the method's result.
            If torRet = ETryOpenResult.OK And m_Scratch IsNot Nothing Then

                torRet = m_Scratch.Update_try(ua)

            End If

            If ua.p_bRecalc And torRet = ETryOpenResult.OK Then m_bViewUpdateRecalculateMissed = False

            Return torRet

        End Function

        ''' <summary>
        ''' The system local update version seen at the last successful update. -1 marks it invalid,
        ''' so the next BeforeClose session action updates the views.
        ''' </summary>
        Private m_luvSystem As Integer = 0
        ''' <summary>
        ''' Starts at -1 and is reset to -1 on each logon, so the first BeforeClose after connecting
        ''' always updates the views.
        ''' </summary>
        Private m_iDataDictionaryVersionAtLastUpdate As Integer = -1
        Friend m_bViewUpdateMissed As Boolean = False
        Friend m_bViewUpdateRecalculateMissed As Boolean = False

        Public Sub InvalidateViewUpdateStatus()
            m_luvSystem = -1
        End Sub

        Private Sub g_store_Event_SessionAction(ByVal sender As Object, ByVal e As Element.CEventArgs_SessionAction) _
            Handles g_store.Event_SessionAction

            ' Only the BeforeClose stage of a session is handled here.
            If e.m_SessionEventDesc.m_SessionBit = ESessionBit.BeforeClose Then
                Dim ReupdatepolicyOverride As ERecalculateInstruction = e.m_session.p_RecalcPolicyOverride

                ' The views are updated again when the system's local update version or the data
                ' dictionary version has moved since the last successful update, or when the
                ' session asked for forced recalculation or a refresh. For example, after
                ' InvalidateViewUpdateStatus m_luvSystem is -1, which differs from any
                ' non-negative version.
                If m_luvSystem <> g_store.p_eSystem.p_iLocalUpdateVersion Or m_iDataDictionaryVersionAtLastUpdate <> Me.p_iDataDictionaryVersion _
                Or ReupdatepolicyOverride = ERecalculateInstruction.Yes_OverridingUserPolicy Or ReupdatepolicyOverride = ERecalculateInstruction.Refresh Then

                    Me.UpdateViews_Try(ReupdatepolicyOverride, e.m_session.m_zUpdateTags)

                End If
                ' The backup acknowledgement is checked at every session close, whether or not the
                ' views were updated.
                Me.m_BackUpManager.ReviewBackupAcknowledgement()

            End If

        End Sub

        Friend Sub Test_Validate()
        End Sub


        Private Sub m_CmdManager_Reposatory_Event_CmdIssued(ByVal sender As Object, ByVal e As System.EventArgs) _
            Handles m_CmdManager_Reposatory.Event_CmdIssued
            Me.Test_Validate()
        End Sub

        Private Sub g_store_Event_TestVAlidateRequested(ByVal sender As Object, ByVal e As System.EventArgs) _
            Handles g_store.Event_TestVAlidateRequested

            Me.Test_Validate()

        End Sub


        Private Function ShowPrinterSelection() As DialogResult
            Dim dlg As New PrintDialog

            ' Current page, print to file, selection and page ranges are all turned off. The
            ' dialog edits the PrinterSettings object held by m_PageSetings.
            dlg.AllowCurrentPage = False
            dlg.AllowPrintToFile = False
            dlg.AllowSelection = False
            dlg.AllowSomePages = False

            dlg.PrinterSettings = Me.m_PageSetings.PrinterSettings

            Return dlg.ShowDialog

        End Function

        Private Sub Cmd_Print()
            Dim dr As DialogResult

            ' Printing starts only if focus can be moved to the form.
            If FocusOn(Me) Then
                dr = Me.ShowPrinterSelection


                If dr = DialogResult.OK Then
                    SetFeedBackFlag(FBrabeVikFeatureFlags.Print)
                    ' The printer choice is saved before the document is built.
                    SavePageAndPrintSettingsToRegistry()
                    Dim doc As New Printing.PrintDocument
                    doc.DefaultPageSettings = m_PageSetings
                    doc.PrinterSettings = m_PageSetings.PrinterSettings


                    ' The connected view fills the document for the width of the printable area of
                    ' the default page settings. It needs c_DbMain, which the Print command's
                    ' enablement provides.
                    c_DbMain.MakeDocumentForPrinting(doc, CInt(GetPrintableArea(doc.DefaultPageSettings).Width))
                    Try
                        doc.Print()
                    Catch e As Exception
                        ' A print failure is shown to the user, not propagated.
                        UI_General.MyMsgBox(e.Message, MsgBoxStyle.OkOnly,
                            "Unable to print. Your printer may be turned off.", Nothing)
                    End Try
                End If

            End If
        End Sub

        Private Sub Cmd_PrintPreview_Click()

            SetFeedBackFlag(FBrabeVikFeatureFlags.Print)
            ' Proceeds if the form takes focus or already has it, and then only if page setup
            ' returns OK. Page setup saves settings on OK.
            If (FocusOn(Me) Or IsFocused(Me)) AndAlso ShowPageSetup() = DialogResult.OK Then

                Dim doc As Printing.PrintDocument
                Dim PrintPreview As New Windows.Forms.PrintPreviewDialog
                doc = New Printing.PrintDocument
                doc.DefaultPageSettings = m_PageSetings
                doc.PrinterSettings = m_PageSetings.PrinterSettings
                c_DbMain.MakeDocumentForPrinting(doc, CInt(GetPrintableArea(doc.DefaultPageSettings).Width))

                PrintPreview.Document = doc
                PrintPreview.ShowDialog()

            End If

        End Sub


        Friend Sub Cmd_Quit()

            ' Macro mode returns to None, and the normal background, before closing starts.
            Me.SetMacroMode(Macro.CMacroManager.EMode.None)

            Me.Close()

        End Sub

        Public Function GetDefaultTemplateFilePath() As String

            ' The fallback template path when none is saved under "RegKey_Template".
            Return PubGen.g_AppData.StartupPath & "\Templates\template.etm"

        End Function

        Friend Function GetBluePrintFromUser() As UI_DataDesign.CBluePrint

            Dim dlg As New COpenFileDialog()
            Dim sDBPath As String

            ' Starts at the last template used, falling back to the default template path.
            sDBPath = GetSetting(g_sAppName, g_sRegSecGeneral, "RegKey_Template", GetDefaultTemplateFilePath())
            dlg.CheckPathExists = True
            dlg.CheckFileExists = False
            dlg.DefaultExt = Element.g_sTemplateFileExtension
            dlg.InitialDirectory = sDBPath
            dlg.FileName = sDBPath
            dlg.Title = "Load Template"
            dlg.Filter = "Template (*.dwt)|*.dwt|All(*.*)|*.*"
            dlg.DefaultExt = k_sTemplateExtension
            dlg.AddExtension = CBool(False)
            If dlg.ShowDialog(Me) = DialogResult.OK Then
                Dim sFn As String

                sFn = dlg.FileName
                ' The chosen path is saved before loading, so a failed load is still remembered as
                ' the last template.
                SaveSetting(g_sAppName, g_sRegSecGeneral, "RegKey_Template", dlg.FileName)
                Dim BluePrintIn As UI_DataDesign.CBluePrint
                Dim sLoadError As String
                sLoadError = ""

                BluePrintIn = New UI_DataDesign.CBluePrint

                ' A failed load shows its message, or "Unknown Error." when it gave none, and
                ' returns Nothing. Nothing is also returned when the dialog is cancelled.
                If Not BluePrintIn.Load(dlg.FileName, sLoadError) Then
                    If sLoadError = "" Then sLoadError = "Unknown Error."
                    If sLoadError <> "" Then
                        UI_General.MyMsgBox(sLoadError, MsgBoxStyle.OkOnly, "Error loading template.", Nothing)
                    End If
                    BluePrintIn = Nothing
                End If

                Return BluePrintIn

            End If

            Return Nothing

        End Function

        Friend Sub Cmd_CreateDatabaseFromTemplate_val()

            Dim BluePrint As UI_DataDesign.CBluePrint
            If Me.g_store.AffirmWritePermissions(UI_User.EUserPermissions.none, Store.CStore.EReviewWithUser.Yes) Then
                Dim sMsgBoxText As String
                sMsgBoxText = ""

                If g_store.p_bDataDictionaryLocked Then
                    sMsgBoxText = "Can not create one database while you have another one locked."
                End If

                If sMsgBoxText = "" Then
                    Dim iGarbageCollectionToken As Integer
                    Dim bSuccess As Boolean

                    ' Garbage collection is suspended across the template choice and database
                    ' creation. The token is returned to ResumeGarbageCollection on every path
                    ' past this point.
                    iGarbageCollectionToken = g_store.SuspendGarbageCollection
                    bSuccess = False

                    BluePrint = Me.GetBluePrintFromUser
                    If BluePrint IsNot Nothing Then
                        Dim sPath, sName As String

                        sPath = ""
                        sName = ""
                        ' Starts the file dialog at the last database file used.
                        If Me.GetDataBaseNameAndPathFromUser(sPath, sName, EInitForReg.Yes, "") Then
                            bSuccess = g_store.CreateNewDatabase_Att(New Storage.CGrandPath(sPath, Storage.EStorage.Disk), sName, BluePrint, EUserFeedBack.Load, "", Store.EAutoLogonType.Load)
                        End If
                    End If
                    g_store.ResumeGarbageCollection(iGarbageCollectionToken)

                End If

                If sMsgBoxText <> "" Then MyMsgBox(sMsgBoxText, MsgBoxStyle.OkOnly, "Database Management.", Nothing)

            End If

        End Sub

        Friend Sub Cmd_MergeTemplate_val()

            Dim BluePrint As UI_DataDesign.CBluePrint

            ' Merging needs DataDesign permission and an edit mode that includes the Storage bit,
            ' and it does nothing unless the database is fully attached.
            If g_store.AffirmWritePermissions(UI_User.EUserPermissions.DataDesign, Store.CStore.EReviewWithUser.Yes) Then

                If (p_EditMode And UI_General.EEditMode.Storage) <> 0 Then
                    If g_store.p_AttachState = Storage.EAttachState.Attatched_Full Then
                        BluePrint = Me.GetBluePrintFromUser
                        If BluePrint IsNot Nothing Then
                            ' Load volume means the result message is shown. The created-image
                            ' collection is discarded afterwards.
                            Me.ApplyBluePrint(BluePrint, Element.EVolume.Load, New Collections.ObjectModel.Collection(Of Element.CCreatedImg))
                        End If
                    End If
                Else
                    MyMsgBox("You have to be in a design mode to merge in a template.", MsgBoxStyle.OkOnly, "Can not merge a template in normal mode.", Nothing)

                End If

            End If

        End Sub

        Friend Function ApplyBluePrint(ByVal BluePrint As UI_DataDesign.CBluePrint, ByVal Volume As Element.EVolume,
            ByVal zCreatedImgs As Collections.ObjectModel.Collection(Of Element.CCreatedImg)) As Boolean
            Dim bSuccess As Boolean = False

            ' Returns False without applying anything when permission is refused or the database
            ' is not fully attached.
            If Me.g_store.AffirmWritePermissions(UI_User.EUserPermissions.DataDesign, Store.CStore.EReviewWithUser.Yes) Then
                If g_store.p_AttachState = Storage.EAttachState.Attatched_Full Then

                    Dim iGarbageCollectionToken As Integer
                    ' Garbage collection stays suspended from here until the matching Resume at
                    ' the end of this block.
                    iGarbageCollectionToken = g_store.SuspendGarbageCollection

                    If BluePrint IsNot Nothing Then
                        Dim Errv As EErrorDisplayedToUser
                        Errv = EErrorDisplayedToUser.No

                        ' The blueprint is populated against the store before the lock check.
                        BluePrint.EnsurePopulated(g_store)
                        Dim sMsgBoxText As String
                        sMsgBoxText = ""

                        If g_store.p_bDataDictionaryLocked Then
                            sMsgBoxText = "Template can only be merged when the data design is 'unlocked'."
                        Else
                            ' LockAndApply reports problems in sMsgBoxText, and through Errv
                            ' whether it has already shown them. On success with a user root, the
                            ' connected view is redisplayed and that result decides success.
                            bSuccess = (BluePrint.LockAndApply_val(g_store, sMsgBoxText, UI_DataDesign.ELockDuringChange.Yes, Errv, zCreatedImgs) = EOpenResult.OK)
                            If bSuccess AndAlso g_store.p_eUserObjectRoot IsNot Nothing Then
                                bSuccess = (Me.DisplayConnectedDatabase_val() = EOpenResult.OK)

                            End If

                        End If

                        ' With Quiet volume, as tutorials use, no message is shown either way.
                        If Volume = Element.EVolume.Load Then

                            If sMsgBoxText <> "" Then
                                ' An error the blueprint has already displayed is not shown a
                                ' second time.
                                If Errv = EErrorDisplayedToUser.No Then
                                    MyMsgBox(sMsgBoxText, MsgBoxStyle.OkOnly,
                                        "Error while merging Template", Nothing)
                                End If
                            Else
                                MyMsgBox("Template merged succesfully.", MsgBoxStyle.OkOnly, "Merging Data Design Template", Nothing)

                            End If

                        End If
                    End If

                    g_store.ResumeGarbageCollection(iGarbageCollectionToken)
                End If

            End If

            Return bSuccess

        End Function

        Friend Sub Cmd_SaveTemplate_val()


            If g_store.AffirmWritePermissions(UI_User.EUserPermissions.none, Store.CStore.EReviewWithUser.Yes) Then
                SetFeedBackFlag(FBrabeVikFeatureFlags.MakeTemplate)
                ' The current view is saved to the registry before the template is taken.
                c_DbMain.SaveViewToRegistry()

                Dim dlgTV As New UI_DataDesign.WGenericDlg_RootTablePicker(g_store)
                ' Only root tables picked in this dialog go into the blueprint, after the
                ' connected view's pre-save actions have run.
                If dlgTV.GetResult(Me) = EGenericDlgResult.OK Then

                    c_DbMain.DoPreSaveTemplateActions_val()

                    Dim BluePrint As New UI_DataDesign.CBluePrint

                    BluePrint.Init_val(g_store, dlgTV.p_zfdSelectedRootTables)

                    SaveBluePrintToDisk(BluePrint)

                End If
            End If

        End Sub

        Private Sub SaveBluePrintToDisk(ByVal BluePrint As UI_DataDesign.CBluePrint)
            Dim fs As IO.FileStream
            Dim sLoadError As String

            sLoadError = ""

            Dim sSaveAsPath As String
            Dim dlg As New CSaveFileDialog

            ' Starts at the last template path, and the chosen path is saved before writing.
            sSaveAsPath = GetSetting(g_sAppName, g_sRegSecGeneral, "RegKey_Template", GetDefaultTemplateFilePath())

            dlg.CheckPathExists = True
            dlg.CheckFileExists = False
            dlg.InitialDirectory = sSaveAsPath
            dlg.FileName = sSaveAsPath
            dlg.Title = "Save File"
            dlg.Filter = "Template (*.dwt)|*.dwt|All(*.*)|*.*"
            dlg.DefaultExt = k_sTemplateExtension
            dlg.AddExtension = True

            If dlg.ShowDialog(Me) = DialogResult.OK Then

                SaveSetting(g_sAppName, g_sRegSecGeneral, "RegKey_Template", (dlg.FileName))

                ' An open failure leaves its text in sLoadError and skips writing.
                fs = SafeOpenFileStream(dlg.FileName, IO.FileMode.Create, IO.FileAccess.ReadWrite, IO.FileShare.None, sLoadError)

                If sLoadError = "" Then

                    Dim bw As New IO.BinaryWriter(fs)
                    ' Only IOException is turned into a message, and the stream is closed after a
                    ' write attempt whether or not it raised one.
                    Try
                        BluePrint.WriteToBw_io(g_store, bw)
                    Catch ex As IO.IOException
                        sLoadError = "Disk access error"
                    End Try
                    SafeCloseFileStream(fs)
                End If

                If sLoadError <> "" Then
                    MyMsgBox(sLoadError, MsgBoxStyle.OkOnly, "Error saving template", Nothing)
                Else
                    MyMsgBox("Template '" & dlg.FileName & "' successfully created.", MsgBoxStyle.OkOnly, "Success.", Nothing)
                End If

            End If

        End Sub

        Private Sub Cmd_Activate_val()

            ' Unlike start-up, EAllowQuit_Act.No is passed here. Enablings are then recomputed
            ' because Activate depends on running rights.
            g_store.ProccessLicenceAndInstallationInformation(Me, EAllowQuit_Act.No)
            ReviewCmdEnablings()


        End Sub

        Private Sub Cmd_DeActivate()

            ' Deactivates only after a Yes to the warning.
            If MyMsgBox("After deactivation you will not be able to edit databases from this machine. Do you wish to proceed?",
                        MsgBoxStyle.YesNo, "Deactivation", Nothing) = MsgBoxResult.Yes Then

                g_store.Deactivate()
                ReviewCmdEnablings()

            End If

        End Sub

        Private Sub Cmd_Help_Contents()

            Help.ShowHelp(Me, g_sHelpFile, HelpNavigator.TableOfContents)

        End Sub

        Private Sub Cmd_Help_Index()

            Help.ShowHelp(Me, g_sHelpFile, HelpNavigator.Index)

        End Sub

        Public Event Event_ShowGettingStartedPreferenceChanged As general.EventType_NoArgs

        Public Sub OnShowGettingStartedPreferenceChanged()
            ' Raised after the Getting Started toggle changes, so listeners can show or hide that
            ' panel.
            RaiseEvent Event_ShowGettingStartedPreferenceChanged(Me, New EventArgs)
        End Sub

        Private Sub Cmd_Help_ShowGettingStarted()

            Me.m_cmHelp(CInt(ECmdsHelp.GettingStartedToggle)) = Me.m_cmHelp(CInt(ECmdsHelp.GettingStartedToggle))
            ' Stored as a hide flag, so the negation of the toggle is written.
            g_reg.WriteSetting(EReg.HideGettingStarted, Not Me.m_cmHelp(CInt(ECmdsHelp.GettingStartedToggle)))

            Me.OnShowGettingStartedPreferenceChanged()

        End Sub

        Private Sub Cmd_Help_MenuHelps()

            Me.m_cmHelp(CInt(ECmdsHelp.MenuHelpToggle)) = Me.m_cmHelp(CInt(ECmdsHelp.MenuHelpToggle))
            ' The toggle's state becomes the user's menu-help preference.
            UI_Help.modHelp.MenuHelpsWantedByUser(Me.m_cmHelp(CInt(ECmdsHelp.MenuHelpToggle)))

        End Sub

        Private Sub Cmd_Help_AboutBrabevik()

            Dim reg, reg2 As Microsoft.Win32.RegistryKey
            Dim regPC As Microsoft.Win32.RegistryKey = Nothing
            Dim sBuild As String
            Dim ex As Exception

            ' Each registry key is opened only if its parent opened, and exceptions are swallowed.
            ' A missing or unreadable key leaves sBuild empty, and the About dialog then shows no
            ' build line.
            Try
                regPC = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software")
            Catch ex
            End Try
            reg = Nothing
            If regPC IsNot Nothing Then
                Try

                    reg = regPC.OpenSubKey("TorriTia")
                Catch ex
                End Try
            End If

            reg2 = Nothing
            If reg IsNot Nothing Then
                Try
                    reg2 = reg.OpenSubKey("Brabevik")
                Catch ex

                End Try
            End If
            Dim dlgAbout As WAbout
            sBuild = ""
            If reg2 IsNot Nothing Then
                Try
                    sBuild = "2.0.1"
                Catch ex
                End Try

            End If
            ' The keys are closed in reverse order of opening.
            If reg2 IsNot Nothing Then reg2.Close()
            If reg IsNot Nothing Then reg.Close()
            If regPC IsNot Nothing Then regPC.Close()
            dlgAbout = New WAbout
            If sBuild <> "" Then dlgAbout.p_sBuild = "Build : " & sBuild
            dlgAbout.ShowDialog(Me)

        End Sub

        Private Sub Cmd_Help_Unhide1stTimeHints()

            UI_Help.modHelp.MakeAllHintsWanted()

        End Sub

        Private Function ShowPageSetup() As DialogResult

            Dim dlg As New Windows.Forms.PageSetupDialog

            ' The dialog edits m_PageSetings and its printer settings in place. They are saved
            ' only when the user confirms with OK.
            dlg.EnableMetric = True
            dlg.PageSettings = m_PageSetings
            dlg.PrinterSettings = m_PageSetings.PrinterSettings

            Dim dr As DialogResult

            dr = dlg.ShowDialog(Me.FindForm)
            If dr = DialogResult.OK Then SavePageAndPrintSettingsToRegistry()

            Return dr
        End Function

        Private Sub Cmd_PageSetup()

            Me.ShowPageSetup()

        End Sub

        Public Sub SavePageAndPrintSettingsToRegistry()

            SaveSetting(g_sAppName, g_sRegSecGeneral, "TopMargin", Me.m_PageSetings.Margins.Top.ToString)
            SaveSetting(g_sAppName, g_sRegSecGeneral, "LeftMargin", Me.m_PageSetings.Margins.Left.ToString)
            SaveSetting(g_sAppName, g_sRegSecGeneral, "BottomMargin", Me.m_PageSetings.Margins.Bottom.ToString)
            SaveSetting(g_sAppName, g_sRegSecGeneral, "RightMargin", Me.m_PageSetings.Margins.Right.ToString)
            ' Paper kind and source are saved by their raw kind numbers.
            SaveSetting(g_sAppName, g_sRegSecGeneral, "PaperKind", Me.m_PageSetings.PaperSize.RawKind.ToString)
            SaveSetting(g_sAppName, g_sRegSecGeneral, "PaperSource", Me.m_PageSetings.PaperSource.RawKind.ToString)

            Dim s As String = ""
            ' Landscape is stored as "true" or "", matching the non-empty test in the constructor.
            If Me.m_PageSetings.Landscape Then s = "true"
            SaveSetting(g_sAppName, g_sRegSecGeneral, "Landscape", s)

        End Sub

        Protected Overrides Sub OnLocationChanged(ByVal e As System.EventArgs)

            MyBase.OnLocationChanged(e)

            ' Every move is recorded as an "AlterWindow" act carrying the window rectangle, which
            ' DoAct replays.
            Macro.g_MacroManager.AddActorAct(m_sWinName, "AlterWindow", True, New Macro.CActArg_Rect(Me))

            Dim scrCurrent As Windows.Forms.Screen
            scrCurrent = Windows.Forms.Screen.FromControl(Me)
            ' g_DialogScreen follows the screen holding the form. It is replaced only when that
            ' screen's left edge differs from the stored one.
            If modGenericUI.g_DialogScreen Is Nothing Then
                modGenericUI.g_DialogScreen = scrCurrent
            Else
                With scrCurrent.Bounds
                    If .X <> modGenericUI.g_DialogScreen.Bounds.X Then
                        modGenericUI.g_DialogScreen = scrCurrent
                    End If
                End With
            End If

        End Sub

        Protected Overrides Sub OnSizeChanged(ByVal e As System.EventArgs)
            MyBase.OnSizeChanged(e)

            ' Resizes can happen during construction, before the toolbar or window name exists;
            ' both checks allow for that.
            If Me.c_toolbar IsNot Nothing Then
                Me.c_toolbar.ReformatToolbars()
            End If

            If m_sWinName IsNot Nothing Then
                Macro.g_MacroManager.AddActorAct(m_sWinName, "AlterWindow", True, New Macro.CActArg_Rect(Me))

            End If


        End Sub

        Private Sub CloseScratch()

            gAssert(Me.m_Scratch IsNot Nothing, "")

            ' Only an open panel is closed. Its splitter loses its name and reference, and
            ' enablings are recomputed.
            If Me.m_Scratch IsNot Nothing And Me.c_splitScratch IsNot Nothing Then
                c_splitScratch.ClearWinName()
                Me.c_splitScratch = Nothing
                Me.ReviewCmdEnablings()
            End If

        End Sub

        Private Sub OpenScratch(ByVal LocID As UI_Shortcuts.CLocID)

            ' The splitter is created once, named "<window>.ScratchSplitter" and docked at the
            ' bottom together with the tree. Later calls only select a location.
            If Me.c_splitScratch Is Nothing Then
                c_splitScratch = New UI_General.CSplitter
                c_splitScratch.Text = "Shortcuts"
                c_splitScratch.SetWinName(Me.p_sWinName & ".ScratchSplitter")
                c_splitScratch.Dock = DockStyle.Bottom
                m_Scratch.Dock = DockStyle.Bottom

                Me.ReviewCmdEnablings()
            End If

            ' A location id selects that entry in the tree; Nothing just opens the panel.
            If LocID IsNot Nothing Then
                m_Scratch.SelectLocation(LocID)
            End If

        End Sub

        Friend ReadOnly Property p_bIsShortcutPanelDeployed() As Boolean
            Get
                Return Me.c_splitScratch IsNot Nothing
            End Get
        End Property

        Friend Sub SwitchScratch()

            ' Toggles the panel using c_splitScratch as the state.
            If p_bIsShortcutPanelDeployed Then
                Me.CloseScratch()
            Else
                Me.OpenScratch(Nothing)
            End If

        End Sub

        Private Sub Cmd_ViewScratch()
            SetFeedBackFlag(FBrabeVikFeatureFlags.ShowShortcutsPanel)
            Me.SwitchScratch()

        End Sub

        Private Sub Cmd_GarbageCollect()

            g_store.GarbageCollect()

        End Sub

        Private Sub c_spMain_Event_CalculationInvalidated(ByVal sender As Object, ByVal e As general.CEventArgs_val) _
            Handles c_DbMain.Event_CalculationInvalidated
            Dim bResult As Boolean = False
            ' Recalculation follows the user's policy, and its result goes back to the view in
            ' e.m_eor.
            e.m_eor = g_store.RecalculateAccordingToUserPolicy_val(bResult)
        End Sub

        Private Sub c_spMain_Event_RequestAdditionalCheckStates(ByVal sender As Object, ByVal e As general.CEventArgs_ObjReturn) _
            Handles c_DbMain.Event_RequestAdditionalCheckStates

            ' The shortcuts tree's check state is added only while the panel is deployed.
            If Me.p_bIsShortcutPanelDeployed Then
                e.m_objReturn = m_Scratch.MakeCheckState
            End If

        End Sub

        Private Sub c_Scratch_Event_CloseRequest(ByVal sender As Object, ByVal e As System.EventArgs) _
            Handles m_Scratch.Event_CloseRequest

            CloseScratch()

        End Sub

        Friend Sub DoLink_Val(ByVal e As general.CEventArgs_Link)

            Dim sLink As String
            ' Surrounding double quotes are removed first. Links of one character or none are
            ' ignored.
            sLink = e.m_sLink.Trim(New Char() {Chr(34)})

            If sLink.Length > 1 Then
                ' A leading "#" names a hint, so "#Filters" opens the hint "Filters". Anything
                ' else is treated as a help topic id.
                If sLink.Chars(0) = "#" Then
                    UI_Help.modHelp.ShowHintDialog(Me.g_store, sLink.Substring(1), Me, UI_Help.EWithDontShow.No)
                Else

                    ' A help topic that cannot be shown is ignored silently.
                    Try
                        Help.ShowHelp(Me, g_sHelpFile, HelpNavigator.TopicId, sLink)
                    Catch ex As Exception
                    End Try
                End If

            End If
        End Sub

        Private WithEvents m_procTutorial As Process
        ''' <summary>
        ''' Replaced as a whole by MakeListOfTutorials. The position of each entry gives its m_id.
        ''' </summary>
        Friend m_zTutorials As Collections.ObjectModel.Collection(Of CTutorialDesc) = New Collections.ObjectModel.Collection(Of CTutorialDesc)

        Friend Sub MakeListOfTutorials()

            Dim sfileA As ObjectModel.ReadOnlyCollection(Of String)
            Dim sf As String
            Dim sr As IO.StreamReader
            Dim sTitle As String
            Dim TutorialType As ETutorialType
            Dim ex As Exception
            Dim iLastDash As Integer
            Dim sFieldShort As String
            Dim i As Integer
            Dim i2 As Integer
            Dim id As Integer

            ' Only the top level of the tutorials folder is searched.
            sfileA = My.Computer.FileSystem.GetFiles(g_sTotorialsPath(), FileIO.SearchOption.SearchTopLevelOnly)
            Dim zTutorials As New Collections.ObjectModel.Collection(Of CTutorialDesc)


            For Each sf In sfileA
                ' Only names ending in lowercase ".txt" count. A file that cannot be opened is
                ' skipped.
                If sf.Length > 4 AndAlso sf.Substring(sf.Length - 4) = ".txt" Then
                    Try
                        sr = New IO.StreamReader(sf)
                    Catch ex
                        sr = Nothing
                    End Try
                    If sr IsNot Nothing Then

                        ' The first line of the file becomes the tutorial's title.
                        sTitle = sr.ReadLine
                        sr.Close()
                        sFieldShort = sf
                        ' The name after the last backslash is used only to pick the type. Names
                        ' containing "Example" become populated examples.
                        iLastDash = sFieldShort.LastIndexOf("\")
                        If iLastDash >= 0 Then
                            sFieldShort = sFieldShort.Substring(iLastDash + 1)
                        End If


                        TutorialType = ETutorialType.Regular
                        If sFieldShort.Contains("Example") Then
                            TutorialType = ETutorialType.PopulatedExample
                        End If

                        zTutorials.Add(New CTutorialDesc(sf, sTitle, TutorialType, 0))
                    End If
                End If

            Next
            ' Bubble sort by full file path. Count plus one passes over adjacent pairs leave the
            ' list fully ordered.
            For i = 0 To zTutorials.Count
                For i2 = 0 To zTutorials.Count - 2
                    If zTutorials(i2).m_sFile > zTutorials(i2 + 1).m_sFile Then
                        Dim tutorial As CTutorialDesc
                        tutorial = zTutorials(i2)
                        zTutorials(i2) = zTutorials(i2 + 1)
                        zTutorials(i2 + 1) = tutorial
                    End If
                Next
            Next
            ' Ids follow the sorted order. With "A.txt" and "B.txt", A gets 0 (Help command 100)
            ' and B gets 1 (command 101).
            id = 0
            For Each tutorial As CTutorialDesc In zTutorials
                tutorial.m_id = id
                id += 1
            Next

            Me.m_zTutorials = zTutorials

        End Sub

        ''' <summary>
        ''' One stored previous connection: a database locator plus the logon name used with it.
        ''' </summary>
        Friend Class CPreviousConnection : Implements general.IPrevious

            ''' <summary>
            ''' Passed to the store's previous-connection routines so that stored entries are read
            ''' back as this type.
            ''' </summary>
            Public Shared Function BrFactory(ByVal br As IO.BinaryReader) As general.IPrevious
                Return New WMain.CPreviousConnection(br)
            End Function

            ''' <summary>
            ''' Reads in the same order WriteToBw_io writes: the locator first, then the logon
            ''' string.
            ''' </summary>
            Public Sub New(ByVal br As IO.BinaryReader)
                m_DbLocator = New CDbLocator(br)
                m_sLogon = br.ReadString()
            End Sub

            Public Sub New(ByVal DbLocator As CDbLocator, ByVal sLogon As String)
                m_DbLocator = DbLocator
                m_sLogon = sLogon
            End Sub

            Public Sub New()

                MyBase.New()

            End Sub

            Public ReadOnly Property p_sSigniature() As String Implements general.IPrevious.p_sSigniature
                Get
                    ' The signature comes from the locator alone, so the logon name plays no part
                    ' in it.
                    Return m_DbLocator.p_sSigniature
                End Get
            End Property

            Public Sub WriteToBw_io(ByVal bw As System.IO.BinaryWriter) Implements general.IPrevious.WriteToBw_io

                m_DbLocator.WriteToBw_io(bw)
                bw.Write(m_sLogon)

            End Sub

            Public m_DbLocator As CDbLocator
            Public m_sLogon As String = ""

        End Class

        Public Sub Cmd_Tutorial(ByVal iTutorial As Integer)

            ' Only one tutorial process at a time; a second request gets a message instead.
            If Me.m_procTutorial Is Nothing Then
                Dim sMsgBoxText As String
                Dim zTutorials As Collections.ObjectModel.Collection(Of CTutorialDesc)
                sMsgBoxText = ""

                zTutorials = Me.m_zTutorials
                ' An index not below the tutorial count is ignored without a message.
                If zTutorials.Count > iTutorial Then
                    Dim sTutorialFile As String
                    Dim Tutorial As UI_Help.CTutorial
                    Dim bSuccess As Boolean
                    SetFeedBackFlag(FBrabeVikFeatureFlags.Tutorials)

                    sTutorialFile = zTutorials(iTutorial).m_sFile
                    Tutorial = New UI_Help.CTutorial(sTutorialFile)
                    bSuccess = True

                    UI_calc.SaveTermPairSetup(UI_calc.EShowTermPairs.Yes)

                    Me.m_bInTotorial = True
                    Dim BluePrint As UI_DataDesign.CBluePrint
                    Dim zCreatedImgs As Collections.ObjectModel.Collection(Of Element.CCreatedImg)
                    Dim ex As Exception
                    ' Template "none" keeps the current database. "empty" sets the tutor as
                    ' default user and closes the database quietly. Any other value, including "",
                    ' creates a fresh "Tutorial" database.
                    If Tutorial.m_sTemplate.ToLower = "none" Then
                    ElseIf Tutorial.m_sTemplate.ToLower = "empty" Then
                        SaveSetting(g_sAppName, g_sRegSecGeneral, "DefaultUser", k_sTutorUserName)
                        g_store.EnsureDbClosed(Element.EVolume.Quiet, "", Element.ERaiseDisconnectedEvent.Yes)

                    Else
                        ' The tutorial database sits in a subfolder of the user's application-data
                        ' path and is created quietly with a silent logon as the tutor user.
                        bSuccess = g_store.CreateNewDatabase_Att(New Storage.CGrandPath(IO.Path.Combine(PubGen.g_AppData.UserAppDataPath, "IXTETO") & IO.Path.DirectorySeparatorChar, Storage.EStorage.Disk), "Tutorial",
                                Nothing, EUserFeedBack.Quiet, k_sTutorUserName, Store.EAutoLogonType.Silent)
                        ' A named template is loaded from the tutorials folder and applied
                        ' quietly. Its data file is then applied using the images the blueprint
                        ' created.
                        If bSuccess And Tutorial.m_sTemplate <> "" Then
                            BluePrint = New UI_DataDesign.CBluePrint
                            zCreatedImgs = New Collections.ObjectModel.Collection(Of Element.CCreatedImg)

                            bSuccess = BluePrint.Load(IO.Path.Combine(g_sTotorialsPath(), Tutorial.m_sTemplate), "")
                            If bSuccess Then
                                bSuccess = ApplyBluePrint(BluePrint, Element.EVolume.Quiet, zCreatedImgs)
                            End If
                            If bSuccess And Tutorial.m_sDataFile <> "" Then
                                bSuccess = g_store.ApplyHomeChildren(IO.Path.Combine(g_sTotorialsPath(), Tutorial.m_sDataFile), zCreatedImgs) = EOpenResult.OK
                            End If
                        End If

                    End If

                    If bSuccess Then
                        Try
                            ' The tutorial runner starts with the quoted tutorial file as its
                            ' argument. EnableRaisingEvents lets the Exited handler clear the
                            ' tutorial state.
                            Me.m_procTutorial = Process.Start(IO.Path.Combine(PubGen.g_AppData.StartupPath, "Tutorial.exe"), Chr(34) & sTutorialFile & Chr(34))
                            Me.m_procTutorial.EnableRaisingEvents = True

                        Catch ex
                            ' If the runner cannot start, tutorial mode ends at once.
                            Me.m_bInTotorial = False
                        End Try

                    Else
                        Me.m_bInTotorial = False

                    End If

                End If

            Else
                MyMsgBox("There is a tutorial already running", MsgBoxStyle.OkOnly, "Unable to open tutorial.", Nothing)

            End If

        End Sub

        Friend Sub PostProcessCalculations(ByVal zCreatedImgs As Collections.ObjectModel.Collection(Of Element.CCreatedImg))

        End Sub

        Friend Sub Cmd_SetEditMode(ByVal EditMode As UI_General.EEditMode)
            Dim bContinue As Boolean = True

            ' Any mode with the Storage bit needs DataDesign permission first.
            If (EditMode And UI_General.EEditMode.Storage) <> 0 Then
                bContinue = Me.g_store.AffirmWritePermissions(UI_User.EUserPermissions.DataDesign, Store.CStore.EReviewWithUser.Yes)
            End If

            If bContinue Then


                If c_DbMain IsNot Nothing Then
                    Dim CA As UI_Tabbed.CChangeArgs
                    Dim eor As EOpenResult = EOpenResult.OK

                    CA = New UI_Tabbed.CChangeArgs(UI_Tabbed.EChangeType.LeavingViewEditMode)
                    ' Only a change from a non-normal mode to Normal asks the connected view
                    ' whether it may leave editing.
                    If m_EditMode <> EEditMode.Normal And EditMode = EEditMode.Normal Then
                        eor = c_DbMain.AboutToChange_val(CA)
                    End If

                    m_EditMode = EditMode

                    If eor = EOpenResult.OK Then c_DbMain.SetEditMode(m_EditMode)


                    ' On OK, the id cycle advances and the views are updated with Refresh. Losing
                    ' the connection sets eor to Disconnected.
                    If eor = EOpenResult.OK Then
                        Me.p_db.AdvanceIdCycle()
                        If Not Me.UpdateView_val(ERecalculateInstruction.Refresh) Then eor = EOpenResult.Disconnected

                    End If

                Else
                    ' Without a connected view, only the mode is stored.
                    m_EditMode = EditMode
                End If

                Me.SetEditModeToggles()

            End If

        End Sub


        Public Sub SetEditModeToggles()

            ' At most one toggle is checked: Normal, View or StorageAndView. Any other mode value
            ' leaves all three unchecked.
            If m_cmView2 IsNot Nothing Then
                m_cmView2(CInt(ECmds_View.ViewMode_data)) = m_EditMode = EEditMode.Normal
                m_cmView2(CInt(ECmds_View.ViewMode_view)) = m_EditMode = EEditMode.View
                m_cmView2(CInt(ECmds_View.ViewMode_storage)) = m_EditMode = EEditMode.StorageAndView
            End If

        End Sub

        Public Sub DoCommand_Val(ByVal sID As String, ByVal CmdId As Integer, ByVal context As Object) Implements UI_Commands.ICmdHandler.DoCommand_Val

            ' Commands act only when focus can move to the browse panel, so a control that fails
            ' validation blocks every command.
            If FocusOn(Me.c_pnlBrowse) Then

                Select Case sID

                    Case "ViewSheet"


                        Select Case CmdId

                            Case ECmds_View.ViewMode_data
                                Me.Cmd_SetEditMode(EEditMode.Normal)
                            Case ECmds_View.ViewMode_view
                                Me.Cmd_SetEditMode(EEditMode.View)
                            Case ECmds_View.ViewMode_storage
                                Me.Cmd_SetEditMode(EEditMode.StorageAndView)

                        End Select


                    Case "Help"
                        ' Ids 100 to 199 are tutorials. Command 103, for example, runs tutorial 3,
                        ' the fourth in sorted order.
                        If CmdId >= 100 And CmdId < 200 Then

                            Me.Cmd_Tutorial(CmdId - 100)
                        Else
                            Select Case CmdId
                                Case ECmdsHelp.Contents
                                    Me.Cmd_Help_Contents()
                                Case ECmdsHelp.Index
                                    Me.Cmd_Help_Index()
                                Case ECmdsHelp.MenuHelpToggle
                                    Me.Cmd_Help_MenuHelps()
                                Case ECmdsHelp.GettingStartedToggle
                                    Me.Cmd_Help_ShowGettingStarted()
                                Case ECmdsHelp.Unhide1stTimeHints
                                    Me.Cmd_Help_Unhide1stTimeHints()
                                Case ECmdsHelp.About
                                    Me.Cmd_Help_AboutBrabevik()

                                Case ECmdsHelp.Fearures
                                    ' Topic numbers go through g_store.OnLink. The Event_Link
                                    ' handler passes them to DoLink_Val, which treats them as help
                                    ' topic ids because they lack "#".
                                    g_store.OnLink(New general.CEventArgs_Link("10184"))
                                Case ECmdsHelp.GettingStarted
                                    g_store.OnLink(New general.CEventArgs_Link("10005"))
                                Case ECmdsHelp.CreationAndConnection
                                    g_store.OnLink(New general.CEventArgs_Link("10164"))
                                Case ECmdsHelp.BaseStructure
                                    g_store.OnLink(New general.CEventArgs_Link("10011"))
                                Case ECmdsHelp.Methodology
                                    g_store.OnLink(New general.CEventArgs_Link("10195"))
                                Case ECmdsHelp.Display
                                    g_store.OnLink(New general.CEventArgs_Link("10030"))
                                Case ECmdsHelp.BakcupRestore
                                    g_store.OnLink(New general.CEventArgs_Link("10072"))
                                Case ECmdsHelp.Personalization
                                    g_store.OnLink(New general.CEventArgs_Link("10034"))
                                Case ECmdsHelp.Calculations
                                    g_store.OnLink(New general.CEventArgs_Link("10054"))
                                Case ECmdsHelp.Templates
                                    g_store.OnLink(New general.CEventArgs_Link("10073"))
                                Case ECmdsHelp.Users
                                    g_store.OnLink(New general.CEventArgs_Link("10009"))
                                Case Else
                                    gStop()
                            End Select
                        End If
                    Case "System"

                        Select Case CmdId
                            Case ECmdsSystem.cinc_ConnectToDisk
                                Me.Cmd_ConnectToExistingDataBase()
                            Case ECmdsSystem.cinc_DisconnectFromDatabase
                                Me.Cmd_DisconnectFromDataBase()
                            Case ECmdsSystem.NewDatabase
                                Me.Cmd_CreateNewDataBase()
                            Case ECmdsSystem.UpdateTemplate
                                Me.Cmd_CreateDatabaseFromTemplate_val()
                            Case ECmdsSystem.MergeTemplate
                                Me.Cmd_MergeTemplate_val()
                            Case ECmdsSystem.SaveTemplate
                                Me.Cmd_SaveTemplate_val()
                            Case ECmdsSystem.Quit
                                Me.Cmd_Quit()
                            Case ECmdsSystem.PageSetup
                                Me.Cmd_PageSetup()
                            Case ECmdsSystem.Print
                                Me.Cmd_Print()
                            Case ECmdsSystem.PrintPreview
                                Me.Cmd_PrintPreview_Click()
                            Case ECmdsSystem.MRU1, ECmdsSystem.MRU2, ECmdsSystem.MRU3, ECmdsSystem.MRU4, ECmdsSystem.MRU5,
                                    ECmdsSystem.MRU6, ECmdsSystem.MRU7, ECmdsSystem.MRU8, ECmdsSystem.MRU9, ECmdsSystem.MRU10
                                ' The MRU id is also the m_aPrevCons index.
                                Me.Cmd_PreviousConnection(CmdId)
                            Case ECmdsSystem.ConnectToNet
                                Me.Cmd_Connect_Net()
                            Case ECmdsSystem.NewDatabaseOnNet
                                Me.Cmd_CreateNewDataBase_Net()

                            Case Else
                                Debugger.Break()
                        End Select

                    Case "Tools"

                        Select Case CmdId
                            Case ECmdsTools.ManageDataTypes
                                Me.Cmd_ManageDataTypes()
                            Case ECmdsTools.Refresh
                                Me.Cmd_Refresh()
                            Case ECmdsTools.GarbageCollect
                                Me.Cmd_GarbageCollect()
                            Case ECmdsTools.Activate
                                Me.Cmd_Activate_val()
                            Case ECmdsTools.DeActivate
                                Me.Cmd_DeActivate()
                            Case ECmdsTools.BackupNow
                                Me.Cmd_BackupNow()
                            Case ECmdsTools.BackupOptions
                                Me.Cmd_BackupOptions()
                            Case ECmdsTools.Restore
                                Me.Cmd_Restore()
                            Case ECmdsTools.ManageUsers
                                Me.Cmd_ManageUsers()
                            Case ECmdsTools.ChangePassword
                                Me.Cmd_ChangePassword()
                            Case Else
                                gStop()
                        End Select
                End Select
            End If
        End Sub

        Public Sub Cmd_BackupNow()

            ' Does nothing unless fully connected. A confirmation is shown only when the backup
            ' returns OK.
            If p_bFullyConnected Then
                SetFeedBackFlag(FBrabeVikFeatureFlags.Backup)

                If g_store.Bakcup_val() = EOpenResult.OK Then
                    MyMsgBox("A backup has been added to the backup store.", MsgBoxStyle.OkOnly, "Success.", Nothing)
                End If
            End If

        End Sub

        Public Sub Cmd_BackupOptions()

            If p_bFullyConnected Then
                SetFeedBackFlag(FBrabeVikFeatureFlags.Backup)

                Me.m_BackUpManager.UserEditBackupOptions_val(Me)

            End If

        End Sub

        Public Sub Cmd_ManageUsers()

            ' Proceeds only if the local user has the User permission, checked with Load volume.
            If g_store.CheckLocalUserPermission(UI_User.EUserPermissions.User, Element.EVolume.Load) Then

                SetFeedBackFlag(FBrabeVikFeatureFlags.ManageUsers)
                Dim dlg As New UI_User.WGenericDlg_ManageUsers(g_store)
                dlg.ShowDialog(Me)

            End If

        End Sub

        Public Sub Cmd_ChangePassword()

            Dim User As UI_User.CUser = g_store.p_LocalUser
            If User IsNot Nothing Then
                Dim sError As String = ""

                ' The dialog is filled with the current user's name.
                Dim dlg As New UI_User.WGenericDlg_NewUser(g_store, User.p_sName)

                If dlg.GetResult(Me) = EGenericDlgResult.OK Then
                    Dim iSession As Integer
                    ' The password is set inside a write session. A negative id means the session
                    ' did not start, and nothing changes.
                    iSession = Me.p_db.StartWriteSession(True)

                    If iSession >= 0 Then
                        ' A user who is still valid but no longer active gets the deleted-account
                        ' message. The session is ended in either case.
                        If User.p_bIsValid Then
                            If User.p_bActive Then
                                User.SetPassword_AW(dlg.p_sPassword)
                            Else
                                sError = "Your user account has been deleted from the database."
                            End If

                        End If
                        Me.p_db.EndWriteSession(iSession)
                    End If
                End If

                If sError <> "" Then MyMsgBox(sError, MsgBoxStyle.OkOnly, "Unable to change password.", Nothing)

            End If

        End Sub

        Friend ReadOnly Property p_DbLocation_Attached() As CDbLocator
            Get
                Return g_store.p_DbLocation_Attached

            End Get
        End Property


        Public Sub Cmd_Restore()

            SetFeedBackFlag(FBrabeVikFeatureFlags.Backup)

            Dim sError As String = ""
            Dim GrandPath As CDbLocator

            ' Restoring needs an attachment, because the restore target is the attached database.
            If p_AttachState = EAttachState.NotAttached Then
                sError = "You must be connected to the database you want to restore."
            End If

            If sError = "" Then
                ' The locator is taken before Restore_val, so the same database can be reconnected
                ' once the restore returns OK.
                GrandPath = p_DbLocation_Attached

                If g_store.Restore_val(Me) = EOpenResult.OK Then

                    Att_ConnectToDataBase(GrandPath.m_GrandPath, GrandPath.m_sName, "", Store.EAutoLogonType.Load)

                End If
            End If

            If sError <> "" Then MyMsgBox(g_store, UI_Help.modHelp.k_linkdescHelpLink_Backup_Intro, sError, MsgBoxStyle.OkOnly, "Unable to restore.", Nothing)

        End Sub

        Private Sub g_store_Event_LoggingOn(ByVal sender As Object, ByVal e As Store.CEventArgs_OpenResult) _
                Handles g_store.Event_LoggingOn_val

            If e.m_eorRet = EOpenResult.OK Then
                ' -1 forces the first session close after logon to update the views.
                Me.m_iDataDictionaryVersionAtLastUpdate = -1
                SetWindowText()
                If g_store.p_AttachState = EAttachState.Attatched_Full Then

                    ' SetFrontPanel clears the old panel, and with it c_DbMain, so c_DbMain is
                    ' assigned only after the new view is installed.
                    Me.ClearFrontPanel()
                    Dim dbmain As New UI_Main.WConnectedDB(Me)

                    Me.SetFrontPanel(dbmain)
                    Me.c_DbMain = dbmain

                    g_store.SetFocusTarget(Me.c_DbMain)
                    c_DbMain.SetCmdManagerReposotory(m_CmdManager_Reposatory)
                    Me.SetWinName_DbMain()
                    ' The display result becomes the logon result seen by the store.
                    e.m_eorRet = Me.DisplayConnectedDatabase_val()
                    Me.c_DbMain.Event_Connection(EContection.Connected)

                ElseIf g_store.p_AttachState = Storage.EAttachState.Attatched_NoInfrastructure Then

                End If

                ' A successful logon closes the shortcuts panel and records this connection as a
                ' previous one. The list is then reread so the System menu shows it.
                If e.m_eorRet = EOpenResult.OK Then
                    Me.CloseScratch()
                    g_store.UpdatePreviouss(k_sRegkey_PreviousConnections, New CPreviousConnection(g_store.p_DbLocator, g_store.p_sLocalUser), AddressOf CPreviousConnection.BrFactory)
                    g_store.GetPreviuos(k_sRegkey_PreviousConnections, m_aPrevCons, m_iNumPreviousConnections, AddressOf CPreviousConnection.BrFactory)
                    ReviewCmdEnablings()
                    m_BackUpManager.Event_Connected()

                End If

            End If
            SetWindowText()

        End Sub

        Private Sub g_store_Event_LoggingOff(ByVal sender As Object, ByVal e As System.EventArgs) _
          Handles g_store.Event_LoggedOff
            ' Logging off clears the display, checks backups and closes the shortcuts panel.
            NoRootReview()
            m_BackUpManager.ReviewBackup_val()
            Me.CloseScratch()
        End Sub


        Private Sub NoRootReview()
            ' Shared by every connection-change handler: clear the view, retitle, recompute
            ' enablings and return to Normal mode.
            Me.EnsureDisplayRootIsClear()
            SetWindowText()
            ReviewCmdEnablings()

            Me.Cmd_SetEditMode(EEditMode.Normal)

        End Sub

        Private Sub g_store_Event_DbConnected(ByVal sender As Object, ByVal e As System.EventArgs) _
               Handles g_store.Event_DbConnected

            NoRootReview()
            ' Full attachment arrives later through the logon event, which installs the connected
            ' view.
            ClearSheetHelpPanel()

        End Sub

        Private Sub g_store_Event_DbDisconnected(ByVal sender As Object, ByVal e As System.EventArgs) _
            Handles g_store.Event_DbDisconnected

            NoRootReview()
            CloseScratch()
            ' After a disconnect the disconnected help panel returns and the backup manager is
            ' told.
            Me.SetDisconnectedSheetHelpPanel()
            m_BackUpManager.Event_Disconnected()

        End Sub

        Private Sub g_store_Event_DbPartiallyConnected(ByVal sender As Object, ByVal e As System.EventArgs) _
            Handles g_store.Event_DbPartiallyConnected

            NoRootReview()
            ' A partial connection shows the restore help panel in place of the view.
            Me.SetRestoreSheetHelpPanel()

        End Sub


        Public Sub EnsureDisplayRootIsClear()

            If c_DbMain IsNot Nothing Then

                ' The view is told of the disconnect, and shortcut locations are cleared, only
                ' while a root is shown. The front panel is cleared whenever a connected view
                ' exists.
                If Not Element.modElement.IsEiidEmptyOrNothing(p_eiidRoot) Then

                    c_DbMain.Event_Connection(EContection.Dissconected)
                    m_Scratch.ClearLocations()

                End If

                ClearFrontPanel()

            End If

        End Sub

        Protected Overrides Sub OnClosed(ByVal e As System.EventArgs)

            MyBase.OnClosed(e)

            modGenerlPublic.g_Log.StopLogging()

            Me.c_RecTimer.Stop()
            Me.c_RecTimer = Nothing
            Dim flags As FBrabeVikFeatureFlags
            If Me.m_procTutorial IsNot Nothing Then
                Try
                    ' A tutorial process still running is killed, and any failure to do so is
                    ' ignored.
                    Me.m_procTutorial.Kill()
                Catch ex As Exception

                End Try
                Me.m_procTutorial = Nothing
            End If

            ' Feature flags are OR-ed into the stored value, so bits set in earlier runs persist:
            ' stored 0101 with this run's 0010 gives 0111.
            flags = CType(RegVerLib.modRegistry.g_RegVerLibReg.ReadSetting_int32(RegVerLib.ERegVerLib.BrabeVikFeatureFlags, 0), FBrabeVikFeatureFlags)
            flags = flags Or g_FeatureFlags
            RegVerLib.modRegistry.g_RegVerLibReg.WriteSetting(RegVerLib.ERegVerLib.BrabeVikFeatureFlags, CInt(flags))
            RegVerLib.modRegistry.g_RegVerLibReg.IncrementSetting(RegVerLib.ERegVerLib.BrabeVikDocsCreated, m_iNumDocsCreated)
            ' Adds the whole seconds since the instrumentation started, plus one start, to the
            ' registry totals.
            RegVerLib.modRegistry.g_RegVerLibReg.IncrementSetting(RegVerLib.ERegVerLib.BrabeVikSecondsUsed, CInt(Now.Subtract(m_FeedbackInstrumentation.m_timeStarted).TotalSeconds))
            RegVerLib.modRegistry.g_RegVerLibReg.IncrementSetting(RegVerLib.ERegVerLib.BrabeVikNumTimesStarted, 1)

            ClearAllMsgBoxParents()

        End Sub


        Protected Overrides Sub OnClosing(ByVal e As System.ComponentModel.CancelEventArgs)

            CmdMessaging.modReceiver.StopReceving()

            ' Records whether a user was logged on at close. OnLoad reconnects automatically only
            ' when "cac" is non-empty.
            With g_store
                If .p_bIsLoggedOn Then
                    SaveSetting(g_sAppName, "Ln", "cac", "Connected")
                Else
                    SaveSetting(g_sAppName, "Ln", "cac", "")
                End If
            End With

            ' Logging off comes after the "cac" value is written, because the value depends on the
            ' logon state before logging off.
            Me.g_store.LogOffAndDisconect_val(Element.EVolume.Quiet)


            Me.PreserveMainWindowPosition()


            ClearMsgBoxParentForm(Me)

        End Sub

        Private Sub g_store_Event_CollectingGarbage(ByVal sender As Object, ByVal e As Store.CEventArgs_GarbageCollecton) _
            Handles g_store.Event_CollectingGarbage

            ' The connected view marks what it still uses with the collection's mark id, then
            ' updates with that same id.
            Me.c_DbMain.MarkNonGarbage(New calc.CUpdateArgs(e.m_idMark, calc.EUpdateFlags.CalcAndBind, Nothing))
            Me.c_DbMain.Update_try(New calc.CUpdateArgs(e.m_idMark, calc.EUpdateFlags.CalcAndBind, Nothing))

        End Sub

        Private Sub m_timerGarbageColleciton_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles m_timerGarbageColleciton.Tick

            ' Periodic collection and the periodic backup check run only when fully attached,
            ' collection is not suspended and automatic collection is enabled.
            If Me.g_store.p_AttachState = EAttachState.Attatched_Full And Not Me.g_store.p_bIsGarbageCollectionSuspended _
                    And m_bAutoGargbageCycleEnabled Then

                g_store.GarbageCollect()

                m_BackUpManager.ReviewPeriodicBackup_val()


            End If
        End Sub

        Private Sub g_store_Event_Link(ByVal sender As Object, ByVal e As general.CEventArgs_Link) _
                Handles g_store.Event_Link

            DoLink_Val(e)

        End Sub


        Private Sub g_store_Event_LocationsChanged(ByVal sender As Object, ByVal e As Store.CEVentArgs_LocationsChanged) Handles g_store.Event_LocationsChanged
            OpenScratch(e.m_locId)
        End Sub

        Private Sub c_RecTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_RecTimer.Tick
            ' Posted, not called: Mono fires no timer while its own handler runs, and a played act
            ' can open a modal dialog whose later acts need the ticks that come meanwhile.
            BeginInvoke(New MethodInvoker(AddressOf Macro.g_MacroManager.Tick))

        End Sub

        Public Sub SetWinName_DbMain()

            ' A window name of Nothing compares equal to "" in Visual Basic, so the view is named
            ' only after SetWinName has run.
            If Me.p_sWinName <> "" Then
                If Me.c_DbMain IsNot Nothing Then
                    Me.c_DbMain.SetWinName(p_sWinName & ".dbMain")
                End If
            End If

        End Sub

        Public Sub ClearWinName() Implements UI_General.IWinName.ClearWinName

            ' Undoes SetWinName: unregisters from the macro manager and clears the names of the
            ' store, the shortcuts tree and the connected view.
            Macro.g_MacroManager.UnRegisterWindow(m_sWinName)

            g_store.ClearWinName()

            m_Scratch.ClearWinName()
            If Me.c_DbMain IsNot Nothing Then
                Me.c_DbMain.ClearWinName()
            End If
            ClearWinName_DbMain()

        End Sub

        Public Sub ClearWinName_DbMain()

            If Me.c_DbMain IsNot Nothing Then

                Me.c_DbMain.ClearWinName()

            End If

        End Sub
        Private m_sWinName As String = Nothing

        Public Sub SetWinName(ByVal sWinName As String) Implements UI_General.IWinName.SetWinName
            ' The name is stored before SetWinName_DbMain reads it. "Main" gives "Main.Store",
            ' "Main.Scratch" and "Main.dbMain".
            m_sWinName = sWinName
            Macro.g_MacroManager.RegisterWindow(Me, m_sWinName)
            g_store.SetWinName(sWinName & ".Store")
            m_Scratch.SetWinName(sWinName & ".Scratch")

            SetWinName_DbMain()

        End Sub

        Private Sub g_store_Event_MissedRecalc(ByVal sender As Object, ByVal e As System.EventArgs) Handles g_store.Event_MissedRecalc
            If c_DbMain IsNot Nothing Then c_DbMain.Event_MissedRecalc()
        End Sub

        Private Sub g_store_Event_Reclacultate_Try(ByVal sender As Object, ByVal e As Store.CEventArgs_RecalculateTry) Handles g_store.Event_Reclacultate_Try
            ' Later stages run only while the earlier ones returned OK.
            If e.m_tor = ETryOpenResult.OK Then
                e.m_tor = Me.Update_try(e.m_ua)
            End If
        End Sub

        Friend Function DoAct(ByVal idAct As String, ByVal arg As TestScript.CActArg, ByRef bufferAck() As Byte) As String Implements TestScript.IActor.DoAct

            Dim sError As String = ""

            ' "AlterWindow" replays a recorded rectangle, size first and then location.
            ' "CheckState" for "ElementTree_UserRoot" returns the main check state in bufferAck.
            ' Other acts are ignored, and the error text returned is empty.
            Select Case idAct

                Case "AlterWindow"
                    Dim rarg As Macro.CActArg_Rect
                    rarg = CType(arg, Macro.CActArg_Rect)

                    Me.Size = rarg.p_rect.Size
                    Me.Location = rarg.p_rect.Location

                Case "CheckState"

                    Dim Targ As TestScript.CActArg_Text
                    Targ = CType(arg, TestScript.CActArg_Text)
                    Select Case Targ.p_sText0
                        Case "ElementTree_UserRoot"

                            bufferAck = MakeStateCheck_UserAndFlatlists().MakeBuffer()

                    End Select

            End Select

            Return sError

        End Function

        Private Sub m_MacroManager_Event_SlaveInit(ByVal sender As Object, ByVal e As EventArgs) Handles m_MacroManager.Event_SlaveInit

            ' Resets this instance for a new test: disconnect, close open dialogs, reset term-pair
            ' display and the deleted-record limit, then notify the test object.
            If Me.g_store.p_db IsNot Nothing Then
                Me.g_store.DisconnectFromDb_Val(Element.EVolume.Load, "")
            End If

            Macro.g_MacroManager.CloseAllOpenDlgs()
            UI_calc.modUICalc.SaveTermPairSetup(UI_calc.EShowTermPairs.Yes)
            Element.modElement.k_iMaxNumUnusedDeletedRecords = Element.modElement.k_iMaxNumUnusedDeletedRecords_Initial

            g_WTestIXTETO.SlaveInit()

        End Sub

        Private Sub m_MacroManager_Event_SwitchToMacroPlaybackMode(ByVal sender As Object, ByVal e As System.EventArgs) _
            Handles m_MacroManager.Event_SwitchToMacroPlaybackMode

            Me.SetMacroMode(Macro.CMacroManager.EMode.Playback)

        End Sub

        Private Sub m_MacroManager_Event_SwitchToMacroRecordingMode(ByVal sender As Object, ByVal e As System.EventArgs) _
            Handles m_MacroManager.Event_SwitchToMacroRecordingMode

            ' The remote recorder is set before recording mode begins.
            Macro.g_MacroManager.SetActRecorder(New Macro.CRemoteRecorder)
            Me.SetMacroMode(Macro.CMacroManager.EMode.Recording)

        End Sub


        Private m_bDelayedUpdate As Boolean = False
        Private m_sDelayUpdateTag As String = Nothing
        ''' <summary>
        ''' Requests coming before the timer ticks merge into one update. Only the last tag is kept.
        ''' </summary>
        Private Sub QueUpDelayedUpdate(Optional ByVal sUpdateTag As String = Nothing)
            m_bDelayedUpdate = True
            m_sDelayUpdateTag = sUpdateTag

            c_tnrDelayedUcdate.Start()
        End Sub

        Private Sub c_tnrDelayedUcdate_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_tnrDelayedUcdate.Tick
            ' Stops the timer, then runs the update only when connected with no readable session
            ' open. Opening and closing a read session lets the session-close handler do the work.
            If m_bDelayedUpdate Then
                c_tnrDelayedUcdate.Stop()
                m_bDelayedUpdate = False
                If g_store IsNot Nothing AndAlso g_store.m_dbs IsNot Nothing AndAlso g_store.m_dbs.p_bIsConnected _
                        AndAlso g_store.m_dbs.p_ReadbleSession Is Nothing Then

                    Dim iSession As Integer = g_store.m_dbs.StartReadSessionNow()
                    Dim tor As ETryOpenResult
                    tor = idSessionToTor(iSession)
                    If tor = ETryOpenResult.OK Then
                        ' The tag is added to the session and cleared only when a session was
                        ' opened; otherwise it stays for a later request.
                        If m_sDelayUpdateTag IsNot Nothing Then
                            Dim session As Element.CSession
                            session = g_store.m_dbs.p_ReadbleSession
                            If session IsNot Nothing Then
                                session.AddUpdateTag(m_sDelayUpdateTag)

                            End If
                            m_sDelayUpdateTag = Nothing
                        End If
                        If iSession >= 0 Then
                            g_store.m_dbs.EndReadSession_att(iSession)
                        End If
                    End If
                End If
            End If
        End Sub

        Private Sub g_store_Event_RequestDelayedUpdate(ByVal sender As Object, ByVal e As Store.CEventArgs_RequestUpdate) Handles g_store.Event_RequestDelayedUpdate
            QueUpDelayedUpdate(e.m_sUpdateTag)
        End Sub

        Private Function EnsureTsiLocationAtEnd(ByVal ms As UI_Commands.CMenuStrip, ByVal iAt As Integer) As CTSMenuItem_Location
            Dim tsi As CTSMenuItem_Location
            ' When the strip has iAt items or fewer, a new item is appended at index Count.
            ' Otherwise the existing item at iAt is cast, which throws if it is of another type.
            If ms.Items.Count <= iAt Then
                tsi = New CTSMenuItem_Location
                ms.Items.Add(tsi)
                Return tsi
            Else
                tsi = CType(ms.Items.Item(iAt), CTSMenuItem_Location)
                Return tsi
            End If
        End Function

        Private Sub g_store_Event_ScratchRequest(ByVal sender As Object, ByVal e As UI_Shortcuts.CEventArgs_ScratchRequest) _
            Handles g_store.Event_ScratchRequest
            Dim elocid As UI_Shortcuts.CLocID

            ' The element is added to the shortcuts tree, and the panel opens with it selected.
            elocid = Me.m_Scratch.AddScratch(e.m_eiid)
            Me.OpenScratch(elocid)
            Me.ReviewCmdEnablings()
        End Sub

        Private Sub g_store_Event_Update_Try(ByVal sender As Object, ByVal e As Store.CEventArgs_RecalculateTry) Handles g_store.Event_Update_Try
            If e.m_tor = ETryOpenResult.OK Then
                Dim ua As calc.CUpdateArgs
                ua = e.m_ua
                ' When the store supplies no update args, Bind plus the store's auto-recalculation
                ' flag is used with a fresh cycle id.
                If ua Is Nothing Then ua = New calc.CUpdateArgs(Me.p_db.GetUpdateCycleId(EWithRecalculation.Yes), calc.EUpdateFlags.Bind Or g_store.GetAutoRecalcWithSuspensionAsUpdateFlag, Nothing)
                e.m_tor = Me.Update_try(ua)
            End If
        End Sub

        Private Sub m_procTutorial_Exited(ByVal sender As Object, ByVal e As System.EventArgs) _
            Handles m_procTutorial.Exited
            ' Clearing the process reference allows the next tutorial to start.
            Me.m_procTutorial = Nothing
            Me.m_bInTotorial = False
        End Sub

        Private Sub g_store_Event_LoggingOff_val(ByVal sender As Object, ByVal e As general.CEventArgs_val) Handles g_store.Event_LoggingOff_val
            Dim CA As UI_Tabbed.CChangeArgs
            ' The connected view may veto closing through e.m_eor. Without a view the result is
            ' left unchanged.
            If c_DbMain IsNot Nothing Then
                CA = New UI_Tabbed.CChangeArgs(UI_Tabbed.EChangeType.Closing)
                e.m_eor = c_DbMain.AboutToChange_val(CA)
            End If
        End Sub

        Private Sub g_store_Event_RefreshFromDisk(ByVal sender As Object, ByVal e As EventArgs) Handles g_store.Event_RecalcRefreshFromDisk
            Me.RecalcRefreshFromDisk_val()
        End Sub

        Private Sub g_store_Event_WithdrawFromStorage() Handles g_store.Event_WithdrawFromStorage
            ' Withdrawal from storage clears the display as a disconnect does.
            Me.NoRootReview()
        End Sub

        ''' <summary>
        ''' Eleven slots, 0 to 10. Slots 1 to 10 match the MRU command ids, and slot 0 is not read
        ''' by this class.
        ''' </summary>
        Friend m_aPrevCons(10) As WMain.CPreviousConnection
        Friend m_iNumPreviousConnections As Integer = 0

        ''' <summary>
        ''' Runs a search as an Element.ITryer, so p_db.Val can open the session it needs and call
        ''' Execute_try within it.
        ''' </summary>
        Friend Class CTryer_Seach : Implements Element.ITryer
            Friend Function Execute_try(ByVal db As Element.CDataBase) As general.ETryOpenResult Implements Element.ITryer.Execute_try
                ' Builds update args from the next change id and the store's policy-and-suspension
                ' flags, and a result list over the range's reference object.
                Dim ua As calc.CUpdateArgs = New calc.CUpdateArgs(db.GetNextChangeId, m_main.g_store.p_UpdateFlagsRecalc_PolicyAndSuspension, Nothing)
                m_listRet = New calc.ZObj(m_zobjsRange.p_uidRefObj)
                Return m_main.Search_try(m_termSearch, m_zobjsRange, m_listRet, ua)

            End Function

            Friend ReadOnly Property p_bIsVallid(ByVal db As Element.CDataBase) As Boolean Implements Element.ITryer.p_bIsVallid
                Get
                    ' The tryer stays valid only while the main window is fully connected.
                    Return m_main.p_bFullyConnected
                End Get
            End Property

            Friend m_termSearch As calc.CTerm
            Friend m_zobjsRange As calc.ZObj
            Friend m_listRet As calc.ZObj
            Friend m_main As WMain

        End Class


    End Class ' WMain

End Namespace
