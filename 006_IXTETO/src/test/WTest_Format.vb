' A test form for format strings: radio buttons pick the format kind, a text box holds the format
' string, and buttons either format the input text into the output box or parse the output back
' into the input. m_type is the state that all handlers share. The dialog button hands the current
' format and kind to CTest_EP_Format and shows it in an edit-properties dialog. On OK it copies
' the edited format back and reformats. Typing a format string also checks the radio button for
' the type that FormatString_ToType reports, and that button's handler then updates m_type.
Imports IXTETO.Store
Imports IXTETO.general
Imports IXTETO.UI_General
Imports IXTETO.UI_Page
Imports IXTETO.UI_Format
Imports IXTETO.GenericUI.ViewManagement
Imports System.ComponentModel

Namespace test
Public Class WTest_Format

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    Private Sub WTest_Format_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Gives the properties object a back reference to this form.
        m_testep.c_testformat = Me
    End Sub

    Private m_type As EFormatType
    Private m_testep As New CTest_EP_Format
    Private m_store As New CStore()

    Private Sub c_rbDateTime_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_rbDateTime.CheckedChanged
        m_type = EFormatType.DateTime
    End Sub

    Private Sub c_rbBool_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_rbBool.CheckedChanged
        m_type = EFormatType.Bool
    End Sub

    Private Sub c_Duration_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_Duration.CheckedChanged
        m_type = EFormatType.Duration
    End Sub

    Private Sub c_rbNumber_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_rbNumber.CheckedChanged
        m_type = EFormatType.Number
    End Sub

    Private Sub c_btnLaunchDialog_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_btnLaunchDialog.Click
        ' Seeds the properties object so the dialog's format paragraph opens with the current text
        ' and kind.
        m_testep.m_sFormat = c_tbFormat.Text
        m_testep.m_formatype = m_type

        Dim wEP As New WGenericDlg_EPContainer_EditProperties(m_store, m_testep, "Test")
        wEP.ShowDialog(Me)
        ' The result is read before Dispose because the dialog is not used after that.
        Dim result As EGenericDlgResult = wEP.p_Result
        wEP.Dispose()

        ' Only OK replaces the format text, so Cancel leaves all boxes unchanged.
        If result = EGenericDlgResult.OK Then
            c_tbFormat.Text = m_testep.m_sFormat
            FormatOutput()
        End If

    End Sub
    ''' <summary>
    ''' Removes the type part of the format string, then formats the input according to m_type. For
    ''' Bool, only the exact text "F" gives False, and any other input, including empty text, gives
    ''' True. For the other kinds, a failed conversion or format writes "failed".
    ''' </summary>
    Private Sub FormatOutput()
        Dim sFormat As String = FormatString_StripType(c_tbFormat.Text)
        Select Case m_type
            Case EFormatType.Bool
                If c_tbInput.Text = "F" Then
                    c_tbFormatted.Text = Format_BoolToString(False, sFormat)
                Else
                    c_tbFormatted.Text = Format_BoolToString(True, sFormat)
                End If

            Case EFormatType.DateTime
                Dim d8 As Date

                Try
                    d8 = CDate(c_tbInput.Text)
                    c_tbFormatted.Text = Format_DateTimeToString(d8, sFormat)
                Catch ex As Exception
                    c_tbFormatted.Text = "failed"
                End Try

            Case EFormatType.Duration
                Dim s As System.TimeSpan
                Try
                    ' The input is read as hours: "1.5" gives 1.5 × 36,000,000,000 =
                    ' 54,000,000,000 ticks, which is one hour and thirty minutes.
                    s = New TimeSpan(CDbl(c_tbInput.Text) * TimeSpan.TicksPerHour)
                    c_tbFormatted.Text = Format_DurationToString(s, sFormat)
                Catch ex As Exception
                    c_tbFormatted.Text = "failed"
                End Try

            Case EFormatType.Number
                Dim dbl As Double
                Try
                    dbl = CDbl(c_tbInput.Text)
                    c_tbFormatted.Text = Format_NumberToString(dbl, sFormat)
                Catch ex As Exception
                    c_tbFormatted.Text = "failed"
                End Try


        End Select

    End Sub
    Private Sub c_btnFormat_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_btnFormat.Click
        FormatOutput()
    End Sub

    ''' <summary>
    ''' Parses with ThrowError, so a bad string raises out of the handler instead of showing
    ''' "failed". The Duration case does nothing, and the Bool case writes "T" or "F", the input
    ''' forms FormatOutput reads.
    ''' </summary>
    Private Sub c_btnUnformat_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_btnUnformat.Click
        Dim sFormat As String = FormatString_StripType(c_tbFormat.Text)
        Select Case m_type
            Case EFormatType.Bool
                If Format_StringToBool_fe(c_tbFormatted.Text, sFormat, EErrorResponse.ThrowError) Then
                    c_tbInput.Text = "T"
                Else
                    c_tbInput.Text = "F"
                End If
            Case EFormatType.DateTime
                c_tbInput.Text = Format_StringToDateTime_fe(c_tbFormatted.Text, sFormat, EErrorResponse.ThrowError).ToString
            Case EFormatType.Duration
            Case EFormatType.Number
                c_tbInput.Text = Format_StringToNumber_fe(c_tbFormatted.Text, sFormat, EErrorResponse.ThrowError).ToString
        End Select
    End Sub

    Private Sub c_tbFormat_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_tbFormat.TextChanged
        Dim sType As String = c_tbFormat.Text
        Dim sFormat As String = ""
        ' Only the returned type is used; sFormat is not read afterwards, and an unrecognised type
        ' leaves the radio buttons as they are.
        Dim ft As EFormatType = FormatString_ToType(sType, sFormat)
        Select Case ft
            Case EFormatType.Bool
                c_rbBool.Checked = True
            Case EFormatType.DateTime
                c_rbDateTime.Checked = True
            Case EFormatType.Duration
                c_Duration.Checked = True
            Case EFormatType.Number
                c_rbNumber.Checked = True
        End Select

    End Sub

    Private Sub c_rbPercent_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_rbPercent.CheckedChanged

    End Sub

End Class

Friend Class CTest_EP_Format
    Implements IEditableProperties
    Friend m_sFormat As String = ""
    Friend m_formatype As EFormatType = EFormatType.Number
    ''' <summary>
    ''' Looks up the paragraph by the id "id", which must match the id given to
    ''' AddPropertiesParagraph. It keeps the typed format, which the form reads back after OK.
    ''' </summary>
    Public Function ImplimmentProperties_try(ByVal container As WGenericDlg_EPContainer, ByVal ua As IXTETO.calc.CUpdateArgs) As ETryOpenResult Implements UI_Page.IEditableProperties.ImplimmentProperties_try
        Dim p As WNamed_Props_Format = container.GetPropertiesParagraph("id")
        m_sFormat = p.p_sTypedFormat
        Return ETryOpenResult.OK
    End Function
    ''' <summary>
    ''' PropertyDialogName supplies the dialog title. AddPropertyParagraphs adds one format
    ''' paragraph seeded from m_formatype and m_sFormat. That branch and any other request end
    ''' without an explicit Return, so they yield the enum's zero value.
    ''' </summary>
    Public Function DoPropertyPageWork(ByVal container As UI_Page.WGenericDlg_EPContainer, ByVal request As UI_Page.EEPStringRequests, ByRef sRet As String) As IXTETO.general.ETryOpenResult Implements UI_Page.IEditableProperties.DoPropertyPageWork
        Select Case request
            Case EEPStringRequests.PropertyDialogName
                sRet = "test"
                Return ETryOpenResult.OK
            Case EEPStringRequests.AddPropertyParagraphs
                container.AddPropertiesParagraph(New WNamed_Props_Format(Nothing, Nothing, "id", m_formatype, m_sFormat, Nothing, 0, container))
        End Select
    End Function
    Friend c_testformat As WTest_Format
End Class
End Namespace
