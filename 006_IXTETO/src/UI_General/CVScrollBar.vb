' A vertical scroll bar that the macro manager can record and replay. After SetWinName registers
' it, each value change is logged as a "Scroll" act with the new value, and DoAct replays such an
' act by setting Value.
Option Explicit On
Option Strict On


Imports TestScript
Imports IXTETO.Macro

Namespace UI_General
Friend Class CVScrollBar
    Inherits VScrollBar
    Implements IWinName
    Implements TestScript.IActor

    ''' <summary>
    ''' Stays Nothing until SetWinName is called; while it is Nothing, OnValueChanged records
    ''' nothing.
    ''' </summary>
    Private m_sWinName As String = Nothing
    Private m_bVisible As Boolean = True


    Friend Property p_Visible() As Boolean
        Get
            Return m_bVisible
        End Get
        Set(ByVal Value As Boolean)
            m_bVisible = Value
            MyBase.Visible = Value
        End Set
    End Property


    Public Sub ClearWinName() Implements IWinName.ClearWinName
        Macro.g_MacroManager.UnRegisterWindow(m_sWinName)
    End Sub
    Public Sub SetWinName(ByVal sWinName As String) Implements IWinName.SetWinName
        m_sWinName = sWinName
        Macro.g_MacroManager.RegisterWindow(Me, sWinName)
    End Sub
    Protected Overrides Sub OnValueChanged(ByVal e As System.EventArgs)
        MyBase.OnValueChanged(e)
        If (Not m_sWinName Is Nothing) Then
            Macro.g_MacroManager.AddActorAct(m_sWinName, "Scroll", New CActArg_Int(MyBase.Value))
        End If

    End Sub

    ''' <summary>
    ''' Returns an empty string on success. The argument must be a CActArg_Int, otherwise CType
    ''' throws; a value outside Minimum to Maximum makes the Value setter throw
    ''' ArgumentOutOfRangeException.
    ''' </summary>
    Public Function DoAct(ByVal idAct As String _
                        , ByVal arg As CActArg _
                        , ByRef bufferAck() As Byte) As String Implements IActor.DoAct
        Dim sErr As String = ""

        Select Case idAct
            Case "Scroll"
                Dim ActArg As CActArg_Int = CType(arg, CActArg_Int)
                MyBase.Value() = ActArg.m_i
            Case Else
                sErr = "Cmd not recognized "
        End Select

        Return sErr
    End Function

End Class
End Namespace
