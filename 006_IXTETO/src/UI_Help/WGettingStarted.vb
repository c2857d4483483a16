' Runs the Getting Started window: it lists the store's tutorials and starts the one the user
' picks through the store. It also records whether the panel should reappear at disconnect. The
' start button is enabled only while a list item is selected. ReviewEnabling is re-run after
' construction and on every selection change or click. Three fixed buttons each request one
' tutorial by a hard-coded id.
Imports IXTETO.General
Imports IXTETO.UI_General

Namespace UI_Help
Friend Class WGettingStarted
    Dim m_store As IXTETO.Store.CStore

    Sub New(ByVal store As IXTETO.Store.CStore)

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        m_store = store

        ' Add any initialization after the InitializeComponent() call.
        For Each tutorial As IXTETO.General.CTutorialDesc In m_store.m_main.m_zTutorials
            c_lbTutorials.Items.Add(tutorial)
        Next tutorial

        ' Called after filling the list, while nothing is selected yet, so the start button begins
        ' disabled.
        ReviewEnabling()

    End Sub
    Sub ReviewEnabling()
        c_btnStartTutorial.Enabled = Not c_lbTutorials.SelectedItem Is Nothing
    End Sub
    Sub ReviewAutoDisplay()
        ' The checkbox state is written straight through to the main object on every click, not
        ' when the window closes.
        m_store.m_main.SetShowGettingStarted(c_cbShowAtDisconnect.Checked)
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        m_store.RequestTutorial("Work Tickets Example")
    End Sub
    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        m_store.RequestTutorial("TimeSheet Example")
    End Sub
    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        m_store.RequestTutorial("Issues Example")
    End Sub
    Private Sub c_tbDontShowAgain_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_cbShowAtDisconnect.Click
        ReviewAutoDisplay()
        ' The hint is shown only when the box has just been unchecked and the registry flag is
        ' still False. Writing True afterwards means the message appears once per user setting
        ' rather than once per click.
        If Not c_cbShowAtDisconnect.Checked And Not g_reg.ReadSetting_bool(EReg.ToldAboutReshowingGetttingStarted, False) Then
            MyMsgBox("You can turn the 'Getting Started' panel back on via the Help Menu.", MsgBoxStyle.OkOnly, "", Nothing)
            g_reg.WriteSetting(EReg.ToldAboutReshowingGetttingStarted, True)
        End If
    End Sub
    Private Sub c_cbTutorials_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_lbTutorials.SelectedIndexChanged
        ReviewEnabling()
    End Sub
    Private Sub c_btnStartTutorial_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_btnStartTutorial.Click
        If Not c_lbTutorials.SelectedItem Is Nothing Then
            ' The tutorial is requested by the descriptor's m_id, the same kind of id string the
            ' fixed buttons pass.
            m_store.RequestTutorial(CType(c_lbTutorials.SelectedItem, IXTETO.General.CTutorialDesc).m_id)
        End If
    End Sub

    Private Sub TabPage2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TabPage2.Click

    End Sub

    Private Sub c_lbTutorials_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_lbTutorials.Click
        ' Clicking re-evaluates the button as well, in addition to the selection-change handler.
        ReviewEnabling()
    End Sub
End Class
End Namespace
