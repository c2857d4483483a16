' Stacks popup-style buttons vertically inside a panel and reports each click by the button's
' caption, and lets a relational own and tear down one child relational window. Each CButton_Event
' passes its click to the owning panel's OnBtnClick, which raises Event_BtnClick carrying the
' caption. Buttons are kept in m_zButtons keyed by prompt, so later lookups and enabling go by
' prompt text. AddButton sizes the panel height to fit all buttons, and Reposition stacks and
' centres them whenever the panel's size changes. CRelational_Child attaches a window with
' SetRelationalWindow and removes it with ClearRelatoinalWindow, and folds that window's check
' state into its own.
Option Strict On
Option Explicit On 

Namespace UI_Properties
Friend Class CButton_Event
	Inherits UI_General.CButton

	Private m_ButtonPanel As CButtonPanel

	Public Sub New(ByVal sPrompt As String, ByVal ButtonPanel As CButtonPanel)
		m_ButtonPanel = ButtonPanel
		Me.Text = sPrompt
	End Sub
	Protected Overrides Sub OnClick(ByVal e As System.EventArgs)
		MyBase.OnClick(e)
		' The event carries the current caption, which is the same string used as the collection
		' key unless Text is changed after construction.
		m_ButtonPanel.OnBtnClick(Me.Text)
	End Sub
End Class
Friend Class CEventArgs_BtnName
	Friend m_sPrompt As String = ""
	Public Sub New(ByVal sPrompt As String)
		m_sPrompt = sPrompt
	End Sub
End Class
Friend Class CButtonPanel
	Inherits UI_General.CPanel

	Public Event Event_BtnClick As EventType_BtnClick

	Private m_zButtons As New Collection

	Public Sub New()
		MyBase.New()
	End Sub
	Public Overrides Sub SetWinName(ByVal sWinName As String)
		MyBase.SetWinName(sWinName)
		Dim btn As CButton_Event
		For Each btn In m_zButtons
			' Each button's window name is the panel's name, a dot, then the button caption.
			btn.SetWinName(sWinName & "." & btn.Text)
		Next btn
	End Sub
	Public Overrides Sub ClearWinName()
		MyBase.ClearWinName()
		Dim btn As CButton_Event
		For Each btn In m_zButtons
			btn.ClearWinName()
		Next btn
	End Sub
	Friend Sub OnBtnClick(ByVal sPrompt As String)
		RaiseEvent Event_BtnClick(Me, New CEventArgs_BtnName(sPrompt))
	End Sub

	Public Enum EInitialEnableState
		Enabled
		Dissabled
	End Enum

	Friend Sub AddButton(ByVal sPrompt As String, ByVal InitialEnableState As EInitialEnableState)
		Dim ider As Integer = 4
		Dim iButtonHeight As Integer = 17
		Dim butGo As New CButton_Event(sPrompt, Me)
		butGo.FlatStyle = System.Windows.Forms.FlatStyle.Popup
		butGo.BackColor = System.Drawing.Color.FromKnownColor(System.Drawing.KnownColor.Control)
		butGo.Size = New Drawing.Size(120, iButtonHeight)
		butGo.Enabled = (InitialEnableState = EInitialEnableState.Enabled)
		' The prompt is the collection key, so adding a second button with the same prompt throws
		' ArgumentException before the button reaches Controls.
		m_zButtons.Add(butGo, sPrompt)
		Controls.Add(butGo)
		' Height fits n buttons plus n+1 gaps of 4; for example 3 buttons of height 17 give 3*17 +
		' 4*4 = 67. Reposition is also called directly so the layout updates even if no
		' size-change event follows.
		Me.Height = (m_zButtons.Count * butGo.Height) + ((m_zButtons.Count + 1) * ider)
		Reposition()
	End Sub
	Protected Overrides Sub OnSizeChanged(ByVal e As System.EventArgs)
		MyBase.OnSizeChanged(e)
		Reposition()
	End Sub
	Private Sub Reposition()
		Dim ider As Integer = 4
		Dim y As Integer = ider
		Dim B As CButton_Event
		For Each B In m_zButtons
			B.Top = y
			' Centres horizontally; with panel width 200 and button width 120, Left = 40. CInt
			' rounds a half to the even value, so width 201 gives 40.5, which becomes 40.
			B.Left = CInt(((Me.Width - B.Width) / 2))
			' Using Bottom keeps a constant 4-pixel gap whatever each button's actual height is.
			y = B.Bottom + ider
		Next B
	End Sub

	Private ReadOnly Property p_btn(ByVal sPrompt As String) As CButton_Event
		Get
			' Collection.Item throws if no button was added under this prompt.
			p_btn = CType(m_zButtons.Item(sPrompt), CButton_Event)
		End Get
	End Property
	Friend Sub SetButtonEnable(ByVal sPrompt As String, ByVal bEnabled As Boolean)
		Me.p_btn(sPrompt).Enabled = bEnabled
	End Sub

End Class
Friend Class CRelational_Child
	Inherits Properties.CRelational
	Private c_relationalWindow As WRelational

	Friend Overrides Function MakeCheckState() As TestScript.CCheckState
		Dim cs As TestScript.CCheckState = MyBase.MakeCheckState()
		' The window's state is added only while a window is attached.
		If Not c_relationalWindow Is Nothing Then
			cs.AddSubState(c_relationalWindow.MakeCheckState)
		End If
		Return cs
	End Function
	Friend ReadOnly Property m_relationalWindow() As WRelational
		Get
			Return c_relationalWindow
		End Get
	End Property
	Friend Sub SetRelationalWindow(ByVal wr As WRelational, ByVal parent As Control, ByVal sWinNameParent As String)
		'Add the control to the parent control and set it as the child relational for this parent relational
        parent.Controls.Add(wr)
		c_relationalWindow = wr
		' The window name is the parent's name, a dot, then only the last part of this
		' relational's name.
		c_relationalWindow.SetWinName(sWinNameParent & "." & m_Relational.GetName(Properties.ENameSize.LastOnly))
	End Sub
	Friend Sub ClearRelatoinalWindow()
		If Not (Me.m_relationalWindow Is Nothing) Then
			' Teardown order: unapply the window's children, detach it from its parent, clear its
			' name, dispose it, then drop the reference so MakeCheckState stops including it.
			c_relationalWindow.UnApplyChildren()
			If Not c_relationalWindow.Parent Is Nothing Then
				c_relationalWindow.Parent.Controls.Remove(Me.m_relationalWindow)
			End If
			c_relationalWindow.ClearWinName()
			c_relationalWindow.Dispose()
			c_relationalWindow = Nothing
		End If
	End Sub

	Public Sub New(ByVal r As Properties.IRelational)
		MyBase.New(r)
	End Sub
End Class
End Namespace
