' Holds four grid-setting checkboxes in a panel and keeps that panel centred within the display
' area whenever the control resizes.
Namespace UI_Table
    Public Class WTableSettings
        ''' <summary>
        ''' Each child is named by appending a fixed suffix to this control's name.
        ''' </summary>
        Public Overrides Sub SetWinName(ByVal sWinName As String)
            MyBase.SetWinName(sWinName)
            c_pnl.SetWinName(sWinName + ".panel")
            c_cbRowHeaders.SetWinName(sWinName + ".cbRowHeaders")
            c_cbColHeaders.SetWinName(sWinName + ".cbColHeaders")
            c_cbVGridLines.SetWinName(sWinName + ".cbVGridLines")
            c_cbHGridLines.SetWinName(sWinName + ".cbHGridLines")
        End Sub
        Public Overrides Sub ClearWinName()
            MyBase.ClearWinName()
            c_pnl.ClearWinName()
            c_cbRowHeaders.ClearWinName()
            c_cbColHeaders.ClearWinName()
            c_cbVGridLines.ClearWinName()
            c_cbHGridLines.ClearWinName()
        End Sub
        Public Sub New()
            InitializeComponent()
        End Sub

        ''' <summary>
        ''' The panel is centred with CInt, which rounds halves to even. For example, a width of 501
        ''' and a panel of 300 gives 100.5, so Left becomes 100. The layout is done before the base
        ''' raises Resize.
        ''' </summary>
        Protected Overrides Sub OnResize(ByVal e As System.EventArgs)
            Dim rcDisp As Rectangle = Me.DisplayRectangle
            c_pnl.Left = rcDisp.Left + CInt((rcDisp.Width - c_pnl.Width) / 2)
            c_pnl.Top = rcDisp.Top + CInt((rcDisp.Height - c_pnl.Height) / 2)
            MyBase.OnResize(e)
        End Sub

    End Class
End Namespace
