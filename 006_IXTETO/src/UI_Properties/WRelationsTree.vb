' Shows a tree of relation windows rooted at one focus window that this control owns, lays it out
' with an 8-pixel margin, sizes itself to fit, and paints the links between the windows onto its
' own surface. SetFocusRelational replaces the root; state and review notifications go through
' EnsureDisplay, which updates the tree's state, redoes layout and repaints. Selection and
' property requests from the windows come back through the Event_ methods and are re-raised as
' this control's events.
Imports IXTETO.Properties
Imports IXTETO.UI_DataDesign
Imports IXTETO.UI_General
Imports IXTETO.UI_Page
Imports IXTETO.Element
Imports IXTETO.Store
Imports IXTETO.General
Imports TestScript

Namespace UI_Properties
    Partial Friend Class WRelationsTree
        Inherits CMargined
        ''' <summary>
        ''' Root window of the tree; it is created in SetFocusRelational and disposed in Clear.
        ''' </summary>
        Private m_wrFocus As WRelational
        ''' <summary>
        ''' Window that currently shows as selected; it is cleared, with a selection event, when
        ''' that window is destroyed or the tree is cleared.
        ''' </summary>
        Private m_wrSelected As WRelational
        Private m_ddi As CDataDictionaryImg
        Friend Event Event_PreferredRectChanged As EventType_NoArgs
        Friend Event Event_PropertiesRequested As EventType_PropertiesRequested
        Friend Event Event_SelectionChanged As EventType_NoArgs

        Protected Overrides Sub OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs)
            MyBase.OnMouseDown(e)
            ' The disposed check comes after the base handlers have run, so focus is requested
            ' only on a live control.
            If m_bDisposed Then Exit Sub
            modGeneral.FocusOn(Me)
        End Sub

        Friend Function MakeCheckState() As TestScript.CCheckState
            If m_wrFocus IsNot Nothing Then
                Return m_wrFocus.MakeCheckState
            End If
            ' With no root, a fixed empty-tree state is reported, so test checks still get a
            ' value.
            Return New CCheckState("RelationlTreeEmpty", Nothing)
        End Function
        Private Sub SetFocusWinName()
            If Not (m_wrFocus Is Nothing) Then
                ' The root's name is derived from this control's name, for example "Tree" gives
                ' "Tree.Focus", so it follows every rename.
                m_wrFocus.SetWinName(p_sWinName & ".Focus")
            End If
        End Sub
        Overrides Sub SetWinName(ByVal sWinName As String)
            MyBase.SetWinName(sWinName)
            SetFocusWinName()
        End Sub
        Overrides Sub ClearWinName()
            MyBase.ClearWinName()
            If m_wrFocus IsNot Nothing Then
                m_wrFocus.ClearWinName()
            End If
        End Sub
        Sub New()
        End Sub
        Friend m_sChangeRejectionMessage As String = ""
        Friend m_linkdescChangeRejectionHelp As CLinkDesc = Nothing
        Friend Sub SetChangeRejectionMessageAndHelpLink(ByVal sMsg As String, ByVal linkdescHelp As CLinkDesc)
            m_sChangeRejectionMessage = sMsg
            m_linkdescChangeRejectionHelp = linkdescHelp
        End Sub

        Protected Overridable Sub OnSelectionChanged(ByVal e As EventArgs)
            RaiseEvent Event_SelectionChanged(Me, e)
        End Sub

        Protected Overridable Sub OnPropertiesRequested(ByVal e As CEventArgs_PropertiesRequested)
            RaiseEvent Event_PropertiesRequested(Me, e)
        End Sub


        Friend Sub RefreshView()
            EnsureDisplay()
        End Sub
        Friend Sub Event_RelationalWindowStateChanged()
            EnsureDisplay()
        End Sub
        Friend Sub Event_RelationalsNeedReviewing()
            EnsureDisplay()
        End Sub

        Friend Sub New(ByVal store As CStore, ByVal ddi As CDataDictionary)
            MyClass.New()
            m_store = store
            SetDataDictionaryImg(m_ddi)
            SetStyle(ControlStyles.UserPaint, True)
        End Sub
        Friend Sub SetDataDictionaryImg(ByVal ddi As CDataDictionaryImg)
            m_ddi = ddi
            Clear()
        End Sub
        Friend Sub Clear()
            ' The root's name is cleared and its children detached before the controls are removed
            ' and the root disposed.
            If m_wrFocus IsNot Nothing Then
                m_wrFocus.ClearWinName()
                m_wrFocus.UnApplyChildren()
            End If
            Controls.Clear()
            If m_wrFocus IsNot Nothing Then m_wrFocus.Dispose()
            m_wrFocus = Nothing
            ' A selection event is raised only when something was actually selected.
            If Not m_wrSelected Is Nothing Then
                m_wrSelected = Nothing
                OnSelectionChanged(New EventArgs())
            End If
            Refresh()
        End Sub
        Friend Sub Event_PropertiesRequestedByRelationalWindow(ByVal p As IPropTarget)
            OnPropertiesRequested(New CEventArgs_PropertiesRequested(p))
        End Sub
        Friend Sub Event_RelationEntered(ByVal wr As WRelational)
            ' Any earlier selection is unmarked first. The event is raised even when wr is already
            ' selected, and wr must not be Nothing.
            If Not m_wrSelected Is Nothing Then
                m_wrSelected.p_bSelected = False
                m_wrSelected = Nothing
            End If
            m_wrSelected = wr
            wr.p_bSelected = True
            OnSelectionChanged(New EventArgs())
        End Sub
        Friend Sub Event_RelationDesctroyed(ByVal wr As WRelational)
            modGeneral.gAssert(Not wr Is Nothing, "")
            If Not wr Is Nothing Then
                ' Destroying an unselected window leaves the selection and raises no event.
                If wr Is m_wrSelected Then
                    m_wrSelected = Nothing
                    OnSelectionChanged(New EventArgs())
                End If
            End If
        End Sub

        Private Sub RedoRelationsWindows()
            ' Child positions are computed before the root is placed at (8,8), and virtual
            ' children are placed after that. The size adds 8 pixels on each side, so a width of
            ' 200 gives 216; with no root the control shrinks to 0 by 0.
            If Not m_wrFocus Is Nothing Then
                m_wrFocus.RedoChildrensPositions()
                m_wrFocus.Left = 8
                m_wrFocus.Top = 8
                m_wrFocus.RepositionVirtualChildren()
                Me.Width = m_wrFocus.m_ivW + 16
                Me.Height = m_wrFocus.m_ivH + 16
            Else
                Me.Height = 0
                Me.Width = 0
            End If
        End Sub

        Friend Sub SetFocusRelational(ByVal r As IRelational)
            Clear()
            If Not r Is Nothing Then
                ' The new root opens expanded and stays hidden while it is named, added and laid
                ' out, so it first appears with its final layout.
                Dim ir As New WRelational(Me, r, ERelationalState.Open)
                m_wrFocus = ir
                ir.Visible = False
                SetFocusWinName()
                Controls.Add(ir)
                EnsureDisplay()
                m_wrFocus.Visible = True
            End If
        End Sub

        Private Sub EnsureDisplay()
            If Not m_wrFocus Is Nothing Then
                m_wrFocus.EnsureState()
                RedoRelationsWindows()
            End If
            ' Invalidation happens even with no root, so links from a cleared tree are erased.
            Invalidate()
        End Sub

        Friend Function MakeRelationalTreeImg() As CRelationalTreeImg
            If Not m_wrFocus Is Nothing Then
                Return m_wrFocus.MakeRelationalTreeImg()
            End If
            ' Nothing means there is no tree to save; SetRelationalTreeImg likewise ignores an
            ' image when there is no root.
            Return Nothing
        End Function

        Friend Sub SetRelationalTreeImg(ByVal rti As CRelationalTreeImg)
            If Not m_wrFocus Is Nothing Then
                m_wrFocus.ApplyRelationalTreeImg(rti)
            End If
        End Sub

        Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
            If Not m_wrFocus Is Nothing Then
                ' The links are drawn on this control itself, so the child windows are painted
                ' over them.
                m_wrFocus.RenderChildConnections(e.Graphics)
            End If
        End Sub

    End Class

End Namespace
