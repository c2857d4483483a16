Imports IXTETO.GenericUI
Imports Xunit

''' <summary>
''' The main window starts as My.Application makes it: built, loaded past the evaluation dialog,
''' with its menus and the shipped tutorial in its list.
''' </summary>
Public Class WMainTests

    ''' <summary>
    ''' Continues the evaluation once its dialog shows, as an unpaid user does.
    ''' </summary>
    Friend Shared Function ContinueEvaluationWhenShown() As Timer
        Dim t As New Timer With {.Interval = 200}
        AddHandler t.Tick, Sub()
                               For Each f As Form In Application.OpenForms
                                   If TypeOf f Is IXTETO.WActivationOptionsDlg Then
                                       t.Stop()
                                       CType(f.Controls.Find("c_btnContinue", True)(0), Button).PerformClick()
                                       Exit For
                                   End If
                               Next
                           End Sub
        t.Start()
        Return t
    End Function

    <Fact>
    Public Sub MainWindowStarts()
        modTestApp.InitAppData()
        ' The saved window position and size come back as they were, not scaled to the font.
        SaveSetting("IXTETO", "general", "StartPos_TL", "10")
        SaveSetting("IXTETO", "general", "StartPos_TR", "20")
        SaveSetting("IXTETO", "general", "StartPos_W", "700")
        SaveSetting("IXTETO", "general", "StartPos_H", "500")
        Using ContinueEvaluationWhenShown()
            Dim w As New WMain
            w.Show()
            Assert.True(w.Visible)
            Assert.Equal(New Rectangle(10, 20, 700, 500), w.Bounds)
            Dim menu As MenuStrip = w.Controls.OfType(Of MenuStrip)().First()
            Assert.Equal({"System", "Edit", "View", "Row", "Tools", "Help"}, menu.Items.Cast(Of ToolStripItem)().Select(Function(i) i.Text).ToArray())
            Assert.Equal("Getting started", w.m_zTutorials(0).ToString)
            w.Close()
        End Using
    End Sub

    ''' <summary>
    ''' The Getting Started panel: a tutorial picked from its list without the mouse enables Start,
    ''' and Job Ticketing opens the shipped populated example with its rows beside the tutorial.
    ''' </summary>
    <Fact>
    Public Sub GettingStartedPanelOpensTheWorkTicketsExample()
        modTestApp.InitAppData()
        ' Shown while disconnected, whatever an earlier test left in the settings.
        IXTETO.UI_General.g_reg.WriteSetting(IXTETO.general.EReg.HideGettingStarted, False)
        Using ContinueEvaluationWhenShown()
            Dim w As New WMain
            w.Show()
            Dim lbTutorials As ListBox = CType(w.Controls.Find("c_lbTutorials", True)(0), ListBox)
            Dim btnStart As Button = CType(w.Controls.Find("c_btnStartTutorial", True)(0), Button)
            Assert.False(btnStart.Enabled)
            lbTutorials.SelectedIndex = 0
            Assert.True(btnStart.Enabled)
            CType(w.Controls.Find("Button1", True)(0), Button).PerformClick()
            ' The tutorial viewer is still running a moment later (it ends when it cannot start).
            Threading.Thread.Sleep(2000)
            Assert.True(w.p_bTutorialMode)
            Dim store As IXTETO.Store.CStore = w.g_store
            Dim sRows As String = ""
            Dim eRow As IXTETO.Element.CElement = Nothing
            Dim i As Integer = 0
            Dim idSession As Integer = store.m_dbs.StartReadSession_att()
            Do While store.p_eUserObjectRoot.TryGetChildElement("Tickets", i, eRow) = IXTETO.general.ETryOpenResult.OK
                sRows &= eRow.p_fval_str("Customer") & " " & eRow.p_fval_int64("Hours").ToString & ";"
                i += 1
            Loop
            store.m_dbs.EndReadSession_att(idSession)
            Assert.Equal("Harbour Dental 1;Harbour Dental 3;Kelp and Co 2;Kelp and Co 4;Mill Street Bakery 2;", sRows)
            ' Disconnected first, so that the next start does not reconnect to the example.
            w.DoCommand_Val("System", CInt(WMain.ECmdsSystem.cinc_DisconnectFromDatabase), Nothing)
            w.Close()
        End Using
    End Sub
End Class
