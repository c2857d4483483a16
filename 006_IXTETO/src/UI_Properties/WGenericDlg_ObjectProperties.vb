' A generic dialog that hosts a WProperties panel for a single IPropTarget. The constructor adds
' the target's general help links, sets up the panel (adding ObjectCreationMode when opened in
' Creation mode), fills the dialog with it, and offers OK, Cancel and Hide. On OK the panel
' validates all properties. A non-empty message is shown with OK/Cancel: OK returns Retry, Cancel
' abandons, and otherwise the edits are applied to the targets. Window names are passed on to the
' panel with a ".Props" suffix.
Option Strict Off
Option Explicit On 
Imports IXTETO.UI_General
Imports IXTETO.Properties
Imports IXTETO.UI_Page

Namespace UI_Properties
Friend Class WGenericDlg_ObjectProperties
	Inherits WGenericDlg
	
	Private m_PropTarget As IPropTarget
	Private c_Properties As WProperties
	Private m_PropertiesWindowMode As EPropertiesWindowMode = EPropertiesWindowMode.Change

    Friend Overrides Sub SetWinName(ByVal sWinName As String)
        MyBase.SetWinName(sWinName)
        ' The panel is registered under the dialog's name plus ".Props", so macros address it as a
        ' child of this dialog.
        c_Properties.SetWinName(sWinName & ".Props")
    End Sub
    Friend Overrides Sub ClearWinName()
        MyBase.ClearWinName()
        c_Properties.ClearWinName()
    End Sub
	Public Sub New(ByVal store As IXTETO.Store.CStore, ByVal PropTarget As IPropTarget, ByVal sName As String, ByVal sHint As String, ByVal PropertiesWindowMode As EPropertiesWindowMode)
		MyBase.New(store, sName, sHint)
		
		
		Dim dgr As CLinkDesc
        Dim eFlags As EPropWinFlags
		Width = 600
		Height = 450
		
		m_PropTarget = PropTarget
		m_PropertiesWindowMode = PropertiesWindowMode
		
		'Show help...
		
		For	Each dgr In PropTarget.p_zGeneralHelps
			AddHelpLink(dgr)
		Next 
		
        eFlags = 0
        ' Only Creation mode adds a flag; Change mode leaves eFlags at 0, so the Or below
        ' contributes nothing.
        If PropertiesWindowMode = EPropertiesWindowMode.Creation Then eFlags = EPropWinFlags.ObjectCreationMode
        c_Properties = New WProperties
		c_Properties.Init(store, EPropWinFlags.Resizable Or EPropWinFlags.ElemStyle Or eFlags Or EPropWinFlags.TableStyle)
		
		c_Properties.SetColSplits(0.2, 0.45)
		c_Properties.AddTarget(PropTarget)
		' Called after AddTarget, so the target is already registered with the panel when its edit
		' controls are initialized.
		c_Properties.InitializeEditControls()
        c_Properties.BackColor = System.Drawing.Color.White
		c_Properties.SetAllMargins(6)
		SetPanel(c_Properties, EAutoPosition.Fill)
        SetButtons(EButtons.OK, EButtons.Cancel, EButtons.Hide)
	End Sub
	
	
	
	
	Protected Overrides Function Event_Cancel() As EEventBtnResult
		Return EEventBtnResult.Cancel
	End Function
	
	Protected Overrides Function Event_OK() As EEventBtnResult
		Dim strStatus As String
        Dim result As Microsoft.VisualBasic.MsgBoxResult
		
		strStatus = c_Properties.CheckAllProperties
		
		If strStatus <> "" Then
			result = MyMsgBox(strStatus, Microsoft.VisualBasic.MsgBoxStyle.OkCancel, "Error.", Nothing)
            ' OK on the error box returns Retry, so the dialog stays open for the user to correct
            ' the values.
            If result = Microsoft.VisualBasic.MsgBoxResult.Ok Then Return EEventBtnResult.Retry
            Return EEventBtnResult.Cancel
		End If
		
		'apply changes
		c_Properties.ApplyPropertiesToTargets()
		
		' Reached only when CheckAllProperties returned an empty string and the changes have been
		' applied.
		Return EEventBtnResult.OK
	End Function
End Class
End Namespace
