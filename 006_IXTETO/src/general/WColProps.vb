' Passes a window name on to the designer-created group box, link checkbox and label, giving each
' its own suffix, and clears those names again on request; the constructor runs
' InitializeComponent so those controls exist before either call.
Option Strict On

Imports IXTETO.general
Imports IXTETO.Element
Imports IXTETO.Lex
Imports IXTETO.calc
Imports IXTETO.Store
Imports IXTETO.UI_Page
Imports IXTETO.general.generic
Imports IXTETO.UI_General
Imports IXTETO.general.modGeneral

Namespace general


	Partial Friend Class WColProps
		Inherits CMargined

		Public Overrides Sub SetWinName(ByVal sWinName As String)
			MyBase.SetWinName(sWinName)
			Me.GroupBox1.SetWinName(sWinName & ".GroupBox1")
			Me.c_chb_Link.SetWinName(sWinName & ".c_chb_Link")
			Me.Label1.SetWinName(sWinName & ".Label1")
		End Sub

		Public Overrides Sub ClearWinName()
			MyBase.ClearWinName()
			Me.GroupBox1.ClearWinName()
			Me.c_chb_Link.ClearWinName()
			Me.Label1.ClearWinName()
		End Sub


		Public Sub New()

			MyBase.New()

			'This call is required by the Windows Form Designer.
			InitializeComponent()

		End Sub

	End Class

End Namespace
