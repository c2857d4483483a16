' Supplies an OpenFileDialog as the wrapped dialog for CFileDialog.
Option Strict Off
Option Explicit On 

Namespace GenericUI
Friend Class COpenFileDialog
	Inherits CFileDialog
	
	Public Sub New()
		MyBase.New()
		m_fd = New System.Windows.Forms.OpenFileDialog
	End Sub
End Class
End Namespace
