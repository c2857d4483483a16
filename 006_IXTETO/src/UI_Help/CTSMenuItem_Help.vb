' Menu item that opens a help link: clicking it records a help-menu feedback flag and passes the
' stored link to the store's link handler. Enablement and visibility follow the user's menu-help
' preference, but a help command whose enable type is AllwaysOn keeps the item enabled and shown
' anyway.
Namespace UI_Help
Friend Class CTSMenuItem_Help
    Inherits IXTETO.UI_Commands.CTSMenuItem

    Private m_sHelpLink As String
    Private m_store As IXTETO.Store.CStore
    Private m_cmdHelp As IXTETO.UI_Commands.CCmd_Help

    Public Sub New(ByVal store As IXTETO.Store.CStore, ByVal ldHelp As IXTETO.UI_General.CLinkDesc, ByVal cmdHelp As UI_Commands.CCmd_Help)
        Setup(store, ldHelp, cmdHelp)
    End Sub
    Public Sub Setup(ByVal store As IXTETO.Store.CStore, ByVal ldHelp As IXTETO.UI_General.CLinkDesc, ByVal cmdHelp As UI_Commands.CCmd_Help)
        m_cmdHelp = cmdHelp
        ' Only the link string and display text are copied; the link description itself is not
        ' kept.
        m_sHelpLink = ldHelp.m_sLink
        m_store = store
        Me.Text = ldHelp.p_sFullText
    End Sub

    Protected Overrides Sub OnClick(ByVal e As System.EventArgs)
        MyBase.OnClick(e)
        IXTETO.general.modGeneral.SetFeedBackFlag(IXTETO.general.FBrabeVikFeatureFlags.MenuHelp)
        m_store.OnLink(New IXTETO.general.CEventArgs_Link(m_sHelpLink))
    End Sub
    ''' <summary>
    ''' Without a command only the user preference counts; InherentlyVisible applies the same rule.
    ''' </summary>
    Friend Overrides Function InherentlyEnabled() As Boolean
        If m_cmdHelp Is Nothing Then
            Return IXTETO.UI_Help.modHelp.AreMenuHelpsWantedByUser()
        Else
            Return IXTETO.UI_Help.modHelp.AreMenuHelpsWantedByUser() Or m_cmdHelp.m_EnableType = UI_Commands.EEnableType.AllwaysOn
        End If
    End Function
    Friend Overrides Function InherentlyVisible() As Boolean
        If m_cmdHelp Is Nothing Then
            Return IXTETO.UI_Help.modHelp.AreMenuHelpsWantedByUser()
        Else
            Return IXTETO.UI_Help.modHelp.AreMenuHelpsWantedByUser() Or m_cmdHelp.m_EnableType = UI_Commands.EEnableType.AllwaysOn
        End If
    End Function
End Class
End Namespace
