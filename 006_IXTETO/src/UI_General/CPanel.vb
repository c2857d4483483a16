' A panel that registers with g_MacroManager under its window name and reports mouse-down as a
' "Focus" act with its text and clicks as "Click" acts. DoAct plays those acts back. When
' p_bTakesFocus is set, every click, real or played through DoAct, also calls FocusOn on the panel
' after it is reported.
Imports System.Windows.Forms
Imports ixteto.general
Imports IXTETO.Macro
Imports TestScript
Namespace UI_General
Friend Class CPanel : Inherits Panel : Implements IWinName, IActor
#Region "iWinName"
    Protected m_sWinName As String
    ''' <summary>
    ''' Off by default; read by OnClick only after the base click handling and the report have run.
    ''' </summary>
    Private m_bTakesFocus As Boolean = False
    Protected m_bDisposed As Boolean = False
    Protected Overrides Sub OnDoubleClick(ByVal e As System.EventArgs)
        MyBase.OnDoubleClick(e)

    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        m_bDisposed = True
        MyBase.Dispose(disposing)
    End Sub
    Friend Property p_bTakesFocus() As Boolean
        Get
            Return m_bTakesFocus
        End Get
        Set(ByVal Value As Boolean)
            m_bTakesFocus = Value
        End Set
    End Property
    ''' <summary>
    ''' Overridable so derived panels can change how they register. ClearWinName unregisters
    ''' whatever name SetWinName last stored.
    ''' </summary>
    Public Overridable Sub ClearWinName() _
            Implements IWinName.ClearWinName
        g_MacroManager.UnRegisterWindow(m_sWinName)
    End Sub
    Public Overridable Sub SetWinName(ByVal sWinName As String) _
        Implements IWinName.SetWinName
        m_sWinName = sWinName
        g_MacroManager.RegisterWindow(Me, m_sWinName)
    End Sub
    ''' <summary>
    ''' The base runs first, and a MouseDown handler may dispose the panel; the flag set in Dispose
    ''' then keeps the act from being reported.
    ''' </summary>
    Protected Overrides Sub OnMouseDown(ByVal mevent As System.Windows.Forms.MouseEventArgs)
        MyBase.OnMouseDown(mevent)
        If Not m_bDisposed Then
            g_MacroManager.AddActorAct(m_sWinName, "Focus", New TestScript.CActArg_Text(Me.Text))
        End If
    End Sub
    Protected Overrides Sub OnClick(ByVal e As System.EventArgs)
        MyBase.OnClick(e)
        g_MacroManager.AddActorAct(m_sWinName, "Click", Nothing)
        If m_bTakesFocus Then
            FocusOn(Me)
        End If
    End Sub

    Public Function DoAct(ByVal idAct As String, ByVal arg As TestScript.CActArg, ByRef bufferAck() As Byte) As String Implements TestScript.IActor.DoAct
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
#End Region


End Class
End Namespace
