' Hosts an editable-properties object in a dialog, talking to it only through DoPropertyPageWork
' requests: the host supplies texts and validation reasons, and hands its property paragraphs back
' through AddPropertiesParagraph. One subclass is a wizard: page 0 offers a radio button per
' candidate host, and the later pages are the chosen host's paragraphs in the order added. The
' other subclass shows every paragraph of one host as a tab. Both finish through CheckProperties,
' which keeps the dialog open with Retry while the host reports a reason it is invalid.
Namespace UI_Page

Friend Class WGenericDlg_EPContainer
    Inherits IXTETO.Store.WGenericDlg_SafeFromGarbageCollection

    Protected m_epHost As IEditableProperties

    Public ReadOnly Property p_db() As IXTETO.Element.CDataBase
        Get
            Return m_store.p_db
        End Get
    End Property

    Friend Sub Event_SignificantChangeInPropertySheet()

        m_epHost.DoPropertyPageWork(Me, EEPStringRequests.InvalidateThisParagraph, "")

    End Sub

    ''' <summary>
    ''' SetHost is overridable and runs here, before a subclass's own field initializers, so an
    ''' override must not touch fields such as c_tab.
    ''' </summary>
    Public Sub New(ByVal store As IXTETO.Store.CStore, ByVal epHost As IEditableProperties)
        MyBase.New(store)
        p_IsNameVisible = False
        p_IsHintVisible = False
        m_store = store
        SetHost(epHost)
    End Sub

    Protected Overridable Sub SetHost(ByVal epHost As IEditableProperties)

        m_epHost = epHost

        If epHost Is Nothing = False Then
            m_epHost.DoPropertyPageWork(Me, EEPStringRequests.GetPanelDlgText, "")
        End If

    End Sub

    Friend Overridable Sub AddPropertiesParagraph(ByVal p As WProps)

    End Sub

    Friend Overridable Function GetPropertiesParagraph(ByVal sId As String) As WProps

        Return Nothing

    End Function

    Friend Overridable Sub ReviewButtenEnabling()

    End Sub

    Friend Function CheckProperties() As IXTETO.UI_General.EEventBtnResult

        Dim Result As IXTETO.UI_General.EEventBtnResult

        Result = IXTETO.UI_General.EEventBtnResult.OK

        Dim sReason As String = ""
        ' The host is expected to write any reason into sReason; an empty string means the
        ' properties are acceptable and OK is returned.
        m_epHost.DoPropertyPageWork(Me, EEPStringRequests.ReasonForInvalidIfAny, sReason)

        If sReason <> "" Then
            ' Acknowledging the error with OK yields Retry, the same result the wizard uses to
            ' stay open; any other answer cancels.
            If IXTETO.UI_IntegralDd.ShowProprtiesError(sReason, m_store) = MsgBoxResult.Ok Then
                Result = IXTETO.UI_General.EEventBtnResult.Retry
            Else
                Result = IXTETO.UI_General.EEventBtnResult.Cancel
            End If

        End If

        Return Result

    End Function

End Class

''' <summary>
''' Ties one wizard choice's radio button to the host it stands for and the caller's id.
''' </summary>
Friend Class CNewBtn
    Friend c_btn As System.Windows.Forms.RadioButton
    Friend m_ep As IEditableProperties
    Friend m_id As Integer
End Class

Friend Class WGenericDlg_EPContainer_Neww
    Inherits WGenericDlg_EPContainer

    Private WithEvents c_pane As New CMargined_AutoPosition
    Private m_zPages As New Collection
    Protected m_iPage As Integer = 0

    Private m_zButtons As New Collection
    Private m_zHints As New Collection

    Private c_paneButtons As New WProps_Buttons

    Private m_nbCurrent As CNewBtn

    Friend m_Result As IXTETO.UI_General.EGenericDlgResult = IXTETO.UI_General.EGenericDlgResult.Cancel

    Public Sub SetButtonPageWizardText(ByVal sText As String)

        c_paneButtons.SetWizardPrompt(sText)

    End Sub

    ''' <summary>
    ''' Same effect as SetButtonPageWizardText: both set the button page's wizard prompt.
    ''' </summary>
    Public Sub SetButtonsPageHint(ByVal sButtonPageHint As String)

        c_paneButtons.SetWizardPrompt(sButtonPageHint)

    End Sub

    Public Sub New(ByVal store As IXTETO.Store.CStore, ByVal sWinName As String)
        MyBase.New(store, Nothing)

        c_pane.SetAllMargins(0)
        SetHintFont(2, FontStyle.Regular)

        SetPanel(c_pane, IXTETO.UI_General.EAutoPosition.Fill)


        SetWinName(sWinName)

    End Sub

    Friend Overrides Sub SetWinName(ByVal sWinName As String)
        MyBase.SetWinName(sWinName)


    End Sub

    Friend Overrides Sub ClearWinName()

        MyBase.ClearWinName()

        ' The shown pane is named separately by SetPage, so it is cleared here too.
        If Not p_CurrentPropPane Is Nothing Then
            CType(p_CurrentPropPane, CNamed).ClearWinName()
        End If

    End Sub

    Protected Overrides Sub OnClosed(ByVal e As System.EventArgs)
        MyBase.OnClosed(e)
        Me.ClearWinName()
    End Sub

    Protected Sub AddButtonPageHelpLink(ByVal ld As IXTETO.UI_General.CLinkDesc)

        c_paneButtons.AddHelpLink(ld)

    End Sub

    ''' <summary>
    ''' With a single choice the button page is skipped: its host is adopted at once and the wizard
    ''' opens on page 1.
    ''' </summary>
    Friend Sub SetStartPage_Ignores()

        If m_zButtons.Count > 1 Then
            m_iPage = 0
        Else
            SetEpHostFromOnlyButton_Ignores()
            m_iPage = 1
        End If


        SetPage()

    End Sub

    ''' <summary>
    ''' Returns the adopted host, so it is valid only after SetStartPage_Ignores or Next from page 0
    ''' has chosen one.
    ''' </summary>
    Friend Function GetNewObject() As IEditableProperties

        Return m_nbCurrent.m_ep

    End Function

    Private Sub SetEpHostFromButton(ByVal nb As CNewBtn)
        ' Adopting a host sends GetPanelDlgText through SetHost, then asks the host for its
        ' paragraphs, which arrive through AddPropertiesParagraph into m_zPages.
        SetHost(nb.m_ep)

        nb.m_ep.DoPropertyPageWork(Me, EEPStringRequests.AddPropertyParagraphs, "")

        m_nbCurrent = nb

    End Sub

    Private Sub SetEpHostFromOnlyButton_Ignores()

        IXTETO.general.gAssert(m_zButtons.Count = 1, "")

        SetEpHostFromButton(m_zButtons(1))

    End Sub

    Private Sub SetEpHostFromButtons_Ignores()

        ' Pages are rebuilt each time Next leaves page 0, so going back and picking another button
        ' replaces the previous host's paragraphs.
        m_zPages = New Collection
        Dim nb As CNewBtn

        For Each nb In m_zButtons
            If nb.c_btn.Checked Then
                SetEpHostFromButton(nb)

                Return
            End If
        Next

    End Sub


    Private Sub SetButtonsAppropriateToPage()

        ' Finish replaces Next on the last paragraph; with three pages, page 3 gives Finish and
        ' pages 0 to 2 give Next.
        If m_iPage > 0 And m_zPages.Count = m_iPage Then
            SetButtons(EButtons.FinishWizard, EButtons.Cancel, EButtons.BackWizard)
        Else
            SetButtons(EButtons.NextWizard, EButtons.Cancel, EButtons.BackWizard)
        End If

    End Sub

    Friend Overrides Sub ReviewButtenEnabling()

        Dim bEnable As Boolean

        Dim p As WProps

        p = p_CurrentPage

        bEnable = False

        If Not p Is Nothing Then

            ' The button page is enabled regardless of validity and other pages follow p_IsVallid;
            ' the third flag is on only past page 0, where Event_Other can move back.
            bEnable = p.p_IsVallid Or m_iPage = 0


        End If

        SetButtonEnableState(bEnable, True, m_iPage > 0, False)


    End Sub

    Protected Sub AddSheet(ByVal textBtn As String, ByVal ep As IEditableProperties, ByVal id As Integer)


        Dim btn As New IXTETO.UI_General.CRadioButton
        CType(btn, System.Windows.Forms.ButtonBase).Text = textBtn
        btn.Width = 200
        btn.TabIndex = 0

        c_paneButtons.AddButton(btn)
        c_paneButtons.Reformat()

        ' The first sheet starts checked so page 0 always has a selection for Next to use.
        If m_zButtons.Count = 0 Then
            btn.p_Checked = True
        End If

        Dim nb As New CNewBtn

        nb.c_btn = btn
        nb.m_ep = ep
        nb.m_id = id

        m_zButtons.Add(nb)


    End Sub

    Private ReadOnly Property p_CurrentPropPane() As WProps

        Get

            Try

                ' Any failure, such as an empty pane, yields Nothing instead of an exception.
                Return c_pane.Controls(0)

            Catch ex As Exception

                Return Nothing

            End Try

        End Get

    End Property


    Sub SetPage()

        Dim p As WProps

        If c_pane.Controls.Count > 0 Then

            p = p_CurrentPropPane

            If p Is Nothing = False Then
                ' The old pane's name is cleared first because the new page takes the same ".page"
                ' name.
                CType(p, CNamed).ClearWinName()
                p.OnLeavingPage(New System.EventArgs)
            End If

        End If

        p = p_CurrentPage

        If Not p Is Nothing Then

            CType(p, CNamed).SetWinName(m_sWinName & ".page")

            c_pane.SetControl(p, p.p_AutoPosition)

            SetNameAndHint("", p.p_sWizardPrompt)

            ClearHelpLinks()
            Dim ld As IXTETO.UI_General.CLinkDesc
            For Each ld In p.p_zLinkDescs
                Me.AddHelpLink(ld.m_sText, ld.m_sLink)
            Next

        End If

        SetButtonsAppropriateToPage()

        ReviewButtenEnabling()

    End Sub

    Friend Overrides Sub AddPropertiesParagraph(ByVal p As WProps)

        ' Pages are keyed by m_sId and numbered from 1 in insertion order, which is what m_iPage
        ' indexes; a repeated id makes Add throw.
        m_zPages.Add(p, p.m_sId)

    End Sub

    Friend Overrides Function GetPropertiesParagraph(ByVal sId As String) As WProps

        ' An unknown id throws here, unlike the tabbed dialog's search, which returns Nothing.
        Return m_zPages(sId)

    End Function

    Private ReadOnly Property p_CurrentPage() As WProps

        Get


            If m_iPage = 0 Then

                Return c_paneButtons

            Else

                Return m_zPages.Item(m_iPage)

            End If

        End Get

    End Property

    Protected Overrides Function Event_OK() As IXTETO.UI_General.EEventBtnResult

        If m_iPage = 0 Then

            SetEpHostFromButtons_Ignores()

            m_iPage = 1
            SetPage()

            Return IXTETO.UI_General.EEventBtnResult.Retry

        ElseIf m_iPage < m_zPages.Count Then

            m_iPage += 1
            SetPage()

            Return IXTETO.UI_General.EEventBtnResult.Retry


        Else

            Return Me.CheckProperties

        End If

    End Function

    Protected Overrides Function Event_Other() As IXTETO.UI_General.EEventBtnResult

        If m_iPage > 0 Then
            ' Back from page 1 returns to the button list, where another host can be chosen.
            m_iPage -= 1
            SetPage()

            Return IXTETO.UI_General.EEventBtnResult.Retry

        End If

    End Function

End Class

''' <summary>
''' Needs a non-Nothing host, because both the constructor and the SetHost override call it
''' directly.
''' </summary>
Friend Class WGenericDlg_EPContainer_EditProperties
    Inherits WGenericDlg_EPContainer

    Protected WithEvents c_tab As New IXTETO.UI_General.WTabControl

    Friend Overrides Sub SetWinName(ByVal sWinName As String)

        MyBase.SetWinName(sWinName)

        c_tab.SetWinName(sWinName & ".tabs")

        ' Each tab's container and paragraph are named from the tab title, so two tabs with the
        ' same title get the same names.
        For Each tab As IXTETO.UI_Tabbed.WTab In c_tab.p_zTabs

            Dim cma As CMargined_AutoPosition = tab.p_control

            cma.SetWinName(sWinName & ".ap" & tab.p_sTitle)

            CType(cma.p_control, IXTETO.UI_General.IWinName).SetWinName(sWinName & ".wp" & tab.p_sTitle)

        Next

    End Sub

    Friend Overrides Sub ClearWinName()

        MyBase.ClearWinName()

        c_tab.ClearWinName()

        For Each tab As IXTETO.UI_Tabbed.WTab In c_tab.p_zTabs

            CType(tab.p_control, IXTETO.UI_General.IWinName).ClearWinName()

            CType(tab.tag, IXTETO.UI_General.IWinName).ClearWinName()


        Next


    End Sub

    Public Sub New(ByVal store As IXTETO.Store.CStore, ByVal epHost As IEditableProperties, ByVal sWinName As String)

        MyBase.New(store, epHost)

        SetPanel(c_tab, IXTETO.UI_General.EAutoPosition.Fill)

        SetButtons(EButtons.OK, EButtons.Cancel, EButtons.Hide)

        ' Paragraphs must be added before SetWinName, which names only the tabs that already
        ' exist.
        epHost.DoPropertyPageWork(Me, EEPStringRequests.AddPropertyParagraphs, "")

        ReviewButtenEnabling()

        SetWinName(sWinName)

    End Sub

    Protected Overrides Sub SetHost(ByVal epHost As IEditableProperties)

        MyBase.SetHost(epHost)

        Dim s As String

        s = ""
        ' The host writes the dialog title into s, which becomes both the window text and the
        ' shown name.
        epHost.DoPropertyPageWork(Me, EEPStringRequests.PropertyDialogName, s)

        Me.Text = s

        s = ""
        epHost.DoPropertyPageWork(Me, EEPStringRequests.GetPropertyDialogHint, s)

        SetNameAndHint(Me.Text, s)

    End Sub

    Protected Overrides Sub OnClosed(ByVal e As System.EventArgs)
        MyBase.OnClosed(e)
        Me.ClearWinName()
    End Sub

    Friend Overrides Sub AddPropertiesParagraph(ByVal p As WProps)

        p.m_propertiesParent = Me

        Dim cma As New CMargined_AutoPosition
        cma.SetControl(p, p.p_AutoPosition)
        Dim tab As IXTETO.UI_Tabbed.WTab = c_tab.AddTab(cma, p.m_sTitle, Nothing)

        ' The tag keeps the paragraph so that validation, lookup and help links can reach it from
        ' the tab.
        tab.tag = p

        ' The dialog grows until the page fits inside the shown tab, which would otherwise centre
        ' it past its edges.
        Dim cmaShown As CMargined_AutoPosition = c_tab.p_SelectedTab.p_control
        ' Example: a page 300 wide in a tab whose horizontal gap is 250 widens the dialog by 50; a
        ' page narrower than the gap changes nothing.
        Size = New Size(Width + Math.Max(0, p.Width - cmaShown.p_HGap), Height + Math.Max(0, p.Height - cmaShown.p_VGap))

    End Sub

    Friend Overrides Function GetPropertiesParagraph(ByVal sId As String) As WProps

        For Each tab As IXTETO.UI_Tabbed.WTab In c_tab.p_zTabs

            Dim p As WProps = tab.tag

            If p.m_sId = sId Then
                Return p

            End If
        Next

        Return Nothing

    End Function

    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        MyBase.OnLoad(e)


        SetHelpLinksFromSelectedTab()

    End Sub

    Friend Overrides Sub ReviewButtenEnabling()

        Dim bEnable As Boolean

        bEnable = True

        ' OK is enabled only while every tab's paragraph is valid; with no tabs it stays enabled.
        For Each tab As IXTETO.UI_Tabbed.WTab In c_tab.p_zTabs

            Dim p As WProps = tab.tag
            If p.p_IsVallid = False Then
                bEnable = False
                Exit For
            End If

        Next

        SetButtonEnableState(bEnable, True, True, False)


    End Sub

    Protected Overrides Function Event_OK() As IXTETO.UI_General.EEventBtnResult

        Return Me.CheckProperties

    End Function


    Private Sub SetHelpLinksFromSelectedTab()


        ClearHelpLinks()

        ' Help links always follow the selected tab; they are refreshed on load and on each tab
        ' change.
        If Not Me.c_tab.p_SelectedTab Is Nothing Then

            Dim p As WProps = c_tab.p_SelectedTab.tag

            If Not p Is Nothing Then

                For Each ld As IXTETO.UI_General.CLinkDesc In p.p_zLinkDescs
                    AddHelpLink(ld)

                Next

            End If

        End If


    End Sub

    Private Sub c_tab_Event_SelectedTabChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_tab.Event_SelectedTabChanged

        SetHelpLinksFromSelectedTab()

    End Sub

End Class


End Namespace
