' Page shown for value types that have no format options: it displays a fixed message naming the
' types that can be formatted, and stores any format string it is given without reading it. It
' never reports a reason for being invalid.
Imports IXTETO.general.modGeneral

Namespace UI_Format
Public Class WFormat_None
    Inherits UI_Page.CMargined
    Implements IFormatEdit

    Public Function GetReasonForInvalidIfAny() As String Implements IXTETO.UI_Format.IFormatEdit.GetReasonForInvalidIfAny
        ' Always empty, so this page never blocks on a validation problem.
        Return ""
    End Function

    Public Overrides Sub SetWinName(ByVal sWinName As String)
        MyBase.SetWinName(sWinName)
        Label1.SetWinName(sWinName & ".Label1")
    End Sub


    Public Overrides Sub ClearWinName()
        MyBase.ClearWinName()
        Label1.ClearWinName()
    End Sub

    Public Sub New()
        MyBase.New()


        'This call is required by the Windows Form Designer.
        InitializeComponent()

        ' The message is built one piece at a time: a blank line after the heading, then one type
        ' per line, with no line break after the last type.
        Label1.Text = "Formatting is only available for the following types :-"
        Label1.Text = Label1.Text & vbCrLf
        Label1.Text = Label1.Text & vbCrLf
        Label1.Text = Label1.Text & "Number" & vbCrLf
        Label1.Text = Label1.Text & "Integer" & vbCrLf
        Label1.Text = Label1.Text & "Date time" & vbCrLf
        Label1.Text = Label1.Text & "Duration" & vbCrLf
        Label1.Text = Label1.Text & "Flag" & vbCrLf
        Label1.Text = Label1.Text & "Reference"
    End Sub

    Private m_sFormat As String = ""
    Public Property p_FormatString() As String Implements IXTETO.UI_Format.IFormatEdit.p_FormatString
        Get
            Return m_sFormat
        End Get
        Set(ByVal Value As String)
            gAssert(m_sFormat IsNot Nothing, "")
            ' Value is kept as is and returned unchanged by the getter.
            m_sFormat = Value
        End Set
    End Property

End Class
End Namespace
