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
End Class
