Imports IXTETO.general

Namespace UI_Tabbed
    ''' <summary>
    ''' Tab strip whose pages are ITab controls: it tells them when they are revealed, hidden and
    ''' removed, keeps the right-anchored buttons in a row from the right edge, and shows a panel
    ''' while it has no tabs.
    ''' </summary>
    Friend Class WTabs
        Inherits UI_General.WTabControl

        Friend Enum EWithTearDown
            Yes
            No
        End Enum

        Friend m_env As calc.IEnv
        Friend m_cmr As UI_Commands.CCmdManager_Repository
        Private m_bSuspendRevealedEvent As Boolean = False
        Private m_tabRevealed As WTab
        Private m_cShowWhenEmpty As Control
        Private m_cFrontAndCenter As Control
        Private m_cRightLimit As Control
        Private m_iMargin As Integer = 4
        Private m_bFade As Boolean = False
        Private m_colorFadeTop As Color
        Private m_colorFadeBottom As Color

        Public Overridable ReadOnly Property p_etContext() As Element.CElementType
            Get
                Return Nothing
            End Get
        End Property

        Public Overridable ReadOnly Property p_eiidContext() As Element.CEIID
            Get
                Return Nothing
            End Get
        End Property

#Region "Tabs"
        Friend Event Event_TabHasBeenAdded As EventType_NoArgs

        Friend Overrides Sub Event_TabAdded(ByVal t As WTab)
            MyBase.Event_TabAdded(t)
            SetTabWinName(t)
            RaiseEvent Event_TabHasBeenAdded(Me, New EventArgs)
        End Sub

        ''' <summary>
        ''' A tab's page is named after this strip and the tab's title, so "X" and title "Fruits"
        ''' give "X.Fruits" (a key, such as a table's field id, differs between the recording and
        ''' the playing instance); until the strip has a name its pages stay unnamed.
        ''' </summary>
        Private Sub SetTabWinName(ByVal t As WTab)
            If p_sWinName <> "" AndAlso TypeOf t.p_control Is UI_General.IWinName Then DirectCast(t.p_control, UI_General.IWinName).SetWinName(p_sWinName & "." & t.p_sTitle)
        End Sub

        ''' <summary>
        ''' A retitled tab's page gives up its old name and is named after the new title.
        ''' </summary>
        Friend Sub RenameTabWin(ByVal t As WTab)
            If TypeOf t.p_control Is UI_General.IWinName Then DirectCast(t.p_control, UI_General.IWinName).ClearWinName()
            SetTabWinName(t)
        End Sub

        Public Overrides Sub SetWinName(ByVal sWinName As String)
            MyBase.SetWinName(sWinName)
            For Each t As WTab In p_zTabs
                SetTabWinName(t)
            Next
        End Sub

        Public Overrides Sub ClearWinName()
            MyBase.ClearWinName()
            For Each t As WTab In p_zTabs
                If TypeOf t.p_control Is UI_General.IWinName Then DirectCast(t.p_control, UI_General.IWinName).ClearWinName()
            Next
        End Sub

        Friend Overloads Sub SelectTab(ByVal t As WTab)
            SelectTab(t.p_sKey)
        End Sub

        Friend Function GetTabByName(ByVal sName As String) As WTab
            For Each t As WTab In p_zTabs
                If t.p_sTitle = sName Then Return t
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' The tab is told it is removed; with Yes its control is torn down and disposed. When the
        ''' selected tab goes, the first remaining tab is selected.
        ''' </summary>
        Friend Sub RemoveTab(ByVal t As WTab, ByVal WithTearDown As EWithTearDown)
            If t Is Nothing Then Exit Sub
            Dim bSelected As Boolean = t Is p_SelectedTab
            If bSelected Then Controls.Remove(t.p_control)
            p_zTabs.Remove(t.p_sKey)
            If t Is m_tabRevealed Then m_tabRevealed = Nothing
            If TypeOf t.p_control Is ITab Then DirectCast(t.p_control, ITab).Event_Removed()
            If TypeOf t.p_control Is UI_General.IWinName Then DirectCast(t.p_control, UI_General.IWinName).ClearWinName()
            If WithTearDown = EWithTearDown.Yes Then TearDownAndDispose_ControlTree(t.p_control)
            If bSelected AndAlso p_zTabs.Count > 0 Then SelectTab(DirectCast(p_zTabs(1), WTab).p_sKey)
            Reformat()
            Invalidate()
        End Sub

        ''' <summary>
        ''' While True, selecting a tab does not tell it it was revealed; setting False again tells
        ''' the tab selected meanwhile.
        ''' </summary>
        Friend Property p_bSuspendRevealedEvent() As Boolean
            Get
                Return m_bSuspendRevealedEvent
            End Get
            Set(ByVal value As Boolean)
                m_bSuspendRevealedEvent = value
                If Not value Then ReviewRevealedTab()
            End Set
        End Property

        Protected Overrides Sub OnSelectedTabChanged()
            If Not m_bSuspendRevealedEvent Then ReviewRevealedTab()
            MyBase.OnSelectedTabChanged()
        End Sub

        Private Sub ReviewRevealedTab()
            Dim t As WTab = p_SelectedTab
            If t Is m_tabRevealed Then Exit Sub
            If m_tabRevealed IsNot Nothing AndAlso TypeOf m_tabRevealed.p_control Is ITab Then
                DirectCast(m_tabRevealed.p_control, ITab).Event_Hidden()
            End If
            m_tabRevealed = t
            If t IsNot Nothing AndAlso TypeOf t.p_control Is ITab Then
                DirectCast(t.p_control, ITab).Event_Revealed()
            End If
        End Sub

        ''' <summary>
        ''' A key from the form goes to the selected tab; False when no tab takes it.
        ''' </summary>
        Friend Function ProcessCmdKey_FromForm(ByVal key As Keys) As Boolean
            Dim t As WTab = p_SelectedTab
            If t IsNot Nothing AndAlso TypeOf t.p_control Is IProcessCmdKey Then
                Return DirectCast(t.p_control, IProcessCmdKey).ProcessCmdKey_FromForm(key)
            End If
            Return False
        End Function

        Protected Overrides Sub OnMouseDoubleClick(ByVal e As MouseEventArgs)
            MyBase.OnMouseDoubleClick(e)
            For Each t As WTab In p_zTabs
                If t.p_rect.Contains(e.Location) AndAlso TypeOf t.p_control Is ITab Then
                    DirectCast(t.p_control, ITab).Event_TabDoubleClicked()
                    Exit For
                End If
            Next
        End Sub
#End Region

#Region "Layout"
        ''' <summary>
        ''' The gap between the right-anchored buttons.
        ''' </summary>
        Friend Property p_iMargin() As Integer
            Get
                Return m_iMargin
            End Get
            Set(ByVal value As Integer)
                m_iMargin = value
            End Set
        End Property

        Friend Property p_cRightLimit() As Control
            Get
                Return m_cRightLimit
            End Get
            Set(ByVal value As Control)
                m_cRightLimit = value
            End Set
        End Property

        ''' <summary>
        ''' Right-anchored buttons are placed side by side leftwards from the right edge.
        ''' </summary>
        Friend Overrides Sub Reformat()
            Dim x As Integer = -m_iMargin
            For Each pos As UI_Page.CPositionable In m_zPositionables
                If pos.m_XOrigin = UI_Page.EXOrigin.Right Then
                    x -= pos.m_control.Width
                    pos.m_ptOffset.X = x
                    x -= m_iMargin
                End If
            Next
            MyBase.Reformat()
            ReviewShowWhenEmpty()
        End Sub

        ''' <summary>
        ''' c is shown in the middle while there are no tabs.
        ''' </summary>
        Friend Sub SetShowWhenEmpty(ByVal c As Control)
            If m_cShowWhenEmpty IsNot Nothing Then Controls.Remove(m_cShowWhenEmpty)
            m_cShowWhenEmpty = c
            If c IsNot Nothing Then Controls.Add(c)
            ReviewShowWhenEmpty()
        End Sub

        Private Sub ReviewShowWhenEmpty()
            If m_cShowWhenEmpty Is Nothing Then Exit Sub
            m_cShowWhenEmpty.Visible = p_zTabs.Count = 0
            CenterInDisplay(m_cShowWhenEmpty)
        End Sub

        ''' <summary>
        ''' Nothing takes the current front control away.
        ''' </summary>
        Friend Sub SetFrontAndCenter(ByVal c As Control)
            If m_cFrontAndCenter IsNot Nothing Then Controls.Remove(m_cFrontAndCenter)
            m_cFrontAndCenter = c
            If c IsNot Nothing Then
                CenterInDisplay(c)
                c.Anchor = AnchorStyles.None
                Controls.Add(c)
                c.BringToFront()
            End If
        End Sub

        Private Sub CenterInDisplay(ByVal c As Control)
            c.Left = DisplayRectangle.Left + CInt((DisplayRectangle.Width - c.Width) / 2)
            c.Top = DisplayRectangle.Top + CInt((DisplayRectangle.Height - c.Height) / 2)
        End Sub
#End Region

#Region "Looks"
        Friend Sub SetBackgroundMode_Fade(ByVal colorTop As Color, ByVal colorBottom As Color)
            m_bFade = True
            m_colorFadeTop = colorTop
            m_colorFadeBottom = colorBottom
            Invalidate()
        End Sub

        Friend Sub SetTwoDeeLineMode(ByVal colorLine As Color)
            SetBorder(1, colorLine)
        End Sub

        Protected Overrides Sub OnPaintBackground(ByVal pevent As PaintEventArgs)
            If m_bFade AndAlso Width > 0 AndAlso Height > 0 Then
                Using br As New Drawing2D.LinearGradientBrush(ClientRectangle, m_colorFadeTop, m_colorFadeBottom, Drawing2D.LinearGradientMode.Vertical)
                    pevent.Graphics.FillRectangle(br, ClientRectangle)
                End Using
            Else
                MyBase.OnPaintBackground(pevent)
            End If
        End Sub
#End Region

    End Class
End Namespace
