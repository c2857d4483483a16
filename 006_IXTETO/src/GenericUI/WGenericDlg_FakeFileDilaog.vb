' Placeholder form shown during macro playback in place of a real file dialog. It registers under
' the window name "FakeFileDialog" and stays open until DoAct receives a path or a cancel.
Option Strict Off
Option Explicit On 
Imports TestScript
Imports IXTETO.UI_General

Namespace GenericUI
Friend Class WGenericDlg_FakeFileDilaog
	Inherits WGenericDlg
	Friend m_sFilePath As String
	
	Public Sub New()
		MyBase.New(Nothing, "", "Fake File Dialog")
		
		Me.m_sFilePath = ""
		
		SetWinName("FakeFileDialog")
		
		SetButtons(IXTETO.UI_Page.EButtons.Hide, IXTETO.UI_Page.EButtons.Hide, IXTETO.UI_Page.EButtons.Hide)
		
		Dim l As New System.Windows.Forms.Label
		l.Text = "File Dialog"
		l.Font = New System.Drawing.Font(l.Font.FontFamily, 20, Drawing.FontStyle.Regular, GraphicsUnit.Point)
		
		SetPanel(l, EAutoPosition.Fill)
		
		SetDlgSizeAndPosition(400, 200, ESizingPolicy.FixedSize, 0, -1)
	End Sub
	Protected Overrides Sub OnClosed(ByVal e As System.EventArgs)
		MyBase.OnClosed(e)
		' Releases the window name set in the constructor.
		ClearWinName()
	End Sub
	
	''' <summary>
	''' "FileDialog" takes the path from the text argument and ends with OK, "Cancel" clears the
	''' path and ends with Cancel, and any other id goes to the base class. Handled ids return an
	''' empty message.
	''' </summary>
	Public Overrides Function DoAct(ByVal idAct As String, ByVal arg As CActArg, ByRef bufferAck() As Byte) As String
		Dim sErrMsg As String = ""
		Select Case idAct
			Case "FileDialog"
				Dim argText As CActArg_Text = arg
				Me.m_sFilePath = argText.p_sText0
				
				Close()
				DialogResult = System.Windows.Forms.DialogResult.OK
			Case "Cancel"
				Me.m_sFilePath = ""
				Close()
				DialogResult = System.Windows.Forms.DialogResult.Cancel
			Case Else
				sErrMsg = MyBase.DoAct(idAct, arg, bufferAck)
		End Select
		Return sErrMsg
	End Function
End Class
End Namespace
