' Edits a boolean display format made of a true word and a false word joined by one space, using
' two text boxes and a preset combo box. SetFormat splits a format string into the two boxes and
' records both words as the last valid values; the property setter, the constructor and the preset
' selection all go through it. When a box loses focus, its Validating handler calls ProccesskName,
' which checks the word and compares it with the other box. Only when the word passes does
' UbpdateFormat rebuild m_sFormat from both boxes.
Imports IXTETO.general.modGeneral
Imports IXTETO.UI_General.modUI_General

Namespace UI_Format
Public Class WFormat_Boolean
    Inherits UI_Page.CMargined
    Implements IFormatEdit

    Public Function GetReasonForInvalidIfAny() As String Implements IXTETO.UI_Format.IFormatEdit.GetReasonForInvalidIfAny
        Return ""
    End Function

    ''' <summary>
    ''' Each child control gets the page's name plus a dot and its own suffix, and ClearWinName
    ''' clears the same set of controls.
    ''' </summary>
    Public Overrides Sub SetWinName(ByVal sWinName As String)
        MyBase.SetWinName(sWinName)
        c_tbTrue.SetWinName(sWinName & ".tbTrue")
        GroupBox1.SetWinName(sWinName & ".GroupBox1")
        GroupBox2.SetWinName(sWinName & ".GroupBox2")
        c_tbFalse.SetWinName(sWinName & ".tbFalse")
        c_cbPresets.SetWinName(sWinName & ".cbPresets")
        Label1.SetWinName(sWinName & ".Label1")

    End Sub

    Public Overrides Sub ClearWinName()
        MyBase.ClearWinName()
        c_tbTrue.ClearWinName()
        GroupBox1.ClearWinName()
        GroupBox2.ClearWinName()
        c_tbFalse.ClearWinName()
        c_cbPresets.ClearWinName()
        Label1.ClearWinName()

    End Sub


    ''' <summary>
    ''' Format returned by p_FormatString; after an edit passes validation it is the true word, a
    ''' space, then the false word.
    ''' </summary>
    Private m_sFormat As String = ""
    ''' <summary>
    ''' These hold the last texts that passed validation, and are put back into a box when the user
    ''' picks Cancel in the error prompt.
    ''' </summary>
    Private m_sLastValidTrue As String = ""
    Private m_sLastValidFalse As String = ""


    Public Sub New()
        MyBase.New()


        'This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Each preset pairs a display label with a format in the same space-separated form that
        ' SetFormat parses.
        c_cbPresets.Items.Add(New CPreset("True/False", "True False"))
        c_cbPresets.Items.Add(New CPreset("Yes/No", "Yes No"))
        c_cbPresets.Items.Add(New CPreset("On/Off", "On Off"))
        ' Leaves the combo text blank so no preset appears selected at start.
        c_cbPresets.Text = ""

        SetDefaultFormat()
        Font = New Font(Font.FontFamily, 11, FontStyle.Regular, GraphicsUnit.Pixel)
    End Sub


    Friend Sub SetDefaultFormat()
        SetFormat("") 'to empty format string, will make it use the default.
    End Sub

    Public Property p_FormatString() As String Implements IXTETO.UI_Format.IFormatEdit.p_FormatString
        Get
            Return m_sFormat
        End Get
        Set(ByVal Value As String)
            SetFormat(Value)
        End Set
    End Property

    Private Sub UbpdateFormat()
        ' For example, "Yes" and "No" give "Yes No".
        m_sFormat = c_tbTrue.Text & " " & c_tbFalse.Text
    End Sub


    Private Sub SetFormat(ByVal sFormat As String)
        ' An empty string stands for the default boolean format.
        If sFormat = "" Then
            sFormat = Format_GetDefaultFormatString(EFormatType.Bool)
        End If
        Dim sTrue As String
        Dim sFalse As String
        ' sTrue and sFalse are read back straight after this call, so it supplies the two words.
        BreakDownBoolFormat(sFormat, sTrue, sFalse)

        c_tbTrue.Text = sTrue
        m_sLastValidTrue = sTrue
        c_tbFalse.Text = sFalse
        m_sLastValidFalse = sFalse


        ' The incoming string is stored as given rather than rebuilt from the boxes.
        m_sFormat = sFormat
    End Sub





    Private Sub c_cbPresets_SelectedValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_cbPresets.SelectedValueChanged
        ' Every item added in the constructor is a CPreset, so the cast holds, and choosing one
        ' overwrites both boxes and their last valid values.
        SetFormat(CType(c_cbPresets.SelectedItem, CPreset).p_sFormat)
    End Sub

    Private Sub c_tbTrue_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles c_tbTrue.Validating
        ProccesskName(c_tbTrue, c_tbFalse, m_sLastValidTrue, e)
    End Sub
    ''' <summary>
    ''' sLastValidName is ByRef, so a valid entry updates the caller's field; the comparison ignores
    ''' case, so "Yes" against "yes" is rejected.
    ''' </summary>
    Private Sub ProccesskName(ByVal tbThis As System.Windows.Forms.TextBox, ByVal tbOther As System.Windows.Forms.TextBox, ByRef sLastValidName As String, ByVal e As System.ComponentModel.CancelEventArgs)
        Dim sErr As String = IsValidName(tbThis.Text, EAllowSpaces.No, "label")
        If sErr = "" AndAlso (tbThis.Text.ToLower = tbOther.Text.ToLower) Then
            sErr = "Names can not be the same!"
        End If
        If sErr <> "" Then
            ' OK cancels validation and keeps focus in the box for editing; Cancel restores the
            ' last valid text and lets focus leave without changing the format.
            If MyMsgBox(sErr, MsgBoxStyle.OkCancel, "There is a problem with the name.", Nothing) = MsgBoxResult.Ok Then
                e.Cancel = True
            Else
                tbThis.Text = sLastValidName
            End If
        Else
            sLastValidName = tbThis.Text
            UbpdateFormat()
        End If
    End Sub

    ''' <summary>
    ''' Same check as for the true box, with the two boxes swapped.
    ''' </summary>
    Private Sub c_tbFalse_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles c_tbFalse.Validating
        ProccesskName(c_tbFalse, c_tbTrue, m_sLastValidFalse, e)
    End Sub

End Class
End Namespace
