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
End Class
