Namespace UI_Help
    ''' <summary>
    ''' Front panel of the main window while no database is open: the getting-started panel, shown
    ''' unless the user chose to hide it.
    ''' </summary>
    Friend Class WDisconnected
        Inherits UI_Page.CMargined

        Private c_GettingStarted As WGettingStarted
        ''' <summary>
        ''' WithEvents so the panel hears when the getting-started preference changes in the main
        ''' window.
        ''' </summary>
        Private WithEvents m_main As GenericUI.WMain

        Public Sub New(ByVal store As Store.CStore)
            m_store = store
            m_main = store.m_main
            c_GettingStarted = New WGettingStarted(store)
            Controls.Add(c_GettingStarted)
            ' Applied once at construction; afterwards only the main window's event re-reads the
            ' setting.
            ReviewGettingStarted()
        End Sub

        Private Sub ReviewGettingStarted()
            ' With no saved setting the default False applies, so the panel is shown.
            c_GettingStarted.Visible = Not UI_General.g_reg.ReadSetting_bool(general.EReg.HideGettingStarted, False)
            DoAutoPosition(c_GettingStarted, UI_General.EAutoPosition.Centre, -1, -1)
        End Sub

        ''' <summary>
        ''' Re-centres on every resize; visibility is left as it is.
        ''' </summary>
        Protected Overrides Sub OnSizeChanged(ByVal e As System.EventArgs)
            MyBase.OnSizeChanged(e)
            DoAutoPosition(c_GettingStarted, UI_General.EAutoPosition.Centre, -1, -1)
        End Sub

        ''' <summary>
        ''' Re-reads the saved setting, then shows or hides and re-centres the panel.
        ''' </summary>
        Private Sub m_main_Event_ShowGettingStartedPreferenceChanged(ByVal sender As Object, ByVal e As EventArgs) Handles m_main.Event_ShowGettingStartedPreferenceChanged
            ReviewGettingStarted()
        End Sub
    End Class
End Namespace
