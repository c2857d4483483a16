Imports System.IO

''' <summary>
''' The argument of a recorded act. p_sType names the class that reads it back; its text and binary
''' parts are written by WriteToTextAndBw and read by the (sText, br) constructor, in the same order.
''' </summary>
Public MustInherit Class CActArg
    Public Sub New()
    End Sub

    Public Sub New(ByVal sText As String, ByVal br As BinaryReader)
    End Sub

    Public MustOverride ReadOnly Property p_sType() As String

    Public Overridable ReadOnly Property p_sDescription() As String
        Get
            Return p_sType
        End Get
    End Property

    ''' <summary>
    ''' The base adds nothing; subclasses append their text to sText and their binary data to bw.
    ''' </summary>
    Public Overridable Sub WriteToTextAndBw(ByRef sText As String, ByVal bw As BinaryWriter)
    End Sub
End Class

''' <summary>
''' One or more texts. Each is written as its length, ":" and the text, separated by commas, so
''' texts holding commas or colons read back whole. For example ("Default", "") gives "7:Default,0:".
''' A text that was not given reads as empty.
''' </summary>
Public Class CActArg_Text : Inherits CActArg
    Public m_asText() As String

    Public Sub New(ByVal ParamArray zsText() As String)
        m_asText = zsText
    End Sub

    Public Sub New(ByVal sText As String, ByVal br As BinaryReader)
        MyBase.New(sText, br)
        Dim zs As New List(Of String)
        Dim iAt As Integer = 0
        Do While iAt < sText.Length
            Dim iColon As Integer = sText.IndexOf(":"c, iAt)
            Dim iLen As Integer = CInt(sText.Substring(iAt, iColon - iAt))
            zs.Add(sText.Substring(iColon + 1, iLen))
            iAt = iColon + 1 + iLen + 1
        Loop
        m_asText = zs.ToArray()
    End Sub

    Public Property p_sText(Optional ByVal i As Integer = 0) As String
        Get
            If i >= m_asText.Length Then Return ""
            Return m_asText(i)
        End Get
        Set(ByVal value As String)
            m_asText(i) = value
        End Set
    End Property

    Public ReadOnly Property p_sText0() As String
        Get
            Return m_asText(0)
        End Get
    End Property

    Public ReadOnly Property p_sText1() As String
        Get
            Return p_sText(1)
        End Get
    End Property

    Public ReadOnly Property p_sText2() As String
        Get
            Return p_sText(2)
        End Get
    End Property

    Public Overrides ReadOnly Property p_sType() As String
        Get
            Return "Text"
        End Get
    End Property

    Public Overrides ReadOnly Property p_sDescription() As String
        Get
            Return String.Join(", ", m_asText)
        End Get
    End Property

    Public Overrides Sub WriteToTextAndBw(ByRef sText As String, ByVal bw As BinaryWriter)
        MyBase.WriteToTextAndBw(sText, bw)
        For i As Integer = 0 To m_asText.Length - 1
            If i > 0 Then sText &= ","
            sText &= m_asText(i).Length.ToString & ":" & m_asText(i)
        Next i
    End Sub
End Class

''' <summary>
''' A check state recorded with its type name as text 0 and the state in the binary part. Its type
''' stays "Text", so a playing program reads only the type name and answers with its own state.
''' </summary>
Public Class CActArg_CheckState : Inherits CActArg_Text
    Friend m_cs As CCheckState

    Public Sub New(ByVal sCheckStateType As String, ByVal cs As CCheckState)
        MyBase.New(sCheckStateType)
        m_cs = cs
    End Sub

    Public Sub New(ByVal sText As String, ByVal br As BinaryReader)
        MyBase.New(sText, br)
        m_cs = New CCheckState(br)
    End Sub

    Public Overrides Sub WriteToTextAndBw(ByRef sText As String, ByVal bw As BinaryWriter)
        MyBase.WriteToTextAndBw(sText, bw)
        m_cs.WriteToBw(bw)
    End Sub
End Class
