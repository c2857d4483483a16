' Hosts a single WNameAndHint control as a properties page and exposes that control's name and
' hint. The control is filled from the store with the given name and hint properties. The page
' counts as valid only while the name text box holds non-blank text. Each name edit asks the
' parent container to re-review its buttons. Window names pass down to the child with
' ".NameAndHint" appended.
Namespace UI_Page
Friend Class WProps_NameAndHint
	Inherits WProps

#Region " Attributes "
	Friend WithEvents c_ParaSettings As New WNameAndHint()
#End Region

#Region " set up "
	Public Overrides Sub SetWinName(ByVal sWinName As String)
		MyBase.SetWinName(sWinName)
		c_ParaSettings.SetWinName(sWinName & ".NameAndHint")
	End Sub 'SetWinName
	Public Overrides Sub ClearWinName()
		MyBase.ClearWinName()
		c_ParaSettings.ClearWinName()
	End Sub 'ClearWinName

	Friend Overrides ReadOnly Property p_sWizardPrompt() As String
		Get
			Return "Set Name and Hint"
		End Get
	End Property
	Friend Overrides ReadOnly Property p_AutoPosition() As IXTETO.UI_General.EAutoPosition
		Get
			Return IXTETO.UI_General.EAutoPosition.VTwoThirds
		End Get
	End Property

	Friend Property p_sNameProperty() As String
		Get
            Return c_ParaSettings.p_sName
        End Get
		Set(ByVal Value As String)
            c_ParaSettings.p_sName = Value
        End Set
	End Property
	Friend ReadOnly Property p_sHintProperty() As String
		Get
            Return c_ParaSettings.c_tbHint.Text
		End Get
	End Property

	''' <summary>
	''' Init has to run before the control's Width is read below, so the page takes the width the
	''' control has once it is set up.
	''' </summary>
	Public Sub New(ByVal store As IXTETO.Store.CStore, ByVal sID As String, ByVal sNameProperty As String, ByVal sHintProperty As String, ByVal NameLabeling As ENameLabeling, ByVal parentProperties As WGenericDlg_EPContainer)
		MyBase.New(store, sID, "Name and hint.", parentProperties)
		SetAllMargins(0)
		c_ParaSettings.Init(store, sNameProperty, sHintProperty)
		' The page is centred in its tab with the settings' designed width (it had none, so it
		' was 0 wide and the tab looked empty).
		Width = c_ParaSettings.Width
		' Fill docking comes after the width is copied, so the control then tracks the page's
		' size.
		c_ParaSettings.Dock = DockStyle.Fill
		Me.Controls.Add(c_ParaSettings)
		c_ParaSettings.m_NameLabling = NameLabeling
		Height = 150
	End Sub
#End Region

#Region " Reformating "
	Friend Overrides Sub Reformat()
		ReformatVerticalNameBodyHint(c_ParaSettings, CNamed.EBodyResize.WidthAndHeight)

	End Sub
#End Region

	''' <summary>
	''' Any edit to the name can change p_IsVallid, so the parent re-checks which buttons it
	''' enables.
	''' </summary>
	Private Sub c_NameAndHint_Event_NameChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_ParaSettings.Event_NameChanged
		m_propertiesParent.ReviewButtenEnabling()
	End Sub

	Public Overrides ReadOnly Property p_IsVallid() As Boolean
		Get
			' Trimming makes a whitespace-only name invalid: "  " trims to "" and the page is not
			' valid.
			Return c_ParaSettings.c_tbName.Text.Trim <> ""
		End Get
	End Property
End Class 'WProps_NameAndHint
End Namespace
