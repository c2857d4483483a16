Imports IXTETO.General
Imports IXTETO.UI_General
Imports IXTETO.UI_Help
Imports IXTETO.Macro
Imports IXTETO.Store

Namespace UI_Commands

Friend Class WToolBarWindow
    Inherits System.Windows.Forms.UserControl


    Protected Overrides Sub OnSizeChanged(ByVal e As System.EventArgs)
        MyBase.OnSizeChanged(e)

    End Sub

    ''' <summary>
    ''' if FormatingSuspended > 0 then formating is suspended i.e. no reaction on new toolbars.
    ''' This is uesed in order to avoid several reformating when many commands are registred
    '''  </summary>
    Private m_iFormatingSuspended As Integer = 0


    ''' <summary>
    ''' Calls must be paired with ResumeFormatting. Visibility is reviewed only when the counter
    ''' gets back to exactly zero.
    ''' </summary>
    Friend Sub SuspendFormatting()
        m_iFormatingSuspended += 1

    End Sub

    Friend Sub ResumeFormatting()
        m_iFormatingSuspended -= 1
        ' Only visibility is reviewed here. Layout needs a separate call to ReformatToolbars.
        If m_iFormatingSuspended = 0 Then ReviewVisibility()

    End Sub

    Friend ReadOnly Property p_bIsFormatingSuspended() As Boolean
        Get
            Return m_iFormatingSuspended > 0
        End Get
    End Property


    Private Class CGroup
        Friend m_sID As String
        Friend m_iWidth As Integer = 0
        Friend m_iLeft As Integer = 0
        Friend m_iTop As Integer = 0

    End Class

    Private Class CTBloc
        Friend m_tb As IToolBar
        Friend m_sId As String
        Friend m_bTurnedOn As Boolean = True
        Friend m_Group As CGroup
        Friend m_bVisible As Boolean = False
    End Class

    Private m_zTBlocs As New Microsoft.VisualBasic.Collection()
    Private m_zGroups As New CHashtable

    Public Sub New()
        ' Starts with zero height, so the window takes no space until toolbars are laid out.
        Me.Height = 0

    End Sub


    Private Sub ClearToolBars()
        Controls.Clear()

    End Sub

    Private Function GetToolBarLoc(ByVal sID As String) As CTBloc
        If m_zTBlocs.Contains(sID) Then Return DirectCast(m_zTBlocs(sID), CTBloc)
        Return Nothing

    End Function


    ''' <summary>
    ''' Registers a new toolbar.
    ''' If it is still not registred:
    '''    puts the toolbar in the collection
    '''    adds it to the controls collection
    '''    If it is in a group
    '''       finds the group
    '''       if not found creates a new one and adds it to the controls
    '''       put the toolbar in the group and sets the with of the group if  needed
    '''  like that sets the group into the toolbarbloc 
    ''' sets the visibility prop of toolbarbloc .. in order to use it to make the toolbars visible/invisible or not
    ''' </summary>
    ''' <param name="tb">toolbar object</param>
    ''' <param name="sGroup">The group the toolbar should be part of</param>
    ''' <remarks></remarks>
    Private Sub AddTbWithoutReformat(ByVal tb As IToolBar, ByVal sGroup As String)

        Dim tbbleoc As CTBloc = New CTBloc
        tbbleoc.m_sId = tb.p_sID
        tbbleoc.m_bTurnedOn = True
        tbbleoc.m_tb = tb
        tbbleoc.m_bVisible = False
        ' New toolbars start hidden. Only ShowToolBar, followed by a visibility review, makes them
        ' appear.
        tb.p_Control.Visible = False
        ' The Collection rejects a duplicate key with an exception, so a toolbar id can be
        ' registered only once. This happens before the control is added.
        m_zTBlocs.Add(tbbleoc, tbbleoc.m_sId)
        Controls.Add(tb.p_Control)
        If sGroup <> "" Then
            Dim g As CGroup = DirectCast(m_zGroups(sGroup), CGroup)
            If g Is Nothing Then
                g = New CGroup
                g.m_sID = sGroup
                m_zGroups.Add(g, sGroup)

            End If
            ' All members of a group share one slot as wide as the widest member. ReformatToolbars
            ' takes the width again, as the members are when laid out.
            If g.m_iWidth < tb.p_Control.Width Then
                g.m_iWidth = tb.p_Control.Width
            End If
            tbbleoc.m_Group = g
        End If

    End Sub

    Friend Sub ShowToolBar(ByVal sID As String)
        Dim tb As CTBloc = GetToolBarLoc(sID)

        If tb IsNot Nothing AndAlso tb.m_tb IsNot Nothing Then
            tb.m_bVisible = True

            ConditionalyReviewVisibility()
        End If

    End Sub

    Friend Sub HideToolBar(ByVal sID As String)
        Dim tb As CTBloc = GetToolBarLoc(sID)
        If tb IsNot Nothing Then
            tb.m_bVisible = False
            ConditionalyReviewVisibility()
        End If

    End Sub

    Friend Sub RegisterToolBar(ByVal tb As IToolBar, ByVal sGroup As String)
        AddTbWithoutReformat(tb, sGroup)

    End Sub

    Private Sub ConditionalyReviewVisibility()
        If m_iFormatingSuspended = 0 Then
            ReviewVisibility()
        End If

    End Sub

    Private Sub ReviewVisibility()
        For Each o As CTBloc In m_zTBlocs
            If o.m_tb IsNot Nothing Then
                ' A toolbar is shown only when it is both turned on and requested visible.
                If o.m_bTurnedOn And o.m_bVisible Then
                    o.m_tb.p_Control.Visible = True
                Else
                    o.m_tb.p_Control.Visible = False
                End If
            End If
        Next

    End Sub


    ''' <summary>
    '''  Reformats toolbars after each change of FormatingSuspended from true to false
    '''  Toolbars are formated on the ToolbarWindow. In order of their registration
    ''' without going datond the right side of the WtoolbarWindow
    ''' If a toolbar is part of a group, it is placed toghether with its groupmates
    '''  </summary>
    Public Sub ReformatToolbars()
        If p_bIsFormatingSuspended Then Exit Sub
        Dim iX As Integer = 0
        Dim iY As Integer = 0
        Dim iYMax As Integer = 0
        Dim iYStep As Integer = 0

        ' Layout ignores m_bVisible, so hidden toolbars keep their place. Ungrouped toolbars are
        ' placed first, in registration order.
        For Each o As CTBloc In m_zTBlocs
            If o.m_tb IsNot Nothing _
            And o.m_bTurnedOn _
            And o.m_Group Is Nothing Then
                Dim c As Control = o.m_tb.p_Control
                iYStep = c.Height
                ' A toolbar wraps to a new row only when it is not first in its row and would pass
                ' the right edge. With a width of 300 and toolbars 120, 120 and 100 wide and 28
                ' high, they land at (0,0), (120,0) and (0,28), giving a Height of 56.
                If iX > 0 And iX + c.Width > Me.Width Then
                    iX = 0
                    iY += iYStep
                End If
                c.Left = iX
                c.Top = iY
                iYMax = iY + iYStep

                iX += c.Width
                ' This is reached only when one toolbar is wider than the window. The next item
                ' then starts a new row.
                If iX > Me.Width Then iX = 0 : iY += iYStep

            End If
        Next

        ' Group members are measured again here: a tool bar grows after its registration, once it
        ' lays its buttons out.
        For Each o As CTBloc In m_zTBlocs
            If o.m_Group IsNot Nothing AndAlso o.m_Group.m_iWidth < o.m_tb.p_Control.Width Then o.m_Group.m_iWidth = o.m_tb.p_Control.Width
        Next

        For Each g As CGroup In m_zGroups

            ' Groups step rows by the height of the last ungrouped toolbar. With no ungrouped
            ' toolbars that step is 0, and Height ends up 0.
            If iX > 0 And iX + g.m_iWidth > Me.Width Then
                iX = 0
                iY += iYStep
            End If
            g.m_iLeft = iX
            g.m_iTop = iY
            iYMax = iY + iYStep
            iX += g.m_iWidth
            If iX > Me.Width Then iX = 0 : iY += iYStep

        Next

        For Each o As CTBloc In m_zTBlocs
            If o.m_tb IsNot Nothing _
            And o.m_bTurnedOn _
            And o.m_Group IsNot Nothing Then
                Dim c As Control = o.m_tb.p_Control
                ' Grouped toolbars are all placed at their group's position, so they overlap.
                c.Left = o.m_Group.m_iLeft
                c.Top = o.m_Group.m_iTop
            End If
        Next

        Height = iYMax

    End Sub


End Class

Friend Class CToolBarBtn_Cmd
    Inherits System.Windows.Forms.ToolBarButton
    Friend m_cmd As CCmd

    Sub New(ByVal cmd As CCmd)
        MyBase.New()
        m_cmd = cmd
        ' A Nothing command makes a separator. The enabled state is copied once, at creation.
        If cmd IsNot Nothing Then
            Me.ToolTipText = cmd.p_sToolTip
            Me.ImageIndex = cmd.m_idIcon
            If cmd.m_type = ECmdType.Toggle Then
                Me.Style = ToolBarButtonStyle.ToggleButton
            End If
            enabled = cmd.p_bEnabled
        Else
            Me.Style = ToolBarButtonStyle.Separator

        End If
    End Sub

    Friend Sub OnCmdIssued()
        m_cmd.OnCmdIssued()
    End Sub

End Class

Friend Class CToolBar
    Inherits System.Windows.Forms.ToolBar
    Implements IToolBar

    Private m_CmdManager As CCmdManager
    Private m_sId As String = ""

    Public ReadOnly Property p_Control() As Control Implements IToolBar.p_Control
        Get
            Return Me
        End Get
    End Property

    Public ReadOnly Property p_sID() As String Implements IToolBar.p_sID
        Get
            Return m_sId
        End Get
    End Property

    Sub New(ByVal CmdManager As CCmdManager, ByVal tba As ToolBarAppearance, ByVal il As ImageList, ByVal sId As String)
        m_CmdManager = CmdManager
        Me.Anchor = AnchorStyles.Left Or AnchorStyles.Top
        Me.Dock = DockStyle.None
        Me.Appearance = tba
        Me.AutoSize = True
        Me.Divider = False
        Me.ImageList = il
        m_sId = sId
        ' A click leaves the focus where it is, as a Windows tool bar does. A bar that took the focus
        ' would make the control whose commands it shows lose it and hide the bar before the click lands.
        SetStyle(ControlStyles.Selectable, False)

    End Sub

    Protected Overrides Sub OnButtonClick(ByVal e As System.Windows.Forms.ToolBarButtonClickEventArgs)
        Dim cmd As CCmd = DirectCast(e.Button, CToolBarBtn_Cmd).m_cmd

        ' The button has already flipped its Pushed state, so it is copied here. CCmd.Execute is
        ' not used because its own flip would toggle the state a second time.
        If cmd.m_type = ECmdType.Toggle Then
            cmd.m_bToggled = DirectCast(e.Button, CToolBarBtn_Cmd).Pushed
        End If
        ' The click is recorded in the macro before the command runs, and the issued event is
        ' raised after it.
        g_MacroManager.AddCmdAct(Me.m_CmdManager.p_CmdHandler.p_sWinName, cmd)
        m_CmdManager.p_CmdHandler.DoCommand_Val(p_sID, cmd.m_idCmd, Nothing)
        DirectCast(e.Button, CToolBarBtn_Cmd).OnCmdIssued()

    End Sub

    Public Sub SetCmdManamgerReposotory(ByVal CmdManager As CCmdManager) Implements IToolBar.SetCmdManamgerReposotory

        m_CmdManager = CmdManager

    End Sub

    Public Sub AddCommand(ByVal cmd As CCmd) Implements IToolBar.AddCommand

        Buttons.Add(New CToolBarBtn_Cmd(cmd))

        'setting the width to a big value in order to be shure it is enough
        'to hold all the buttons.
        Me.Width = 500
        'setting the right widht of the toolbar
        Dim Btn As ToolBarButton = Buttons(Buttons.Count - 1)
        Width = Btn.Rectangle.Right

    End Sub

    Public Sub AddSeparator() Implements IToolBar.AddSeparator
        Dim ok As Boolean = True
        ' A separator is never added directly after another separator. One may still be added
        ' first.
        If Buttons.Count > 0 Then
            ok = DirectCast(Buttons(Buttons.Count - 1), CToolBarBtn_Cmd).m_cmd IsNot Nothing
        End If
        If ok Then Buttons.Add(New CToolBarBtn_Cmd(Nothing))

    End Sub

    Public ReadOnly Property p_buttons() As ToolBar.ToolBarButtonCollection Implements IToolBar.p_buttons
        Get
            Return Buttons
        End Get
    End Property


End Class

Friend Class CEventArgs_ToolBar
    Inherits EventArgs


    Friend m_toolbar As IToolBar
    Friend m_ToolBarAction As EToolBarAction

    Friend Sub New(ByVal toolbar As IToolBar, ByVal ToolBarAction As EToolBarAction)
        m_toolbar = toolbar
        m_ToolBarAction = ToolBarAction

    End Sub

End Class


Friend Class CCmdManager_Repository ' CCommandManager  

    Friend Event Event_CmdIssued As EventType_NoArgs

    Friend Sub InitToolStrip(ByVal store As CStore, ByVal sIdCmdManager As String, ByVal ts As ToolStrip)
        Dim cm As CCmdManager = GetCmdManager(sIdCmdManager)
        ' An unknown manager id goes to gStop.
        If cm IsNot Nothing Then cm.InitToolStrip(store, ts) Else gStop()

    End Sub

    Friend Function MakeCheckState() As TestScript.CCheckState
        Dim cs As New TestScript.CCheckState("CmdMnggReposatory", Nothing)

        Dim cm As CCmdManager
        For Each cm In m_zCmdManagers

            ' Only enabled managers contribute to the check state.
            If cm.p_bEnabled Then cs.AddSubState(cm.MakeCheckState(), 0)

        Next


        Return cs

    End Function

    Public Function ProcessCmdKeys(ByVal keys As Keys) As Boolean
        Dim cm As CCmdManager
        For Each cm In m_zCmdManagers
            If cm.p_bEnabled Then
                If cm.ProcessCmdKeys(keys) Then Return True
            End If


        Next
        Return False

    End Function

    Friend Sub OnCmdIssued()
        RaiseEvent Event_CmdIssued(Me, New System.EventArgs())

    End Sub

    Private m_zCmdManagers As New CHashtable
    Friend m_ToolBarWindow As WToolBarWindow
    Private m_MainMenu As MenuStrip


    ''' <summary>
    ''' Use this routine to register a CmdManager
    ''' </summary>
    ''' <param name="cm">The cmdManager</param>
    ''' <remarks></remarks>
    Friend Sub RegisterCmdManagerWithougToolBar(ByVal cm As CCmdManager)
        'is used to automaticaly connect
        'change of userelevel to vis/hidden oif toolbar
        cm.SetContainer(Me)


        m_zCmdManagers.Add(cm, cm.m_sID)

    End Sub

    ''' <summary>
    ''' Use this routine to register a CmdManager
    ''' </summary>
    ''' <param name="cm">The cmdManager</param>
    ''' <param name="sGroup">The Group that the toolbar belongs to. "" if the toolbar is no to be part of any group</param>
    ''' <remarks></remarks>
    Friend Sub RegisterCmdManager(ByVal cm As CCmdManager, ByVal sGroup As String)
        'is used to automaticaly connect
        'change of userelevel to vis/hidden oif toolbar
        cm.SetContainer(Me)


        m_zCmdManagers.Add(cm, cm.m_sID)

        ' The toolbar starts hidden. It appears once EnsureCmdManagerVisibility shows it.
        If cm.GetToolBar IsNot Nothing Then m_ToolBarWindow.RegisterToolBar(cm.GetToolBar, sGroup)

    End Sub

    Public Sub New(ByVal ToolBarWindow As WToolBarWindow)
        m_ToolBarWindow = ToolBarWindow
    End Sub

    ''' <summary>
    ''' Looks up the cmdmanager with the matching id
    ''' NOTE:NOTE the current Cmdhandler is returnd and this may not be the one you think!
    ''' </summary>
    ''' <param name="sID">The ID to look for</param>
    ''' <returns>The found CmdManager or nothing</returns>
    ''' <remarks></remarks>
    Function GetCmdManager(ByVal sID As String) As CCmdManager
        Return DirectCast(m_zCmdManagers(sID), CCmdManager)
    End Function

    Function DissableCmdManager(ByVal sID As String, ByVal CmdHandler As ICmdHandler) As CCmdManager

        Dim cm As CCmdManager = GetCmdManager(sID)
        If cm IsNot Nothing Then

            ' Only the handler currently attached can disable the manager. A handler that has
            ' already been replaced does nothing. The function always returns Nothing.
            If CmdHandler Is cm.p_CmdHandler Then
                cm.p_CmdHandler = Nothing
                cm.p_bEnabled = False
                EnsureCmdManagerVisibility(sID)
            End If
        End If
        Return Nothing
    End Function


    Function EnableCmdManager(ByVal sID As String, ByVal CmdHandler As ICmdHandler) As CCmdManager
        Dim cm As CCmdManager = GetCmdManager(sID)
        If cm IsNot Nothing Then
            ' Enabling replaces any handler that is already attached.
            cm.p_CmdHandler = CmdHandler
            cm.p_bEnabled = True
            EnsureCmdManagerVisibility(sID)
        End If
        Return cm
    End Function


    'must be called whenever the CmdManager is enabled/disabled or SetUsserLevel of it is changed
    Friend Sub EnsureCmdManagerVisibility(ByVal sId As String)
        Dim cm As CCmdManager = GetCmdManager(sId)
        If cm IsNot Nothing Then
            If cm.p_bVisibleToUser Then m_ToolBarWindow.ShowToolBar(sId) Else m_ToolBarWindow.HideToolBar(sId)
        End If

    End Sub

End Class


Friend Module modToolStripManagement

    Friend Sub SetCmsToNothing(ByVal c As Control)
        If c IsNot Nothing AndAlso c.ContextMenuStrip IsNot Nothing Then
            SetToNothing(c.ContextMenuStrip)
        End If

    End Sub

    ''' <summary>
    ''' Only a CContextMenuStrip is released and cleared. Any other menu type hits gStop and stays
    ''' assigned. When a control property is passed in, the cleared value is written back to that
    ''' property.
    ''' </summary>
    Friend Sub SetToNothing(ByRef cms As ContextMenuStrip)
        If cms IsNot Nothing Then
            If IsType(cms, GetType(CContextMenuStrip)) Then
                DirectCast(cms, CContextMenuStrip).DecRef()
                cms = Nothing
            Else
                gStop()
            End If

        End If
    End Sub


    Friend Function ProcessToolStrip(ByVal ts As ToolStrip, ByVal CmdItemVibility As ECmdItemVibility) As Boolean
        Dim bVisible As Boolean = False

        Dim LastItemWithVisibleCommand As ToolStripItem = Nothing

        'a ToolStrip where all items are non visible and invible
        Dim bCurrentToolStripIsEmpty As Boolean = True

        For Each item As ToolStripItem In ts.Items
            Dim bItemVisible As Boolean
            ' Separators are checked before the other item types, and submenus before
            ' ITsiControlled. CTSMenuItem_SubMenu inherits ITsiControlled, but its p_bIsEnabeld
            ' and p_bIsVisible call gStop.
            If IsType(item, GetType(ToolStripSeparator)) Then
                ' A separator is shown only if a visible item came after the previous separator.
                ' For [Sep, A hidden, Sep, B visible, Sep], only the third separator is shown
                ' here, and the step after the loop then hides it because it is last.
                bItemVisible = Not bCurrentToolStripIsEmpty
                bCurrentToolStripIsEmpty = True
            Else
                bItemVisible = False

                'Quite confusingly this can either be a popup meny or a popup cas menu
                'the popup cas menu can have submenus 

                If IsType(item, GetType(CTSMenuItem_SubMenu)) Then
                    Dim miSub As CTSMenuItem_SubMenu = DirectCast(item, CTSMenuItem_SubMenu)
                    item.Enabled = True
                    ' A submenu is always enabled. It is visible only if at least one of its items
                    ' is visible, checked recursively with the same visibility policy.
                    bItemVisible = ProcessToolStrip(miSub.DropDown, CmdItemVibility)
                    If bItemVisible Then bVisible = True
                ElseIf IsType(item, GetType(CTSMenuItem_Help)) Then
                    Dim mihelp As CTSMenuItem_Help = DirectCast(item, CTSMenuItem_Help)
                    bItemVisible = mihelp.p_bIsVisible
                    item.Enabled = bItemVisible
                    If bItemVisible Then bVisible = True
                ElseIf IsInterface(item, GetType(ITsiControlled)) Then
                    Dim icontrolledbit As ITsiControlled = DirectCast(item, ITsiControlled)
                    item.Enabled = icontrolledbit.p_bIsEnabeld
                    ' AllwaysVisible forces the item to show, but its enabled state still comes
                    ' from the item.
                    bItemVisible = icontrolledbit.p_bIsVisible Or CmdItemVibility = ECmdItemVibility.AllwaysVisible
                    If bItemVisible Then bVisible = True
                Else
                    ' Items of any other type stay hidden.
                    gStop()
                End If
                If bItemVisible Then bCurrentToolStripIsEmpty = False

            End If
            item.Visible = bItemVisible
            If bItemVisible Then LastItemWithVisibleCommand = item
        Next

        'Removes a separator if it is the last item
        If LastItemWithVisibleCommand IsNot Nothing AndAlso (IsType(LastItemWithVisibleCommand, GetType(ToolStripSeparator))) Then
            LastItemWithVisibleCommand.Visible = False
        End If

        Return bVisible

    End Function

End Module

Friend Class CMenuStrip
    Inherits ToolStripDropDownMenu

    Private m_CmdItemVibility As ECmdItemVibility = ECmdItemVibility.Managed
    Public Sub New(ByVal CmdItemVibility As ECmdItemVibility)
        m_CmdItemVibility = CmdItemVibility

    End Sub
    Protected Overrides Sub OnOpening(ByVal e As System.ComponentModel.CancelEventArgs)
        MyBase.OnOpening(e)

        modToolStripManagement.ProcessToolStrip(Me, m_CmdItemVibility)

    End Sub
End Class

Friend Class CContextMenuStrip
    Inherits ContextMenuStrip

    Private m_CmdItemVibility As ECmdItemVibility = ECmdItemVibility.Managed
    Private m_sName As String = ""
    Friend m_iRefs As Integer = 0

    ''' <summary>
    ''' Moves a shared reference from one strip to another. The old strip is decremented and the new
    ''' one incremented. Passing the strip that is already held gives a net change of zero.
    ''' </summary>
    Public Shared Sub SetGeneralRef(ByRef refContextMenuStrip As CContextMenuStrip, ByVal value As CContextMenuStrip)
        If refContextMenuStrip IsNot Nothing Then refContextMenuStrip.ClearGeneralRef(refContextMenuStrip)
        If value IsNot Nothing Then value.SetGeneralRef(refContextMenuStrip)

    End Sub

    Private Sub ClearGeneralRef(ByRef refContextMenuStrip As CContextMenuStrip)
        If refContextMenuStrip IsNot Nothing Then
            refContextMenuStrip = Nothing
            DecRef()
        End If
    End Sub

    Private Sub SetGeneralRef(ByRef refContextMenuStrip As CContextMenuStrip)
        refContextMenuStrip = Me
        IncRef()
    End Sub

    Public Sub New(ByVal sName As String, ByVal CmdItemVibility As ECmdItemVibility)
        Me.New(sName)
        m_CmdItemVibility = CmdItemVibility

    End Sub

    Public Sub New(ByVal sName As String)
        m_sName = sName
    End Sub

    Public Sub IncRef()
        m_iRefs += 1

    End Sub

    Public Sub DecRef()
        m_iRefs -= 1

    End Sub

    Public Sub SetRef(ByVal c As Control)
        If c IsNot Nothing Then
            ' Passing the ContextMenuStrip property ByRef makes Visual Basic write the result back
            ' into the property, so the old menu loses one reference and is detached before this
            ' one is assigned and counted.
            SetToNothing(c.ContextMenuStrip)
            c.ContextMenuStrip = Me
            IncRef()
        End If

    End Sub

    Protected Overrides Sub OnOpening(ByVal e As System.ComponentModel.CancelEventArgs)
        MyBase.OnOpening(e)
        ' Opening is cancelled when no item is visible, so an empty context menu never appears.
        ' CMenuStrip does not cancel.
        e.Cancel = Not ProcessToolStrip(Me, m_CmdItemVibility)

    End Sub
End Class

Friend Class CTSMenuItem
    Inherits ToolStripMenuItem
    Implements ITearDown, ITsiControlled


    Friend m_sId As String = ""

    Friend m_EmptyPolicy As EEmptyPolicy = EEmptyPolicy.Visible
    Friend m_bAllwaysVisible As Boolean = False

    Public Sub DoTearDown() Implements ITearDown.DoTearDown
        Parent = Nothing
        Visible = False
        Enabled = False

    End Sub

    Public Sub New()
        MyBase.New()
    End Sub

    Protected Overrides Sub OnClick(ByVal e As System.EventArgs)
        MyBase.OnClick(e)

    End Sub

    Public Overrides Function ToString() As String
        Return Text
    End Function

    Public Sub New(ByVal sId As String, ByVal sText As String, ByVal EmptyPolicy As EEmptyPolicy)
        MyBase.New(sText)
        m_sId = sId
        m_EmptyPolicy = EmptyPolicy

        'Sets the initial Visibility/disability of the menuitem. 
        'If the menu is %isEmpty after this
        'the menu is then parent to the item it to be invisible
        Enabled = EmptyPolicy <> EEmptyPolicy.Enabled
        Visible = EmptyPolicy <> EEmptyPolicy.Invisible
        ' The item is named after its id, so it can be found by that key.
        Me.Name = sId

    End Sub

    Friend Overridable Function InherentlyVisible() As Boolean
        Return True

    End Function

    Friend Overridable Function InherentlyEnabled() As Boolean
        Return True

    End Function

    Friend Overridable Sub OnRevieweVisibility()
        Visible = InherentlyVisible()
        Enabled = InherentlyEnabled()

    End Sub

    Public Overridable ReadOnly Property p_bIsEnabeld() As Boolean Implements ITsiControlled.p_bIsEnabeld
        Get
            Return InherentlyEnabled()

        End Get
    End Property

    Public Overridable ReadOnly Property p_bIsVisible() As Boolean Implements ITsiControlled.p_bIsVisible
        Get
            Return InherentlyVisible()

        End Get
    End Property

End Class

Friend Class CTSMenuItem_SubMenu
    Inherits CTSMenuItem

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' A submenu's state comes from its items in ProcessToolStrip, so these are never meant to be
    ''' read.
    ''' </summary>
    Public Overrides ReadOnly Property p_bIsEnabeld() As Boolean
        Get
            gStop()
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property p_bIsVisible() As Boolean
        Get
            gStop()
            Return False
        End Get
    End Property

    Public Sub New(ByVal sText As String)
        Me.Text = sText
    End Sub

End Class

Friend Class CTSMenuItem_Cmd
    Inherits CTSMenuItem

    Public Sub New(ByVal Cmd As CCmd, ByVal sText As String)
        MyBase.New()
        Setup(Cmd, sText)
    End Sub

    Public Sub New()
        MyBase.New()
    End Sub


    Public Sub Setup(ByVal Cmd As CCmd, ByVal sText As String)
        ' The command must already belong to a manager. Assigning the WithEvents field hooks this
        ' item to the manager's events.
        gAssert(Cmd.m_CmdManager IsNot Nothing, "")
        m_CmdManager = Cmd.m_CmdManager
        m_cmd = Cmd

        Text = sText
        Me.ShortcutKeys = Cmd.m_shortcut

        If Cmd.m_CmdManager.m_imagelist IsNot Nothing And Cmd.m_idIcon >= 0 Then
            Image = Cmd.m_CmdManager.m_imagelist.Images(Cmd.m_idIcon)
        End If

        ' The item starts hidden. Visibility review or menu opening decides when it appears.
        Visible = False

        Enabled = True


    End Sub

    Friend Overrides Function InherentlyVisible() As Boolean
        Return (m_cmd.m_bMenuItemVisible Or m_bAllwaysVisible)

    End Function

    Friend Overrides Function InherentlyEnabled() As Boolean
        Return m_cmd.p_bEnabled

    End Function

    Private WithEvents m_CmdManager As CCmdManager
    Private m_cmd As CCmd
    Protected Overrides Sub OnClick(ByVal e As System.EventArgs)
        MyBase.OnClick(e)
        If m_cmd IsNot Nothing Then
            m_cmd.Execute(ERecordAct.Yes)
        End If
    End Sub

    Private Sub m_CmdManager_Event_EnablingChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_CmdManager.Event_EnablingChanged
        Enabled = m_cmd.p_bEnabled Or m_cmd.p_bAllwaysEnabled
        Checked = m_cmd.m_bToggled
        OnRevieweVisibility()

    End Sub


    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Clearing the WithEvents field unhooks the manager events.
        m_CmdManager = Nothing
        If disposing Then
            MyBase.Dispose(disposing)
        End If

    End Sub

    Private Sub m_CmdManager_Event_MenuItemsNeedReview(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_CmdManager.Event_MenuItemsNeedReview
        OnRevieweVisibility()
        Text = m_cmd.m_text

    End Sub

End Class

Friend Class CCmd_Help
    Inherits CCmd

    Friend m_ldHelp As CLinkDesc
    Friend m_store As CStore
    Friend m_EnableType As EEnableType = EEnableType.GlobalHelp

    Sub New(ByVal store As CStore, ByVal cmdManager As CCmdManager, ByVal idCmd As Integer, ByVal ldHelp As CLinkDesc, Optional ByVal sSubMenu As String = "", _
                         Optional ByVal EnableType As EEnableType = EEnableType.GlobalHelp)

        MyBase.New(cmdManager, ldHelp.p_sFullText, idCmd, -1, ECmdType.Click, Keys.None, sSubMenu)
        m_store = store
        m_ldHelp = ldHelp
        m_EnableType = EnableType
    End Sub

    Public Overrides Property p_bEnabled() As Boolean
        Get
            ' Help commands are always enabled, whatever the manager state. The setter stores the
            ' value, but the getter ignores it.
            Return True
        End Get
        Set(ByVal Value As Boolean)
            MyBase.p_bEnabled = Value
        End Set
    End Property

    Public Overrides Property m_bMenuItemVisible() As Boolean
        Get
            ' AllwaysOn help is shown regardless. Other help shows only if the user wants menu
            ' help and the base flag is set.
            Return (m_EnableType = EEnableType.AllwaysOn) Or (AreMenuHelpsWantedByUser() And MyBase.m_bMenuItemVisible)
        End Get
        Set(ByVal Value As Boolean)
            MyBase.m_bMenuItemVisible = Value

        End Set
    End Property

    Public Overrides Function IsDealtWith() As Boolean
        m_store.OnLink(New CEventArgs_Link(m_ldHelp.m_sLink))

        Return True

    End Function

    Friend Overrides ReadOnly Property p_bAllwaysEnabled() As Boolean
        Get
            Return True
        End Get
    End Property

End Class


Friend Class CCmd
    Implements IXTETO.General.IEnable

    Friend m_CmdManager As CCmdManager
    Friend m_idCmd As Int32 = -1
    Friend m_idIcon As Integer = -1
    Friend m_text As String = ""
    Friend m_shortcut As Keys = Keys.None
    Private m_bEnabled As Boolean = False
    Friend m_bToggled As Boolean = False
    Friend m_type As ECmdType = ECmdType.Separator
    Protected p_bMenuItemVisible As Boolean = True
    Friend m_sSubMenu As String = ""
    Friend m_arg As Object


    ''' <summary>
    '''  returns wether or not a command is enabled
    ''' </summary>
    ''' <returns> if p_bEnabled = TRUE the command is enabled.. otherwiese not</returns>
    ''' <remarks></remarks>
    Public Function IsEnabled() As Boolean Implements IXTETO.General.IEnable.IsEnabled
        Return p_bEnabled

    End Function

    Public Overrides Function ToString() As String
        Return m_text
    End Function

    ''' <summary>
    ''' Executes the command including recourding
    ''' </summary>
    ''' <param name="RecordAct">Determens wether the event should be recorded in the Macro.
    ''' Default =  record </param>
    ''' <returns></returns>
    Friend Function Execute(Optional ByVal RecordAct As ERecordAct = ERecordAct.Yes) As Boolean
        Dim Completed As Boolean = False
        ' A command that handles itself, such as help, skips the handler, macro recording and the
        ' issued event.
        If IsDealtWith() Then
            'do nothing
        Else
            gAssert(m_CmdManager.p_CmdHandler IsNot Nothing, "")

            ' When no handler is set or the command is disabled, nothing runs and False is
            ' returned. The issued event is still raised.
            If m_CmdManager.p_CmdHandler IsNot Nothing And Me.p_bEnabled Then

                If RecordAct = ERecordAct.Yes Then
                    'puts the action in the macro
                    IXTETO.Macro.g_MacroManager.AddCmdAct(m_CmdManager.p_CmdHandler.p_sWinName, Me)

                End If

                ' does the action
                Execute(m_CmdManager.p_CmdHandler)
                Completed = True
            End If
            OnCmdIssued()

        End If

        Return Completed

    End Function

    ''' <summary>
    ''' Executes the command
    ''' </summary>
    ''' <param name="CmdHandler">The current command handler</param>
    ''' <remarks></remarks>
    Public Sub Execute(ByVal CmdHandler As ICmdHandler)
        ' The toggle flips before dispatch, so the handler sees the new state.
        If m_type = ECmdType.Toggle Then m_bToggled = Not m_bToggled
        CmdHandler.DoCommand_Val(m_CmdManager.m_sID, m_idCmd, Nothing)

    End Sub

    ''' <summary>
    ''' Property Name:  p_sToolTip
    ''' </summary>
    ''' <value></value>
    Public ReadOnly Property p_sToolTip() As String
        Get
            'Returns the tool tip for the button
            Dim sToolTip As String = m_text
            ' Keys is mapped through the Shortcut enum by numeric value. Ctrl+S gives
            ' "Save(CtrlS)". A key with no matching Shortcut name gives "Save()".
            If m_shortcut <> Keys.None Then sToolTip = sToolTip & "(" & [Enum].GetName(GetType(Shortcut), m_shortcut) & ")"

            Return sToolTip
        End Get
    End Property

    Private m_bAck As Boolean = True
    ''' <summary>
    ''' Property Name:  p_bAck
    ''' </summary>
    Public Property p_bAck() As Boolean
        Get
            Return m_bAck

        End Get
        Set(ByVal Value As Boolean)
            m_bAck = Value

        End Set
    End Property


    ''' <summary>
    ''' Property Name:  p_bAllwaysEnabled
    ''' </summary>
    Friend Overridable ReadOnly Property p_bAllwaysEnabled() As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Property Name: IsDealtWith 
    '''  </summary>
    Public Overridable Function IsDealtWith() As Boolean
        Return False

    End Function

    Public Overridable Property m_bMenuItemVisible() As Boolean
        Get
            Return p_bMenuItemVisible
        End Get
        Set(ByVal Value As Boolean)
            p_bMenuItemVisible = Value
        End Set
    End Property


    Public Sub New(ByVal CmdManager As CCmdManager, ByVal sText As String, ByVal idCmd As Integer, ByVal idIcon As Integer, ByVal CmdType As ECmdType, _
                   ByVal shortcut As Keys, Optional ByVal sSubMenu As String = "")
        m_type = CmdType
        m_CmdManager = CmdManager
        m_idCmd = idCmd
        m_idIcon = idIcon
        m_shortcut = shortcut
        m_text = sText
        m_sSubMenu = sSubMenu
        ' Commands start disabled until explicitly enabled.
        Me.p_bEnabled = False



    End Sub

    Friend Sub OnCmdIssued()
        m_CmdManager.OnCmdIssued()

    End Sub

    ''' <summary>
    ''' p_bEnabled()
    ''' </summary>
    ''' <returns> if p_bEnabled = TRUE the command is enabled.. otherwiese not</returns>
    ''' <remarks></remarks>
    Public Overridable Property p_bEnabled() As Boolean
        Get
            ' A command counts as enabled only if both its own flag and its manager are enabled.
            ' Own True with the manager disabled gives False. Without a manager, only the own flag
            ' counts.
            Dim bEnabled As Boolean = m_bEnabled
            If m_CmdManager IsNot Nothing And bEnabled = True _
                Then bEnabled = m_CmdManager.p_bEnabled

            Return bEnabled

        End Get
        Set(ByVal Value As Boolean)
            m_bEnabled = Value
        End Set
    End Property


End Class

End Namespace
