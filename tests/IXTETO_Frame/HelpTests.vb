Imports System.IO
Imports IXTETO.UI_General
Imports IXTETO.UI_Help
Imports Xunit

''' <summary>
''' A help page from the help pages folder shown in WHelp, as the main window shows one while a
''' database is partly connected.
''' </summary>
Public Class HelpTests

    <Fact>
    Public Sub HelpPageShowsAndCanBeTurnedOff()
        Dim sPages As String = Path.Combine(modTestApp.InitAppData(), "WHelpPages")
        Directory.CreateDirectory(sPages)
        File.WriteAllLines(Path.Combine(sPages, "FrameTestHint.txt"), {"*s Partial connection", "Part of the database could not be reached."})
        modUI_General.g_sHelpPagesPath = sPages
        Using f As New Form
            f.ClientSize = New Size(400, 300)
            Dim wHelp As New WHelp(Nothing, "FrameTestHint.txt", EWithDontShow.Yes)
            wHelp.Dock = DockStyle.Fill
            f.Controls.Add(wHelp)
            f.Show()
            Dim stepView As Control = wHelp.Controls.OfType(Of IXTETO.UI_Step.WStep)().First()
            Assert.True(TutorialTests.DarkPixels(stepView) > 20)
            Assert.True(modHelp.IsHintDialogWantedByUser("FrameTestHint.txt"))
            wHelp.Controls.OfType(Of CheckBox)().First().Checked = True
        End Using
        Assert.False(modHelp.IsHintDialogWantedByUser("FrameTestHint.txt"))
        modHelp.MakeAllHintsWanted()
        Assert.True(modHelp.IsHintDialogWantedByUser("FrameTestHint.txt"))
    End Sub

    ''' <summary>
    ''' Help, "Show Help Items on Every Menu" hides the "Help with ..." items of the other menus
    ''' when unticked and shows them again when ticked.
    ''' </summary>
    <Fact>
    Public Sub MenuHelpToggleHidesAndShowsHelpItems()
        modTestApp.InitAppData()
        Using WMainTests.ContinueEvaluationWhenShown()
            Dim w As New IXTETO.GenericUI.WMain
            w.Show()
            Dim menu As MenuStrip = w.Controls.OfType(Of MenuStrip)().First()
            Dim miSystem As ToolStripMenuItem = CType(menu.Items(0), ToolStripMenuItem)
            Dim miHelpWith As CTSMenuItem_Help = miSystem.DropDownItems.OfType(Of CTSMenuItem_Help)().First()
            Dim miToggle As ToolStripItem = CType(menu.Items(5), ToolStripMenuItem).DropDownItems.Cast(Of ToolStripItem)().First(Function(i) i.Text = "Show Help Items on Every Menu")
            For Each bWanted As Boolean In {False, True}
                miToggle.PerformClick()
                Assert.Equal(bWanted, modHelp.AreMenuHelpsWantedByUser())
                miSystem.ShowDropDown()
                Assert.Equal(bWanted, miHelpWith.Available)
                miSystem.HideDropDown()
            Next
            w.Close()
        End Using
    End Sub
End Class
