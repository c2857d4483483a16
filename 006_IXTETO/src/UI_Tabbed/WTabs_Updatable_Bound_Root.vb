' Keeps a root tab strip in step with the store's data design, with one tab for each table field
' of the user object root, and adds New Table and Refresh buttons for storage design mode.
' Update_try first calls ApplyDatadesignToDisplay, which adds tabs for new table fields and drops
' tabs whose ShouldBeVisible is false. It then calls the base Update_try, and after that removes
' tabs whose bound field def is no longer valid. SetEditMode stores the mode in this class's own
' m_EditMode. That field decides which tables get tabs and which buttons Reformat shows.
Imports IXTETO.general

Namespace UI_Tabbed
    Friend Class WTabs_Updatable_Bound_Root
        Inherits WTabs_Updatable_Bound

#Region "Buttons"
        Friend WithEvents m_btnNewTable As UI_Page.CTriButton
        Friend WithEvents m_btnRefesh As UI_Page.CTriButton
        ''' <summary>
        ''' Child names come from the page name, so "Root" gives "Root.btnNewTable" and
        ''' "Root.btnRefresh".
        ''' </summary>
        Public Overloads Overrides Sub SetWinName(ByVal sWinName As String)
            MyBase.SetWinName(sWinName)
            m_btnNewTable.SetWinName(sWinName & ".btnNewTable")
            m_btnRefesh.SetWinName(sWinName & ".btnRefresh")
        End Sub
        ''' <summary>
        ''' Clears the same two child names that SetWinName sets, so the pair stays matched.
        ''' </summary>
        Public Overrides Sub ClearWinName()
            MyBase.ClearWinName()
            m_btnNewTable.ClearWinName()
            m_btnRefesh.ClearWinName()
        End Sub
        Public Overrides Function GetHelpButton() As UI_Help.CHelpBtn
            Return New UI_Help.CHelpBtn(m_store, UI_Help.modHelp.k_linkdescMainButtons_Root)
        End Function
#End Region

        'ЄИЧБ ЄИЧБ еее Page ЄИЧБ ЄИЧБ
        Public Overrides Function p_bIsVallid() As Boolean
            ' Here valid means only that the store is logged on; AddNewTable_val will not open its
            ' dialog otherwise.
            Return m_store.p_bIsLoggedOn
        End Function

        ''' <summary>
        ''' Shows a Create dialog for a new field of the root element type and applies it to the
        ''' data dictionary on OK; the result is returned so callers can tell success from failure.
        ''' </summary>
        Private Function AddNewTable_val() As general.EOpenResult
            Dim eOk As general.EOpenResult = general.EOpenResult.OK
            Dim eErrorDisplayed As general.EErrorDisplayedToUser = general.EErrorDisplayedToUser.No
            ' A system update is requested first; any result other than OK skips the dialog and is
            ' returned unchanged.
            eOk = m_store.RequestSystemUpdate_val()
            If eOk = general.EOpenResult.OK Then
                If p_bIsVallid() Then
                    Dim col As Collection = p_etContext.MakeListOfUsedMarkers("")
                    Dim vip As New UI_IntegralDd.CViewItemProperties_Storage(m_store, p_etContext, col, UI_IntegralDd.EVisibleAs.Tab, Nothing)

                    Dim dlg As New UI_IntegralDd.WGenericDlg_EPContainer_ViewItem(m_store, m_env, vip, "NewDataField", UI_IntegralDd.WGenericDlg_EPContainer_ViewItem.EPropertyDlgMode.Create)
                    dlg.ShowDialog(FindForm())
                    If dlg.p_Result = UI_General.EGenericDlgResult.OK Then
                        eOk = vip.ApplyFieldDefPropertyChangesToDataDictionary_Val(eErrorDisplayed)
                        If eOk = general.EOpenResult.OK Then
                            ' The tab may not exist yet, because tabs for new tables are only
                            ' added by ApplyDatadesignToDisplay during an update; in that case
                            ' nothing is selected.
                            Dim tv As WTab = GetTabByName(vip.p_sMarker)
                            If tv IsNot Nothing Then
                                SelectTab(tv)
                            End If
                        End If
                    End If
                Else
                    ' Not being logged on maps to GeneralFailure, which makes the message box
                    ' below appear.
                    eOk = general.EOpenResult.GeneralFailure
                End If
            End If
            ' The box appears only for GeneralFailure while eErrorDisplayed is still No; other
            ' results, such as Disconnected from the update request, return without a message.
            If eOk = general.EOpenResult.GeneralFailure And eErrorDisplayed = general.EErrorDisplayedToUser.No Then
                UI_General.modUI_General.MyMsgBox("The data base may have been altered on another machine!", MsgBoxStyle.OkOnly, "Can not edit new column.", Nothing)
            End If
            AddNewTable_val = eOk
        End Function
        'EDIT MODE functions
        Dim m_EditMode As UI_General.EEditMode
        ''' <summary>
        ''' This class's own m_EditMode is set before the base call; p_bAddViewMode, p_bAddTableMode
        ''' and ApplyDatadesignToDisplay all read it.
        ''' </summary>
        Public Overrides Sub SetEditMode(ByVal EditMode As UI_General.EEditMode, ByVal ReformatNow As UI_General.EReformatNow)
            m_EditMode = EditMode
            MyBase.SetEditMode(EditMode, ReformatNow)
            ' Storage mode gets the plain empty-state panel, and any other mode, Normal included,
            ' gets the design-mode panel; in tutorial mode the panel is left as it is.
            If Not m_store.p_bTutorialMode Then
                If (EditMode And UI_General.EEditMode.Storage) Then
                    SetShowWhenEmpty(New WContextHlpPnl_EmptyRootTabs())
                Else
                    SetShowWhenEmpty(New WContextHlpPnl_EmptyRootTabs_DesignMode())
                End If
            End If
            ' Reformat runs here after the empty-state panel has been chosen.
            If ReformatNow = UI_General.EReformatNow.Yes Then
                Reformat()
            End If
        End Sub
        Public ReadOnly Property p_bAddViewMode() As Boolean
            Get
                ' The flag is tested bitwise, so a mode that combines View and Storage makes both
                ' this and p_bAddTableMode true.
                Return (m_EditMode And UI_General.EEditMode.View) <> 0
            End Get
        End Property
        Public ReadOnly Property p_bAddTableMode() As Boolean
            Get
                Return (m_EditMode And UI_General.EEditMode.Storage) <> 0
            End Get
        End Property

        ''' <summary>
        ''' Add View and help show in view design mode, New Table and Refresh in storage design mode.
        ''' </summary>
        Friend Overrides Sub Reformat()
            ' Button layout is skipped while m_btnRefesh is still Nothing, which is the case until
            ' the constructor creates it.
            If m_btnRefesh IsNot Nothing Then
                SetViewBtnVisibility(p_bAddViewMode)
                m_btnNewTable.Visible = p_bAddTableMode
                m_btnRefesh.Visible = p_bAddTableMode
            End If
            MyBase.Reformat()
        End Sub

        Private m_postionalbleNewView As UI_Page.CPositionable
        Private m_postionalbleNewTable As UI_Page.CPositionable
        Private m_postionalbleRefresh As UI_Page.CPositionable

        Public Sub New(ByVal store As Store.CStore, ByVal env As calc.iEnv)
            MyBase.new(store, env)

            m_postionalbleNewView = AddViewButton()

            m_btnNewTable = New UI_Page.CTriButton("New Table", UI_General.modUI_General.g_fontButtons, UI_General.modUI_General.g_colorStorageButtons, 80, "Add a new table(list) to the database.", UI_General.modUI_General.g_ivgButtons)
            m_btnNewTable.ForeColor = Color.White
            ' The height is the button font height plus 8 pixels of padding, the same as the
            ' Refresh button below.
            m_btnNewTable.Height = UI_General.modUI_General.g_fontButtons.Height + 8
            m_btnNewTable.p_bTakesFocus = True
            m_postionalbleNewTable = AddViewButton(m_btnNewTable, 0)
            m_btnNewTable.p_bDim = False
            m_btnRefesh = New UI_Page.CTriButton("Refresh(F5)", UI_General.modUI_General.g_fontButtons, general.modGeneral.Lighten(Color.Red, 0.6), 80, "Refresh the display and calculations", UI_General.modUI_General.g_ivgButtons)
            m_btnRefesh.ForeColor = Color.White
            m_btnRefesh.p_bTakesFocus = True
            m_postionalbleRefresh = AddViewButton(m_btnRefesh, 0)
            m_btnRefesh.p_bDim = False
            m_btnRefesh.Height = UI_General.modUI_General.g_fontButtons.Height + 8

            ' The background fades from white to a pale green.
            SetBackgroundMode_Fade(Color.White, Color.FromArgb(255, 179, 215, 185))
            SetTwoDeeLineMode(Color.FromArgb(255, 0, 128, 192))
            Me.BackColor = Color.White
            Me.ForeColor = Color.FromArgb(255, 0, 128, 192)
            Me.Font = New System.Drawing.Font("Arial", 17.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel)
            ' Reformat runs while m_EditMode still holds its default value, so the initial button
            ' visibility comes from whichever flags that default sets.
            p_iMargin = 6
            SetAllMargins(10)
            Reformat()
            ' Starts with the design-mode empty panel, matching what SetEditMode picks for any
            ' mode without the Storage flag.
            If Not m_store.p_bTutorialMode Then
                SetShowWhenEmpty(New WContextHlpPnl_EmptyRootTabs_DesignMode())
            End If
        End Sub

        'ЄИЧБ ЄИЧБ еее Data Connectivity Operations ЄИЧБ ЄИЧБ
        Public Overrides ReadOnly Property p_etContext() As Element.CElementType
            Get
                Return m_store.p_etUserObjectRoot
            End Get
        End Property

        ''' <summary>
        ''' Only tabs whose control is exactly WTabUp_RootTable are checked, and a tab with no bound
        ''' field def is kept. Tabs are collected first and removed afterwards, so p_zTabs does not
        ''' change while it is being enumerated.
        ''' </summary>
        Public Sub CleanUpInvallidTabs()
            Dim zTabsToRemove As New Collection
            For Each t As WTab In p_zTabs
                If IsType(t.p_control, GetType(WTabUp_RootTable)) Then
                    Dim bIsVallid As Boolean = True
                    Dim ttp As WTabUp_RootTable = t.p_control
                    If ttp.p_fdBoundTo IsNot Nothing Then
                        bIsVallid = ttp.p_fdBoundTo.p_bIsVallid()
                    End If
                    If Not bIsVallid Then zTabsToRemove.Add(t)
                End If
            Next
            For Each t As WTab In zTabsToRemove
                RemoveTab(t, EWithTearDown.Yes)
            Next
        End Sub
        'ЄИЧБ ЄИЧБ The General Rule regarding filling NewView ЄИЧБ ЄИЧБ
        Public Function ApplyDatadesignToDisplay() As GenericUI.CView
            ' The root id is kept in two forms: a CEiidDef wrapper, which is passed to each new
            ' tab, and the raw CEIID.
            Dim eiidRoot As New CEiidDef(m_store.p_eiidUserObjectRoot)
            Dim eiid As Element.CEIID = m_store.p_eiidUserObjectRoot
            ' Revealed events stay off while tabs are added and removed, and are switched back on
            ' before the function returns.
            p_bSuspendRevealedEvent = True
            'Phase 1: add tabs for new tables
            'Look for any new tables 
            For Each fd As Element.CFieldDef In p_etContext.p_zFieldDefs
                ' Only CompRefCol fields with an apparent ref type count as tables.
                If fd.p_dt = calc.EDataType.CompRefCol And Not fd.p_etAparantRefType Is Nothing Then
                    'If the table has not been declared then put it here
                    If Not p_zTabs.Contains(fd.m_fid.ToString) AndAlso _
                    ((fd.p_Flags And calc.EPropDefFlags.UserHiddenFromview) = 0 _
                    Or m_EditMode <> UI_General.EEditMode.Normal) Then
                        ' A tab is added only when no tab yet has the key fd.m_fid.ToString and
                        ' the field is either not hidden from view or the mode is not Normal. For
                        ' example, a hidden table gets a tab in View design mode but not in Normal
                        ' mode.
                        Dim ttp As New WTabUp_RootTable(m_store, m_env, eiidRoot, fd.m_fid, m_EditMode)
                        ttp.Font = UI_General.modUI_General.g_fontTabs
                        If Not m_cmr Is Nothing Then ttp.SetCmdManamgerReposotory(m_cmr)
                        ' The tab is keyed by the field id string and titled by the marker; that
                        ' key is what the Contains check tests, so repeated updates add no
                        ' duplicates.
                        AddTabWithKey(ttp, fd.p_sMarker, fd.m_fid.ToString, Nothing)
                    End If
                Else
                    'Not a table
                End If
            Next
            'Phase 2: remove root tabs that should not show
            'Here is one case where the view gets moddified directly 
            Dim UnNeeded As New Collection
            ' Phase 2 uses the same collect-then-remove pattern as CleanUpInvallidTabs.
            For Each t As WTab In p_zTabs
                If IsType(t.p_control, GetType(WTabUp_RootTable)) Then
                    If Not DirectCast(t.p_control, WTabUp_RootTable).ShouldBeVisible() Then
                        'ASSERT FALSE - WHY WOULD A ROOT THAT FILLS A SCREEN NOT BE VISIBLE!
                        UnNeeded.Add(t)
                    End If
                End If
            Next
            For Each t As WTab In UnNeeded
                RemoveTab(t, EWithTearDown.Yes)
            Next
            p_bSuspendRevealedEvent = False
            ' The return value is always Nothing.
            Return Nothing
        End Function
        Friend Overrides Function Update_try(ByVal ua As calc.CUpdateArgs) As general.ETryOpenResult

            Dim eOk As general.ETryOpenResult = general.ETryOpenResult.OK
            ' The result is not used, so eOk is still OK and the base update always runs next.
            ApplyDatadesignToDisplay()
            If eOk = general.ETryOpenResult.OK Then eOk = MyBase.Update_try(ua)
            ' Invalid tabs are removed only after the base update succeeds.
            If eOk = general.ETryOpenResult.OK Then CleanUpInvallidTabs()

            Return eOk
        End Function
        'ЄИЧБ The General Rule regarding filling NewView ЄИЧБ
        Public Overrides ReadOnly Property p_eiidContext() As Element.CEIID
            Get
                Return m_store.p_eiidUserObjectRoot
            End Get
        End Property
        Private Sub m_btnNewTable_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles m_btnNewTable.Click
            AddNewTable_val()
        End Sub
        Private Sub m_btnRefesh_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles m_btnRefesh.Click
            ' The refresh result is discarded, so a failed refresh gives no feedback from this
            ' handler.
            m_store.RecalcRefreshFromDisk_val()
        End Sub
    End Class
End Namespace
