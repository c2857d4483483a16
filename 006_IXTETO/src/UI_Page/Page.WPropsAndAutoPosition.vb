' Provides base windows for a property sheet and two layout helpers. WProps stores the id, title,
' wizard prompt and help links for a window. Its OnSignificantChange raises its own event and also
' notifies the parent container. WProps_Buttons stacks added buttons vertically and centres the
' block, using the size totals kept by AddButton. CMargined_AutoPosition hosts a single control
' and repositions it whenever its own size changes.
Namespace UI_Page
Friend MustInherit Class CMyMarginedControl

	Inherits CMargined

End Class

Friend MustInherit Class WProps

	Inherits CNamed

	'=========================================================================================
	' This class is the parent class of every window that appears inside the property sheet,
	' either as something that is used to alter a property or as a significant caption 
	' (a caption that explains a section of the property sheet). Captions have
	' data members such as title. Property windows have data members such as m_cell, which
	' represents the property that the window will be editing.
	'=========================================================================================
	Friend m_propertiesParent As WGenericDlg_EPContainer
	Friend m_sTitle As String
	Friend m_sId As String
	Friend Event Event_SignificantChange As IXTETO.general.EventType_NoArgs

	Friend m_sWizardPrompt As String = ""

	Friend Event Event_LeavingPage As IXTETO.general.EventType_NoArgs

	Private m_zHelpLinkDescs As New Collection
	Private m_sPopupHelpFile As String = ""

	Public Property p_sPopupHelpFile() As String
		Get
			p_sPopupHelpFile = m_sPopupHelpFile
		End Get
		Set(ByVal sPopupHelpFile As String)
			m_sPopupHelpFile = sPopupHelpFile

		End Set
	End Property

	Public Overridable ReadOnly Property p_zLinkDescs() As Collection
		Get
			p_zLinkDescs = m_zHelpLinkDescs

		End Get
	End Property

	Friend Sub AddHelpLink(ByVal ldHelp As IXTETO.UI_General.CLinkDesc)

		m_zHelpLinkDescs.Add(ldHelp)

	End Sub

	Friend Sub SetWizardPrompt(ByVal sWizardPrompt As String)

		m_sWizardPrompt = sWizardPrompt

	End Sub

	Friend Overridable ReadOnly Property p_sWizardPrompt() As String
		Get
			p_sWizardPrompt = m_sWizardPrompt

		End Get
	End Property

	''' <summary>
	''' Requires m_propertiesParent to be set, because the container is called without a check after
	''' the event is raised.
	''' </summary>
	Friend Sub OnSignificantChange()

		RaiseEvent Event_SignificantChange(Me, New System.EventArgs)
		m_propertiesParent.Event_SignificantChangeInPropertySheet()

	End Sub

	Friend Sub OnLeavingPage(ByVal e As EventArgs)

		RaiseEvent Event_LeavingPage(Me, e)

	End Sub

	''' <summary>
	''' Margins start at zero and the hint is hidden, so subclasses begin with the full client area.
	''' </summary>
	Public Sub New(ByVal store As IXTETO.Store.CStore, ByVal sID As String, ByVal sTitle As String, ByVal propertiesParent As WGenericDlg_EPContainer)
		MyBase.New(store, 1.0, FontStyle.Regular)
		SetAllMargins(0)
		m_sId = sID
		m_propertiesParent = propertiesParent
		m_sTitle = sTitle
		p_IsHintVisible = False
	End Sub

	''' <summary>
	''' Defaults to valid, and subclasses override it to apply their own checks.
	''' </summary>
	Public Overridable ReadOnly Property p_IsVallid() As Boolean
		Get

			p_IsVallid = True
		End Get
	End Property

End Class


Friend Class WProps_Buttons

	Inherits WProps


	''' <summary>
	''' Each button's Text becomes its name suffix, so two buttons with the same text get the same
	''' name.
	''' </summary>
	Public Overrides Sub SetWinName(ByVal sWinName As String)
		MyBase.SetWinName(sWinName)
		Dim b As IXTETO.UI_General.CRadioButton
		For Each b In m_zButtons
			b.SetWinName(sWinName & "." & b.Text)
		Next
	End Sub

	Public Overrides Sub ClearWinName()
		MyBase.ClearWinName()
		Dim b As IXTETO.UI_General.CRadioButton
		For Each b In m_zButtons
			b.ClearWinName()
		Next
	End Sub

	Friend Overrides ReadOnly Property p_AutoPosition() As IXTETO.UI_General.EAutoPosition
		Get
			Return IXTETO.UI_General.EAutoPosition.Fill
		End Get
	End Property

	Public Sub New()
		MyBase.New(Nothing, "", "", Nothing)
		SetWizardPrompt("Choose one")
	End Sub

	Friend m_zButtons As New Collection

	''' <summary>
	''' Centres the block vertically by moving the top edge down by half the unused gap. With p_VGap
	''' 100 and content 40, the edge moves down 30.
	''' </summary>
	Friend Overrides Sub Reformat()
		ReformatHintAndNameToTop()
		SetTopEdge(p_TopEdge + CInt((p_VGap - m_iContentHeight) / 2))
		Dim ctl As Control
		Dim iL As Integer = p_LeftEdge + CInt((p_HGap - m_iContentWidth) / 2)
		For Each ctl In m_zButtons
			ctl.Left = iL
			ctl.Top = p_TopEdge
			' Each button sits at the current top edge, then the edge moves to btm(ctl) plus 3,
			' which matches the 3-pixel gap AddButton counts.
			SetTopEdge(btm(ctl) + 3)
		Next
	End Sub

	Friend m_iContentHeight As Integer = 0
	Friend m_iContentWidth As Integer

	''' <summary>
	''' Height is accumulated with a 3-pixel gap between buttons, so two 20-pixel buttons total 43.
	''' The width recorded is the last button's width, not the widest.
	''' </summary>
	Public Sub AddButton(ByVal btn As Control)
		Controls.Add(btn)
		If m_zButtons.Count > 0 Then
			m_iContentHeight += 3
		End If
		m_iContentHeight += btn.Height
		m_zButtons.Add(btn)
		m_iContentWidth = btn.Width
	End Sub

End Class

Friend Class CMargined_AutoPosition

	Inherits CMargined

	'=================================================================================
	' This class automatically sizes and positions a single control inside the margined
	' area
	'=================================================================================

	Private c_control As Control
	Public ReadOnly Property p_control() As Control
		Get
			p_control = c_control
		End Get
	End Property

	Friend m_AutoPosition As IXTETO.UI_General.EAutoPosition = IXTETO.UI_General.EAutoPosition.Centre

	''' <summary>
	''' The control stays hidden while it is added and positioned, and is shown only afterwards.
	''' </summary>
	Friend Sub SetControl(ByVal c As Control, ByVal AutoPosition As IXTETO.UI_General.EAutoPosition)
		c.Visible = False
		Controls.Add(c)
		' Controls.Add appends, so removing from the front discards older children until only the
		' new control remains.
		While Controls.Count > 1
			Controls.Remove(Controls(0))
		End While
		c_control = c
		m_AutoPosition = AutoPosition
		DoAutoPosition(c_control, m_AutoPosition, -1, -1)
		c.Visible = True
	End Sub

	''' <summary>
	''' Repositions the hosted control before the base class handles the resize.
	''' </summary>
	Protected Overrides Sub OnSizeChanged(ByVal e As System.EventArgs)
		DoAutoPosition(c_control, m_AutoPosition, -1, -1)
		MyBase.OnSizeChanged(e)

	End Sub

End Class

End Namespace
