' Dialog that wraps a WNewView panel to collect the name of a new or renamed view, with OK, Cancel
' and Hide buttons. The constructor builds the panel from the store and the set of existing names,
' fixes the dialog size and registers the window name. The name, auto-recalc and globality
' properties pass straight through to the panel. Event_OK checks the trimmed name against the
' existing names, skipping the one passed as the rename exception. OnClosed clears the window
' names that the constructor registered.
Imports IXTETO.UI_General
Imports IXTETO.UI_Data
Imports IXTETO.Reports
Imports IXTETO.UI_Page
Imports IXTETO.UI_Help

Namespace GenericUI
Partial Class WGenericDlg_NewView
Inherits IXTETO.Store.WGenericDlg_SafeFromGarbageCollection

Private m_viewNew As IXTETO.Reports.CViewCarrier
Private m_zMarkers As New Microsoft.VisualBasic.Collection
Private m_sIgnoreMarker As String = ""

Protected Overrides Sub OnActivated(ByVal e As System.EventArgs)
MyBase.OnActivated(e)
' Guarded in case activation comes while c_NewView is still Nothing.
If (Not c_NewView Is Nothing) Then
	c_NewView.FocusOnTheNameTextBox()
End If
End Sub

Friend Overrides Sub SetWinName(ByVal sWinName As String)
MyBase.SetWinName(sWinName)
' The panel is named after the dialog, so "NewView" gives "NewView.control".
c_NewView.SetWinName(sWinName & ".control")
End Sub

Friend Overrides Sub ClearWinName()
MyBase.ClearWinName()
c_NewView.ClearWinName()
End Sub

Public Sub New(ByVal store as IXTETO.Store.CStore, _
				ByVal zMarkers As Microsoft.VisualBasic.Collection, _
				 ByVal sIgnoreMarker As String) 'Ignore name itself when in the rename case.
MyBase.new(store)

m_zMarkers = zMarkers
m_sIgnoreMarker = sIgnoreMarker

c_NewView = New WNewView(store, zMarkers)

SetPanel(c_NewView, EAutoPosition.Fill)
SetButtons(EButtons.OK, EButtons.Cancel, EButtons.Hide)

Me.Text = "New View"
p_IsHintVisible = False
p_IsNameVisible = False

SetDlgSizeAndPosition(470, 220, ESizingPolicy.FixedSize, 0, -1)

AddHelpLink(k_linkdescHelpLink_Views_Itro)
c_NewView.p_bAutoRecalc = True
c_NewView.p_Globality = IXTETO.Reports.EGlobality.Global
' Registers this dialog and its panel; OnClosed undoes it through ClearWinName.
SetWinName("NewView")
End Sub

Protected Overrides Sub OnClosed(ByVal e As System.EventArgs)
MyBase.OnClosed(e)
ClearWinName()
End Sub

Friend Function GetNewView as IXTETO.Reports.CViewCarrier 
'Do not dispose the object on exit: the user will use it to create a file.
GetNewView = m_viewNew
End Function

Public Property p_bAutoRecalc As Boolean
Get
	p_bAutoRecalc = c_NewView.p_bAutoRecalc
End Get
Set
c_NewView.p_bAutoRecalc = Value
End Set
End Property

Public Property p_Globality As EGlobality
Get
	p_Globality = c_NewView.p_Globality
End Get
Set
c_NewView.p_Globality = Value
End Set
End Property

Public Sub DisableGlobalitySelection
c_NewView.DisableGlobalitySelection
End Sub
Public Property p_sViewName() As String
Get
	' The name is trimmed, so a name of only spaces fails the empty check in Event_OK and the
	' duplicate check compares the trimmed text.
	p_sViewName = c_NewView.p_sViewName.Trim()
End Get
Set(ByVal Value As String)
	c_NewView.p_sViewName = Value
End Set
End Property

Protected Overrides Function Event_OK() As IXTETO.UI_General.EEventBtnResult 'Set when OK button pressed
Dim sErr As String = ""
If p_sViewName = "" Then
	sErr = ("You must specify a name for the view")
End If

' Collection.Contains looks up the name as a key. When renaming "Sales" with sIgnoreMarker
' "Sales", keeping "Sales" passes, but picking another name that already exists fails. If both
' checks fail, the later message wins.
If (m_zMarkers.contains(p_sViewName) And (p_sViewName <> m_sIgnoreMarker)) Then
	sErr = p_sViewName & " is already used."
End If

If sErr <> "" Then
	' OK in the message box maps to Retry so the user can edit the name; any other answer maps to
	' Cancel.
	If IXTETO.UI_General.MyMsgBox(sErr, MsgBoxStyle.OKCancel, "Error", Nothing) = MsgBoxResult.OK Then
		Event_OK = EEventBtnResult.Retry
	Else
		Event_OK = EEventBtnResult.Cancel
	End If
	Exit Function
End If
End Function


End Class

End Namespace
