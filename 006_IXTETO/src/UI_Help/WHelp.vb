Namespace UI_Help
    ''' <summary>
    ''' Shows one help page from the help pages folder; its links open through the store. With
    ''' EWithDontShow.Yes a box lets the user hide this page from now on.
    ''' </summary>
    Friend Class WHelp
        Inherits UI_Page.CMargined

        Private WithEvents c_step As New UI_Step.WStep
        Private WithEvents c_cbDontShow As CheckBox
        ''' <summary>
        ''' Also the hint id under which the don't-show choice is saved, so it shares the Hints keys
        ''' of modHelp.
        ''' </summary>
        Private m_sHelpFile As String

        Public Sub New(ByVal store As Store.CStore, ByVal sHelpFile As String, ByVal WithDontShow As EWithDontShow)
            m_store = store
            m_sHelpFile = sHelpFile
            c_step.SetTutorialDir(UI_General.modUI_General.g_sHelpPagesPath)
            ' The page path is the help pages folder, a backslash and the file name. When no
            ' description loads, the step stays empty but the panel still shows.
            Dim desc As UI_Step.CStep_Desc = UI_Step.modStep.LoadStepDesc(UI_General.modUI_General.g_sHelpPagesPath & "\" & sHelpFile)
            If desc IsNot Nothing Then c_step.LoadStep(desc)
            Controls.Add(c_step)
            If WithDontShow = EWithDontShow.Yes Then
                c_cbDontShow = New CheckBox
                c_cbDontShow.Text = "Don't show this again"
                c_cbDontShow.AutoSize = True
                Controls.Add(c_cbDontShow)
            End If
            ' Lays out once now; OnSizeChanged and the margin setter lay out again.
            Reformat()
        End Sub

        Friend Property p_iMargin() As Integer
            Get
                ' Reports the left margin only; the setter sets all four.
                Return p_iLeftMargin
            End Get
            Set(ByVal value As Integer)
                SetAllMargins(value)
                Reformat()
            End Set
        End Property

        Friend Overrides Sub Reformat()
            Dim rect As Rectangle = p_rectMargin
            If c_cbDontShow IsNot Nothing Then
                ' For example, with a margin rectangle 300 high and a box 17 high, the box sits on
                ' the bottom edge and the step gets 300 - 21 = 279, leaving a 4-pixel gap.
                c_cbDontShow.Location = New Point(rect.Left, rect.Bottom - c_cbDontShow.Height)
                rect.Height -= c_cbDontShow.Height + 4
            End If
            c_step.Bounds = rect
            ' The base layout runs after the children are placed.
            MyBase.Reformat()
        End Sub

        Protected Overrides Sub OnSizeChanged(ByVal e As System.EventArgs)
            MyBase.OnSizeChanged(e)
            Reformat()
        End Sub

        Private Sub c_step_Event_OnLink(ByVal host As Object, ByVal e As UI_Step.CEventArgs_OnLink) Handles c_step.Event_OnLink
            m_store.OnLink(New general.CEventArgs_Link(e.m_sLink))
        End Sub

        Private Sub c_cbDontShow_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles c_cbDontShow.CheckedChanged
            ' Only checking saves the choice; unchecking again does not undo it.
            If c_cbDontShow.Checked Then modHelp.HintIsUnwantedMyUser(m_sHelpFile)
        End Sub
    End Class
End Namespace
