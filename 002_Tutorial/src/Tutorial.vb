' Shows a multi-step tutorial, read from a text file, in a window with a page list, Previous/Next
' buttons and a hosted step view. LoadTutorial parses the file into CStep objects and stores them
' as list-box items, and p_Step and p_iSteps read the steps back from that list. Every change of
' page goes through SetStep, whether it comes from the buttons, the list selection or loading.
' SetStep keeps the list selection, the button states and m_iCurrentStep in step with each other.
' Links clicked in the step view open a help topic.
Imports System.IO


Public Delegate Sub EventType_NoArgs(ByVal sender As Object, ByVal e As EventArgs)

Public Class WTutorial

    ''' <summary>
    ''' One tutorial page: the title shown in the list, plus the raw file lines that are passed to
    ''' the step view.
    ''' </summary>
    Public Class CStep
        Friend m_sTitle As String = ""
        Friend m_sHeading As String = ""
        Friend m_zLines As New Collection()

        ''' <summary>
        ''' Falls back to the title when no separate heading has been set.
        ''' </summary>
        Public ReadOnly Property p_sHeading() As String
            Get
                If m_sHeading = "" Then Return m_sTitle
                Return m_sHeading
            End Get
        End Property

        Public Sub New(ByVal sTitle As String)

            m_sTitle = sTitle

        End Sub

        Public Sub AddLine(ByVal sLine As String)
            m_zLines.Add(sLine)
        End Sub

        ''' <summary>
        ''' The list box displays items through ToString, so pages appear by their title.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return m_sTitle
        End Function

    End Class

    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        MyBase.OnLoad(e)

        ' Only a single command-line argument is taken as the tutorial path; any other count
        ' leaves the window empty.
        If My.Application.CommandLineArgs.Count = 1 Then
            LoadTutorial(My.Application.CommandLineArgs(0))
        End If

    End Sub

    Public Event Event_Closed As EventType_NoArgs

    Protected Overrides Sub OnClosed(ByVal e As System.EventArgs)
        MyBase.OnClosed(e)

        ' Raised only after the base close handling has run.
        RaiseEvent Event_Closed(Me, New EventArgs())

    End Sub

    Friend m_sTemplate As String = ""
    Friend m_sDataFile As String = ""
    Friend m_sTutorialDir As String = ""
    ''' <summary>
    ''' Starts at -1 so that the first SetStep(0) is not skipped by the same-step guard.
    ''' </summary>
    Private m_iCurrentStep As Integer = -1

    Private WithEvents c_step As IXTETO.UI_Step.WStep


    Public Sub New()

        InitializeComponent()


        c_step = New IXTETO.UI_Step.WStep

        ' The size is given in pixels rather than points.
        c_step.Font = New System.Drawing.Font("Arial", 12, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel)
        c_step.Dock = System.Windows.Forms.DockStyle.Fill

        c_pnlStep.Controls.Add(c_step)

    End Sub

    Public Sub LoadTutorial(ByVal sTutorialFile As String)
        Dim zReader As StreamReader


        If Not sTutorialFile Is Nothing Then
            Dim iLastSlash As Integer

            ' The directory is everything before the last separator ("\" or "/"), so "C:\t\a.txt"
            ' gives "C:\t". With no separator, the previous directory is kept.
            iLastSlash = sTutorialFile.LastIndexOfAny({"\"c, "/"c})
            If iLastSlash >= 0 Then
                m_sTutorialDir = sTutorialFile.Substring(0, iLastSlash)
                c_step.SetTutorialDir(m_sTutorialDir)
            End If
        End If


        ' If the file cannot be opened, the error is swallowed; no steps are added and SetStep(0)
        ' then finds nothing to show.
        Try
            zReader = New StreamReader(sTutorialFile)

        Catch ex As Exception
            zReader = Nothing
        End Try


        If Not zReader Is Nothing Then
            Dim sLine As String
            Dim iLine As Integer

            ' The file's first line becomes the window caption, and iLine then counts the lines
            ' that follow it.
            sLine = zReader.ReadLine()
            Me.Text = sLine
            iLine = 1

            Dim zStep As CStep = Nothing
            While Not zReader.EndOfStream

                sLine = zReader.ReadLine()
                ' A step marker is "*s", one separator character, then the title, so "*s Intro"
                ' gives the title "Intro". Lines of three characters or fewer cannot start a step.
                ' The marker line itself is also stored as the step's first line.
                If sLine.Length > 3 Then
                    If sLine.Substring(0, 2) = "*s" Then
                        zStep = New CStep(sLine.Substring(3))
                        c_lbPages.Items.Add(zStep)
                    End If
                End If
                If Not zStep Is Nothing Then
                    zStep.AddLine(sLine)
                Else
                    ' Before any marker appears, the second and third file lines give the template
                    ' and the data file; any later preamble lines are dropped.
                    If (iLine = 1) Then
                        m_sTemplate = sLine
                    ElseIf (iLine = 2) Then
                        m_sDataFile = sLine
                    End If
                End If
                iLine += 1
            End While

            zReader.Close()
        End If


        SetStep(0)

    End Sub

    Public Sub SetStep(ByVal iStep As Integer)
        Dim zStep As CStep

        ' Setting SelectedIndex below re-enters SetStep through SelectedIndexChanged, and this
        ' guard stops that second call.
        If (iStep = Me.m_iCurrentStep) Then Exit Sub

        zStep = Me.p_Step(iStep)
        If Not zStep Is Nothing Then
            Me.m_iCurrentStep = iStep

            Me.c_step.LoadStep(zStep.m_zLines)

            ' With 3 steps, Next is enabled at steps 0 and 1 and disabled at step 2.
            Me.c_btnNext.Enabled = iStep < (p_iSteps - 1)
            Me.c_btnPrev.Enabled = iStep > 0

            Me.c_lbPages.SelectedIndex = iStep

        End If
    End Sub

    Public ReadOnly Property p_iSteps() As Integer
        Get
            Return c_lbPages.Items.Count
        End Get
    End Property

    Default Public ReadOnly Property p_Step(ByVal iStep As Integer) As CStep
        Get
            ' An index at or past the count yields Nothing, so SetStep ignores it.
            If (iStep < p_iSteps) Then
                Return DirectCast(c_lbPages.Items(iStep), CStep)
            End If
            Return Nothing
        End Get
    End Property

    Private Sub c_btnPrev_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_btnPrev.Click
        If Me.m_iCurrentStep > 0 Then
            SetStep(Me.m_iCurrentStep - 1)
        End If
    End Sub

    Private Sub c_btnNext_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_btnNext.Click
        If (Me.m_iCurrentStep < (p_iSteps - 1)) Then
            SetStep(Me.m_iCurrentStep + 1)
        End If

    End Sub

    Private Sub c_lbPages_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_lbPages.SelectedIndexChanged
        ' SelectedIndex is -1 when nothing is selected, and that is not a step.
        If c_lbPages.SelectedIndex >= 0 Then
            Me.SetStep(c_lbPages.SelectedIndex)
        End If
    End Sub

    Private Sub WTutorial_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub

    Private Sub c_step_EnabledChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_step.EnabledChanged

    End Sub

    Private Sub c_step_Event_OnLink(ByVal host As Object, ByVal e As IXTETO.UI_Step.CEventArgs_OnLink) Handles c_step.Event_OnLink
        Dim sPath As String
        ' The clicked link text is used as a topic ID in a compiled help file kept in a help
        ' folder under the application's startup path.
        sPath = Application.StartupPath & "\help\BrabeVik.chm"
        Help.ShowHelp(Me, sPath, HelpNavigator.TopicId, e.m_sLink)
    End Sub

End Class
