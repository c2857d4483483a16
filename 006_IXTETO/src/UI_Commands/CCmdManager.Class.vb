' Manages one named group of commands and shows them on an optional toolbar, tool-strip menus and
' drop-downs. Commands live in m_zCmds, keyed by the string form of their id when the id is zero
' or more. Per-id setters go through p_cmd, update the command and its toolbar button, then raise
' Event_EnablingChanged. Whether the group is enabled depends on m_bEnabled, an assigned handler
' and a zero suspension counter. Suspend and resume calls must nest, and they ask the repository
' to recheck visibility. Takeover remembers the previous handler so that SurrenderTakeover can
' restore it.
Option Explicit On
Option Strict On


Imports IXTETO.general
Imports IXTETO.Watching
Imports IXTETO.UI_General

Imports TestScript
Imports IXTETO.UI_Commands
Imports IXTETO.UI_Help
Imports IXTETO.Store


Namespace UI_Commands
Friend Class CCmdManager
    Friend Event Event_EnablingChanged As EventType_NoArgs
    ''' <summary>
    ''' Raised only through OnMenuItemsNeedReview.
    ''' </summary>
    Friend Event Event_MenuItemsNeedReview As EventType_NoArgs

    Enum ECmdsAllwaysVisible

        Yes
        No
    End Enum
    Enum ERequiresHandler

        Yes
        No
    End Enum

    ''' <summary>
    ''' Set through SetContainer, which must be called before SuspendEnabling, ResumeEnabling,
    ''' Dissable, Enable or the p_bAllwaysVisible setter, because they use it without checking for
    ''' Nothing.
    ''' </summary>
    Private m_container As CCmdManager_Repository
    Private m_CmdHandler As ICmdHandler
    Private m_toolBar As IToolBar

    'Properties:
    Private m_bEnabled As Boolean = True
    Private m_bAllwaysVisible As Boolean = False

    Friend m_imagelist As System.Windows.Forms.ImageList
    ''' <summary>
    ''' VB Collection, indexed from 1. Only commands with an id of zero or more get a key, so
    ''' separators (id -1) are stored but p_cmd cannot find them.
    ''' </summary>
    Friend m_zCmds As New Collection
    Friend m_sID, m_sPresentationName As String
    ''' <summary>
    ''' Any value above zero makes both p_bEnabled and p_bVisibleToUser false.
    ''' </summary>
    Private m_iSuspensionCntr As Integer = 0  'Erhöht, wenn Enabling gesperrt; nicht erhöht, wenn freigegeben


    ''' <summary>
    ''' Appends visible non-separator commands in collection order; existing drop-down items are
    ''' left in place.
    ''' </summary>
    Public Sub AddVisibleItemsToDropDownControl(DropDown As WDropDown)
        Dim c As CCmd
        For Each c In m_zCmds
            If c.m_bMenuItemVisible And Not (c.m_type = ECmdType.Separator) Then
                DropDown.Items.Add(c)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Puts a leading separator ahead of this group's commands, so groups added one after another
    ''' to the same strip stay apart.
    ''' </summary>
    Friend Sub InitToolStrip(store As CStore, ts As System.Windows.Forms.ToolStrip)
        AddSeparatorToMenu(ts)
        Dim c As CCmd
        For Each c In m_zCmds
            InitToolStripWithItem(store, c, ts)
        Next
    End Sub

    ''' <summary>
    ''' Builds a check-state tree. When the group is enabled, each visible non-separator command
    ''' adds one sub-state. Example: Open enabled and toggled, Save disabled gives "Open(checked)"
    ''' and "Save(Dissabled)". When the group is disabled, the result is a single node made from the
    ''' presentation name with "(Dissabled)" added.
    ''' </summary>
    Friend Function MakeCheckState() As CCheckState
        Dim c As CCmd
        Dim cs As CCheckState
        Dim sState As String

        If p_bEnabled Then
            cs = New CCheckState(m_sPresentationName, Nothing)
            sState = ""
            For Each c In m_zCmds
                If Not (c.m_type = ECmdType.Separator) And c.m_bMenuItemVisible Then
                    If c.p_bEnabled Then
                        sState = c.m_text
                        If c.m_bToggled Then
                            sState &= "(checked)"
                        End If
                        cs.AddSubState(sState, 0)
                    Else
                        cs.AddSubState(c.m_text & "(Dissabled)", 0)
                    End If
                End If
            Next
            Return cs
        End If

        Return New CCheckState(m_sPresentationName & "(Dissabled)", Nothing)
    End Function

    ''' <summary>
    ''' Returns True on the first enabled command whose shortcut matches and whose Execute returns
    ''' True. If Execute returns False, later commands with the same shortcut are still tried.
    ''' </summary>
    Public Function ProcessCmdKeys(keys As System.Windows.Forms.Keys) As Boolean
        Dim c As CCmd
        For Each c In m_zCmds
            If keys = c.m_shortcut And c.p_bEnabled Then
                If c.Execute(ERecordAct.Yes) Then
                    Return True
                End If
            End If
        Next
        Return False
    End Function

    Friend Sub OnMenuItemsNeedReview()
        RaiseEvent Event_MenuItemsNeedReview(Me, New EventArgs())
    End Sub

    Friend ReadOnly Property p_bIsEnablingSuspended As Boolean
        Get
            Return m_iSuspensionCntr > 0
        End Get
    End Property

    ''' <summary>
    ''' Returns the new counter value as a token for the matching ResumeEnabling. The repository is
    ''' told to recheck visibility only while m_bEnabled is set.
    ''' </summary>
    Friend Function SuspendEnabling() As Integer
        m_iSuspensionCntr += 1
        If m_iSuspensionCntr > 0 And m_bEnabled Then
            m_container.EnsureCmdManagerVisibility(m_sID)
        End If
        Return m_iSuspensionCntr
    End Function

    Friend Sub ResumeEnabling(isl As Integer)
        ' The token must equal the current depth, so resumes come in reverse order. Example:
        ' Suspend returns 1, then 2; call Resume(2), then Resume(1).
        gAssert(isl = m_iSuspensionCntr, "")
        m_iSuspensionCntr -= 1
        ' Visibility is rechecked only when the last suspension is released.
        If m_iSuspensionCntr < 1 Then
            m_container.EnsureCmdManagerVisibility(m_sID)
        End If
    End Sub

    ''' <summary>
    ''' Only the current handler can disable the group; calls from any other handler change nothing.
    ''' The handler is cleared after the event is raised, so event subscribers still see it in
    ''' p_CmdHandler.
    ''' </summary>
    Friend Function Dissable(CmdHandler As ICmdHandler) As Integer
        If p_CmdHandler Is CmdHandler Then
            SetAllCmdEnableStates(False)
            m_container.DissableCmdManager(m_sID, CmdHandler)
            OnEnablingChanged(New EventArgs())
            m_CmdHandler = Nothing
        End If
    End Function

    Friend Sub Enable(CmdHandler As ICmdHandler)
        ' Acts when the group is disabled or the handler differs. The handler is not stored here;
        ' it is passed to m_container.EnableCmdManager.
        If Not p_bEnabled Or Not (m_CmdHandler Is CmdHandler) Then
            m_container.EnableCmdManager(m_sID, CmdHandler)
            OnEnablingChanged(New EventArgs())
        End If
    End Sub

    Friend Sub Takeover(CmdHandler As ICmdHandler)
        ' Only one level is remembered: a second Takeover overwrites the earlier handler, which
        ' may be Nothing.
        m_TakenOverFrom = p_CmdHandler
        Enable(CmdHandler)
    End Sub

    Public Sub SurrenderTakeover(CmdHandler As ICmdHandler)
        ' Only the current handler may surrender. Control goes back to the remembered handler if
        ' there is one; otherwise the group is disabled.
        If p_CmdHandler Is CmdHandler Then
            If Not m_TakenOverFrom Is Nothing Then
                Dim previousHandler As ICmdHandler = m_TakenOverFrom
                m_TakenOverFrom = Nothing
                Enable(previousHandler)
            Else
                Dissable(CmdHandler)
            End If
        End If
    End Sub

    Friend ReadOnly Property p_bVisibleToUser As Boolean
        Get
            ' Unlike p_bEnabled, this does not need a handler. A group marked always-visible shows
            ' even while disabled, but never while suspended.
            Return (m_bAllwaysVisible Or m_bEnabled) And Not p_bIsEnablingSuspended
        End Get
    End Property

    Public Property p_bAllwaysVisible As Boolean
        Get
            Return m_bAllwaysVisible
        End Get
        Set(value As Boolean)
            m_bAllwaysVisible = value
            m_container.EnsureCmdManagerVisibility(m_sID)
        End Set
    End Property

    Friend Sub HideAllCmds()
        Dim c As CCmd
        For Each c In m_zCmds
            If c.m_type <> ECmdType.Separator Then
                HideCmdMenuItem(c.m_idCmd)
            End If
        Next
    End Sub

    Friend Sub OnCmdIssued()
        If Not m_container Is Nothing Then
            m_container.OnCmdIssued()
        End If
    End Sub

    Protected Overridable Sub OnEnablingChanged(e As EventArgs)
        RaiseEvent Event_EnablingChanged(Me, e)
    End Sub

    Friend Property p_bEnabled As Boolean
        Get
            ' True only when all three hold: the flag is set, a handler is assigned and enabling
            ' is not suspended.
            Return m_bEnabled And Not (p_CmdHandler Is Nothing) And Not p_bIsEnablingSuspended
        End Get
        Set(value As Boolean)
            ' Raises the event even if the value did not change.
            m_bEnabled = value
            OnEnablingChanged(New EventArgs())
        End Set
    End Property

    Public Property p_CmdHandler As ICmdHandler
        Get
            Return m_CmdHandler
        End Get
        Set(value As ICmdHandler)
            m_CmdHandler = value
        End Set
    End Property


    Friend m_CmdEnumType As Type
    ''' <summary>
    ''' A toolbar is created only when an image list is given. AddCommand needs a toolbar for any
    ''' command whose icon id is zero or more.
    ''' </summary>
    Friend Sub New(il As System.Windows.Forms.ImageList, sId As String, sPresentationName As String, typeCmdEnum As Type)
        If Not il Is Nothing Then
            m_toolBar = New CToolBar(Me, ToolBarAppearance.Flat, il, sId)
            m_toolBar.SetCmdManamgerReposotory(Me)
        End If
        m_imagelist = il
        m_sID = sId
        m_sPresentationName = sPresentationName
        m_CmdEnumType = typeCmdEnum
    End Sub


    Friend Sub New(sId As String, tb As IToolBar, sPresentationName As String, typeCmdEnum As Type)
        m_toolBar = tb
        If Not tb Is Nothing Then
            m_toolBar.SetCmdManamgerReposotory(Me)

        End If
        m_sID = sId
        m_sPresentationName = sPresentationName
        m_CmdEnumType = typeCmdEnum
    End Sub


    Friend Sub SetContainer(cm As CCmdManager_Repository)
        m_container = cm
    End Sub

    ''' <summary>
    ''' Default property indexed by command id. The getter returns False for an unknown id, because
    ''' that is the Boolean default. The setter also updates the toolbar button's Pushed state.
    ''' </summary>
    Default Friend Property p_CmdToggledState(idCmd As Integer) As Boolean
        Get
            Dim cmd As CCmd = p_cmd(idCmd)
            If Not cmd Is Nothing Then
                Return cmd.m_bToggled
            End If
        End Get
        Set(bNewState As Boolean)
            Dim cmd As CCmd = p_cmd(idCmd)
            If Not cmd Is Nothing Then
                cmd.m_bToggled = bNewState
                Dim btn As CToolBarBtn_Cmd = GetToolBarButton(idCmd)
                If Not btn Is Nothing Then
                    btn.Pushed = bNewState
                End If
                OnEnablingChanged(New EventArgs())
            End If
        End Set

    End Property

    Friend Sub AddSeparator(Optional ByVal sSubMenu As String = "")
        ' Separators use id -1 and icon -1, so they are stored without a key. The toolbar
        ' separator is added here directly rather than through AddCommand.
        m_zCmds.Add(New CCmd(Me, "-", -1, -1, ECmdType.Separator, Keys.None, sSubMenu))
        If Not m_toolBar Is Nothing Then
            m_toolBar.AddSeparator()
        End If

    End Sub

    Friend Function aAddCommand(sText As String, idCmd As Integer, idIcon As Integer, CmdType As ECmdType, shortcut As Keys, Optional ByVal sSubMenu As String = "") As CCmd
        Dim Cmd As CCmd = New CCmd(Me, sText, idCmd, idIcon, CmdType, shortcut, sSubMenu)
        ' New commands start disabled until SetCmdEnableState or SetAllCmdEnableStates turns them
        ' on.
        Cmd.p_bEnabled = False
        Return AddCommand(Cmd)
    End Function


    Friend Sub AddHelpMenuItem(store As CStore, linkdescHelp As CLinkDesc, idCmd As Integer, Optional ByVal sSubMenu As String = "", Optional ByVal EnableType As EEnableType = EEnableType.GlobalHelp)
        Dim hcmd As CCmd_Help = New CCmd_Help(store, Me, idCmd, linkdescHelp, sSubMenu, EnableType)
        AddCommand(hcmd)
    End Sub

    Friend Function AddCommand(Cmd As CCmd) As CCmd
        ' Gives the command a back reference to this manager. Two commands with the same
        ' non-negative id make Collection.Add throw ArgumentException.
        Cmd.m_CmdManager = Me

        '----------------------------------
        ' Die Verknüpfung mit dem Kommando geht zusätzlich zur Position in der Kollektion
        ' auch über die Chiffre als Schlüssel.
        If Cmd.m_idCmd >= 0 Then
            m_zCmds.Add(Cmd, CStr(Cmd.m_idCmd))
        Else
            m_zCmds.Add(Cmd)
        End If

        If Cmd.m_idIcon >= 0 Then
            m_toolBar.AddCommand(Cmd)
        End If

        Return Cmd
    End Function

    Friend Function GetToolBar() As IToolBar
        Return m_toolBar
    End Function

    ''' <summary>
    ''' Adds a separator only when the strip has items and its last item is not already a separator.
    ''' </summary>
    Private Shared Sub EnsureMenuEndsWithASeparator(ts As System.Windows.Forms.ToolStrip)
        If ts.Items.Count > 0 Then
            Dim tsi As System.Windows.Forms.ToolStripItem = ts.Items(ts.Items.Count - 1)
            If Not IsSeparator(tsi) Then
                AddSeparatorToMenu(ts)
            End If
        End If
    End Sub

    Friend Shared Sub AddSeparatorToMenu(ts As System.Windows.Forms.ToolStrip)
        Dim stsi As System.Windows.Forms.ToolStripSeparator = New System.Windows.Forms.ToolStripSeparator()
        ts.Items.Add(stsi)

    End Sub

    ''' <summary>
    ''' Finds a submenu by its Name, which is set equal to its text; it is created and appended on
    ''' first use. CType throws if an item with that name exists but is not a CTSMenuItem.
    ''' </summary>
    Private Shared Function EnsureSubMenu(m As System.Windows.Forms.ToolStrip, sSubMenu As String) As CTSMenuItem

        Dim sm As CTSMenuItem
        If m.Items.ContainsKey(sSubMenu) Then
            sm = CType(m.Items.Item(sSubMenu), CTSMenuItem)
            gAssert(Not sm Is Nothing, "")

        Else
            sm = New CTSMenuItem_SubMenu(sSubMenu)
            sm.Name = sSubMenu
            m.Items.Add(sm)
        End If
        Return sm
    End Function


    ''' <summary>
    ''' Help commands get a help menu item and all others get a command item. Items whose submenu
    ''' name equals the strip's own Name go straight into the strip, so filling a submenu strip does
    ''' not nest it inside itself.
    ''' </summary>
    Friend Shared Sub InitToolStripWithItem(store As CStore, cmd As CCmd, m As System.Windows.Forms.ToolStrip)
        If cmd.m_type = ECmdType.Separator Then
            If (cmd.m_sSubMenu = "") Then
                AddSeparatorToMenu(m)
            Else
                Dim sm As CTSMenuItem = EnsureSubMenu(m, cmd.m_sSubMenu)
                AddSeparatorToMenu(sm.DropDown)
            End If
        Else
            Dim itm As CTSMenuItem
            If IsType(cmd, GetType(CCmd_Help)) Then
                Dim hcmd As CCmd_Help = CType(cmd, CCmd_Help)
                itm = New CTSMenuItem_Help(store, hcmd.m_ldHelp, hcmd)
            Else
                itm = New CTSMenuItem_Cmd(cmd, cmd.m_text)
            End If

            If Not itm Is Nothing Then
                If (cmd.m_sSubMenu <> "") And (cmd.m_sSubMenu <> m.Name) Then
                    Dim sm As CTSMenuItem = EnsureSubMenu(m, cmd.m_sSubMenu)
                    sm.DropDown.Items.Add(itm)
                Else
                    m.Items.Add(itm)
                End If
            End If

        End If
    End Sub

    ''' <summary>
    ''' Returns the first top-level item whose text matches exactly; nested items are not searched.
    ''' </summary>
    Private Shared Function FindMenuItem(m As System.Windows.Forms.Menu, sText As String) As System.Windows.Forms.MenuItem
        For Each mi As System.Windows.Forms.MenuItem In m.MenuItems
            If mi.Text = sText Then Return mi

        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Separators are passed as id -1, which p_cmd cannot find, so they are skipped. Enabling a
    ''' command this way also makes it visible.
    ''' </summary>
    Friend Sub SetAllCmdEnableStates(bState As Boolean)
        Dim c As CCmd

        For Each c In m_zCmds
            SetCmdEnableState(c.m_idCmd, bState)
        Next
    End Sub

    Private m_TakenOverFrom As ICmdHandler
    Friend Sub AddMenuItemsToMenu(cm As System.Windows.Forms.ToolStrip, Optional ByVal CmdsAllwaysVisible As ECmdsAllwaysVisible = ECmdsAllwaysVisible.No, Optional ByVal RequiresHandler As ERequiresHandler = ERequiresHandler.Yes)

        gStop()

    End Sub

    Friend Shared Sub ClearMenu(ts As System.Windows.Forms.ToolStrip)

        gStop()

    End Sub

    ''' <summary>Test, ob das TSI ein ToolStripMenuItem ist</summary>
    Public Shared Function IsTSMenuItem(tsi As System.Windows.Forms.ToolStripItem) As Boolean
        ' Exact type match: types derived from ToolStripMenuItem return False.
        Dim bResult As Boolean = tsi.GetType Is GetType(System.Windows.Forms.ToolStripMenuItem)

        Return bResult


    End Function

    ''' <summary>
    ''' Removes at most one trailing separator per level, then recurses into the drop-downs of items
    ''' that pass IsTSMenuItem.
    ''' </summary>
    Private Sub EnsureMenuDoesNotEndInASeparator(ts As System.Windows.Forms.ToolStrip)

        If ts.Items.Count > 0 Then
            If IsSeparator(ts.Items(ts.Items.Count - 1)) Then
                ts.Items.RemoveAt(ts.Items.Count - 1)
            End If
        End If

        Dim tsi As System.Windows.Forms.ToolStripItem
        For Each tsi In ts.Items
            If IsTSMenuItem(tsi) Then
                EnsureMenuDoesNotEndInASeparator(CType(tsi, System.Windows.Forms.ToolStripMenuItem).DropDown)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Variant for the older Menu classes, where a separator is recognised by its text "-".
    ''' </summary>
    Private Sub EnsureMenuDoesNotEndInASeparator(m As System.Windows.Forms.Menu)

        If m.MenuItems.Count > 0 Then
            If (m.MenuItems(m.MenuItems.Count - 1).Text = "-") Then
                m.MenuItems.RemoveAt(m.MenuItems.Count - 1)
            End If
        End If

        Dim mi As System.Windows.Forms.MenuItem

        For Each mi In m.MenuItems
            If mi.MenuItems.Count > 0 Then
                EnsureMenuDoesNotEndInASeparator(mi)
            End If
        Next
    End Sub

    Friend ReadOnly Property p_cmd(ByVal idCmd As Integer) As CCmd
        Get
            If m_zCmds.Contains(CStr(idCmd)) Then
                Return CType(m_zCmds.Item(CStr(idCmd)), CCmd)
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Linear scan of the buttons; the first button whose command has this id wins.
    ''' </summary>
    Private Function GetToolBarButton(idCmd As Integer) As CToolBarBtn_Cmd
        If Not m_toolBar Is Nothing Then
            Dim ctbb As CToolBarBtn_Cmd

            For Each ctbb In m_toolBar.p_buttons
                If Not ctbb.m_cmd Is Nothing Then
                    If (ctbb.m_cmd.m_idCmd = idCmd) Then
                        Return ctbb

                    End If
                End If
            Next
        End If

        Return Nothing

    End Function

    Friend Sub HideCmdMenuItem(idCmd As Integer)

        Dim cmd As CCmd = p_cmd(idCmd)

        If Not cmd Is Nothing Then
            cmd.m_bMenuItemVisible = False

            OnEnablingChanged(New EventArgs())
        End If

    End Sub


    Friend Sub SetAllCmdMenuItemVisbility(bVisible As Boolean)

        Dim cmd As CCmd

        For Each cmd In m_zCmds
            SetCmdMenuItemVisibility(cmd.m_idCmd, bVisible)
        Next
    End Sub

    Friend Sub SetCmdMenuItemVisibility(idCmd As Integer, bVisible As Boolean)

        Dim cmd As CCmd = p_cmd(idCmd)

        If Not cmd Is Nothing Then

            cmd.m_bMenuItemVisible = bVisible
            ' Hiding also disables the command; showing it again does not re-enable it.
            If Not bVisible Then cmd.p_bEnabled = False

            OnEnablingChanged(New EventArgs())
        End If

    End Sub

    Public Sub SetCmdEnableState(idCmd As Integer, bEnabled As Boolean)

        Dim cmd As CCmd = p_cmd(idCmd)

        If Not cmd Is Nothing Then
            ' Enabling and disabling both force the menu item to be visible.
            cmd.m_bMenuItemVisible = True

            cmd.p_bEnabled = bEnabled

            Dim btn As CToolBarBtn_Cmd = GetToolBarButton(idCmd)
            If Not btn Is Nothing Then
                ' Copies back whatever cmd.p_bEnabled holds after the assignment, so the button
                ' follows the command's own state.
                btn.Enabled = cmd.p_bEnabled
            End If

            OnEnablingChanged(New EventArgs())
        End If

    End Sub
End Class

End Namespace
