Imports IXTETO.UI_Step
Imports Tutorial
Imports Xunit

''' <summary>
''' The tutorial program on IXTETO's shipped tutorial, and the step view it shows the pages in.
''' </summary>
Public Class TutorialTests

    ''' <summary>
    ''' Counts the pixels of the drawn control that are darker than its background.
    ''' </summary>
    Friend Shared Function DarkPixels(ByVal c As Control) As Integer
        Dim iDark As Integer = 0
        Using bmp As New Bitmap(c.Width, c.Height)
            c.DrawToBitmap(bmp, New Rectangle(0, 0, c.Width, c.Height))
            For x As Integer = 0 To bmp.Width - 1 Step 2
                For y As Integer = 0 To bmp.Height - 1 Step 2
                    If bmp.GetPixel(x, y).GetBrightness() < 0.4 Then iDark += 1
                Next
            Next
        End Using
        Return iDark
    End Function

    <Fact>
    Public Sub LoadTutorialListsPagesAndShowsThem()
        modTestApp.InitAppData()
        Dim sFile As String = IXTETO.GenericUI.g_sTotorialsPath() & "\Getting started.txt"
        Using w As New WTutorial
            w.Show()
            w.LoadTutorial(sFile)
            Assert.Equal("Getting started", w.Text)
            Assert.Equal(3, w.p_iSteps)
            Assert.Equal({"The main window", "Opening a database", "More help"}, {w(0).ToString, w(1).ToString, w(2).ToString})
            Dim stepView As WStep = CType(w.Controls.Find("c_pnlStep", True)(0).Controls(0), WStep)
            Assert.True(DarkPixels(stepView) > 20)
            Dim btnNext As Button = CType(w.Controls.Find("c_btnNext", True)(0), Button)
            Dim btnPrev As Button = CType(w.Controls.Find("c_btnPrev", True)(0), Button)
            Assert.False(btnPrev.Enabled)
            btnNext.PerformClick()
            btnNext.PerformClick()
            Assert.Equal(2, CType(w.Controls.Find("c_lbPages", True)(0), ListBox).SelectedIndex)
            Assert.False(btnNext.Enabled)
            Assert.True(btnPrev.Enabled)
        End Using
    End Sub

    ''' <summary>
    ''' A page's *i picture and *p picture beside the tutorial file are shown, with the file given
    ''' with "/" (as the main program gives it) and with "\".
    ''' </summary>
    <Fact>
    Public Sub PicturesBesideTutorialShown()
        Dim sDir As String = IO.Path.Combine(IO.Path.GetTempPath(), "IXTETO_Tut_" & Guid.NewGuid.ToString("N"))
        IO.Directory.CreateDirectory(sDir)
        Using bmp As New Bitmap(80, 80)
            Graphics.FromImage(bmp).Clear(Color.Black)
            bmp.Save(IO.Path.Combine(sDir, "wheel.png"), Imaging.ImageFormat.Png)
        End Using
        IO.File.WriteAllLines(IO.Path.Combine(sDir, "bike.txt"), {"Bike", "none", "", "*s Wheel", "*i wheel.png", "*s Frame", "*p wheel.png", "Beside it.", "*e"})
        For Each sFile As String In {sDir & "/bike.txt", sDir & "\bike.txt"}
            Using w As New WTutorial
                w.Show()
                w.LoadTutorial(sFile)
                Dim stepView As WStep = CType(w.Controls.Find("c_pnlStep", True)(0).Controls(0), WStep)
                Assert.True(DarkPixels(stepView) > 1000, sFile & " *i")
                CType(w.Controls.Find("c_btnNext", True)(0), Button).PerformClick()
                Assert.True(DarkPixels(stepView) > 1000, sFile & " *p")
            End Using
        Next
    End Sub

    ''' <summary>
    ''' A picture given as "<wheel.png", its alignment set by the "<", is shown.
    ''' </summary>
    <Fact>
    Public Sub PictureWithAlignmentShown()
        Dim sDir As String = IO.Path.Combine(IO.Path.GetTempPath(), "IXTETO_Tut_" & Guid.NewGuid.ToString("N"))
        IO.Directory.CreateDirectory(sDir)
        Using bmp As New Bitmap(80, 80)
            Graphics.FromImage(bmp).Clear(Color.Black)
            bmp.Save(IO.Path.Combine(sDir, "wheel.png"), Imaging.ImageFormat.Png)
        End Using
        IO.File.WriteAllLines(IO.Path.Combine(sDir, "bike.txt"), {"Bike", "none", "", "*s Wheel", "*i <wheel.png"})
        Using w As New WTutorial
            w.Show()
            w.LoadTutorial(sDir & "/bike.txt")
            Assert.True(DarkPixels(w.Controls.Find("c_pnlStep", True)(0).Controls(0)) > 1000)
        End Using
    End Sub

    ''' <summary>
    ''' Clicking a "{text#target}" link in a page raises Event_OnLink with its target.
    ''' </summary>
    Private Class CStepClicked : Inherits WStep
        Friend Sub ClickAt(ByVal pt As Point)
            OnMouseDown(New MouseEventArgs(MouseButtons.Left, 1, pt.X, pt.Y, 0))
        End Sub
    End Class

    <Fact>
    Public Sub LinkInPageRaisesOnLink()
        Dim sLink As String = Nothing
        Using f As New Form
            Dim stepView As New CStepClicked
            stepView.Dock = DockStyle.Fill
            f.Controls.Add(stepView)
            f.Show()
            AddHandler stepView.Event_OnLink, Sub(host As Object, e As CEventArgs_OnLink) sLink = e.m_sLink
            Dim zLines As New Collection
            zLines.Add("{Read the whole manual here#topic12}")
            stepView.LoadStep(zLines)
            stepView.ClickAt(New Point(10, 25))
        End Using
        Assert.Equal("topic12", sLink)
    End Sub

    ''' <summary>
    ''' Loads the lines into a step view of 400 by 200 pixels; True when it shows its scroll bar.
    ''' </summary>
    Private Shared Function ScrollBarShown(ByVal zLines As Collection) As Boolean
        Using f As New Form
            f.ClientSize = New Size(400, 200)
            Dim stepView As New WStep
            stepView.Dock = DockStyle.Fill
            f.Controls.Add(stepView)
            f.Show()
            stepView.LoadStep(zLines)
            Return stepView.c_vsb.Visible
        End Using
    End Function

    ''' <summary>
    ''' A page taller than the view gets the scroll bar; a short one does not.
    ''' </summary>
    <Fact>
    Public Sub ScrollBarOnlyForLongPages()
        Dim zLines As New Collection
        zLines.Add("*s Short")
        zLines.Add("One line.")
        Assert.False(ScrollBarShown(zLines))
        For i As Integer = 1 To 30
            zLines.Add("Line " & i.ToString)
        Next
        Assert.True(ScrollBarShown(zLines))
    End Sub

    ''' <summary>
    ''' A line led by a star that is no tag is skipped, and the lines after it still load.
    ''' </summary>
    <Fact>
    Public Sub LinesAfterAnUnknownTagLoaded()
        Dim zLines As New Collection
        zLines.Add("*s Long")
        zLines.Add("*Note: the lines below.")
        For i As Integer = 1 To 30
            zLines.Add("Line " & i.ToString)
        Next
        Assert.True(ScrollBarShown(zLines))
    End Sub
End Class
