' Supplies a SaveFileDialog as the wrapped dialog for CFileDialog.
Option Strict Off
Option Explicit On 

Namespace GenericUI
Friend Class CSaveFileDialog
	Inherits CFileDialog
	
	Public Sub New()
		MyBase.New()
		m_fd = New System.Windows.Forms.SaveFileDialog
	End Sub
End Class
End Namespace
