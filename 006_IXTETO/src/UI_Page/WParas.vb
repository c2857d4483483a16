' Hosts a vertically stacked, scrollable list of paragraph controls for one page. Paragraphs live
' in a collection owned by an inner list panel, which sits inside a one-pixel border control with
' a horizontal and a vertical scroll bar beside it. Every structural change (insert, delete, move,
' scroll, resize, split drag) ends in Reformat, which lays out the border and scroll bars from the
' data size; SuspendFormat and ResumeFormat must be called in nested pairs to batch such changes.
' The page also routes keyboard navigation between paragraphs, keeps selection and focus, prints
' paragraphs across pages and supplies dotted names to test scripts.
Namespace UI_Page
Class WParas
	Inherits CMargined
	Friend Event Event_Navigate As IXTETO.UI_General.EventType_Navigate
	Public Event Event_ParaListChanged As IXTETO.general.EventType_NoArgs
	Public Event Event_SelectionChanged As IXTETO.general.EventType_NoArgs
	Friend Event Event_InSituEditStarted As EventType_InSituEditEvent
	Friend Event Event_UnableToContinue As IXTETO.general.EventType_NoArgs
	Public Event Event_ReformatRequestedByContents As IXTETO.general.EventType_NoArgs
	Friend Event Event_ParaDeleted As IXTETO.general.EventType_NoArgs

	Public ReadOnly Property p_iScreenNameSplit() As Integer
		Get
			' The name column split is kept as a fraction of the display width and converted to
			' screen X here; with a display left of 0, width 1000 and a split of 0.3, the client
			' point is x = 300, which PointToScreen then maps.
			Return PointToScreen( _
				New Point( _
					Me.DisplayRectangle.Left + m_ColSplit * Me.DisplayRectangle.Width, _
					0)).X
		End Get
	End Property
	Public ReadOnly Property p_iScreenHintSplit() As Integer
		Get
			' Same conversion as the name split, using the hint fraction (0.6 by default gives x =
			' 600 on a 1000-pixel display width).
			Return PointToScreen( _
				New Point( _
					Me.DisplayRectangle.Left + m_HintSplit * Me.DisplayRectangle.Width, _
					0)).X
		End Get
	End Property

	Private WithEvents c_hscrl As IXTETO.UI_General.CHScrollBar
	Private WithEvents c_vscrl As IXTETO.UI_General.CVScrollBar
	Protected WithEvents c_pnlList As CMargined_Paralist
	Protected WithEvents c_ListBorder As New CMargined_AutoPosition

	Sub SetFrontAndCenter(ByVal cFrontAndCenter As Control)
		' Passed straight to the inner list panel, which owns the paragraph controls.
		c_pnlList.SetFrontAndCenter(cFrontAndCenter)
	End Sub
	Public Event Event_SavableViewChange As IXTETO.general.EventType_NoArgs
	Public Sub OnSavableViewChange()
		RaiseEvent Event_SavableViewChange(Me, New System.EventArgs)
	End Sub
	Public Property p_colorInner() As Color
		Get
			Return c_pnlList.BackColor
		End Get
		Set(ByVal Value As Color)
			c_pnlList.BackColor = Value
		End Set
	End Property


	Private m_bScrollBars As Boolean = True
	Public Property p_bScrollBars() As Boolean
		Get
			Return m_bScrollBars
		End Get
		Set(ByVal Value As Boolean)
			m_bScrollBars = Value
		End Set
	End Property
	Private m_iNextCreationStamp As Integer = 1
	Public Property p_iNextCreationStamp() As Integer
		Get
			Return m_iNextCreationStamp
		End Get
		Set(ByVal value As Integer)
			m_iNextCreationStamp = value
		End Set
	End Property
	''' <summary>
	''' Post-increment: returns the current stamp and advances the counter, so stamps start at 1 and
	''' never repeat within a page unless p_iNextCreationStamp is set back.
	''' </summary>
	Friend Function GetNextCreationStamp() As Integer
		Dim iStamp As Integer
		iStamp = m_iNextCreationStamp
		m_iNextCreationStamp = m_iNextCreationStamp + 1
		Return iStamp
	End Function
	Private m_bAutoFormatParagraphs As Boolean = True
	Public Property p_bAutoFormatParagraphs() As Boolean
		Get
			Return m_bAutoFormatParagraphs
		End Get
		Set(ByVal Value As Boolean)
			m_bAutoFormatParagraphs = Value
		End Set
	End Property
	Public ReadOnly Property m_iDataWidth() As Integer
		Get
			Return c_pnlList.p_sizeData.Width
		End Get
	End Property
	Overridable Property p_iDataHeightOverhead() As Integer
		Get
			Return c_pnlList.p_iDataHeightOverhead
		End Get
		Set(ByVal Value As Integer)
			c_pnlList.p_iDataHeightOverhead = Value
		End Set
	End Property
	Public ReadOnly Property m_iDataHeight() As Integer
		Get
			Return c_pnlList.p_sizeData.Height
		End Get
	End Property
	Public Property m_ptDataTopLeft() As Point
		Get
			Return c_pnlList.p_ptDataTopLeft
		End Get
		Set(ByVal Value As Point)
			c_pnlList.p_ptDataTopLeft = Value
		End Set
	End Property


	Private m_sHintId As String = ""
	Public Sub SetHintId(ByVal sHintId As String)
		c_pnlList.SetHintId(sHintId)
	End Sub
	Friend Sub ClearHelps()
		c_pnlList.ClearLines()
	End Sub
	Public Sub AddHelp(ByVal sHelp As String)
		c_pnlList.AddLine(sHelp)
	End Sub
	Public Sub ClearHelpLines()
		c_pnlList.ClearHelpLines()
	End Sub
	Public Function AddButton(ByVal sButton As String, ByVal colorFace As Color, ByVal iWidth As Integer, ByVal Brightness As EBrightness, Optional ByVal sToolTip As String = "") As CFlatButton
		Return c_pnlList.AddButton(sButton, colorFace, iWidth, Brightness, sToolTip)
	End Function
	Protected Overrides Sub OnContextMenuChanged(ByVal e As System.EventArgs)
		MyBase.OnContextMenuChanged(e)
		' Copies the page's context menu to the list panel so right-clicks over the paragraph area
		' show the same menu.
		c_pnlList.p_ContextMenuStrip = p_ContextMenuStrip
	End Sub

	''' <summary>
	''' Test-script hook: a "CheckState" action whose text names the page type returns the context
	''' menu state in bufferAck; any other check type returns an error string, and all other actions
	''' go to the base class.
	''' </summary>
	Friend Overrides Function DoAct(ByVal idAct As String, ByVal arg As TestScript.CActArg, ByRef bufferAck() As Byte) As String
		Dim sResult As String = ""
		Select Case idAct
			Case "CheckState"
				Dim ta As TestScript.CActArg_Text = arg
				Select Case ta.p_sText0
					Case k_sCheckStateType_Page
						bufferAck = IXTETO.UI_General.modUI_General.MakeContextMenuStateCheck(Me.ContextMenuStrip).MakeBuffer
					Case Else
						sResult = "Checkstate type '" & ta.p_sText0 & "' not recognized."
				End Select
			Case Else
				sResult = MyBase.DoAct(idAct, arg, bufferAck)
		End Select
		Return sResult
	End Function


	''' <summary>
	''' Draws the left and right borders of one printed paragraph using the transform saved before
	''' that paragraph printed, then restores the current transform so later drawing is unaffected.
	''' </summary>
	Private Sub PrintParaSides(ByVal g As Graphics, ByVal m As System.Drawing.Drawing2D.Matrix, ByVal h As Integer)
		Dim pen As New Pen(Color.Black)
		Dim mOld As Drawing2D.Matrix
		mOld = g.Transform
		g.Transform = m
		g.DrawLine(pen, 0, 0, 0, h)
		g.DrawLine(pen, Me.Width, 0, Me.Width, h)
		g.Transform = mOld
		pen.Dispose()
	End Sub
	''' <summary>
	''' Prints paragraphs from PrintPos onward until one reports it is off the page or was only
	''' partly printed; PrintPos is also handed to each paragraph's own PrintPage, and the result is
	''' true once PrintPos points past the last paragraph.
	''' </summary>
	Friend Function PrintPage(ByVal PageContext As IXTETO.general.CPageContext, ByVal PrintPos As IXTETO.general.CPrintPos) As Boolean
		'boolean result means alldone. Also the PrintPos is upsated to next print pos or to end of para list
		Dim m As System.Drawing.Drawing2D.Matrix
		Dim iTopY As Integer
		Dim iPara As Integer
		Dim iSubPara As Integer
		Dim bAlldone As Boolean
		Dim bPrinted As Boolean			'some of  para get printed
		' A sub-paragraph of 0 means printing starts at the top of a paragraph rather than partway
		' through one, so a top rule is drawn and the print Y moves down one pixel.
		If PrintPos.m_iSubPara = 0 Then
			'Under some circumstances, this level automates drawing a top line.
			PageContext.m_graphics.DrawLine(Pens.Black, 0, 0, Me.Width, 0)
			PageContext.MoveNextPrintY(1)
		End If

		iPara = PrintPos.m_iPara
		iSubPara = 0
		bAlldone = False
		bPrinted = False
		While iPara <= p_zParas.Count And Not bAlldone
			' Transform and Y are captured before the paragraph prints, so the side lines span
			' exactly the height the paragraph advanced.
			m = PageContext.m_graphics.Transform
			iTopY = PageContext.m_iPrintPageNextY
			Dim p As CPara
			p = Me.p_Para(iPara)
			Dim ePrintPrepState As IXTETO.general.EPrintPrepState
			' Minimized paragraphs are skipped without printing and without side lines.
			If p.p_MinimizedState = EMinimizedState.Minimized Then
				ePrintPrepState = IXTETO.general.EPrintPrepState.Minimzed
			Else
				ePrintPrepState = p.PrintPage(PageContext, PrintPos)
			End If
			Select Case ePrintPrepState
				Case IXTETO.general.EPrintPrepState.Minimzed
					iPara = iPara + 1
					PrintPos.m_iPara = iPara
					PrintPos.m_iSubPara = 0
					bPrinted = False
				Case IXTETO.general.EPrintPrepState.Visible
					iPara = iPara + 1
					PrintPos.m_iPara = iPara
					PrintPos.m_iSubPara = 0
					bPrinted = True
				' LastVisible stops the loop without advancing m_iPara, so the next page resumes
				' at this paragraph.
				Case IXTETO.general.EPrintPrepState.LastVisible
					bAlldone = True
					bPrinted = True
				Case IXTETO.general.EPrintPrepState.OffPage
					bAlldone = True
			End Select
			If bPrinted Then
				PrintParaSides(PageContext.m_graphics, m, PageContext.m_iPrintPageNextY - iTopY)
			End If
			'set up for next loop round (also if para print returns.
			PageContext.m_PageTop = IXTETO.general.EPageTop.No
		End While
		Return PrintPos.m_iPara > p_zParas.Count
	End Function
	''' <summary>
	''' When drawing with EOffset.Location the graphics origin is moved to this control's location
	''' so the list and paragraphs draw in their own coordinates; the translation is undone at the
	''' end. Paragraphs hidden from view are not drawn.
	''' </summary>
	Friend Overrides Sub Rennder(ByVal g As System.Drawing.Graphics, ByVal offset As IXTETO.general.EOffset)
		Dim iY As Integer							 'transformed positions
		Dim para As IXTETO.UI_Clause.CPara_Clause
		MyBase.Rennder(g, offset)
		If offset = IXTETO.general.EOffset.Location Then
			g.TranslateTransform(Me.Location.X, Me.Location.Y, System.Drawing.Drawing2D.MatrixOrder.Prepend)
		End If

		iY = Me.p_DataTopLeft.Y		'just a start location bellow which we do not expect to draw anything
		c_pnlList.Rennder(g, offset)
		For Each para In Me.p_zParas
			If Not para.p_bIsHiddenFromView Then
				para.Rennder(g, offset)
				iY = para.Bottom
			End If
		Next
		iY = iY + 4					'allow a margin beneath the lowest point of the data, bfore starting the rest of the panel
		If offset = IXTETO.general.EOffset.Location Then
			g.TranslateTransform(-Me.Location.X, -Me.Location.Y, System.Drawing.Drawing2D.MatrixOrder.Prepend)
		End If

	End Sub

	'Name required for checkstate -- item field
	Public Overrides Sub SetWinName(ByVal sWinName As String)
		Dim para As CPara
		MyBase.SetWinName(sWinName)
		For Each para In p_zParas
			para.SetWinName(sWinName & "." & para.p_sWinNameBit)
		Next
		c_hscrl.SetWinName(sWinName & ".c_hscrl")
		c_vscrl.SetWinName(sWinName & ".c_vscrl")
		c_pnlList.SetWinName(sWinName & ".Backing")
	End Sub
	Public Overrides Sub ClearWinName()
		Dim para As CPara
		MyBase.ClearWinName()
		For Each para In p_zParas
			para.ClearWinName()
		Next
		c_hscrl.ClearWinName()
		c_vscrl.ClearWinName()
		c_pnlList.ClearWinName()
	End Sub
	''' <summary>
	''' Paragraph count, read from the list panel's collection.
	''' </summary>
	Friend ReadOnly Property p_iNumParas() As Integer
		Get
			If Not p_zParas Is Nothing Then
				Return p_zParas.Count
			End If
		End Get
	End Property
	''' <summary>
	''' Entering from Down or Right focuses the first paragraph and from Up or Left the last one;
	''' nothing happens when there are no paragraphs.
	''' </summary>
	Friend Function SetFocusFrom(ByVal Direction As EDirectionFrom) As Boolean
		Dim FocusResult As Boolean
		FocusResult = False
		If p_iNumParas > 0 Then
			Dim index As Integer = 0
			Select Case Direction
				Case EDirectionFrom.Down, EDirectionFrom.Right
					index = 1
				Case EDirectionFrom.Up, EDirectionFrom.Left
					index = p_iNumParas
			End Select
			FocusResult = FocusOnPara(index, EFocusTarget.ParagraphPanel, Direction)
		End If
		Return FocusResult
	End Function
	''' <summary>
	''' Indices are 1-based and found by walking the collection, so any index below 1 or above the
	''' count returns Nothing; the previous and next visible paragraph searches rely on that to
	''' stop.
	''' </summary>
	Default Friend ReadOnly Property p_Para(ByVal index As Integer) As CPara
		Get
			For Each c As CPara In p_zParas
				If index = 1 Then
					Return c
				Else
					index = index - 1
				End If
			Next
		End Get
	End Property
	Friend Overloads Sub FocusOnPara(ByVal p As CPara)
		FocusOnPara(p.GetIndex, EFocusTarget.Paragraph, EDirectionFrom.Left)
	End Sub
	Enum EFocusTarget
		Paragraph
		ParagraphPanel
	End Enum
	''' <summary>
	''' The page itself is focused first and only then the target control; the paragraph is scrolled
	''' into view only when the page accepted focus. A ParagraphPanel target uses the paragraph's
	''' own focus target control when it has one.
	''' </summary>
	Friend Overloads Function FocusOnPara(ByVal index As Integer, ByVal FocusTarget As WParas.EFocusTarget, ByVal Direction As EDirectionFrom) As Boolean
		Dim FocusResult As Boolean
		Dim W As System.Windows.Forms.Control
		Dim p As CPara

		FocusResult = False
		p = p_Para(index)
		If Not p Is Nothing Then
			W = p
			If FocusTarget = EFocusTarget.ParagraphPanel And Not p.p_controlFocusTarget Is Nothing Then
				W = p.p_controlFocusTarget
			End If
			If IXTETO.general.modGeneral.FocusOn(Me) Then
				FocusResult = IXTETO.general.modGeneral.FocusOn(W)
				EnsureParaIsShowing(p)
			End If
			Return FocusResult
		Else
			Return FocusResult
		End If

	End Function
	''' <summary>
	''' Steps forward from iPara skipping paragraphs hidden from view; returns -1 once it runs past
	''' the end.
	''' </summary>
	Friend Function GetNextVisiblePara(ByVal iPara As Integer) As Integer
		Dim p As CPara
		Do
			iPara = iPara + 1
			p = p_Para(iPara)
			If Not p Is Nothing Then
				If Not p.p_bIsHiddenFromView Then
					Return iPara
				End If
			End If
		Loop Until p Is Nothing
		Return -1
	End Function
	''' <summary>
	''' Steps backward skipping hidden paragraphs; p_Para returns Nothing at index 0, which ends the
	''' loop with -1.
	''' </summary>
	Friend Function GetPrevVisiblePara(ByVal iPara As Integer) As Integer
		Dim p As CPara
		Do
			iPara = iPara - 1
			p = p_Para(iPara)
			If Not p Is Nothing Then
				If Not p.p_bIsHiddenFromView Then
					Return iPara
				End If
			End If
		Loop Until p Is Nothing
		Return -1
	End Function
	''' <summary>
	''' Keystrokes that arrive from a paragraph's edit control keep focus on the next paragraph's
	''' edit target; otherwise the paragraph itself is focused.
	''' </summary>
	Friend Sub Event_ParaRequestsNavigation(ByVal paraSender As CPara, ByVal Nav As IXTETO.UI_General.Navigation, ByVal NavSource As IXTETO.UI_General.ENavSource)
		Dim eTarget As WParas.EFocusTarget
		Dim iPara As Integer
		eTarget = WParas.EFocusTarget.Paragraph
		If NavSource = IXTETO.UI_General.ENavSource.EditControl Then eTarget = WParas.EFocusTarget.ParagraphPanel
		iPara = paraSender.GetIndex

		Select Case Nav.m_NavType
			Case IXTETO.UI_General.ENavType.Esc	'go from paragraph to paragraph controls
				' Esc inside an edit control steps out to the paragraph; Esc on a paragraph clears
				' selection and focuses the page directly.
				If NavSource = IXTETO.UI_General.ENavSource.EditControl Then
					FocusOnPara(paraSender.GetIndex, EFocusTarget.Paragraph, EDirectionFrom.Left)
				Else
					ClearSelections()
					Me.Focus()	 'transitions straight from para to its form, without going through para-controls
				End If
			Case IXTETO.UI_General.ENavType.Down, IXTETO.UI_General.ENavType.Tab, _
					IXTETO.UI_General.ENavType.Right, IXTETO.UI_General.ENavType.Ret
				Dim iNext As Integer
				iNext = GetNextVisiblePara(iPara)
				' With no further visible paragraph the request is passed outward through
				' Event_Navigate so the parent can move focus off this page.
				If iNext > p_iNumParas Or iNext < 0 Then
					OnNavigate(New IXTETO.UI_General.CEventArgs_Navigate(Nav, NavSource))
				Else
					FocusOnPara(iNext, eTarget, EDirectionFrom.Up)
				End If
			Case IXTETO.UI_General.ENavType.Up, IXTETO.UI_General.ENavType.Left
				Dim iPrev As Integer
				iPrev = GetPrevVisiblePara(iPara)
				If iPrev >= 1 Then
					FocusOnPara(iPrev, eTarget, EDirectionFrom.Down)
				Else
					OnNavigate(New IXTETO.UI_General.CEventArgs_Navigate(Nav, NavSource))
				End If
		End Select
	End Sub
	Protected Overridable Sub OnNavigate(ByVal e As IXTETO.UI_General.CEventArgs_Navigate)
		RaiseEvent Event_Navigate(Me, e)
	End Sub
 
	''' <summary>
	''' Scrolls only when the vertical bar is showing. Positions use the current scroll value, which
	''' is -m_ptDataTopLeft.Y. A paragraph taller than the panel is scrolled only when its top is
	''' above the panel or within 50 pixels of the bottom, and is then placed a gutter below the
	''' panel top (100 pixels, or half the panel when the panel is under 150). A shorter paragraph
	''' is scrolled just enough: with panel height 400, scroll 200 and bottom 450, the new value is
	''' 200 + 450 - 400 = 250.
	''' </summary>
	Friend Sub EnsureParaIsShowing(ByVal p As CPara)
		Dim bScrollAtAll As Boolean
		Dim iBotGutter As Integer
		Dim iOffset As Integer
		If c_vscrl.p_Visible Then
			bScrollAtAll = p.Height > c_pnlList.Height
			iBotGutter = 100
			If iBotGutter > c_pnlList.Height - 50 Then iBotGutter = c_pnlList.Height / 2
			If bScrollAtAll Then
				If p.Top > c_pnlList.Height - 50 Or p.Top < 0 Then
					iOffset = -Me.m_ptDataTopLeft.Y + p.Top - iBotGutter
					If iOffset < 0 Then iOffset = 0
					SetVScrollToPutDataYAtTopOfPanel(iOffset)

				End If
			Else
				If p.Top < 0 Then
					SetVScrollToPutDataYAtTopOfPanel(-Me.m_ptDataTopLeft.Y + p.Top)
				Else
					If p.Bottom > c_pnlList.Height Then
						SetVScrollToPutDataYAtTopOfPanel(-Me.m_ptDataTopLeft.Y + p.Bottom - c_pnlList.Height)
					End If
				End If
			End If
		End If
	End Sub
	Private Sub SetVScrollToPutDataYAtTopOfPanel(ByVal iDataY As Integer)
		' Setting Value raises ValueChanged, whose handler reformats and so moves the paragraphs.
		c_vscrl.Value = iDataY
	End Sub

	Private m_ColSplit As Double = 0.3
	''' <summary>
	''' Setting the split fractions directly does not reformat; SetSplits does.
	''' </summary>
	Friend Property p_dblSplitNameCol() As Double
		Get
			Return m_ColSplit
		End Get
		Set(ByVal value As Double)
			m_ColSplit = value
		End Set
	End Property
	Private m_HintSplit As Double = 0.6
	Friend Property p_dblSplitHintCol() As Double
		Get
			Return m_HintSplit
		End Get
		Set(ByVal value As Double)
			m_HintSplit = value
		End Set
	End Property
	Friend Sub SetSplits(ByVal NameSplit As Double, ByVal HintSplit As Double)
		m_ColSplit = NameSplit
		m_HintSplit = HintSplit
		Reformat()
	End Sub

	Private m_bHintsVisible As Boolean = True
	Friend Property p_bHints_Visible() As Boolean
		Get
			Return m_bHintsVisible
		End Get
		Set(ByVal Value As Boolean)
			m_bHintsVisible = Value
		End Set
	End Property
	Private m_bColumnSplitsVisible As Boolean = False
	Friend Property p_bColumnSplitsVisible() As Boolean
		Get
			Return m_bColumnSplitsVisible
		End Get
		Set(ByVal value As Boolean)
			m_bColumnSplitsVisible = value
		End Set
	End Property
	''' <summary>
	''' Asks each paragraph to recompute its margins, for example after separator visibility
	''' changes.
	''' </summary>
	Friend Sub ReviewParaMargins()
		Dim para As CPara
		For Each para In p_zParas
			para.Revew_Margins()
		Next

	End Sub
	Private m_bSeparatorsVisible As Boolean = False
	Public Property p_bSeparatorsVisible() As Boolean
		Get
			Return m_bSeparatorsVisible
		End Get
		Set(ByVal value As Boolean)
			m_bSeparatorsVisible = value
			ReviewParaMargins()
		End Set
	End Property
	Friend m_bColSplitsDraggable As Boolean = True
	Friend m_iPrefferedHeight As Integer

	Friend m_SplitRollover As EDraggableSplit = EDraggableSplit.None
	''' <summary>
	''' Repaints the page and every paragraph only when the split under the mouse changes, so plain
	''' mouse moves cause no redraw.
	''' </summary>
	Friend Sub Event_OverSplit(ByVal Split As EDraggableSplit)
		Dim s As EDraggableSplit
		s = m_SplitRollover
		m_SplitRollover = Split
		If Split <> s Then
			Me.Refresh()
			Dim para As CPara
			For Each para In p_zParas
				para.Refresh()
			Next
		End If
	End Sub

	Protected c_hsplit As Panel

	''' <summary>
	''' Setting the minimum data width reformats immediately so the horizontal scroll bar reflects
	''' it.
	''' </summary>
	Friend Property p_iMinimumDataWidth() As Integer
		Get
			Return c_pnlList.p_iMinimumDataWidth
		End Get
		Set(ByVal Value As Integer)
			c_pnlList.p_iMinimumDataWidth = Value
			Reformat()
		End Set
	End Property


	Protected Overridable Sub OnSelectionChanged(ByVal e As System.EventArgs)
		RaiseEvent Event_SelectionChanged(Me, e)
	End Sub

	Private m_iRefDimension As Integer = 1			'make default so do not get any divisions by zero in other begin callendars

	Private m_bFormatParasAndScrollBars As Boolean = False 'Some types of page use grid (eg treeview) instead of paras FALSE SHOULD BE REDUNDANT

	Private m_bInFunction_Reformat As Boolean = False
	Private m_EnableVScroll As Boolean = True
	''' <summary>
	''' Reformat runs here only while the vertical bar is showing.
	''' </summary>
	Friend Property p_EnableVScroll() As Boolean
		Get
			Return m_EnableVScroll
		End Get
		Set(ByVal Value As Boolean)
			m_EnableVScroll = Value
			If c_vscrl.p_Visible Then Reformat()
		End Set
	End Property
	Private m_bClearSelectionOnLeaving As Boolean = True
	Public Property p_bClearSelectionOnLeaving() As Boolean
		Get
			Return m_bClearSelectionOnLeaving
		End Get
		Set(ByVal Value As Boolean)
			m_bClearSelectionOnLeaving = Value
		End Set
	End Property
	Protected Overrides Sub OnLeave(ByVal e As System.EventArgs)
		MyBase.OnLeave(e)
		' Leaving the page drops paragraph selection unless p_bClearSelectionOnLeaving was turned
		' off.
		If m_bClearSelectionOnLeaving Then Me.ClearSelections()
	End Sub
	Public ReadOnly Property p_zParas() As Collection
		Get
			Return c_pnlList.p_zParas
		End Get
	End Property

	Friend ReadOnly Property m_dbs() As IXTETO.Element.CDataBase
		Get
			Return m_store.m_dbs
		End Get
	End Property


	''' <summary>
	''' Converts the dragged pixel position to a fraction of the page width and clamps it so the
	''' name split stays at least 0.05 from the left edge, the hint split stays at or below 0.95,
	''' and the two stay at least 0.05 apart. With width 1000, a hint split of 0.6 and the name
	''' split dragged to 700, the name split becomes 0.7 and is clamped to 0.55.
	''' </summary>
	Friend Sub Event_SplitDragged(ByVal DraggingSplit As EDraggableSplit, ByVal iSplit As Integer)
		Select Case DraggingSplit
			Case EDraggableSplit.Hint
				m_HintSplit = iSplit / Me.Width
				If m_HintSplit < m_ColSplit + 0.05 Then m_HintSplit = m_ColSplit + 0.05
				If m_HintSplit > 0.95 Then m_HintSplit = 0.95
			Case EDraggableSplit.Name
				m_ColSplit = iSplit / Me.Width
				If m_ColSplit < 0.05 Then m_ColSplit = 0.05
				' With hints hidden the hint split is pushed to the far right, so the name column
				' may grow up to 0.9.
				If Not m_bHintsVisible Then m_HintSplit = 0.95
				If m_ColSplit > m_HintSplit - 0.05 Then m_ColSplit = m_HintSplit - 0.05
		End Select
		' Split positions are part of the saved view, so listeners are told before the layout is
		' redone.
		OnSavableViewChange()

		Reformat()
		Me.Refresh()

	End Sub


	Private m_bFormatMissed As Boolean = False
	Friend Sub SetGridBorder(ByVal colorGrid As Color)
		c_ListBorder.SetBorder(1, colorGrid)
	End Sub

	Friend Property p_colorGrid() As Color
		Get
			Return c_ListBorder.p_colorBorder
		End Get
		Set(ByVal value As Color)
			c_ListBorder.p_colorBorder = value
		End Set
	End Property

	Private m_store As IXTETO.Store.CStore

	''' <summary>
	''' Builds the control tree: both scroll bars start hidden, and the list panel fills the border
	''' control, which has a one-pixel margin.
	''' </summary>
	Public Sub New(ByVal store As IXTETO.Store.CStore, ByVal BorderStyle As BorderStyle)
		MyBase.new()
		m_store = store
		SetAllMargins(0)
		c_hscrl = New IXTETO.UI_General.CHScrollBar
		c_hscrl.Visible = False
		Controls.Add(c_hscrl)
		c_vscrl = New IXTETO.UI_General.CVScrollBar
		c_vscrl.Visible = False
		Controls.Add(c_vscrl)

		c_pnlList = New CMargined_Paralist
		c_ListBorder = New CMargined_AutoPosition
		c_ListBorder.SetAllMargins(1)
		c_ListBorder.SetControl(c_pnlList, IXTETO.UI_General.EAutoPosition.Fill)
		Controls.Add(c_ListBorder)

		Dim tb As New TextBox
		' The reference dimension is taken from a default text box font height before the minimum
		' data width is set, because that width and the scroll bar size are multiples of it.
		m_iRefDimension = tb.Font.Height
		' The setter calls Reformat, which does no layout while the page has no form and so only
		' records a missed format.
		p_iMinimumDataWidth = m_iRefDimension * 30

		CausesValidation = True
		Reformat()
		SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.UserPaint Or ControlStyles.OptimizedDoubleBuffer, True)
	End Sub

	''' <summary>
	''' The control is removed from the list panel first; the collection entry is then removed by
	''' position, and the loop must exit at once because the collection it enumerates has just
	''' changed. TearDown No keeps the paragraph alive so it can be reinserted, as the move methods
	''' do.
	''' </summary>
	Friend Sub DeletePara(ByVal pDel As CPara, ByVal TearDown As IXTETO.UI_Clause.ETearDown)
		Dim para As CPara
		Dim index As Integer
		Dim iParaCountBefore As Integer
		iParaCountBefore = p_zParas.Count
		c_pnlList.Controls.Remove(pDel)
		index = 1
		For Each para In p_zParas
			If para Is pDel Then
				p_zParas.Remove(index)
				Reformat()
				OnParaDeleted()
				para.ClearWinName()
				If TearDown = IXTETO.UI_Clause.ETearDown.Yes Then IXTETO.general.modGenerlPublic.TearDownAndDispose_ControlTree(para)
				Exit For
			End If
			index = index + 1
		Next

		' Listeners hear of a list change only when the count actually dropped, so a paragraph not
		' in the collection raises nothing.
		If iParaCountBefore <> p_zParas.Count Then
			OnParaListChanged()
		End If
	End Sub
	''' <summary>
	''' Paragraphs, including subclasses of CPara, are gathered first and removed in a second pass
	''' so the Controls collection is not changed while it is being enumerated.
	''' </summary>
	Friend Sub ClearParagraphs()
		Dim c As Control
		Dim para As CPara
		Dim zOld As New Collection
		Dim t As Type
		For Each c In c_pnlList.Controls
			t = c.GetType
			If t Is GetType(CPara) Or t.IsSubclassOf(GetType(CPara)) Then
				para = c
				para.ClearWinName()
				zOld.Add(para)
			End If
		Next
		For Each para In zOld
			IXTETO.general.modGenerlPublic.TearDownAndDispose_ControlTree(para)
			c_pnlList.Controls.Remove(para)
		Next

		c_pnlList.ClearParas()
		Reformat()
		OnSelectionChanged(New System.EventArgs)
		OnParaListChanged()
	End Sub

	Public Overridable Sub OnParaListChanged()
		RaiseEvent Event_ParaListChanged(Me, New System.EventArgs)
	End Sub

	''' <summary>
	''' Insertion position comes from the condition's index: -1 (no condition) or a value above the
	''' count appends; 1 to the count inserts before that item in both the paragraph collection and
	''' the child control order; other values place nothing. Format is suspended around the whole
	''' change.
	''' </summary>
	Public Sub InsertPara(ByVal p As CPara, Optional ByVal pc As CParaCondition = Nothing)
		Dim iParaCountBefore As Integer
		iParaCountBefore = p_zParas.Count
		Dim i As Integer
		Dim index As Integer = -1

		If Not pc Is Nothing Then
			index = pc.m_index
		End If

		'Ensure we only mess with p_zParas once, and do not change the contents of the controls collection again until we have done with p_zParas.
		'Add is harmlessunless there are other controls, which can get confused. Remove doesonly touch controls if the calls out fail.
		i = SuspendFormat()

		If index > p_zParas.Count Or index = -1 Then
			'if add to end
			p_zParas.Add(p)
			c_pnlList.Controls.Add(p)
		Else
			If index > 0 Then
				p_zParas.Add(p,, index)
				c_pnlList.Controls.Add(p)
				c_pnlList.Controls.SetChildIndex(p, index)
			End If
		End If

		' A stored height is applied only when positive, while the minimized state is always
		' copied from the condition.
		If Not pc Is Nothing Then
			If pc.m_iHeight > 0 Then
				p.Height = pc.m_iHeight
			End If
			p.p_MinimizedState = pc.m_MinimizedState
		End If
		p.Event_AddedToParent()
		' A paragraph that already has a creation stamp keeps it, so a paragraph moved by delete
		' and reinsert is not restamped.
		If p.m_iCreationStamp = 0 Then
			p.m_iCreationStamp = GetNextCreationStamp()
		End If

		' Names the new paragraph only when the page itself has a name.
		If Not p_sWinName Is Nothing Then
			p.SetWinName(p_sWinName & "." & p.p_sWinNameBit)
		End If

		' With auto-format off the suspend is released with policy Never, so the insertion neither
		' reformats nor marks a missed format.
		If m_bAutoFormatParagraphs Then
			ResumeFormat(i, IXTETO.general.EResumeAtZeroPolicy.Allways)
		Else
			ResumeFormat(i, IXTETO.general.EResumeAtZeroPolicy.Never)
		End If

		If iParaCountBefore <> p_zParas.Count Then
			OnParaListChanged()
		End If

	End Sub
	Public Sub AddParagraph(ByVal p As CPara, Optional ByVal pc As CParaCondition = Nothing)
		InsertPara(p, pc)
	End Sub
	''' <summary>
	''' 1-based position of the paragraph by reference; 0 means it is not in the list.
	''' </summary>
	Friend Function GetParaIndex(ByVal pSearch As CPara) As Integer
		Dim index As Integer
		Dim para As CPara
		index = 1
		For Each para In p_zParas
			If para Is pSearch Then
				Return index
			End If
			index = index + 1
		Next
		Return 0
	End Function
	''' <summary>
	''' Moves the paragraph above the nearest visible one before it, skipping hidden paragraphs.
	''' With five paragraphs, p at 4 and paragraph 3 visible, the new index is 3: after the delete
	''' the list has four items and inserting before item 3 puts p at position 3. All of it runs
	''' under one suspended format so only the final resume lays out.
	''' </summary>
	Friend Sub MoveParaUp(ByVal p As CPara)
		'lost 2 hours on this function because did not spot the look for visible only bit. (have recently tightly cramed code, and some of this has gone to columns where visible code was omitted deliberately for other reasons.
		'Option of making a global function called from here and columns with parameter required to attempt to reintroduce visible logic attempted, but noted danger of other usage
		Dim iParaIndex As Integer
		Dim i As Integer
		i = SuspendFormat()
		iParaIndex = GetParaIndex(p)
		If iParaIndex > 1 Then
			Dim iNewIndex As Integer = -1
			While iParaIndex > 1 And iNewIndex < 0
				iParaIndex = iParaIndex - 1
				Dim paraSwapOut As CPara = Me.p_Para(iParaIndex)
				If Not paraSwapOut Is Nothing Then
					If Not paraSwapOut.p_bIsHiddenFromView Then
						iNewIndex = iParaIndex
					End If
				End If
			End While
			If iNewIndex >= 0 Then
				DeletePara(p, IXTETO.UI_Clause.ETearDown.No)
				InsertPara(p, New CParaCondition(iNewIndex))
			End If
		End If
		ResumeFormat(i, IXTETO.general.EResumeAtZeroPolicy.Allways)
	End Sub
	''' <summary>
	''' Moves the paragraph below the nearest visible one after it. With p at 2 and paragraph 3
	''' visible, the new index is 3; the delete shifts that paragraph to 2, so inserting before
	''' index 3 lands p just after it. With p at 4 of 5 the new index 5 exceeds the shortened count,
	''' so p is appended.
	''' </summary>
	Friend Sub MoveParaDown(ByVal p As CPara)
		Dim iParaIndex As Integer
		Dim i As Integer
		i = SuspendFormat()
		iParaIndex = GetParaIndex(p)
		If iParaIndex > 0 And iParaIndex < p_zParas.Count Then
			Dim iNewIndex As Integer = -1
			While iParaIndex < p_zParas.Count And iNewIndex < 0
				iParaIndex = iParaIndex + 1
				Dim paraSwapOut As CPara = Me.p_Para(iParaIndex)
				If Not paraSwapOut Is Nothing Then
					If Not paraSwapOut.p_bIsHiddenFromView Then
						iNewIndex = iParaIndex
					End If
				End If
			End While
			If iNewIndex >= 0 Then
				DeletePara(p, IXTETO.UI_Clause.ETearDown.No)
				InsertPara(p, New CParaCondition(iNewIndex))
				OnSavableViewChange()
			End If

		End If
		ResumeFormat(i, IXTETO.general.EResumeAtZeroPolicy.Allways)
	End Sub
	Private Sub OnParaDeleted()
		RaiseEvent Event_ParaDeleted(Me, New System.EventArgs)
	End Sub
	''' <summary>
	''' Drops the store reference before the base class disposes the control tree.
	''' </summary>
	Overloads Protected Sub Dispose(ByVal disposing As Boolean)
		If disposing Then
			If Not m_store Is Nothing Then
				m_store = Nothing
			End If
		End If

		MyBase.Dispose(disposing)
	End Sub

	''' <summary>
	''' Update repaints at once after the relayout rather than waiting for the next paint message.
	''' </summary>
	Friend Sub ChildResized()
		Reformat()
		Update()
	End Sub

	''' <summary>
	''' Moving the data origin reformats at once; Reformat itself then recomputes the origin from
	''' the scroll bar values.
	''' </summary>
	Public Property p_DataTopLeft() As Point
		Get
			Return m_ptDataTopLeft
		End Get
		Set(ByVal Value As Point)
			m_ptDataTopLeft = Value
			Reformat()
		End Set
	End Property
	Private m_iFormatSuspendCount As Integer = 0
	''' <summary>
	''' Each call raises the nesting depth and returns it; that value must be passed back to the
	''' matching ResumeFormat.
	''' </summary>
	Friend Function SuspendFormat() As Integer
		m_iFormatSuspendCount = m_iFormatSuspendCount + 1
		Return m_iFormatSuspendCount
	End Function

	Protected Overrides Sub OnVisibleChanged(ByVal e As System.EventArgs)
		MyBase.OnVisibleChanged(e)
		' Catches up on a layout skipped while the page was hidden or had no form.
		If m_bFormatMissed Then
			Reformat()
		End If
	End Sub
	''' <summary>
	''' Resumes must be made in reverse order of their suspends, which the assert checks. Policy
	''' Never only decrements. At depth 0, Allways reformats and IfMissed reformats only if a format
	''' was skipped; at a deeper level Allways sets the missed flag so the outermost resume with
	''' IfMissed still lays out.
	''' </summary>
	Friend Sub ResumeFormat(ByVal iFormatSuspendCount As Integer, Optional ByVal razp As IXTETO.general.EResumeAtZeroPolicy = IXTETO.general.EResumeAtZeroPolicy.Allways)
		IXTETO.general.modGeneral.gAssert(m_iFormatSuspendCount = iFormatSuspendCount, "")
		m_iFormatSuspendCount = iFormatSuspendCount - 1
		If razp <> IXTETO.general.EResumeAtZeroPolicy.Never Then
			If m_iFormatSuspendCount = 0 Then
				If razp = IXTETO.general.EResumeAtZeroPolicy.Allways Or (razp = IXTETO.general.EResumeAtZeroPolicy.IfMissed And m_bFormatMissed) Then
					Reformat()
				End If
			Else
				If razp = IXTETO.general.EResumeAtZeroPolicy.Allways Then
					m_bFormatMissed = True
				End If
			End If
		End If
	End Sub


	''' <summary>
	''' Lays out only when not already inside Reformat, not suspended, and either on a form or in
	''' print display style; otherwise the skipped layout is recorded for later.
	''' </summary>
	Friend Overrides Sub Reformat()
		Dim iScrollBarDimension As Integer
		Dim po1 As Point
		Dim bNeedHScroll As Boolean
		Dim bHadVScroll As Boolean
		Dim rListBorderMetrics As Rectangle
		Dim rHScrollMetrics As Rectangle
		Dim rVScrollMetrics As Rectangle

		If Not m_bInFunction_Reformat And m_iFormatSuspendCount = 0 And _
				(Not Me.FindForm Is Nothing Or p_DisplayStyle = IXTETO.UI_General.EDisplayStyle.Print) Then
			m_bFormatMissed = False
			m_bInFunction_Reformat = True

			If Not c_hscrl Is Nothing And Not Me.Parent Is Nothing Then
				If c_hscrl.p_Visible Then
					' The data origin is the negative of each visible scroll value, so a vertical
					' value of 120 shifts paragraphs up 120 pixels.
					po1.X = -c_hscrl.Value
				Else
					po1.X = 0
				End If
				If Me.c_vscrl.p_Visible Then
					po1.Y = -c_vscrl.Value
				Else
					po1.Y = 0
				End If
				m_ptDataTopLeft = po1

				' Scroll bars are 1.3 font heights thick; a font height of 13 gives 16.9, stored
				' as 17.
				iScrollBarDimension = 1.3 * m_iRefDimension
				If Not p_bScrollBars Then iScrollBarDimension = 0

				rListBorderMetrics = New Rectangle
				rHScrollMetrics = New Rectangle
				rVScrollMetrics = New Rectangle
				' The list border takes the gap area less room for the vertical bar when it is
				' enabled and for the horizontal bar when it is showing; the bars sit one pixel to
				' the right of and below it.
				rListBorderMetrics.Height = p_VGap 			 'virtual heights and widths, in the pcreen we put the altual ower and righ track around these
				rListBorderMetrics.Width = p_HGap
				If Me.m_EnableVScroll Then rListBorderMetrics.Width = rListBorderMetrics.Width - Me.c_vscrl.Width
				If Me.c_hscrl.p_Visible Then rListBorderMetrics.Height = rListBorderMetrics.Height - iScrollBarDimension
				rListBorderMetrics.X = p_LeftEdge
				rListBorderMetrics.Y = p_TopEdge


				rVScrollMetrics.X = rListBorderMetrics.Width + 1 '1 is for a gap
				rVScrollMetrics.Y = p_TopEdge
				rVScrollMetrics.Width = iScrollBarDimension
				rVScrollMetrics.Height = rListBorderMetrics.Height

				rHScrollMetrics.X = p_LeftEdge
				rHScrollMetrics.Y = rListBorderMetrics.Height + 1
				rHScrollMetrics.Width = rListBorderMetrics.Width
				rHScrollMetrics.Height = iScrollBarDimension


				c_hscrl.Location = rHScrollMetrics.Location
				c_hscrl.Size = rHScrollMetrics.Size
				c_vscrl.Location = rVScrollMetrics.Location
				c_vscrl.Size = rVScrollMetrics.Size

				c_ListBorder.Location = rListBorderMetrics.Location
				c_ListBorder.Size = rListBorderMetrics.Size

				'assert consistency. set Paralist in final size
				c_pnlList.FormatDataToWidth()


				' The horizontal bar's visibility is compared with the new need, and the border
				' height is adjusted by the bar height only when that visibility flips.
				bNeedHScroll = (m_iDataWidth > c_pnlList.Width)
				If bNeedHScroll <> c_hscrl.p_Visible Then
					If bNeedHScroll Then
						c_hscrl.p_Visible = True
						c_ListBorder.Height = c_ListBorder.Height - c_hscrl.Height
					Else
						c_hscrl.p_Visible = False
						c_ListBorder.Height = c_ListBorder.Height + c_hscrl.Height
					End If
				End If
				bHadVScroll = c_vscrl.p_Visible
				c_vscrl.p_Visible = m_iDataHeight > c_pnlList.Height And m_EnableVScroll
				If c_vscrl.p_Visible And Not bHadVScroll Then
					' A vertical bar that has just appeared starts at the top.
					c_vscrl.Value = 0		 'if start the vscrool from scartch, chances are we will want to start it at zeero
				End If

				' Preferred height covers the data height, both overheads, and the space this page
				' uses outside the list panel.
				m_iPrefferedHeight = m_iDataHeight + _
						c_ListBorder.p_VOverhead + _
						c_pnlList.p_VOverhead + _
						(Me.Height - c_pnlList.Height)
				' Scroll range is the full data width with the visible width as the page, and the
				' value is clamped so the last page stays full: data 800 and panel 500 give
				' Maximum 800, LargeChange 500, value at most 300, and SmallChange 160.
				If m_iDataWidth > c_pnlList.Width And c_pnlList.Width > 0 Then
					c_hscrl.Minimum = 0
					c_hscrl.LargeChange = c_pnlList.Width
					c_hscrl.Maximum = m_iDataWidth
					c_hscrl.SmallChange = m_iDataWidth / 5
					If c_hscrl.Value > c_hscrl.Maximum - c_hscrl.LargeChange Then
						c_hscrl.Value = c_hscrl.Maximum - c_hscrl.LargeChange
					End If

				End If
				If m_iDataHeight > c_pnlList.Height And c_vscrl.p_Visible Then
					EnsureVScrollSettings()
				End If
				c_vscrl.Visible = c_vscrl.p_Visible
				c_hscrl.Visible = c_hscrl.p_Visible
			End If

			c_pnlList.Invalidate()

			m_bInFunction_Reformat = False

		Else
			'Window's hidden// stopped
			m_bFormatMissed = True
		End If
		' The base class reformats on every call, including when this class skipped its own
		' layout.
		MyBase.Reformat()
	End Sub
	Protected Overrides Sub OnFontChanged(ByVal e As System.EventArgs)
		MyBase.OnFontChanged(e)
		c_pnlList.Font = Me.Font
	End Sub

	''' <summary>
	''' Range is the data height with the panel height as the page, and the value is clamped into
	''' the scrollable range: data 1000 and panel 400 give SmallChange 20 and a value of at most
	''' 600.
	''' </summary>
	Public Sub EnsureVScrollSettings()
		c_vscrl.Minimum = 0
		c_vscrl.Maximum = m_iDataHeight
		c_vscrl.LargeChange = c_pnlList.Height
		c_vscrl.SmallChange = m_iDataHeight / 50
		If c_vscrl.Value > c_vscrl.Maximum - c_vscrl.LargeChange Or c_vscrl.Value < c_vscrl.Minimum Then
			If c_vscrl.Maximum > c_vscrl.Minimum Then
				Dim iNewValue As Integer
				iNewValue = c_vscrl.Maximum - c_vscrl.LargeChange

				iNewValue = Math.Max(iNewValue, c_vscrl.Minimum)
				iNewValue = Math.Min(iNewValue, c_vscrl.Maximum)
				c_vscrl.Value = iNewValue
			End If

		End If
	End Sub

	''' <summary>
	''' A scroll moves the data origin through Reformat, and Update repaints straight away.
	''' </summary>
	Private Sub c_hscrl_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_hscrl.ValueChanged
		Reformat()
		Update()
	End Sub
	Private Sub c_vscrl_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_vscrl.ValueChanged
		ReformatAndUpdate()
	End Sub
	Public Sub ReformatAndUpdate()
		Reformat()
		Update()
	End Sub
	''' <summary>
	''' Each paragraph's resize bar is a 5-pixel strip right below it across the page's full width;
	''' the first paragraph whose strip contains the point is returned.
	''' </summary>
	Private Function GetParaResizeBarUnderMouse(ByVal x As Integer, ByVal y As Integer) As CPara
		For Each para As CPara In p_zParas
			Dim r As New Rectangle
			r.Y = para.Location.Y + para.Height
			r.X = 0
			r.Width = Me.Width
			r.Height = 5
			If r.Contains(x, y) Then Return para
		Next
		Return Nothing
	End Function



	Protected Overrides Sub OnResize(ByVal e As System.EventArgs)
		MyBase.OnResize(e)
		' Resizing relays out only while auto-format is on.
		If m_bAutoFormatParagraphs Then
			Reformat()
		End If
	End Sub
	''' <summary>
	''' Clears every paragraph's selection and always raises the selection change, even when nothing
	''' was selected.
	''' </summary>
	Friend Sub ClearSelections()
		For Each p As CPara In p_zParas
			p.p_IsSellected = False
		Next
		OnSelectionChanged(New System.EventArgs)
	End Sub

	''' <summary>
	''' Adds to the selection without clearing others and without raising the selection change.
	''' </summary>
	Friend Sub SelectPara(ByVal p As CPara)
		p.p_IsSellected = True
	End Sub


	Friend Function GetSelectedParas() As Collection
		Dim zsel As New Collection
		Dim p As CPara
		For Each p In p_zParas
			If p.p_IsSellected Then
				zsel.Add(p)
			End If
		Next
		Return zsel
	End Function
	Friend Sub Event_ParaRequestsSelection(ByVal e As CEventArgs_Para)
		SelectSinglePara(e.m_para)
	End Sub
	''' <summary>
	''' Single selection: all others are cleared (which raises the selection change) and the
	''' selection change is raised again once this paragraph is selected.
	''' </summary>
	Friend Sub SelectSinglePara(ByVal p As CPara)
		ClearSelections()
		SelectPara(p)
		OnSelectionChanged(New System.EventArgs)
	End Sub
	Friend Sub Event_ParaMouseDown(ByVal e As CEventArgs_Para)
	End Sub
	''' <summary>
	''' A paragraph can be drag-sized when y lies within 3 pixels below its bottom and it allows
	''' user sizing. With bottoms at 100 and 200, y = 202 finds the second paragraph and 202 &lt;
	''' 203 makes it draggable.
	''' </summary>
	Friend Function GetDragablePara(ByVal y As Integer) As CPara
		Dim p As CPara
		'We know we will only look for a mover tab within a couple of pixels of the paras. We can use this information to scurry around looking for the 
		'right para 
		p = GetNearestParaAbove(y)
		If Not p Is Nothing Then
			If y < p.Top + p.Height + 3 And p.p_bCanBeDragSized_ByUser Then
				Return p
			End If
		End If

		Return Nothing
	End Function

	''' <summary>
	''' Walks paragraphs in collection order, which is taken as top-to-bottom, and returns the last
	''' one whose bottom is at or above y; it returns Nothing when y is above the first paragraph's
	''' bottom.
	''' </summary>
	Friend Function GetNearestParaAbove(ByVal y As Integer) As CPara
		Dim pr As CPara
		For Each p As CPara In p_zParas
			If y >= p.Top + p.Height Then
				pr = p
			Else
				Return pr
			End If
		Next
		Return pr


	End Function


	''' <summary>
	''' A press on empty list space clears the selection and focuses the page; a press on a
	''' paragraph's bottom edge starts resizing that paragraph.
	''' </summary>
	Private Sub c_pnlList_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles c_pnlList.MouseDown
		Dim p As CPara
		p = GetDragablePara(e.Y)
		If p Is Nothing Then
			ClearSelections()
			OnSelectionChanged(New System.EventArgs)
			IXTETO.general.modGeneral.FocusOn(Me)
		Else
			p.StartDragingResize()
		End If

	End Sub

	''' <summary>
	''' Shows the vertical resize cursor while the mouse is over a draggable paragraph edge.
	''' </summary>
	Private Sub c_pnlList_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles c_pnlList.MouseMove
		Dim p As CPara
		p = GetDragablePara(e.Y)
		If Not p Is Nothing Then
			Me.Cursor = Cursors.SizeNS
		Else
			Me.Cursor = Cursors.Arrow
		End If

	End Sub

	Private Sub c_pnlList_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles c_pnlList.MouseUp
		' Releases mouse capture on the list panel when the button is released, ending any drag.
		Me.c_pnlList.Capture = False
	End Sub

End Class


End Namespace
