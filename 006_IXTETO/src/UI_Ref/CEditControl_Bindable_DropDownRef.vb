' A single-line control for editing a reference. A label shows the current target reference, and a
' small button opens a drop-down listing choices. The choices come from a menu-list spec parsed
' from a reference-typed format string, or otherwise from the shared command manager. Browsing,
' picking a drop-down item and clearing all route through the abstract
' Event_SelectedRefChanged_val and Cmd_Clear. The bound subclass turns these into store
' transactions on its host field, while the input subclass keeps the reference locally. The shared
' state is m_eiidTarget, which ReviewText renders during Update_try. m_bBrowseInProgress keeps a
' focus loss to an open dialog or drop-down from finishing the edit.
Imports TestScript.Interpreter
Imports TestScript

Imports IXTETO.Macro
Imports IXTETO.UI_Format
Imports IXTETO.UI_Format.modFormat
Imports IXTETO.UI_Commands
Imports IXTETO.UI_General
Imports IXTETO.Store
Imports IXTETO.GenericUI
Imports IXTETO.UI_Page
Imports IXTETO.Element
Imports IXTETO.general
Imports IXTETO.UI_Help

Namespace UI_Ref

    ''' <summary>
    ''' Abstract base. Subclasses decide where a chosen reference goes
    ''' (Event_SelectedRefChanged_val, Cmd_Clear), which element type may be chosen (p_etReftype)
    ''' and which element is the host (p_eiidHost).
    ''' </summary>
    Friend MustInherit Class CEditControl_Bindable_DropDownRef
        Inherits CEditControl_Bindable
        Implements ICmdHandler

        ''' <summary>
        ''' The label shows the reference text and is also the focus target. Link clicks on it are
        ''' forwarded to the store.
        ''' </summary>
        Private WithEvents c_labelRef As New WLabel
        ''' <summary>
        ''' Opens the drop-down. OnResize keeps it pinned to the right edge.
        ''' </summary>
        Private WithEvents c_btnCmdMenu As New CBtn_DropDown
        ''' <summary>
        ''' True while the browse dialog or the drop-down is open, so OnLostFocus does not end the
        ''' edit when focus moves to them.
        ''' </summary>
        Private m_bBrowseInProgress As Boolean = False

        ''' <summary>
        ''' Rebuilt on every button click and torn down when it hides or when the control is torn
        ''' down, so it is Nothing while closed.
        ''' </summary>
        Protected WithEvents m_DropDown As WDropDown
        ''' <summary>
        ''' Set only between OnEnter and OnLeave. While it is Nothing, ReviewCmdEnabling does
        ''' nothing.
        ''' </summary>
        Protected m_CmdManger As UI_Commands.CCmdManager
        Protected m_env As calc.IEnv
        Protected m_AccessMode As EAccessMode
        ''' <summary>
        ''' Nothing when the typed format is empty or not a reference format. The button then falls
        ''' back to the command manager's items.
        ''' </summary>
        Private m_MenuListSpec As CMenuListSpec
        ''' <summary>
        ''' Only Cmd_Clear and Event_SelectedRefChanged_val change what the control refers to; the
        ''' base never writes m_eiidTarget from a choice itself.
        ''' </summary>
        Friend MustOverride Sub Cmd_Clear()
        Friend MustOverride ReadOnly Property p_etReftype() As CElementType
        Public MustOverride Function Event_SelectedRefChanged_val(ByVal eiidRef As CEIID) As EOpenResult
        Public MustOverride ReadOnly Property p_eiidHost() As CEIID

        ' AgrReference to be displayed
        Protected WithEvents m_eiidTarget As CEIID
        ''' <summary>
        ''' Only drops the target here; the input subclass also drops its context before calling
        ''' this.
        ''' </summary>
        Public Overrides Sub ClearHost()
            m_eiidTarget = Nothing
        End Sub

        ''' <summary>Context for new menu for new attacchment</summary>
        Public Overrides Property p_sTypedFormat() As String
            Get
                Return MyBase.p_sTypedFormat
            End Get
            Set(ByVal Value As String)
                ' Every format assignment rebuilds the menu spec, so the spec never lags behind
                ' the format.
                MyBase.p_sTypedFormat = Value
                SetupMenuListSpecFromTypedFormat()
            End Set
        End Property

        ''' <PreCondtions> p_sTypedFormatl assigned </PreConditions>
        ''' <PostCondtions> m_MenuListSpec initialized with brockend down spec of p_sTypedFormat, or intialized to nothing if cant be set</PostCondtions>
        Protected Sub SetupMenuListSpecFromTypedFormat()
            Dim menulistspec As CMenuListSpec = Nothing
            ' An empty format skips parsing and leaves the spec Nothing.
            If Me.p_sTypedFormat <> "" Then
                Dim TypedFormat As String
                Dim sFormat As String

                TypedFormat = Me.p_sTypedFormat
                sFormat = ""
                ' Only a Reference format type yields a spec. Any other type falls through and
                ' leaves menulistspec Nothing.
                Select Case FormatString_ToType(TypedFormat, sFormat)
                    Case EFormatType.Reference
                        Dim sFormatPlain As String = FormatString_StripType(Me.p_sTypedFormat)
                        ' Built from the store and environment, so both must be set before any
                        ' format is assigned.
                        menulistspec = BrakeDownRefFormatString(m_store, m_env, sFormatPlain, m_FormatAsLink)
                End Select
            End If
            ' Assigned unconditionally, so a spec from an earlier format is discarded even when
            ' the new format yields none.
            m_MenuListSpec = menulistspec
        End Sub
        ''' <summary>Sets format for control, AFTER first updating p_sTypedFormat.</summary>
        Protected Sub SetupMenuListSpecFromTypedFormat(ByVal sTypedFormat As String)
            Me.p_sTypedFormat = sTypedFormat
            SetupMenuListSpecFromTypedFormat()
        End Sub

        ''' <summary>
        ''' The base teardown runs first, then any open drop-down is torn down and unnamed.
        ''' </summary>
        Public Overrides Sub DoTearDown()
            MyBase.DoTearDown()
            EnsureDropDownCleared()
        End Sub

        Public Overrides ReadOnly Property p_sCheckStateText() As String
            Get
                ' Returns whatever ReviewText last placed on the label, such as "Empty", "Error"
                ' or the reference text.
                Return c_labelRef.p_sStraightText
            End Get
        End Property


        ''' <summary>
        ''' The label is drawn explicitly after the base. With a Location offset, the graphics are
        ''' shifted by this control's location so the label lands in place, then shifted back so the
        ''' caller's later drawing is unaffected.
        ''' </summary>
        Friend Overrides Sub Rennder(ByVal g As System.Drawing.Graphics, ByVal offset As EOffset)
            MyBase.Rennder(g, offset)
            If offset = EOffset.Location Then g.TranslateTransform(Me.Location.X, Me.Location.Y)
            c_labelRef.Rennder(g, offset)
            If offset = EOffset.Location Then g.TranslateTransform(-Me.Location.X, -Me.Location.Y)
        End Sub
        Public Overrides Sub SetWinName(ByVal sWinName As String)
            MyBase.SetWinName(sWinName)
            ' Child names are derived from this control's name with fixed suffixes, so they stay
            ' addressable by name.
            c_labelRef.SetWinName((sWinName & ".label"))
            DirectCast(c_btnCmdMenu, CBtn).SetWinName(sWinName & ".bnt")
        End Sub
        Public Overrides Sub ClearWinName()
            MyBase.ClearWinName()
            c_labelRef.ClearWinName()
            DirectCast(c_btnCmdMenu, CBtn).ClearWinName()
            ' The drop-down exists only while open, hence the check.
            If Not Me.m_DropDown Is Nothing Then Me.m_DropDown.ClearWinName()
        End Sub

        Public ReadOnly Property p_sWinName() As String Implements ICmdHandler.p_sWinName
            Get
                ' Routes the interface's name to the name held by the CMargined base.
                Return DirectCast(Me, CMargined).p_sWinName
            End Get
        End Property
        Public Overrides ReadOnly Property p_controlFocusTarget() As System.Windows.Forms.Control
            Get
                ' Focus goes to the label rather than to the container.
                Return c_labelRef
            End Get
        End Property
        Public Overrides ReadOnly Property p_FieldSize() As EFormatterSize
            Get
                Return EFormatterSize.SingleLine
            End Get
        End Property

        Public Overrides ReadOnly Property p_bIsResizeAvailable() As Boolean
            Get
                Return False
            End Get
        End Property

        Public Overrides Sub ProtectCurrentValue()
            'Does nothing -- easy to reenter
        End Sub
        Public Overrides Sub ReinstateProtectedValue()
            'Does nothing -- easy to reenter
        End Sub

        Friend Overrides Function UpdateDesign_try(ByVal ua As calc.CUpdateArgs, ByRef Changed As EChanged) As ETryOpenResult
            ' e starts at OK, so the base is always called and its result returned unchanged.
            Dim e As ETryOpenResult = ETryOpenResult.OK

            If e = ETryOpenResult.OK Then
                e = MyBase.UpdateDesign_try(ua, Changed)
            End If
            Return e
        End Function

        Public Sub New(ByVal store As CStore, ByVal env As calc.IEnv, ByVal bs As BorderStyle, ByVal AccessMode As EAccessMode, ByVal sTypedFormat As String)
            MyBase.New(store, bs)
            ' m_env must be set before p_sTypedFormat, because the property setter immediately
            ' builds the menu spec using m_env and m_store. m_store is already set by MyBase.New.
            Me.m_env = env
            Me.p_sTypedFormat = sTypedFormat
            Me.m_AccessMode = AccessMode

            Me.c_labelRef.p_bSingleLine = True
            Me.Controls.Add(Me.c_labelRef)

            Me.c_btnCmdMenu.Width = 10
            Me.c_btnCmdMenu.Height = 10
            Me.Controls.Add(Me.c_btnCmdMenu)
            ' Height is the font height plus 6 pixels; for example, a 13-pixel font gives 19.
            Me.p_iFixedHeight = Me.Font.Height + 6
            Me.SetPreferredHeight(Me.Font.Height + 6)
        End Sub
        ''' <summary> mark my [target] as occupied </summary>
        Public Overrides Sub MarkNonGarbage(ByVal idGarbageCollectionCycle As calc.CUpdateArgs)
            ' Marks the referenced element in use before the base marks its own state, so a shown
            ' target is not collected.
            If Not Me.m_eiidTarget Is Nothing Then
                Me.m_eiidTarget.MarkAsNonGarbage(idGarbageCollectionCycle)
            End If
            MyBase.MarkNonGarbage(idGarbageCollectionCycle)
        End Sub

        ''' <summary>
        ''' Normalises an empty reference to Nothing, then loads a non-empty target. The result is
        ''' the load result, or OK when cleared. The label text is not refreshed here; callers run
        ''' ReviewText afterwards.
        ''' </summary>
        Friend Function SetTargetEiid_try(ByVal eiid As CEIID) As ETryOpenResult
            Dim e As ETryOpenResult = ETryOpenResult.OK

            If Not bIsNothingOrEmpty(eiid) Then
                Me.m_eiidTarget = eiid
            Else
                Me.m_eiidTarget = Nothing
            End If

            If Not bIsNothingOrEmpty(Me.m_eiidTarget) Then
                e = Me.m_eiidTarget.EnsureLoaded_try(Storage.ECacheOlderSiblngs.No, Nothing, Nothing)
            End If

            Return e
        End Function

        Public ReadOnly Property p_bShowRefAsLink() As Boolean
            Get
                ' m_FormatAsLink starts as Yes and is handed to BrakeDownRefFormatString together
                ' with the parsed format.
                Return Me.m_FormatAsLink = EFormatAsLink.Yes
            End Get
        End Property

        ''' <summary> Display text in control based on current state of my targetfield </summary>
        Protected Sub ReviewText()

            Dim sNewText As String = "Empty"
            If Not Me.m_eiidTarget Is Nothing Then
                If Not m_eiidTarget.p_bIsLoaded Then
                    sNewText = "Error"
                Else

                    If Not Me.m_eiidTarget.p_bIsOccupied Then
                        sNewText = Me.m_eiidTarget.p_sBareReference & "(Deleted)"
                    ElseIf Me.p_bShowRefAsLink Then
                        ' Builds the tree address of the target alone, with no sub-field or root,
                        ' to use as the argument of an "open" link.
                        Dim sTargetAddress As String = EiidTargetAndSubFieldDefAndEiidRootToTreeAddress(m_eiidTarget, Nothing, Nothing)
                        ' The text is wrapped as |link|reference|. Clicks on the link come back
                        ' through c_labelRef_Event_Link.
                        sNewText = "|" & CommandAndArgIntoLink("open", sTargetAddress) & "|" & Me.m_eiidTarget.p_sReference & "|"
                    Else
                        sNewText = Me.m_eiidTarget.p_sReference
                    End If
                End If

            End If
            Me.c_labelRef.Text = sNewText
        End Sub

        Public Overrides Sub Test_Validate(ByVal ua As calc.CUpdateArgs)
            If Not Me.m_eiidTarget Is Nothing Then
                ' Test check: a shown target must still be occupied, and a known reference type
                ' must be valid.
                gAssert(Me.m_eiidTarget.p_bIsOccupied, "")
            End If
            If Not Me.p_etReftype Is Nothing Then
                gAssert(Me.p_etReftype.p_bIsVallid(), "")
            End If
        End Sub

        Private Sub c_labelRef_Event_Link(ByVal sender As Object, ByVal e As CEventArgs_Link) Handles c_labelRef.Event_Link
            ' Link clicks are handed to the store's link handling rather than handled here.
            Me.OnMyLink(e)
        End Sub
        Protected Sub OnMyLink(ByVal e As CEventArgs_Link)
            m_store.OnLink(e)
        End Sub

        ''' <summary>
        ''' Starts True, so the first transition to False raises EditFinished.
        ''' </summary>
        Dim m_bEditInProgress As Boolean = True
        Private m_FormatAsLink As EFormatAsLink = EFormatAsLink.Yes
        ''' <summary> Test if edit is still in progress -- handles transisiton to FALSE bye raising EditFinished event, just like kill focus </summary>
        Public Property p_bEditInProgress() As Boolean
            Get
                Return Me.m_bEditInProgress
            End Get
            Set(ByVal Value As Boolean)
                Dim bOldValue As Boolean = Me.m_bEditInProgress
                Me.m_bEditInProgress = Value
                ' Raises EditFinished only on a True-to-False change. Repeated False assignments
                ' stay silent, so callers may set it freely.
                If Value = False And Value <> bOldValue Then OnEditFinished(New CEventArgs_EditFinished(EFinality.Final, Nothing))
            End Set
        End Property

        Friend Overrides Function p_bIsVallid() As Boolean
            Dim bIsVallid As Boolean = True

            ' A missing or empty target counts as valid. A present target is valid only if loaded.
            If Not bIsNothingOrEmpty(m_eiidTarget) Then
                'Can not use EiidIsValid here as it will init field and set dirty flag
                bIsVallid = m_eiidTarget.p_bIsLoaded
            End If

            ' The base is consulted only when the target check has passed.
            If bIsVallid Then bIsVallid = MyBase.p_bIsVallid()

            Return bIsVallid
        End Function


        Public Overrides Function Update_try(ByVal ua As calc.CUpdateArgs) As ETryOpenResult
            Dim result As ETryOpenResult = ETryOpenResult.OK

            ' An invalid control skips the text refresh and the base update, and reports Invallid.
            If Not p_bIsVallid() Then result = ETryOpenResult.Invallid

            If result = ETryOpenResult.OK Then

                If result = ETryOpenResult.OK Then
                    ' The text is refreshed before the base update runs.
                    ReviewText()
                    result = MyBase.Update_try(ua)
                End If

            End If
            Return result
        End Function

        Friend Overridable Sub Cmd_Browse_Validator()
            ' A modal browse dialog limited to p_etReftype, named after this control.
            Dim dlg As New WGenericDlg_Browse(m_store, p_etReftype, Me.p_sWinName & ".ElBrowse", Nothing)
            dlg.AddHelpLink(k_linkdescHelpLink_AgrRef_Intro)
            ' Set before ShowDialog so that losing focus to the dialog does not end the edit.
            ' Cleared once the dialog returns.
            m_bBrowseInProgress = True
            dlg.ShowDialog(Me.FindForm())
            ' Only an OK result changes the reference. A cancel leaves the target as it was.
            If dlg.p_Result = EGenericDlgResult.OK Then
                Me.Event_SelectedRefChanged_val(dlg.p_eiidSelected)
            End If
            m_bBrowseInProgress = False
            dlg.Dispose()
        End Sub

        ''' <summary>
        ''' Runs a command only if this control has or can take focus. Id 0 browses, id 1 clears,
        ''' and other ids do nothing. In every focused case the edit is then marked finished, which
        ''' raises EditFinished once.
        ''' </summary>
        Public Sub DoCommand_Val(ByVal sID As String, ByVal CmdId As Integer, ByVal context As Object) Implements ICmdHandler.DoCommand_Val
            Dim bFocused As Boolean = IsFocused(Me)
            If Not bFocused Then bFocused = FocusOn(Me)
            If bFocused Then
                Select Case CmdId
                    Case 0 : Me.Cmd_Browse_Validator()
                    Case 1 : Me.Cmd_Clear()
                    Case Else
                End Select
                Me.p_bEditInProgress = False
            End If
        End Sub

        Public ReadOnly Property p_AllowEmpty() As EAllowEmpty
            Get
                If Not Me.p_etReftype Is Nothing Then
                    ' A reference type tagged "Enumeration" forbids the empty choice. Everything
                    ' else, including an unknown type, allows it.
                    If Me.p_etReftype.IsTag("Enumeration") Then Return EAllowEmpty.No
                    Return EAllowEmpty.Yes
                Else
                    Return EAllowEmpty.Yes
                End If
            End Get
        End Property

        Private Sub c_btnCmdMenu_Evant_Clicked(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_btnCmdMenu.Evant_Clicked
            ' Without focus, only the command enabling is refreshed and no drop-down opens.
            If FocusOn(Me) Then
                Me.ReviewCmdEnabling()
                ' Any earlier drop-down is discarded, so each click builds a fresh list from the
                ' current state.
                Me.EnsureDropDownCleared()
                TearDown_ControlTree(Me.m_DropDown)

                Me.m_DropDown = New WDropDown
                If Not m_MenuListSpec Is Nothing Then
                    ' The spec fills the drop-down for the host element. The control is named only
                    ' when the fill succeeds; otherwise it is dropped and nothing is shown.
                    If m_MenuListSpec.MakeSourceDropDown_val(m_store, m_env, Me.p_eiidHost, Me.m_DropDown, Me.p_AllowEmpty) = EOpenResult.OK Then
                        Me.m_DropDown.SetWinName(DirectCast(Me, CMargined).p_sWinName & ".dropdown")
                    Else
                        'Make sure we have a m_dlgMenu.... This should not happen , but does occur if acces to script methods is not premitted
                        m_DropDown = Nothing
                    End If

                Else
                    ' With no spec, the drop-down shows the command manager's visible items
                    ' instead.
                    m_CmdManger.AddVisibleItemsToDropDownControl(Me.m_DropDown)
                    Me.m_DropDown.SetWinName(DirectCast(Me, CMargined).p_sWinName & ".dropdown")
                End If
                'Make sure we have a m_dlgMenu.... This should not happen , but does occur if acces to script methods is not premitted
                If Not Me.m_DropDown Is Nothing Then
                    ' Set before showing so that focus moving into the drop-down does not finish
                    ' the edit. m_DropDown_Event_NoLongerVisible clears it.
                    Me.m_bBrowseInProgress = True
                    ' Opens at the screen position of the button.
                    Me.m_DropDown.ShowSelf(Me.PointToScreen(Me.c_btnCmdMenu.Location), 100)
                End If

            Else
                'Here to update menu status to reflect if we are not in focus.
                Me.ReviewCmdEnabling()
            End If
        End Sub

        Protected Overrides Sub OnResize(ByVal e As System.EventArgs)
            MyBase.OnResize(e)
            Dim rectClient As Rectangle = Me.DisplayRectangle

            ' The button sits 3 pixels in from the right and is centred vertically. For a client
            ' height of 19 and a button height of 10, the top offset is CInt(4.5), which is 4
            ' under banker's rounding.
            Me.c_btnCmdMenu.Left = rectClient.Right - (Me.c_btnCmdMenu.Width + 3)
            c_btnCmdMenu.Top = rectClient.Top + CInt((rectClient.Height - c_btnCmdMenu.Height) / 2)
            c_labelRef.Left = rectClient.Left
            c_labelRef.Top = rectClient.Top + CInt((rectClient.Height - c_labelRef.Height) / 2)
            ' The label spans from the left edge to 2 pixels short of the button. For a client
            ' width of 200 at left 0, the button left is 200 - 13 = 187, so the label width is
            ' 185.
            c_labelRef.Width = c_btnCmdMenu.Left - rectClient.Left - 2
            c_labelRef.Height = c_labelRef.p_iPreferredHeight
        End Sub


        Protected Overrides Sub OnLostFocus(ByVal e As EventArgs)
            ' A focus loss while browsing or while the drop-down is open does not finish the edit.
            If m_bBrowseInProgress = False Then p_bEditInProgress = False
            MyBase.OnLostFocus(e)
        End Sub
        Public ReadOnly Property p_bIsResizable() As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Does nothing when no drop-down exists, so it can be called at teardown, on hide and
        ''' before each rebuild.
        ''' </summary>
        Private Sub EnsureDropDownCleared()
            If Not Me.m_DropDown Is Nothing Then
                TearDown_ControlTree(Me.m_DropDown)
                Me.m_DropDown.ClearWinName()
                Me.m_DropDown = Nothing
            End If
        End Sub
        ''' <summary> Event handler for during-mouse-drap enumeration or ref selection of selected item </summary>
        Private Sub m_DropDown_Event_ItemClicked(ByVal sender As Object, ByVal e As CEventArgs_SelectedItem) Handles m_DropDown.Event_ItemClicked

            If IsType(e.m_SelectedItem, GetType(CRefDropDownItem)) Then
                Dim refmenu As CRefDropDownItem = DirectCast(e.m_SelectedItem, CRefDropDownItem)
                ' An exact type comparison, so an object of a CEIID subclass selects nothing.
                If refmenu.m_obj.GetType Is GetType(CEIID) Then
                    Me.Event_SelectedRefChanged_val(DirectCast(refmenu.m_obj, CEIID))
                End If
            ElseIf IsType(e.m_SelectedItem, GetType(CCmd)) Or e.m_SelectedItem.GetType.IsSubclassOf(GetType(CCmd)) Then
                ' Matches CCmd itself or any subclass, and the command is executed with
                ' ERecordAct.No.
                DirectCast(e.m_SelectedItem, CCmd).Execute(ERecordAct.No)
            Else
                Event_SelectedRefChanged_val(Me.p_db.m_eiidEmpty)
            End If
            If Not Me.m_DropDown Is Nothing Then Me.m_DropDown.Close()
            ' Raised directly, not through p_bEditInProgress, so it fires even if the edit was
            ' already marked finished.
            OnEditFinished(New CEventArgs_EditFinished(EFinality.Final, Nothing))
        End Sub

        ''' <summary>
        ''' When entered, command 0 (browse) is enabled only in read-write mode. Command 1 (clear)
        ''' also needs a non-empty target. When not entered, command 0 is hidden and command 1
        ''' disabled.
        ''' </summary>
        Private Sub ReviewCmdEnabling()
            If Not Me.m_CmdManger Is Nothing Then
                If Me.p_bIsEntered Then
                    Dim bValueIsNonEmpty As Boolean = False
                    If Not Me.m_eiidTarget Is Nothing Then
                        bValueIsNonEmpty = Not Me.m_eiidTarget.p_bEmpty
                    End If

                    Dim bIsntReadOnly As Boolean = (Me.m_AccessMode = EAccessMode.AccessReadWrite)
                    Me.m_CmdManger.SetCmdEnableState(0, bIsntReadOnly)
                    Me.m_CmdManger.SetCmdEnableState(1, bValueIsNonEmpty And bIsntReadOnly)
                Else
                    Me.m_CmdManger.SetCmdMenuItemVisibility(0, False)
                    Me.m_CmdManger.SetCmdEnableState(1, False)
                End If


            End If

        End Sub

        Protected Overrides Sub OnEnter(ByVal e As System.EventArgs)
            ' Takes the shared command manager for this control type and enables it for this
            ' instance before the base handles the enter. Enabling is then reviewed against the
            ' new state.
            Me.m_bActive = True
            Me.m_CmdManger = g_cmControlAgrRef
            Me.m_CmdManger.Enable(Me)
            MyBase.OnEnter(e)
            ReviewCmdEnabling()
            Me.c_labelRef.Font = New Font(Me.c_labelRef.Font, System.Drawing.FontStyle.Regular)
        End Sub

        Protected Overrides Sub OnLeave(ByVal e As System.EventArgs)
            ' Releases the shared manager and forgets it, so later ReviewCmdEnabling calls do
            ' nothing until the next enter.
            m_CmdManger.Dissable(Me)
            Me.m_CmdManger = Nothing
            m_bActive = False
            Me.c_labelRef.Font = New Font(Me.c_labelRef.Font, System.Drawing.FontStyle.Regular)
            MyBase.OnLeave(e)
        End Sub

        Protected Overrides Function IsInputKey(ByVal keyData As System.Windows.Forms.Keys) As Boolean
            Select Case keyData
                ' Marking these keys as input lets them reach this control's key handling,
                ' including ProcessCmdKey navigation, instead of being treated as form navigation.
                Case Keys.Up, Keys.Down, Keys.Tab, Keys.Enter, Keys.Return, Keys.Escape
                    Return True
                Case Else
            End Select
            Return MyBase.IsInputKey(keyData)
        End Function


        ' including for During-Macro Recording
        Friend Overrides Function DoAct(ByVal idAct As String, ByVal arg As CActArg, ByRef bufferAck As Byte()) As String
            Dim s As String = ""
            Select Case idAct
                ' A recorded "Navigate" act is replayed through Act_Navigate. Every other act goes
                ' to the base.
                Case "Navigate"
                    With DirectCast(arg, CActArg_Navigate)
                        Me.Act_Navigate(New CEventArgs_Navigate(.m_Nav, .m_NavSource))
                    End With
                Case Else
                    s = MyBase.DoAct(idAct, arg, bufferAck)
            End Select
            Return s
        End Function
        Private Sub Act_Navigate(ByVal e As CEventArgs_Navigate)
            ' Records the navigation with the macro manager under this control's name, then
            ' performs it. Both keyboard navigation and replay pass through here.
            Macro.g_MacroManager.AddActorAct(DirectCast(Me, CMargined).p_sWinName, "Navigate", New CActArg_Navigate(e))
            OnNavigate(e)
        End Sub

        Protected Overrides Sub OnMouseWheel(ByVal e As System.Windows.Forms.MouseEventArgs)
            ' Wheel navigation calls OnNavigate directly, so unlike keyboard navigation it is not
            ' recorded as an act.
            Dim nav As Navigation = Navigation.FromMouseWheelDelta(e.Delta)
            If nav.m_NavType <> ENavType.None Then Me.OnNavigate(New CEventArgs_Navigate(nav))
            MyBase.OnMouseWheel(e)
        End Sub

        Protected Overrides Function ProcessCmdKey(ByRef msg As System.Windows.Forms.Message, ByVal keyData As System.Windows.Forms.Keys) As Boolean
            ' The base gets first refusal. Only keys that map to a navigation are handled here,
            ' with recording done through Act_Navigate.
            If MyBase.ProcessCmdKey(msg, keyData) Then Return True
            Dim nav As Navigation = Navigation.Make(keyData)
            If nav.m_NavType <> ENavType.None Then
                Return StandardCmdKeyNavigation(nav, AddressOf Me.Act_Navigate)
            End If
        End Function


        Private Sub c_labelRef_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles c_labelRef.MouseDown
            ' A click on the label takes focus and refreshes command enabling, since the label
            ' rather than the container receives the mouse.
            FocusOn(Me)
            Me.ReviewCmdEnabling()
        End Sub

        Private Sub m_DropDown_Event_NoLongerVisible(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_DropDown.Event_NoLongerVisible
            ' During macro playback the browse flag stays set when the drop-down hides. Outside
            ' playback it is cleared.
            If g_MacroManager.p_mode <> CMacroManager.EMode.Playback Then
                Me.m_bBrowseInProgress = False
            End If
            EnsureDropDownCleared()
        End Sub

    End Class


    ' Shows a Target Field
    Friend MustInherit Class CEditControl_Bindable_DropDownRef_Bound
        Inherits CEditControl_Bindable_DropDownRef
        Private m_fidTarget As Integer


        ''' <summary>
        ''' context must be a CEIID. It is written to the host field through a store transaction.
        ''' </summary>
        Public Sub ListedRef_ActionHandler(ByVal context As Object)
            m_store.ChangeFieldViaTransaction_val(p_eiidHost, PropDefToFieldDef(p_fdTarget), DirectCast(context, CEIID))
        End Sub
        ''' <summary>
        ''' Writes Nothing to the host field through a transaction. The control's own target follows
        ''' when the field change is picked up.
        ''' </summary>
        Friend Overrides Sub Cmd_Clear()
            m_store.ChangeFieldViaTransaction_val(Me.p_eiidHost, PropDefToFieldDef(p_fdTarget), Nothing)
        End Sub
        Friend Overloads Function SetTargetEiid_try() As ETryOpenResult

            ' Reloads the target from the bound field's current reference.
            Dim eiidTarget As CEIID = p_fTarget.p_eiidRef
            Return SetTargetEiid_try(eiidTarget)
        End Function
        ''' <summary> Overrides according to bound field -- note thatt we force the field prop dev each time, if we take this call, we would be running no mater what the source, so assume that we are graranteed told when fdtarget has been altered</summary>
        Friend Overrides ReadOnly Property p_etReftype() As CElementType
            Get
                ' Read from the field definition on every call, so a changed field definition
                ' takes effect at once.
                Return PropDefToFieldDef(p_fdTarget).p_etRefType
            End Get
        End Property
        ''' <summary> Change field for bound agraity reference, if  m_fdTartget is set and set to a different value than the control</summary>
        Public Overrides Function Event_SelectedRefChanged_val(ByVal eiidRef As CEIID) As EOpenResult
            ' A bound control never stores the choice directly; it changes the host field instead.
            Return EnsureBoundFieldValueSetToRef_val(eiidRef)
        End Function

        ''' <summary> Change field for bound agraity reference, if  m_fdTartget is set and set to a different value than the control</summary>
        Private Function EnsureBoundFieldValueSetToRef_val(ByVal eiidRef As CEIID) As EOpenResult
            Dim result As EOpenResult = EOpenResult.OK
            ' Change only if We are bound to a field,and this is a change
            If Not Me.p_fTarget Is Nothing Then
                ' A reference comparison: the same object is skipped, while a different object for
                ' the same element is still written.
                If Me.p_fTarget.p_eiidRef IsNot eiidRef Then
                    result = m_store.ChangeFieldViaTransaction_val(Me.p_eiidHost, PropDefToFieldDef(p_fdTarget), eiidRef)
                End If
            End If
            Return result
        End Function

        ''' <summary>
        ''' Called after the host field is set. The target is reloaded and the text refreshed, even
        ''' if loading failed, and the load result is returned.
        ''' </summary>
        Friend Function Event_HostFieldHasBeenSet_try(ByVal ua As calc.CUpdateArgs) As ETryOpenResult
            Dim result As ETryOpenResult = ETryOpenResult.OK
            result = SetTargetEiid_try()
            ReviewText()
            Return result
        End Function
        Public Overrides ReadOnly Property p_sTypeName() As String
            Get
                Return "agrref"
            End Get
        End Property

        Public Sub New(ByVal store As CStore, ByVal env As calc.IEnv, ByVal fd As CFieldDef, ByVal bs As BorderStyle, ByVal AccessMode As EAccessMode, ByVal sTypedFormat As String)
            MyBase.New(store, env, bs, AccessMode, sTypedFormat)
            ' The field must hold a reference, because its field definition supplies the reference
            ' type and format.
            gAssert(fd.p_dt = calc.EDataType.AggReference, "")
            ' The field definition's format replaces the sTypedFormat argument that the base
            ' constructor has already applied.
            Me.p_sTypedFormat = fd.p_sTypedFormat
            SetTypedFormatFromBoundFieldDef(fd)
            Me.p_iFixedHeight = Me.Font.Height + 6
            Me.SetPreferredHeight(Me.Font.Height + 6)
        End Sub

        Public Overrides Function Update_try(ByVal ua As calc.CUpdateArgs) As ETryOpenResult
            Dim result As ETryOpenResult = ETryOpenResult.OK

            ' Get Host form field value of target is not set, or if it is dirty
            If Not p_bIsVallid() Then result = ETryOpenResult.Invallid

            If result = ETryOpenResult.OK Then
                ' The target is re-read only when the field's reference object differs from the
                ' one shown. The base then refreshes the text.
                If Not Me.p_fTarget.p_eiidRef Is Me.m_eiidTarget Then result = SetTargetEiid_try()
                If result = ETryOpenResult.OK Then
                    result = MyBase.Update_try(ua)
                End If
            End If

            Return result
        End Function
        ''' <summary> updates typed format and cmd-menue spec must be called, in addition to basic updates </summary>
        Friend Overrides Function UpdateDesign_try(ByVal ua As calc.CUpdateArgs, ByRef Changed As EChanged) As ETryOpenResult
            Dim e As ETryOpenResult = ETryOpenResult.OK

            ' The format is re-read from the field definition on every design update, so a changed
            ' format rebuilds the menu spec. Without a field definition the spec is kept.
            SetTypedFormatFromBoundFieldDef(Me.p_fdTarget)
            If e = ETryOpenResult.OK Then
                e = MyBase.UpdateDesign_try(ua, Changed)
            End If
            Return e
        End Function

        Private Sub SetTypedFormatFromBoundFieldDef(ByVal pd As calc.IPropDef)
            If Not pd Is Nothing Then
                SetupMenuListSpecFromTypedFormat(pd.p_sTypedFormat)
            End If
        End Sub

        Public ReadOnly Property p_fidTarget() As Integer
            Get
                Return Me.m_fidTarget
            End Get
        End Property

        ''Return my field target -- nothing, if I have no host, or if my feidl id is not set
        Protected ReadOnly Property p_fdTarget() As calc.IPropDef
            Get
                ' The host field's parent property definition, or Nothing when there is no host
                ' field.
                If Me.m_fieldHost IsNot Nothing Then Return Me.m_fieldHost.p_pdParent
                Return Nothing
            End Get
        End Property
        ''Return my field target -- nothing, if I have no host, or if my feidl id is not set
        Protected ReadOnly Property p_ifTarget() As IField  ' have to use this, as we call set ancestor at this level
            Get
                Return Me.m_fieldHost
            End Get
        End Property
        Public Overrides ReadOnly Property p_eiidHost() As CEIID
            Get
                ' The element that owns the host field. This needs a host field to be present.
                Return m_fieldHost.p_eiidParent
            End Get
        End Property

        'Return my field target -- nothing, if I have no host, or if my feidl id is not set
        Private ReadOnly Property p_fTarget() As CField
            Get
                ' The host field as a CField, used to read and compare its current reference.
                Return IFieldToField(Me.p_ifTarget)
            End Get
        End Property

    End Class

    ''' <summary>
    ''' An unbound variant. The reference is kept only in m_eiidTarget and is exchanged through
    ''' p_Value and SetValue. The host is a context element supplied through SetContext_Ready, and
    ''' the reference type comes from an element type id.
    ''' </summary>
    Friend Class CEditControl_Bindable_DropDownRef_Input : Inherits CEditControl_Bindable_DropDownRef : Implements IBindableContext
        Implements IMyControl

        Public Overrides Sub ClearHost()
            ' Drops the context before the base drops the target.
            m_eiidContext = Nothing ' Note this may point into out of date database, and out of date currentset
            MyBase.ClearHost()
        End Sub
        Public Overrides Property p_font() As System.Drawing.Font
            Get
                Return MyBase.Font
            End Get
            Set(ByVal Value As System.Drawing.Font)
                MyBase.Font = Value
            End Set
        End Property
        Public Overrides ReadOnly Property p_sTypeName() As String
            Get
                Return "agrref_in"
            End Get
        End Property
        ' Has its own menu spec -- pick up in parent
        Public Sub New(ByVal store As CStore, ByVal env As calc.IEnv, ByVal bs As BorderStyle, _
                       ByVal sTypedFormat As String, ByVal etContext As CElementType, ByVal uidetIntendedRef As Long)
            ' Always read-write, so browse is enabled whenever the control is entered.
            MyBase.New(store, env, bs, EAccessMode.AccessReadWrite, sTypedFormat)
            Me.m_etContext = etContext
            Me.m_uidetIntendedRef = uidetIntendedRef
            SetupMenuListSpecFromTypedFormat(sTypedFormat)
        End Sub
        Friend Overrides Sub Cmd_Clear()
            ' Clears the local target only. The label changes at the next ReviewText, which runs
            ' in Update_try.
            SetTargetEiid_try(Nothing)
        End Sub
        Friend Overrides ReadOnly Property p_etReftype() As CElementType
            Get
                ' The type is looked up by m_uidetIntendedRef in the store's data dictionary.
                ' Without a dictionary it is Nothing, and the browse dialog and validation get no
                ' type.
                If Not Me.m_store.p_dd Is Nothing Then
                    Return Me.m_store.p_dd.GetElementType(Me.m_uidetIntendedRef)
                End If
                Return Nothing
            End Get
        End Property

        Public Overrides Function Update_try(ByVal ua As calc.CUpdateArgs) As ETryOpenResult
            Dim result As ETryOpenResult = ETryOpenResult.OK

            ' The same path as the base: an invalid control reports Invallid, and otherwise the
            ' base refreshes the text.
            If Not p_bIsVallid() Then result = ETryOpenResult.Invallid

            If result = ETryOpenResult.OK Then

                If result = ETryOpenResult.OK Then
                    result = MyBase.Update_try(ua)
                End If
            End If

            Return result
        End Function

        Public Overrides Function Event_SelectedRefChanged_val(ByVal eiidRef As CEIID) As EOpenResult
            ' Unlike the bound variant, the choice is stored locally and the label is refreshed
            ' immediately; no store transaction is made.
            SetTargetEiid_try(eiidRef)
            ReviewText()
        End Function


        ''' <summary>
        ''' Set by SetContext_Ready and returned as p_eiidHost for building drop-down sources.
        ''' </summary>
        Private m_eiidContext As CEIID
        Private m_etContext As CElementType = Nothing
        ''' <summary>
        ''' Element type id resolved by p_etReftype; 0 until the constructor assigns it.
        ''' </summary>
        Private m_uidetIntendedRef As Long = 0
        Public Overrides ReadOnly Property p_eiidHost() As CEIID
            Get
                Return m_eiidContext
            End Get
        End Property
        Public Sub SetContext_Ready(ByVal eiid As CEIID) Implements IBindableContext.SetContext_Ready
            ' Stores the context element. It takes effect the next time the drop-down is built.
            Me.m_eiidContext = eiid
        End Sub

        Public Function UpdateDesign_try(ByVal ua As calc.CUpdateArgs, ByRef Changed As EChanged) As ETryOpenResult Implements IMyControl.UpdateDesign_try
            ' Exposes the base design update through IMyControl unchanged.
            Return MyBase.UpdateDesign_try(ua, Changed)
        End Function

        ''' <summary> returns my mechanical value in machine independent form </summary>
        Public ReadOnly Property p_Value() As Object Implements IMyControl.p_Value
            Get
                ' The current target, or Nothing when cleared or empty.
                Return Me.m_eiidTarget
            End Get
        End Property

        ''' <summary>Set my mechanical value.  -- null ok</summary>
        Public Sub SetValue(ByVal value As Object) Implements IValued.SetValue
            ' Only CEIID values are applied, and they go through SetTargetEiid_try so an empty
            ' reference becomes Nothing. Other values leave the target unchanged.
            If IsType(value, GetType(CEIID)) Then
                Me.SetTargetEiid_try(DirectCast(value, CEIID))
            End If
        End Sub

    End Class


End Namespace
