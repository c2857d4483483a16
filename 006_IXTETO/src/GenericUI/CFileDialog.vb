Option Strict Off
Option Explicit On 
Imports TestScript
Namespace GenericUI
''' <summary>
''' Records the real dialog's outcome as a script act, or replays it through
''' WGenericDlg_FakeFileDilaog during playback. Subclasses must assign m_fd in their constructor,
''' because every setter uses it.
''' </summary>
Friend MustInherit Class CFileDialog
	Protected m_fd As Windows.Forms.FileDialog
	Private m_sFilePath As String
	
	Friend Function ShowDialog(ByVal formParent As System.Windows.Forms.IWin32Window) As System.Windows.Forms.DialogResult
		Dim res As System.Windows.Forms.DialogResult = System.Windows.Forms.DialogResult.OK
		
		' The real dialog is never shown here, so Filter, Title and other m_fd settings have no
		' effect and the path comes only from the script.
		If IXTETO.Macro.g_MacroManager.p_mode = IXTETO.Macro.CMacroManager.EMode.Playback Then
			Dim dlg As New WGenericDlg_FakeFileDilaog
			res = dlg.ShowDialog(formParent)
			
			Me.m_sFilePath = dlg.m_sFilePath
			dlg.Dispose()
		Else
			IXTETO.Macro.g_MacroManager.DialogOpended("Dummy", Nothing)
			res = Me.m_fd.ShowDialog(formParent)
			
			If res = System.Windows.Forms.DialogResult.OK Then
				Me.m_sFilePath = Me.m_fd.FileName
				
				' Actor name and act ids must match what WGenericDlg_FakeFileDilaog.DoAct handles.
				IXTETO.Macro.g_MacroManager.AddActorAct("FakeFileDialog", "FileDialog", True, New CActArg_Text(Me.m_fd.FileName))
			ElseIf res = System.Windows.Forms.DialogResult.Cancel Then
				IXTETO.Macro.g_MacroManager.AddActorAct("FakeFileDialog", "Cancel", Nothing)
			End If
		End If
		Return res
	End Function
	
	''' <summary>
	''' Reads back the chosen path, not the value set. For example, after setting "a.txt" and then
	''' cancelling the first dialog, this returns Nothing.
	''' </summary>
	Public Property FileName() As String
		Get
			Return Me.m_sFilePath
		End Get
		Set(ByVal Value As String)
			m_fd.FileName = Value
		End Set
	End Property
	Public WriteOnly Property CheckFileExists() As Boolean
		Set(ByVal Value As Boolean)
			m_fd.CheckFileExists = Value
		End Set
	End Property
	Public WriteOnly Property CheckPathExists() As Boolean
		Set(ByVal Value As Boolean)
			m_fd.CheckPathExists = Value
		End Set
	End Property
	Public WriteOnly Property Filter() As String
		Set(ByVal Value As String)
			m_fd.Filter = Value
		End Set
	End Property
	Public WriteOnly Property InitialDirectory() As String
		Set(ByVal Value As String)
			m_fd.InitialDirectory = Value
		End Set
	End Property
	Public WriteOnly Property AddExtension() As Boolean
		Set(ByVal Value As Boolean)
			m_fd.AddExtension = Value
		End Set
	End Property
	Public WriteOnly Property Title() As String
		Set(ByVal Value As String)
			m_fd.Title = Value
			
		End Set
	End Property
	
	Public WriteOnly Property DefaultExt() As String
		Set(ByVal Value As String)
			m_fd.DefaultExt = Value
		End Set
	End Property
End Class
End Namespace
