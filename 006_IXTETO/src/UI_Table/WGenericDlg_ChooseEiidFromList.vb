' Shows a choice from a list of objects inside the shared generic dialog, with Cancel, OK and Back
' buttons. Button enabling is recomputed whenever the embedded chooser's selection changes. Back
' closes the dialog with the same OK result while setting a flag, so a caller must read p_bBackOut
' to tell Back from a real OK.
Namespace UI_Table
    Friend Class WGenericDlg_ChooseEiidFromList
        Inherits IXTETO.Store.WGenericDlg_SafeFromGarbageCollection
        Friend m_bBack As Boolean = False
        Private m_bBackout As Boolean = False

        Friend WithEvents m_ChooseEiid As New WChooseEiidr
        ''' <summary>
        ''' The embedded chooser is given the same name with a suffix, so both are named together
        ''' here and cleared together in ClearWinName.
        ''' </summary>
        Friend Overrides Sub SetWinName(ByVal sWinName As String)
            MyBase.SetWinName(sWinName)
            m_ChooseEiid.SetWinName(sWinName & " m_ChooseEiid")
        End Sub

        Friend Overrides Sub ClearWinName()
            MyBase.ClearWinName()
            m_ChooseEiid.ClearWinName()
        End Sub

        Sub New(ByVal store As IXTETO.Store.CStore, ByVal zo As IXTETO.calc.ZObj, ByVal sPrompt As String, ByVal bBack As Boolean)
            MyBase.New(store)
            m_ChooseEiid.SetList(zo)
            m_ChooseEiid.Text = sPrompt
            SetPanel(m_ChooseEiid, IXTETO.UI_General.EAutoPosition.Fill)

            AddButton(IXTETO.UI_General.EGenericBtn.Cancel, "Cancel")
            AddButton(IXTETO.UI_General.EGenericBtn.OK, "OK")
            AddButton(IXTETO.UI_General.EGenericBtn.Other, "Back")

            ' m_bBack must be set before ReviewBtnEnabling reads it, or the Back state would be
            ' computed from the default False.
            m_bBack = bBack
            ReviewBtnEnabling()
            MyBase.p_IsHintVisible = False
            MyBase.p_IsNameVisible = False
            Me.Text = sPrompt
            SetWinName("ChooseEiidFromList")
        End Sub

        Protected Overrides Sub OnClosing(ByVal e As System.ComponentModel.CancelEventArgs)
            MyBase.OnClosing(e)
            ClearWinName()
        End Sub

        Public Sub ReviewBtnEnabling()
            ' Called at construction and on every selection change; the first flag is True only
            ' while something is selected, and the third follows the bBack argument.
            SetButtonEnableState(Not p_objSelected Is Nothing, True, m_bBack, False)
        End Sub
        Public ReadOnly Property p_objSelected() As IXTETO.calc.IObj
            Get
                Return m_ChooseEiid.p_objSelected
            End Get
        End Property

        Private Sub m_ChooseEiid_Event_SelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_ChooseEiid.Event_SelectionChanged
            ReviewBtnEnabling()
        End Sub

        Private Sub m_ChooseEiid_Event_SelectionDoubleClicked(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_ChooseEiid.Event_SelectionDoubleClicked
            ' A double-click accepts the current selection as if OK were pressed.
            CloseWithResult(IXTETO.UI_General.EGenericDlgResult.OK)
        End Sub

        Protected Overrides Function Event_Other() As IXTETO.UI_General.EEventBtnResult
            ' The flag is set before closing, so it is already readable when the dialog returns to
            ' its caller.
            m_bBackout = True
            CloseWithResult(IXTETO.UI_General.EGenericDlgResult.OK)
            Return IXTETO.UI_General.EEventBtnResult.OK
        End Function

        Public ReadOnly Property p_bBackOut() As Boolean
            Get
                Return m_bBackout
            End Get
        End Property

    End Class

End Namespace
