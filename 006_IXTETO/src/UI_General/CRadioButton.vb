' A radio button that reports mouse-down as a "Focus" act and clicks as "Click" acts to
' g_MacroManager, and plays "Focus", "Click" and "CheckChanged" acts back in DoAct.
' SetStateQuietly changes the check state with no Click or CheckedChanged event and nothing
' reported. It does this by raising m_bQuietStateChange around the p_Checked setter, which
' brackets the change with a suspend and resume on the CSuspender.
Imports IXTETO.general
Imports IXTETO.Macro
Imports System.Drawing
Imports System.Windows.Forms
Imports TestScript
Namespace UI_General
Friend Class CRadioButton : Inherits RadioButton : Implements IWinName, IActor
    Private m_bNoAct As Boolean = False
#Region "IWinName"
    Protected m_sWinName As String
    Private m_suspenderAct As New CSuspender
    Protected m_bDisposed As Boolean = False
    ''' <summary>
    ''' While True, OnClick and OnCheckedChanged return without calling the base or AddActorAct.
    ''' </summary>
    Private m_bQuietStateChange As Boolean = False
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
#End Region

    Public Function DoAct(ByVal idAct As String, ByVal arg As CActArg, _
        ByRef bufferAck() As Byte) As String Implements IActor.DoAct
        Dim sRet As String = ""
        Select Case idAct
            Case "Focus"
                FocusOn(Me)
            Case "CheckChanged"
                ' The argument's p_sText0 decides the state: "T" checks the button, and any other
                ' text, such as "F", clears it. An argument of another type makes CType throw.
                Checked = CType(arg, CActArg_Text).p_sText0 = "T"
            Case "Click"
                ' The state is flipped here first, and then OnClick reports the click and raises
                ' Click, unless a quiet change is in progress.
                Checked = Not Checked
                OnClick(New System.EventArgs)
            Case Else
                ' Unknown ids call gStop before returning the message text.
                gStop()
                sRet = "Act not recgognized"
        End Select
        Return sRet
    End Function


    Protected Overrides Sub OnClick(ByVal e As System.EventArgs)
        If Not m_bQuietStateChange Then
            g_MacroManager.AddActorAct(m_sWinName, "Click", Nothing)
            MyBase.OnClick(e)
        End If
    End Sub

    Protected Overrides Sub OnCheckedChanged(ByVal e As System.EventArgs)
        If Not m_bQuietStateChange Then
            MyBase.OnCheckedChanged(e)
        End If
    End Sub

    Protected Overrides Sub OnMouseDown(ByVal mevent As System.Windows.Forms.MouseEventArgs)
        g_MacroManager.AddActorAct(m_sWinName, "Focus", _
            New TestScript.CActArg_Text(Me.Text))
        ' After Dispose the Focus act is still reported, but the base mouse-down handling is
        ' skipped.
        If Not m_bDisposed Then
            MyBase.OnMouseDown(mevent)
        End If
    End Sub
    Property p_Checked() As Boolean
        Get
            Return Checked
        End Get
        Set(ByVal Value As Boolean)
            'Use the suspender to make sure that macro roll-back
            '   does not turn this radio button back on
            '   during a macro
            Dim step_ As Integer
            step_ = m_suspenderAct.Suspend()
            Checked = Value
            m_suspenderAct.Resumme(step_, EResumeAtZeroPolicy.IfMissed)
        End Set
    End Property
    Friend Sub SetStateQuietly(ByVal value As Boolean)
        ''Quietly means 1) no click event is fired
        '               2) no checked change event is fired
        '               3) change is not added to macro script
        m_bQuietStateChange = True
        ' Because the flag is already set, the CheckedChanged raised inside p_Checked is dropped
        ' by OnCheckedChanged.
        p_Checked = value
        m_bQuietStateChange = False
    End Sub
End Class
End Namespace
