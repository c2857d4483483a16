' Binds the view tab strip to one context element and drives a freeze/unfreeze button and a
' padlock picture from that element's commit flags. It also shows a front-and-center help panel
' when there are no tabs. SetRootReady stores a pending element definition and clears the bound
' element. The next Update_try then calls Bind_Try, which resolves or creates the element and
' passes it to every tab through SetRoot_try. GetCommissionButtonState works out one lock state
' and one allowed action, and that single result sets the button text and visibility, the padlock
' image, the click action and the test check state. Update_try, tab additions and edit-mode
' changes each end by choosing the help panel again.
Option Strict On
Option Explicit On


Imports TestScript

Imports IXTETO.calc
Imports IXTETO.Reports
Imports IXTETO.Element
Imports IXTETO.UI_Page
Imports IXTETO.UI_General
Imports IXTETO.UI_Help
Imports IXTETO.GenericUI
Imports IXTETO.UI_Clause
Imports IXTETO.general
Namespace UI_Tabbed
    Friend Class WTabs_Updatable_Bound_General
        Inherits WTabs_Updatable_Bound

        Enum EFCH_Views
            None
            AddView
            GotoEditMode
        End Enum
        ''' <summary>
        ''' Holds the panel last requested through SetFrontAndCenterHelp. It starts at None.
        ''' </summary>
        Private m_FCH As EFCH_Views

        Public Sub New(ByVal store As Store.CStore, ByVal env As IEnv, ByVal EditMode As EEditMode)
            MyBase.New(store, env)
            AddViewButton()
            SetEditMode(EditMode, EReformatNow.Yes)
        End Sub

        Public Sub SetFrontAndCenterHelp(ByVal FCH As EFCH_Views)
            If m_FCH <> FCH Then 'Within the if statement so as to only set the help when the state changes
                Select Case FCH
                    Case EFCH_Views.None
                        If Not m_store.p_bTutorialMode Then
                            SetFrontAndCenter(Nothing)
                        End If
                    Case EFCH_Views.AddView
                        If Not m_store.p_bTutorialMode Then
                            SetFrontAndCenter(New WContextHlpPnl_Views_AddView)
                        End If
                    Case EFCH_Views.GotoEditMode
                        If Not m_store.p_bTutorialMode Then
                            SetFrontAndCenter(New WContextHlpPnl_Views_GotoEditMode)
                        End If
                End Select
                ' This is recorded even when tutorial mode skipped the panel, so a later call with
                ' the same value does nothing.
                m_FCH = FCH
            End If
        End Sub

        Friend Overrides Sub Event_TabAdded(t As IXTETO.UI_Tabbed.WTab)
            MyBase.Event_TabAdded(t)
            ReviewFrontAndCenterHelp()
        End Sub

        Public Overrides Sub SetEditMode(ByVal EditMode As EEditMode, ByVal ReformatNow As EReformatNow)
            MyBase.SetEditMode(EditMode, ReformatNow)
            ReviewFrontAndCenterHelp()
        End Sub


        ''' <summary>
        ''' Help is shown only when there are no tabs. In view edit mode it points to adding a view,
        ''' otherwise to entering edit mode. Once any tab exists, None clears the panel.
        ''' </summary>
        Public Sub ReviewFrontAndCenterHelp()
            Dim fch As EFCH_Views = EFCH_Views.None
            If p_zTabs.Count = 0 Then
                If Me.m_ViewEditMode = EViewEditMode.Yes Then
                    fch = EFCH_Views.AddView
                Else
                    fch = EFCH_Views.GotoEditMode
                End If
            End If
            SetFrontAndCenterHelp(fch)
        End Sub


        Public Overrides Function GetHelpButton() As CHelpBtn
            GetHelpButton = New CHelpBtn(m_store, k_linkdescMainButtons_ContextTag)
        End Function

        Public ReadOnly Property p_bIsCommitable() As Boolean
            Get
                ' True when either freezing or unfreezing is allowed.
                Return Not GetCommissionButtonState.m_AllowedAction = EAllowedAction.None
            End Get
        End Property

        Private WithEvents c_btnCommit As CTriButton
        Private c_pbCommit As CPic
        ''' <summary>
        ''' Both controls are expected together, because only c_btnCommit is tested for Nothing
        ''' before c_pbCommit is used.
        ''' </summary>
        Public Sub SetButtons(ByVal btnCommit As CTriButton, ByVal pbCommit As CPic)
            Me.c_btnCommit = btnCommit
            Me.c_pbCommit = pbCommit
        End Sub

        ''' <summary>
        ''' Test check state: the lock state adds Frozen or HalfFrozen, and the allowed action adds
        ''' Btnfreeze or BtnUnfreeze. None adds nothing to either part.
        ''' </summary>
        Public Function DoMakeChckeState() As CCheckState
            DoMakeChckeState = New CCheckState("WTAbs_Updatable_Bound_General", Nothing)
            Dim cs As SCommitState = GetCommissionButtonState()
            Select Case cs.m_LockState
                Case ELockState.Full : DoMakeChckeState.AddSubState("Frozen", 0)
                Case ELockState.Half : DoMakeChckeState.AddSubState("HalfFrozen", 0)
            End Select
            Select Case cs.m_AllowedAction
                Case EAllowedAction.Commit : DoMakeChckeState.AddSubState("Btnfreeze", 0)
                Case EAllowedAction.Uncommit : DoMakeChckeState.AddSubState("BtnUnfreeze", 0)
            End Select
        End Function

        Friend Sub Event_CommitClicked()
            ' The state is worked out again at click time, so the action matches the element's
            ' current flags.
            Select Case GetCommissionButtonState.m_AllowedAction
                Case EAllowedAction.Commit : Cmd_Commit()
                Case EAllowedAction.Uncommit : Cmd_UnCommit()
            End Select
        End Sub

        Public Sub Cmd_Commit()
            ' The single context element is wrapped in a collection for the commit command.
            If Not IsEiidEmptyOrNothing(m_eiidContext) Then
                Dim ceiid As New Collection
                ceiid.Add(m_eiidContext)
                CElement.DoCmd_CommitEiids_val(m_store, ceiid)
            End If
        End Sub

        Public Sub Cmd_UnCommit()
            If Not IsEiidEmptyOrNothing(m_eiidContext) Then 'If there's no context eiid, then thers nothing to uncommit.
                Dim ceiid As New Collection
                ceiid.Add(m_eiidContext)
                CElement.DoCmd_UncommitEiids_val(m_store, ceiid)
            End If
        End Sub

        Public Sub EnsureCommissionButtonVisibility()
            SetCommissionButtonVisibility(GetCommissionButtonState)
        End Sub

        ''' <summary>
        ''' The lock state is set only for a commission root. AnyCommitted together with
        ''' FieldsCommitted gives Full, AnyCommitted alone gives Half, and neither gives None.
        ''' </summary>
        Friend Function GetCommissionButtonState() As SCommitState
            Dim sCommitState As New SCommitState(ELockState.None, EAllowedAction.None)
            If Not m_eiidContext Is Nothing AndAlso Not m_eiidContext.p_e Is Nothing Then
                'Get states locking (padlock indication):
                If m_eiidContext.p_e.p_bIsCommissionRoot() Then
                    If m_eiidContext.p_e(EElementFlags.AnyCommitted) Then
                        If m_eiidContext.p_e(EElementFlags.FieldsCommitted) Then
                            sCommitState.m_LockState = ELockState.Full
                        Else
                            sCommitState.m_LockState = ELockState.Half
                        End If
                    Else
                        sCommitState.m_LockState = ELockState.None
                    End If
                End If

                'Get whether (and how) button is enabled:
                Dim bActionIsAbleCmd As Boolean = False
                Dim bActionIsAbleUncmd As Boolean = False
                GetCommitCmdStates(m_eiidContext, bActionIsAbleCmd, bActionIsAbleUncmd)
                ' Commit takes priority over uncommit. If commit is possible but the element is
                ' not a valid commit root, the action stays None even when uncommit is possible.
                If bActionIsAbleCmd Then
                    If m_eiidContext.p_e.p_bVallidCommitRoot() Then
                        sCommitState.m_AllowedAction = EAllowedAction.Commit
                    End If
                ElseIf bActionIsAbleUncmd Then
                    If m_eiidContext.p_e.p_bVallidUncommitRoot() Then
                        sCommitState.m_AllowedAction = EAllowedAction.Uncommit
                    End If
                End If
            End If
            Return sCommitState
        End Function
        ''' <summary>
        ''' The button shows when an action is allowed. The padlock shows when the element is locked
        ''' or an action is allowed. For example, a Half lock with no action hides the button and
        ''' shows the half padlock.
        ''' </summary>
        Public Sub SetCommissionButtonVisibility(ByVal cs As SCommitState)
            If Not c_btnCommit Is Nothing Then
                c_btnCommit.Visible = Not (cs.m_AllowedAction = EAllowedAction.None)
                c_pbCommit.Visible = Not (cs.m_LockState = ELockState.None) Or Not (cs.m_AllowedAction = EAllowedAction.None)
                Select Case cs.m_AllowedAction
                    Case EAllowedAction.None ' do nothing
                    Case EAllowedAction.Commit : c_btnCommit.p_bDim = False : c_btnCommit.Text = "Freeze"
                    Case EAllowedAction.Uncommit : c_btnCommit.Text = "Unfreeze" : c_btnCommit.p_bDim = True
                End Select
                c_btnCommit.Refresh()
                Select Case cs.m_LockState
                    Case ELockState.None : c_pbCommit.p_image = Nothing
                    Case ELockState.Half : c_pbCommit.p_image = My.Resources.Resources.Padlock_Half
                    Case ELockState.Full : c_pbCommit.p_image = My.Resources.Resources.Padlock
                End Select
                c_pbCommit.Refresh()
            End If
        End Sub
        Friend Overrides Sub Reformat()
            ' View edit mode is the View bit of m_EditMode. In that mode the help button becomes
            ' the right layout limit, and the view buttons are shown only after the base reformat.
            ' Otherwise they are hidden before it.
            Dim bIsViewEditMode As Boolean = (m_EditMode And EEditMode.View) <> 0
            If Not bIsViewEditMode Then
                SetViewBtnVisibility(False)
            End If

            If bIsViewEditMode Then
                p_cRightLimit = m_HelpButton
            Else
                p_cRightLimit = Nothing
            End If
            MyBase.Reformat()

            If bIsViewEditMode Then
                SetViewBtnVisibility(True)
            End If
        End Sub

        Public Sub SetContextType(ByVal etContext As CElementType)
            m_etContext = etContext
        End Sub

        Private m_edContextReady As CEiidDef
        Public Sub SetRootReady(ByVal edBoundTo As CEiidDef)
            ' Clearing m_eiidContext makes the next Update_try call Bind_Try.
            m_edContextReady = edBoundTo
            m_eiidContext = Nothing
        End Sub
        Private m_eiidContext As CEIID
        Private m_etContext As CElementType
        Public Function Bind_Try(ByVal ua As CUpdateArgs) As IXTETO.general.ETryOpenResult
            Bind_Try = IXTETO.general.ETryOpenResult.OK
            ' Binds only when nothing is bound and a definition is pending. An unknown element
            ' type gives Invallid.
            If m_eiidContext Is Nothing And Not m_edContextReady Is Nothing Then 'do we need to bind the host now?
                Dim et As CElementType = m_store.p_dd.GetElementType(m_edContextReady.m_uidEt)
                If et IsNot Nothing Then
                    ' If a different context type is already set, nothing is bound, the result
                    ' stays OK and the definition stays pending.
                    If m_etContext Is Nothing Or m_etContext Is et Then
                        m_etContext = et
                        Dim eiid As CEIID = et.GetEIID(m_edContextReady.m_irecEiid, m_edContextReady.m_idEiid, CElementType.EIfNone.Create)
                        If IXTETO.Element.modElement.IsEiidEmptyOrNothing(eiid) Then 'was eiid set?
                            Bind_Try = IXTETO.general.ETryOpenResult.Invallid
                        Else
                            m_eiidContext = eiid
                            For Each Tab As WTab In p_zTabs
                                ' Every tab's control must be a WTabUp. Disconnected or
                                ' NoReadableSession stops the loop and is returned, and any other
                                ' result is reset to OK.
                                Bind_Try = DirectCast(Tab.p_control, WTabUp).SetRoot_try(m_eiidContext)
                                Select Case Bind_Try
                                    Case IXTETO.general.ETryOpenResult.Disconnected, IXTETO.general.ETryOpenResult.NoReadableSession
                                        Exit For
                                End Select
                                Bind_Try = IXTETO.general.ETryOpenResult.OK
                            Next
                            ' The pending definition is cleared once the element is bound, even if
                            ' a tab stopped the loop.
                            m_edContextReady = Nothing
                        End If
                    End If
                Else
                    Bind_Try = IXTETO.general.ETryOpenResult.Invallid
                End If
                If Bind_Try = IXTETO.general.ETryOpenResult.OK Then
                    Me.EnsureCommissionButtonVisibility()
                End If
            End If
        End Function

        ''' <summary>
        ''' Uses the bound element's validity if there is one, otherwise the context type's. With
        ''' neither, the function returns the default False.
        ''' </summary>
        Public Overrides Function p_bIsVallid() As Boolean
            If Not m_eiidContext Is Nothing Then
                If IsEiidEmptyOrNothing(m_eiidContext) Then
                    Return False
                Else
                    Return m_eiidContext.p_bIsvallid
                End If
            Else
                If Not m_etContext Is Nothing Then
                    Return Me.m_etContext.p_bIsVallid()
                End If
            End If
        End Function
        Public Sub ClearHost()
            ' The pending definition is left as it is, so Bind_Try can rebind only if one is still
            ' pending.
            m_eiidContext = Nothing
            For Each tab As WTab In Me.p_zTabs
                DirectCast(tab.p_control, WTabUp).ClearHost()
            Next
        End Sub
        ''' <summary>
        ''' The steps run in order: clear the host if the element is no longer occupied, rebind if
        ''' unbound, give Invallid if still not valid, then refresh the commit button and run the
        ''' base update. The help panel is reviewed even when an earlier step failed.
        ''' </summary>
        Friend Overrides Function Update_try(ByVal ua As CUpdateArgs) As IXTETO.general.ETryOpenResult
            Update_try = IXTETO.general.ETryOpenResult.OK
            If m_eiidContext IsNot Nothing AndAlso Not m_eiidContext.p_bIsOccupied Then
                ClearHost()
            End If
            '^^thhis will remove tabs if the eiid has gone away.  
            If m_eiidContext Is Nothing Then
                Update_try = Bind_Try(ua)
            End If
            '^^ This will attempt to rebind to the eiid, if needed.
            If Not Me.p_bIsVallid Then
                Update_try = IXTETO.general.ETryOpenResult.Invallid
            End If
            'This catches the case where the rebind is applied, but the element was unable to be regenerated.
            If Update_try = IXTETO.general.ETryOpenResult.OK Then
                EnsureCommissionButtonVisibility()
            End If
            If Update_try = IXTETO.general.ETryOpenResult.OK Then
                Update_try = MyBase.Update_try(ua)
            End If

            ReviewFrontAndCenterHelp()
        End Function

        Public Overrides ReadOnly Property p_eiidContext() As IXTETO.Element.CEIID
            Get
                Return m_eiidContext
            End Get
        End Property
        Public Overrides ReadOnly Property p_etContext() As IXTETO.Element.CElementType
            Get
                If m_etContext IsNot Nothing Then
                    Return m_etContext
                Else
                    Return Nothing
                End If
            End Get
        End Property

        Private Sub c_btnCommit_Click(sender As Object, e As EventArgs) Handles c_btnCommit.Click
            Select Case GetCommissionButtonState.m_AllowedAction
                Case EAllowedAction.Commit : Cmd_Commit()
                Case EAllowedAction.Uncommit : Cmd_UnCommit()
            End Select
        End Sub

    End Class
End Namespace
