' A group box with black text that registers with g_MacroManager under its window name. It reports
' mouse-down as a "Focus" act carrying its text and a click as a "Click" act with no argument, and
' plays both acts back in DoAct.
Imports System.Windows.Forms
Imports System.Drawing
Imports IXTETO.general
Imports TestScript
Namespace UI_General
Friend Class CGroupBox : Inherits GroupBox : Implements IActor, IWinName
    Protected m_sWinName As String

#Region "IWinName"
    Sub ClearWinName() Implements IWinName.ClearWinName
        Macro.Macro.g_MacroManager.UnRegisterWindow(m_sWinName)
    End Sub

    Sub SetWinName(ByVal sWinName As String) Implements IWinName.SetWinName
        m_sWinName = sWinName
        Macro.Macro.g_MacroManager.RegisterWindow(Me, m_sWinName)
    End Sub
    Protected Overrides Sub OnMouseDown(ByVal mevent As System.Windows.Forms.MouseEventArgs)
        Macro.Macro.g_MacroManager.AddActorAct(m_sWinName, "Focus", _
            New TestScript.CActArg_Text(Me.Text))
        MyBase.OnMouseDown(mevent)
    End Sub
#End Region

    Sub New()
        MyBase.ForeColor = Color.Black
    End Sub
    Protected Overrides Sub OnClick(ByVal e As System.EventArgs)
        Macro.Macro.g_MacroManager.AddActorAct(m_sWinName, "Click", Nothing)
        MyBase.OnClick(e)
    End Sub

    ''' <summary>
    ''' A played "Click" goes through OnClick, so it is handed to AddActorAct again and Click
    ''' handlers run. Unrecognized ids return "Cmd not recognized", and handled ones return an empty
    ''' string.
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
