' Stand-alone form that edits one field's rich-text document in a bound edit control, with OK and
' Cancel buttons along the bottom right. The constructor builds the editor from the store of the
' given main window and the host field's definition. SetHost_try then binds the editor to the
' field and passes back the editor's own result. SetWinName registers the form and both buttons
' with the macro manager, and ClearWinName unregisters them by the name stored then.
Imports System.ComponentModel
Imports IXTETO.calc
Imports IXTETO.Compare
Imports IXTETO.Element
Imports IXTETO.Finance
Imports IXTETO.General
Imports IXTETO.Macro
Imports IXTETO.Store
Imports IXTETO.TestScript
Imports IXTETO.UI_DataDesign
Imports IXTETO.UI_DocText
Imports IXTETO.UI_Form
Imports IXTETO.UI_Grid
Imports IXTETO.UI_Help
Imports IXTETO.UI_General
Imports IXTETO.UI_User
Imports IXTETO.winElmt

Namespace MyRtf
Partial Class WRTF_Freestanding
Inherits Form
Implements IWinName

Private WithEvents c_btnOK As New CButton
Private WithEvents c_btnCancel as New CButton
Private m_sWinName As String = ""
Private m_fHost As IXTETO.Element.CField
Private m_main As IXTETO.GenericUI.WMain
Private WithEvents c_rtf As CEditControl_BoundRef_DocText

Public ReadOnly Property p_store As IXTETO.Store.CStore
Get
	p_store = m_main.g_store
End Get
End Property

Public Function SetHost_try(ByVal fHost As IXTETO.Element.CField, ByVal ua as IXTETO.Calc.CUpdateArgs) As ETryOpenResult
' This initial ok is overwritten at once by the editor's result.
SetHost_try = ETryOpenResult.ok
SetHost_try = c_rtf.SetHost_try(fHost, ua, Nothing)

End Function

Public Sub New(ByVal main as IXTETO.GenericUI.WMain, ByVal fHost As IXTETO.Element.CField)
MyBase.New()
m_main = main
m_fHost = fHost
' p_store reads m_main, so m_main has to be assigned above before the editor is built.
c_rtf = New CEditControl_BoundRef_DocText(p_store, fHost.p_FieldDef, BorderStyle.None, EAccessMode.AccessReadWrite)

c_btnOK.Text = "OK"
c_btnOK.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
' Positions come from the starting ClientSize, and the anchors keep the buttons at the bottom
' right on resize. With both 100 wide, OK spans width-204 to width-104 and Cancel spans width-102
' to width-2, leaving 2-pixel gaps.
c_btnOK.Top = Me.ClientSize.Height - (c_btnOK.Height + 2)
c_btnOK.Width = 100
c_btnOK.Left = Me.ClientSize.Width - 204

c_btnCancel.Text = "Cancel"
c_btnCancel.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
' Uses OK's height so both buttons share one row.
c_btnCancel.Top = Me.ClientSize.Height - (c_btnOK.Height + 2)
c_btnCancel.Width = 100
c_btnCancel.Left = Me.ClientSize.Width - 102


c_rtf.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
c_rtf.Width = Me.ClientSize.Width
' The buttons start at height-(h+2) and the editor ends at height-(h+4), leaving a 2-pixel gap
' above them.
c_rtf.Height = Me.ClientSize.Height - (c_btnOK.Height + 4)
c_rtf.Location = New System.Drawing.Point(0, 0)

Me.Controls.Add(c_btnOK)
Me.Controls.Add(c_btnCancel)
Me.Controls.Add(c_rtf)
End Sub
Protected Overrides Sub OnLayout(ByVal levent As System.Windows.Forms.LayoutEventArgs)
MyBase.OnLayout(levent)
End Sub

Public Sub ClearWinName() Implements IWinname.ClearWinName
' Unregisters under m_sWinName, which stays "" until SetWinName runs.
g_MacroManager.UnRegisterWindow(m_sWinName)
c_btnOK.ClearWinName()
c_btnCancel.ClearWinName()
End Sub

Public Sub SetWinName(ByVal sWinName As String) Implements IWinname.SetWinName
m_sWinName = sWinName
g_MacroManager.RegisterWindow(Me, sWinName)
' For "Editor" the buttons become "Editor.OK" and "Editor.Cancel".
c_btnOK.SetWinName(sWinName & ".OK")
c_btnCancel.SetWinName(sWinName & ".Cancel")
End Sub

End Class

End Namespace
