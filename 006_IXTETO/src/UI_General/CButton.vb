' A Windows Forms button that registers itself with g_MacroManager under the name given to
' SetWinName. It passes its mouse-down and click to AddActorAct as "Focus" and "Click" acts, each
' carrying the button's text. DoAct takes the same act ids back, so recorded acts can be played on
' the button.
Imports System.Windows.Forms
Imports IXTETO.Macro
Imports IXTETO.general
Imports TestScript
Namespace UI_General
Friend Class CButton : Inherits Button : Implements IActor, IWinName
#Region "IWinName"
    Protected m_sWinName As String
    Sub ClearWinName() Implements IWinName.ClearWinName
        g_MacroManager.UnRegisterWindow(m_sWinName)
    End Sub
    Public Sub SetWinName(ByVal sWinName As String) Implements IWinName.SetWinName
        m_sWinName = sWinName
        g_MacroManager.RegisterWindow(Me, m_sWinName)
    End Sub
    Protected Overrides Sub OnMouseDown(ByVal mevent As System.Windows.Forms.MouseEventArgs)
        g_MacroManager.AddActorAct(m_sWinName, "Focus", _
            New TestScript.CActArg_Text(Me.Text))
        MyBase.OnMouseDown(mevent)
    End Sub
    Protected Overrides Sub OnClick(ByVal e As System.EventArgs)
        g_MacroManager.AddActorAct(m_sWinName, "Click", True, _
            New TestScript.CActArg_Text(Me.Text))
        MyBase.OnClick(e)
    End Sub
#End Region
    Public Sub New()
        MyBase.New()
    End Sub
    ''' <summary>
    ''' A played "Click" goes through the OnClick override, so Click handlers run and AddActorAct is
    ''' called again, as for a real click. A handled id returns an empty string, and an unknown one
    ''' returns "Cmd not recognized".
    ''' </summary>
    Function DoAct(ByVal idAct As String, ByVal arg As TestScript.CActArg, ByRef bufferAck() As Byte) As String Implements IActor.DoAct
        Dim sRet As String = ""
        Select Case idAct
            Case "Click"
                OnClick(New System.EventArgs)
            Case "Focus"
                FocusOn(Me)
            Case Else
                sRet = "Cmd not recognized"
        End Select

        Return sRet
    End Function

End Class
End Namespace
