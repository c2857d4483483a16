' Draws its own tab strip, wrapping headers onto as many rows as the control's width needs, and
' keeps only the selected tab's control as a child at any time. Adding a tab, selecting one,
' resizing or changing the font all run Reformat. Reformat measures the titles, splits the tabs
' into rows, moves the selected tab's row to the bottom next to the body, and sizes the selected
' control below the headers. A mouse click inside a header rectangle selects that tab by key.
' OnPaint draws each header and a frame that leaves a gap under the selected one.
Namespace UI_General
Public Class WTabControl
    Inherits IXTETO.UI_Page.CMargined

#Region "Public Events"

	Friend Event Event_SelectedTabChanged As IXTETO.general.EventType_NoArgs
	Friend Event Event_TabHeaderClicked As IXTETO.general.EventType_NoArgs

#End Region

#Region "Lights out"

	''' <summary>
	''' Only the selected tab's control is in Controls, so every other tab's control is torn down
	''' here explicitly.
	''' </summary>
	Public Overrides Sub DoTearDown()

		MyBase.DoTearDown()

        Dim control As Control
        Dim TabPage As UI_Tabbed.WTab
		For Each TabPage In m_zTabs
			control = TabPage.p_control
			If Not control Is Nothing Then    ' the tabs may not all have had their control set yet if we are still building the dialog
                If Not Controls.Contains(control) Then
                    IXTETO.general.TearDown_ControlTree(control)
                End If
            End If
		Next

	End Sub

    ''' <summary>
    ''' Tab controls not currently parented here are disposed explicitly; the selected one is a
    ''' child and goes with the base disposal of child controls.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)

        If disposing Then
            Dim control As Control
            Dim TabPage As UI_Tabbed.WTab
            For Each TabPage In m_zTabs
                control = TabPage.p_control
                If Not control Is Nothing Then    ' the tabs may not all have had their control set yet if we are still building the dialog

                    If Not Me.Controls.Contains(control) Then
                        control.Dispose()
                    End If

                End If
            Next
        End If

        MyBase.Dispose(disposing)
    End Sub
#End Region

#Region "Raising Events"

	Protected Sub OnTabHeaderClicked()
		RaiseEvent Event_TabHeaderClicked(Me, New EventArgs)
	End Sub

	Protected Overridable Sub OnSelectedTabChanged()
		RaiseEvent Event_SelectedTabChanged(Me, New EventArgs)
	End Sub

#End Region

#Region "Tabs"

	Friend ReadOnly Property p_zTabs() As Collection
		Get
			Return m_zTabs
		End Get
	End Property

	''' <summary>
	''' An empty key falls back to the title. Collection.Add raises on a duplicate key, so two tabs
	''' cannot share a key. The first tab added becomes selected, and layout and painting are redone
	''' at once.
	''' </summary>
	Friend Function AddTabWithKey(ByVal c As Control, ByVal sTitle As String, Optional ByVal sKey As String = "", Optional ByVal objectTag As Object = Nothing) As UI_Tabbed.WTab
		If sKey = "" Then sKey = sTitle
		Dim tp As New UI_Tabbed.WTab(Me, c, sTitle, sKey)
		m_zTabs.Add(tp, sKey)
		tp.tag = objectTag
		Event_TabAdded(tp)
		EnsureATabIsSelectedIfPossible()
		Reformat()
		Invalidate()
		Update()
		AddTabWithKey = tp
	End Function

	''' <summary>
	''' Hook for subclasses, called after the tab is stored but before selection and layout.
	''' </summary>
	Friend Overridable Sub Event_TabAdded(ByVal t As UI_Tabbed.WTab)
	End Sub

	Friend Function AddTab(ByVal c As Control, ByVal sTitle As String, Optional ByVal objectTag As Object = Nothing) As UI_Tabbed.WTab
		AddTab = AddTabWithKey(c, sTitle, sTitle, objectTag)
	End Function

	''' <summary>
	''' Tabs keyed by their key, in insertion order, with 1-based item indexes.
	''' </summary>
	Private m_zTabs As New Collection
	''' <summary>
	''' Header rows in drawing order; the last row is drawn lowest, touching the body.
	''' </summary>
	Private m_aLines As New List(Of Collection)
	''' <summary>
	''' Key of the selected tab, or "" while none is selected.
	''' </summary>
	Private m_sSelectedTab As String = ""
	''' <summary>
	''' Y coordinate where the header rows end and the body begins.
	''' </summary>
	Private m_iHeaderBottom As Integer

#End Region

#Region "Formatting stuff"

	Protected Overrides Sub OnSizeChanged(ByVal e As System.EventArgs)
		MyBase.OnSizeChanged(e)
        Reformat()
        Invalidate()
        Update()
    End Sub

	Protected Overrides Sub OnFontChanged(ByVal e As System.EventArgs)
		MyBase.OnFontChanged(e)
		Reformat()
	End Sub

	''' <summary>
	''' Example: width 200 and titles measuring 80, 90 and 50 give widths 92, 102 and 62. The
	''' running x goes 92, then 194 (still within 200), then 256, which starts a new row at 62. That
	''' yields rows [A,B] and [C]; if B is selected, the rows become [C] then [A,B].
	''' </summary>
	Friend Overrides Sub Reformat()

		Dim g As Graphics = Me.CreateGraphics
		Dim iLineHeight As Integer = Font.Height
		Dim sz As SizeF
		Dim tab As UI_Tabbed.WTab
		Dim tp2 As UI_Tabbed.WTab
		Dim x As Integer
		Dim w As Integer
		Dim zLineNew As Collection
		Dim iWidthMax As Integer

		iWidthMax = Me.Width
		m_aLines.Clear()
		zLineNew = New Collection
		m_aLines.Add(zLineNew)
		x = 0
		For Each tab In m_zTabs
			sz = g.MeasureString(tab.p_sTitle, Font)
			w = CInt(sz.Width) + 12
			tab.p_width = w
			x += w
			' The Count check puts a title wider than the control alone on its row instead of
			' leaving an empty row.
			If x > iWidthMax And zLineNew.Count > 0 Then
				zLineNew = New Collection
				m_aLines.Add(zLineNew)
				x = w
			End If
            zLineNew.Add(tab)
        Next
        g.Dispose()

        Dim SelectedTabLine As Integer = 0
		If m_sSelectedTab <> "" Then
			' move the tab that contains the selected tab page to the last line (if it aint already there)
            SelectedTabLine = GetLine(m_sSelectedTab)
			zLineNew = m_aLines.Item(SelectedTabLine)
			m_aLines.RemoveAt(SelectedTabLine)
			m_aLines.Add(zLineNew)
		End If

		Dim top As Integer = 0
		Dim left As Integer = 0
		Dim y As Integer
		Dim h As Integer
		Dim iOuterLeft As Integer = 0

		Dim sTitle As String = m_sSelectedTab

        ' With one row, headers shift down 2 px so the selected header, raised by 2, does not
        ' start above 0.
        If m_aLines.Count = 1 Then
            top = top + 2
        End If

        For Each zLine As Collection In m_aLines
			For Each tp2 In zLine
				If tp2.p_sKey = sTitle Then
					' The selected header is 2 px higher and 2 px taller, so it stands out and
					' reaches the body line.
					y = top - 2
					h = iLineHeight + 6
				Else
					y = top
					h = iLineHeight + 4
				End If
				tp2.SetLeftTopHeight(left, y, h)
				left += tp2.p_width
			Next
			top += iLineHeight + 4
			left = iOuterLeft
		Next

		' Equals rows × (font height + 4), plus 2 when there is only one row.
		m_iHeaderBottom = top

		Dim t As UI_Tabbed.WTab = Me.p_SelectedTab
        If Not t Is Nothing Then
            ' The body control is inset 1 px inside the frame drawn in OnPaint.
            t.p_control.Location = New Point(DisplayRectangle.Left + 1, m_iHeaderBottom + 1)
            t.p_control.Size = New Size(DisplayRectangle.Width - 2, DisplayRectangle.Height - m_iHeaderBottom - 2)
        End If

        MyBase.Reformat()
    End Sub

	Protected Overrides Sub OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs)
		MyBase.OnMouseDown(e)
		' Clicks arriving after disposal, or when focus cannot be taken, are ignored.
		If m_bDisposed Then Exit Sub    ' zombie
		If Not general.FocusOn(Me) Then Exit Sub

		Dim tab As UI_Tabbed.WTab
		For Each tab In m_zTabs
			' The first tab whose header rectangle contains the point wins.
			If tab.p_rect.Contains(e.Location) Then
				SelectTab(tab.p_sKey)
				OnTabHeaderClicked()
				Exit Sub
			End If
		Next
	End Sub

    Private Function GetLine(ByVal sTabTitle As String) As Integer
        Dim zLine As Collection
        Dim tab As UI_Tabbed.WTab

        ' Returns the index of the row holding the key, or 0 when the key is not found.
        For index As Integer = 0 To m_aLines.Count - 1
            zLine = m_aLines.Item(index)
            For Each tab In zLine
                If tab.p_sKey = sTabTitle Then
                    Return index
                End If
            Next
        Next

        Return 0

    End Function

#End Region

#Region "Selecting stuff"

	Friend ReadOnly Property p_SelectedTab() As UI_Tabbed.WTab
		Get
			If m_sSelectedTab <> "" Then
				Return Me.p_tab(m_sSelectedTab)
			End If
			Return Nothing
		End Get
	End Property

	Default Friend ReadOnly Property p_tab(ByVal sTitle As String) As UI_Tabbed.WTab
		Get
			' An unknown key leaves the property's value unassigned, so Nothing is returned.
			If Me.m_zTabs.Contains(sTitle) Then p_tab = Me.m_zTabs.Item(sTitle)
		End Get
	End Property

	Friend Sub SelectTab(ByVal sTab As String)

		' Reselecting the current tab does nothing; an unknown key also changes nothing.
		If m_sSelectedTab = sTab Then Exit Sub
		Dim t As UI_Tabbed.WTab = Me.p_tab(sTab)
        If Not t Is Nothing Then
            Dim ts As UI_Tabbed.WTab = Me.p_SelectedTab
            ' The old control is swapped out for the new one, so only one tab's control is ever a
            ' child.
            If Not ts Is Nothing Then Controls.Remove(ts.p_control)
            Controls.Add(t.p_control)
            m_sSelectedTab = sTab
            Me.OnSelectedTabChanged()
            Reformat()
            Invalidate()
            Update()
        End If
    End Sub

	Private Sub EnsureATabIsSelectedIfPossible()
		If m_zTabs.Count > 0 Then
			If Me.p_SelectedTab Is Nothing And m_zTabs.Count > 0 Then
				SelectTab(DirectCast(m_zTabs.Item(1), UI_Tabbed.WTab).p_sKey)
			End If
		Else
			SelectTab("")
		End If
	End Sub

#End Region

#Region "Rendering"

	Public Sub New()
		' All drawing happens in OnPaint and is double-buffered.
		SetStyle(ControlStyles.ContainerControl Or ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer, True)
	End Sub

	Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
		MyBase.OnPaint(e)
		Dim zLine As Collection
		Dim t As UI_Tabbed.WTab

		Dim x1 As Integer = 0
		Dim x2 As Integer = 0
        For Each zLine In m_aLines
            For Each t In zLine
                t.Render(e.Graphics, Font)
                ' Records the selected header's horizontal span, so the top frame line can skip
                ' it.
                If t.p_sKey = m_sSelectedTab Then
                    x1 = t.p_rect.Left
                    x2 = t.p_rect.Right
                End If
            Next
        Next

		Dim x As Integer = 0
		Dim w As Integer = Me.Width
		Dim h As Integer = Me.Height
		Dim yBodyTop As Integer = m_iHeaderBottom
		Dim xl As Integer = x
		Dim xr As Integer = w - 1
		Dim yb As Integer = h - 1

		' draw a frame
		If x1 > 0 Then
			' The left part of the top line is drawn only when the selected header does not start
			' at x = 0.
			e.Graphics.DrawLine(SystemPens.ButtonHighlight, xl, yBodyTop, x1, yBodyTop)
		End If
		' The right part is skipped when the selected header reaches the right edge.
		If x2 <= xr Then
			e.Graphics.DrawLine(SystemPens.ButtonHighlight, x2, yBodyTop, xr, yBodyTop)
		End If
		' Shadow on the right and bottom and highlight on the left give a raised look.
		e.Graphics.DrawLine(SystemPens.ButtonShadow, xr, yBodyTop, xr, yb)
		e.Graphics.DrawLine(SystemPens.ButtonShadow, xr, yb, xl, yb)
		e.Graphics.DrawLine(SystemPens.ButtonHighlight, xl, yb, xl, yBodyTop)
	End Sub

#End Region

End Class
End Namespace
