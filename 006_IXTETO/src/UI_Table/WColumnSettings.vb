' Centres a settings panel inside a column-settings control and wraps that control in a property
' page. Window names pass down as dotted paths, adding ".settings" for the control and ".Panel"
' for its panel.
Namespace UI_Table
Partial Public Class WColumnSettings

#Region "Life cycle"

    Public Overrides Sub SetWinName(ByVal sWinName As String)
        MyBase.SetWinName(sWinName)
        ' The panel's name is derived from this control's name, so clearing and setting names must
        ' reach it too.
        Me.c_pnl.SetWinName(sWinName & ".Panel")
    End Sub

    Public Overrides Sub ClearWinName()
        MyBase.ClearWinName()

        Me.c_pnl.ClearWinName()
    End Sub

#End Region

    Public Sub New()
        MyBase.New()

        Me.InitializeComponent()

    End Sub

    Protected Overloads Overrides Sub OnResize(ByVal e As System.EventArgs)

        Dim r As Rectangle = DisplayRectangle
        ' Example: width 300 and panel width 200 give left = r.Left + 50. A panel wider than the
        ' area gets a negative offset.
        c_pnl.Left = r.Left + CInt((r.Width - c_pnl.Width) / 2)
        c_pnl.Top = r.Top + CInt((r.Height - c_pnl.Height) / 2)
        MyBase.OnResize(e)

    End Sub

End Class

''' <summary>
''' Property page hosting a single WColumnSettings, centred by auto-position.
''' </summary>
Friend Class WProps_ColumnSettings
    Inherits IXTETO.UI_Page.WProps
    Friend WithEvents c_ColumnSettings As New WColumnSettings

#Region "Overrides"
    Public Overrides Sub SetWinName(ByVal sWinName As String)
        MyBase.SetWinName(sWinName)
        Me.c_ColumnSettings.SetWinName(sWinName & ".settings")
    End Sub

    Public Overrides Sub ClearWinName()
        MyBase.ClearWinName()

        Me.c_ColumnSettings.ClearWinName()
    End Sub

    Friend Overrides ReadOnly Property p_AutoPosition() As IXTETO.UI_General.EAutoPosition
        Get
            Return IXTETO.UI_General.EAutoPosition.Centre
        End Get
    End Property

#End Region

    Public Sub New(ByVal store As IXTETO.Store.CStore, _
                   ByVal sID As String, _
                   ByVal ViewItem_column As CViewItem_Column, _
                   ByVal EPContainer As IXTETO.UI_Page.WGenericDlg_EPContainer)
        ' The page title is fixed as "Column Settings".
        MyBase.New(store, sID, "Column Settings", EPContainer)

        Me.Controls.Add(Me.c_ColumnSettings)
    End Sub

    Friend Overrides Sub Reformat()

        ' The settings control is stretched in both width and height by the base layout helper.
        Me.ReformatVerticalNameBodyHint(Me.c_ColumnSettings, IXTETO.UI_Page.CNamed.EBodyResize.WidthAndHeight)

    End Sub

End Class
End Namespace
