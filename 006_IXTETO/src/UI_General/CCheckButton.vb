' A check box drawn as a push button that reports mouse-down and click to g_MacroManager as
' "Focus" and "Click" acts carrying its text, and plays those acts back through DoAct. The
' p_Checked setter changes the state without raising CheckedChanged, while setting Checked
' directly still raises it.
Imports System.Windows.Forms
Imports IXTETO.general
Imports IXTETO.Macro
Imports TestScript
Namespace UI_General
Friend Class CCheckButton : Inherits CheckBox : Implements IWinName, IActor
    Protected m_sWinName As String
    ''' <summary>
    ''' True only while the p_Checked setter runs. OnCheckedChanged reads it to skip the base call,
    ''' so CheckedChanged handlers don't see changes made through p_Checked.
    ''' </summary>
    Private m_bSilentCheck As Boolean = False
    Protected m_bDisposed As Boolean = False
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        m_bDisposed = True
        MyBase.Dispose(disposing)
    End Sub
    Property p_Checked() As Boolean
        Get
            Return Checked
        End Get
        Set(ByVal Value As Boolean)
            m_bSilentCheck = True
            Checked = Value
            m_bSilentCheck = False
        End Set
    End Property

    Sub New()
        Appearance = Appearance.Button
        TextAlign = System.Drawing.ContentAlignment.MiddleCenter
    End Sub

    Protected Overrides Sub OnCheckedChanged(ByVal e As System.EventArgs)
        If Not m_bSilentCheck Then
            MyBase.OnCheckedChanged(e)
        End If
    End Sub

    Sub ClearWinName() Implements IWinName.ClearWinName
        g_MacroManager.UnRegisterWindow(m_sWinName)
    End Sub

    Public Sub SetWinName(ByVal sWinName As String) Implements IWinName.SetWinName
        m_sWinName = sWinName
        g_MacroManager.RegisterWindow(Me, m_sWinName)
    End Sub

    Protected Overrides Sub OnMouseDown(ByVal mevent As System.Windows.Forms.MouseEventArgs)
        g_MacroManager.AddActorAct(m_sWinName, "Focus", New TestScript.CActArg_Text(Me.Text))
        ' After Dispose the mouse-down is still handed to AddActorAct, but the base handling is
        ' skipped.
        If Not m_bDisposed Then
            MyBase.OnMouseDown(mevent)
        End If
    End Sub
    Protected Overrides Sub OnClick(ByVal e As System.EventArgs)
        g_MacroManager.AddActorAct(m_sWinName, "Click", True, New TestScript.CActArg_Text(Me.Text))
        MyBase.OnClick(e)
    End Sub
    Function DoAct(ByVal idAct As String, ByVal arg As TestScript.CActArg, ByRef bufferAck() As Byte) As String Implements IActor.DoAct
        Dim sRet As String = ""
        Select Case idAct
            Case "Click"
                ' With AutoCheck on, the base OnClick toggles the check itself; with it off, the
                ' state is toggled here first, so a played click changes it either way. This
                ' assignment goes through Checked, so CheckedChanged is raised.
                If Not Me.AutoCheck Then Me.Checked = Not Me.Checked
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
