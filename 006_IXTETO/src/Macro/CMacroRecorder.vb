' Wraps recorded macro details (Windows messages, integers, rectangles, navigation targets and
' command keys) as action arguments, and forwards each recorded act to another process. Each
' argument class reports a type tag and a readable description. Each class that defines a `(text,
' BinaryReader)` constructor reads back what its `WriteToTextAndBw` wrote: the base class handles
' the text parts, and any extra fields are appended afterwards in a fixed order. `CRemoteRecorder`
' serializes every recorded act into a memory buffer and sends it as a "RecAct" command message
' addressed to "master".
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports IXTETO.UI_General
Imports TestScript

Namespace Macro

''' <summary>
''' Simply here to wrap the windows message so it can be put into a Collection object 
''' </summary>
Friend Class CMessage
    ''' <summary>
    ''' Held as a structure field, so the constructor fills it field by field rather than keeping
    ''' the caller's message.
    ''' </summary>
    Friend m_msg As Windows.Forms.Message
    Public Sub New(ByVal m As Message)

        ' Only `LParam`, `Msg` and `WParam` are copied; `HWnd` and `Result` keep their default
        ' values.
        m_msg.LParam = m.LParam
        m_msg.Msg = m.Msg
        m_msg.WParam = m.WParam
    End Sub
End Class


Friend Class CActArg_Int : Inherits CActArg
    Friend m_i As Integer
    Public Overrides ReadOnly Property p_sType() As String
        Get
            Return "Int"
        End Get
    End Property
    Public Overrides ReadOnly Property p_sDescription() As String
        Get
            Return m_i.ToString
        End Get
    End Property
    Public Sub New(ByVal i As Integer)
        m_i = i
    End Sub
    Public Overrides Sub WriteToTextAndBw(ByRef sText As String, ByVal bw As System.IO.BinaryWriter)
        MyBase.WriteToTextAndBw(sText, bw)
        ' The base class writes its part first, then the integer's decimal digits are appended to
        ' `sText`; the reading constructor turns that text back into a number with `CInt`.
        sText += m_i.ToString()
    End Sub
    Public Sub New(ByVal sText As String, _
                   ByVal br As System.IO.BinaryReader)
        MyBase.New(sText, br)
        ' A text that is not numeric makes `CInt` throw, so a corrupt entry fails while it is
        ' being constructed.
        m_i = CInt(sText)
    End Sub
End Class
Friend Class CActArg_Rect : Inherits TestScript.CActArg_Text
    Friend ReadOnly Property p_rect() As Drawing.Rectangle
        Get
            ' The four text parts are read as left, top, width and height, the same order the
            ' Control constructor stores them in. For example, a control at (10,20) sized 100x30
            ' is stored as "10","20","100","30".
            Return New Drawing.Rectangle(CInt(p_sText(0)), CInt(p_sText(1)), CInt(p_sText(2)), CInt(p_sText(3)))
        End Get
    End Property
    Public Overrides ReadOnly Property p_sType() As String
        Get
            Return "Rect"
        End Get
    End Property

    Public Sub New(ByVal c As Control)
        MyBase.New(c.Left.ToString(), c.Top.ToString(), c.Width.ToString(), c.Height.ToString())
    End Sub

    Public Sub New(ByVal sText As String, _
                   ByVal br As System.IO.BinaryReader)
        MyBase.New(sText, br)
    End Sub

    Public Overrides ReadOnly Property p_sDescription() As String
        Get
            Return "Rectangle ( " + MyBase.p_sDescription + " )"
        End Get
    End Property
End Class
Partial Friend Class CActArg_Navigate : Inherits TestScript.CActArg_Text
    Friend m_Nav As Navigation
    Friend m_NavSource As ENavSource
    Public ReadOnly Property m_NavType() As ENavType
        Get
            Return m_Nav.m_NavType
        End Get
    End Property

    Public Sub New(ByVal Nav As Navigation)
        ' A navigation with no event attached is given `ENavSource.NonSpecific`; both constructors
        ' chain to the `(Navigation, ENavSource)` constructor.
        Me.New(Nav, ENavSource.NonSpecific)
    End Sub
    Public Sub New(ByVal e As CEventArgs_Navigate)
        Me.New(e.m_Navigation, e.m_NavSource)
    End Sub
    Public Overrides ReadOnly Property p_sType() As String
        Get
            Return "Navigate"
        End Get
    End Property

End Class
Friend Class CActArg_CmdKey : Inherits TestScript.CActArg_Text

    Friend m_msg As System.Windows.Forms.Message
    Friend m_KeyData As Keys


    Public Sub New(ByVal msg As System.Windows.Forms.Message, _
                   ByVal KeyData As Keys)
        MyBase.New("", "")
        ' `Enum.GetName` returns Nothing for combined values such as Control Or S. VB compares
        ' Nothing as equal to "", so that case takes the Else branch: slot 0 stays empty and slot
        ' 1 holds the numeric key value.
        Dim sName As String = System.Enum.GetName(GetType(System.Windows.Forms.Keys), KeyData)

        If sName <> "" Then
            p_sText(0) = sName
        Else
            p_sText(0) = ""
            p_sText(1) = (CInt(KeyData)).ToString


        End If

        m_msg = msg
        m_KeyData = KeyData
    End Sub
    Public Overrides ReadOnly Property p_sDescription() As String
        Get
            Return m_KeyData.ToString()
        End Get
    End Property
    Public Sub New(ByVal sText As String, _
                   ByVal br As System.IO.BinaryReader)

        MyBase.New(sText, br)

        ' Mirrors the encoding in the other constructor: a non-empty slot 0 is parsed as a `Keys`
        ' name, otherwise slot 1 is read as the numeric value.
        If p_sText0 <> "" Then
            m_KeyData = CType([Enum].Parse(GetType(Keys), p_sText0), Keys)
        Else
            m_KeyData = CType(CInt(p_sText1), Keys)
        End If


        ' Reads Msg, LParam and WParam in the same order that `WriteToTextAndBw` writes them,
        ' after the base constructor has consumed its own part of the reader.
        m_msg.Msg = br.ReadInt32()
        m_msg.LParam = CType(CLng(br.ReadUInt32), IntPtr)
        m_msg.WParam = CType(CLng(br.ReadUInt32), IntPtr)
    End Sub

    Public Overrides Sub WriteToTextAndBw(ByRef sText As String, ByVal bw As System.IO.BinaryWriter)
        MyBase.WriteToTextAndBw(sText, bw)
        ' Each message field is written as a 32-bit integer after the base class's data.
        bw.Write(m_msg.Msg)
        bw.Write(CInt(m_msg.LParam))
        bw.Write(CInt(m_msg.WParam))
    End Sub

    Public Overrides ReadOnly Property p_sType() As String
        Get
            Return "CmdKey"
        End Get
    End Property
End Class

''' <summary>
'''  Receives recorded acts and sends them on to the master as command messages
''' </summary>
Friend Class CRemoteRecorder : Implements IActRecorder

    Public Sub New()
        ' Receiving is started once, when the recorder is created, before any act is forwarded.
        CmdMessaging.modReceiver.StartRecieveing()
    End Sub
    Public Sub Event_ActRecorded(ByVal act As CActt) Implements IActRecorder.Event_ActRecorded

        Dim ms As New System.IO.MemoryStream
        Dim bw As System.IO.BinaryWriter = New System.IO.BinaryWriter(ms)
        Dim sText As String = ""
        ' The act writes itself into the memory stream, and `ms.ToArray()` then becomes the binary
        ' payload of the command message.
        act.WritToBw(bw)
        Dim msg As CmdMessaging.CCmdMsg = New CmdMessaging.CCmdMsg(CmdMessaging.modReceiver.GetLocalAddress(), _
                                              "master", _
                                              "RecAct", _
                                              "", _
                                              ms.ToArray(), _
                                              -1)
        CmdMessaging.CmdMessaging.SendCmdMsg(msg)
    End Sub


End Class


End Namespace
