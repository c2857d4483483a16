' A splitter that registers with g_MacroManager under its window name and reports mouse-down,
' click and each finished move as "Focus", "Click" and "SplitterMoved" acts. DoAct plays these
' acts back, restoring a move by setting SplitPosition from the recorded text.
Imports System.Windows.Forms
Imports ixteto.general
Imports IXTETO.Macro
Imports TestScript
Namespace UI_General
Friend Class CSplitter : Inherits Splitter : Implements IWinName, IActor
    Protected m_sWinName As String = Nothing
    Protected m_bDisposed As Boolean = False
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        m_bDisposed = True
        MyBase.Dispose(disposing)
    End Sub
    Sub ClearWinName() Implements IWinName.ClearWinName
        g_MacroManager.UnRegisterWindow(m_sWinName)
    End Sub

    Sub SetWinName(ByVal sWinName As String) Implements IWinName.SetWinName
        m_sWinName = sWinName
        g_MacroManager.RegisterWindow(Me, m_sWinName)
    End Sub

    ''' <summary>
    ''' The base runs first; if a handler disposed the splitter, nothing is reported.
    ''' </summary>
    Protected Overrides Sub OnMouseDown(ByVal mevent As System.Windows.Forms.MouseEventArgs)
        MyBase.OnMouseDown(mevent)
        If Not m_bDisposed Then
            g_MacroManager.AddActorAct(m_sWinName, "Focus", New TestScript.CActArg_Text(Text))
        End If
    End Sub

    Protected Overrides Sub OnClick(ByVal e As System.EventArgs)
        MyBase.OnClick(e)
        g_MacroManager.AddActorAct(m_sWinName, "Click", Nothing)
    End Sub

    Protected Overrides Sub OnSplitterMoved(ByVal sevent As System.Windows.Forms.SplitterEventArgs)
        MyBase.OnSplitterMoved(sevent)
        ' The new position is sent as decimal text, so a splitter left at 150 pixels records "150"
        ' for DoAct to parse back.
        g_MacroManager.AddActorAct(m_sWinName, "SplitterMoved", True, New CActArg_Text(SplitPosition.ToString))
    End Sub

    Function DoAct(ByVal idAct As String, ByVal arg As CActArg, ByRef bufferAck() As Byte) As String Implements IActor.DoAct
        Dim sRet As String = ""
        Dim argText As CActArg_Text
        Select Case idAct
            Case "Click"
                OnClick(New System.EventArgs)
            Case "Focus"
                FocusOn(Me)
            Case "SplitterMoved"
                argText = CType(arg, CActArg_Text)
                ' CInt turns the recorded text back into a position, for example "150" into 150.
                ' Text that isn't a number makes CInt throw, and an argument that isn't a
                ' CActArg_Text makes CType throw.
                SplitPosition = CInt(argText.p_sText0)
            Case Else
                sRet = "Cmd not recognized"
        End Select
        Return sRet
    End Function
End Class


End Namespace
