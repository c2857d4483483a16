' A Windows Forms editor for number format strings. SetFormat splits a string into its parts and
' loads them into the controls: a quoted prefix and suffix, digit grouping, the minimum digits
' before the point, the minimum and maximum decimals, and a bracketed multiplier. MakeFormatString
' rebuilds the string from the controls. The change handlers call MakeFormatString through
' Updateformat, and the m_bNoUpdate flag stops them rebuilding while the code itself is setting
' controls. Each result is shown on the example number, and choosing a preset reloads the whole
' editor through SetFormat.
Imports IXTETO.UI_General

Namespace UI_Format
Public Class WFormat_Number
    Implements IFormatEdit

    ''' <summary>
    ''' Public function to check if the Data entered is valid
    ''' </summary>
    ''' <returns>empty string if valid, reason if invalid</returns>
    Public Function GetReasonForInvalidIfAny() As String Implements IFormatEdit.GetReasonForInvalidIfAny
        Return ""
    End Function

    ''' <summary>
    ''' Gives each child control a name made of this editor's name plus a dotted suffix, so each
    ''' child can be identified by its path under the parent.
    ''' </summary>
    Public Overrides Sub SetWinName(ByVal sWinName As String)
        MyBase.SetWinName(sWinName)
        Label1.SetWinName(sWinName & ".Label1")
        GroupBox1.SetWinName(sWinName & ".GroupBox1")
        c_chbThousands.SetWinName(sWinName & ".chbThousands")
        c_cbBeforeMin.SetWinName(sWinName & ".cbBeforeMin")
        GroupBox2.SetWinName(sWinName & ".GroupBox2")
        Label3.SetWinName(sWinName & ".Label")
        c_cbAfterMin.SetWinName(sWinName & ".cbAfterMin")
        Label4.SetWinName(sWinName & ".Label4")
        c_cbAfterMax.SetWinName(sWinName & ".cbAfterMax")
        GroupBox3.SetWinName(sWinName & ".GroupBox3")
        c_tbHeader.SetWinName(sWinName & ".tbHeader")
        GroupBox4.SetWinName(sWinName & ".GroupBox4")
        c_tbTrailer.SetWinName(sWinName & ".tbTrailer")
        Label2.SetWinName(sWinName & ".Label2")
        c_cbPresets.SetWinName(sWinName & ".cbPresets")
        Label5.SetWinName(sWinName & ".Label5")
        c_cmDecMultiplier.SetWinName(sWinName & ".cmDecMultiplier")
        GroupBox5.SetWinName(sWinName & ".GroupBox5")
        c_lbExample.SetWinName(sWinName & ".lbExample")
        c_cbExample.SetWinName(sWinName & ".cbExample")
    End Sub
    Public Overrides Sub ClearWinName()
        ' Only clears the names when a name was set, so calling this twice, or before any name has
        ' been set, does nothing.
        If Not p_sWinName Is Nothing Then
            MyBase.ClearWinName()
            Label1.ClearWinName()
            GroupBox1.ClearWinName()
            c_chbThousands.ClearWinName()
            c_cbBeforeMin.ClearWinName()
            GroupBox2.ClearWinName()
            Label3.ClearWinName()
            c_cbAfterMin.ClearWinName()
            Label4.ClearWinName()
            c_cbAfterMax.ClearWinName()
            GroupBox3.ClearWinName()
            c_tbHeader.ClearWinName()
            GroupBox4.ClearWinName()
            c_tbTrailer.ClearWinName()
            Label2.ClearWinName()
            c_cbPresets.ClearWinName()
            Label5.ClearWinName()
            c_cmDecMultiplier.ClearWinName()
            GroupBox5.ClearWinName()
            c_lbExample.ClearWinName()
            c_cbExample.ClearWinName()
        End If
    End Sub

    ' Constructor
    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

        c_cbPresets.Items.clear()
        ' Each preset holds a display name and a format string. A leading "(n)" such as "(-3)" is
        ' read back as the multiplier when the preset is loaded.
        c_cbPresets.Items.Add(New CPreset("Standard", "#,##0.################"))
        c_cbPresets.Items.Add(New CPreset("Integer", "#,##0"))
        c_cbPresets.Items.Add(New CPreset("Percent", "(2)#,##0.##""%"""))
        c_cbPresets.Items.Add(New CPreset("Cash £1,234.56", """£""#,##0.00"))
        c_cbPresets.Items.Add(New CPreset("Cash $1,234.56", """$""#,##0.00"))
        c_cbPresets.Items.Add(New CPreset("Thousands", "(-3)0.##########"" Thousand"""))
        c_cbPresets.Items.Add(New CPreset("Millions", "(-6)0.##########"" Million"""))

        ' Loads the default number format, so the controls and the example are filled before any
        ' caller sets a format.
        SetDefaultFormat()
        Font = New Font(Font.FontFamily, 11, FontStyle.Regular, GraphicsUnit.Pixel)
    End Sub

#Region " Specific Number Format "
    Private Sub SetDefaultFormat()
        SetFormat("")
    End Sub
    ''' <summary>
    ''' Runs the default constructor first, which loads the default format, and then replaces that
    ''' format with the one given.
    ''' </summary>
    Public Sub New(ByVal sFormat As String)
        Me.New()
        SetFormat(sFormat)
    End Sub
    Friend Sub ApplyFormatToExample()
        Dim exampleNumber As Double
        Try
            ' Any text that CDbl cannot convert, including an empty box, shows a message in the
            ' label instead of a formatted value.
            exampleNumber = CDbl(c_cbExample.Text)
        Catch e As Exception
            c_lbExample.Text = "Example number is corrupted."
            Return
        End Try
        c_lbExample.Text = Format_NumberToString(exampleNumber, m_sFormat)
    End Sub

    'disable handling of notifications when updating Interface
    ' always enable when leaving...
    Private m_bNoUpdate As Boolean = False

    ''' <summary>
    ''' Assigning control values here raises their change handlers. The flag is kept True until the
    ''' end so that those handlers do not rebuild m_sFormat from half-loaded controls.
    ''' </summary>
    Public Sub SetFormat(ByVal sFormat As String)

        m_bNoUpdate = True
        If sFormat = "" Then sFormat = Format_GetDefaultFormatString(EFormatType.Number)
        ' The string is stored exactly as given, so p_FormatString returns it unchanged until the
        ' user edits a control.
        m_sFormat = sFormat
        ' for format string passed in - break into prefix, suffix and format

        Dim hasDigitGroupingComma As Boolean
        Dim iDecimalAt, iDigitAt, iHashAt, iPrefixEndsAt As Integer
        Dim dPrefix, dSuffix As String
        Dim mulp As Integer
        ' The same variable is passed as both input and output: the multiplier goes into mulp, and
        ' the parse below works on the string that comes back.
        BreakDownNumberFormatString(sFormat, mulp, sFormat)
        With New Parser.SText(sFormat)
            iDecimalAt = -1
            iDigitAt = -1
            iHashAt = -1
            hasDigitGroupingComma = False

            iPrefixEndsAt = 0

            Dim beforeSuffix As Boolean = True   ' All the numbers are ... then first quoted string is the prefix.   ' are subsequent quoted strings are suffixes
            While .p_CharacterizeAt <> Parser.SText.ESimType.EOL
                Select Case .p_CharacterizeAt
                    Case Parser.SText.ESimType.Quote
                        .Advance() : Dim iGS As Integer = .m_at
                        .AdvanceTo(""""c)
                        ' The first quoted text becomes the prefix only if it comes before any
                        ' digit, comma, hash, dot or earlier quote; every quote after that
                        ' overwrites the suffix.
                        If beforeSuffix Then
                            dPrefix = .GetSubString(iGS)
                        Else
                            dSuffix = .GetSubString(iGS)
                        End If
                        .Advance()
                        beforeSuffix = False
                    Case Parser.SText.ESimType.Comma
                        hasDigitGroupingComma = True
                        .Advance()
                        beforeSuffix = False
                    Case Parser.SText.ESimType.digit
                        ' Zeros before the point are counted as the minimum integer digits. After
                        ' the point, only the position of the last zero is kept. For "#,##0.00##":
                        ' one integer zero, point at 5, last zero at 7, last hash at 9.
                        If .p_At = "0"c Then
                            If iDecimalAt < 0 Then
                                iPrefixEndsAt += 1
                            Else
                                iDigitAt = .m_at
                            End If
                        End If
                        .Advance()
                        beforeSuffix = False
                    Case Parser.SText.ESimType.Hash
                        If iDecimalAt >= 0 Then
                            iHashAt = .m_at
                        End If
                        .Advance() : beforeSuffix = False
                    Case Parser.SText.ESimType.dot
                        iDecimalAt = .m_at
                        .Advance()
                        beforeSuffix = False
                    Case Else
                        .Advance()
                End Select
            End While
        End With

        c_tbHeader.Text = dPrefix
        m_sLastVallidHeader = dPrefix
        c_tbTrailer.Text = dSuffix
        m_sLastVallidTrailer = dSuffix
        c_chbThousands.p_checked = hasDigitGroupingComma

        c_cmDecMultiplier.Text = mulp.ToString

        ' When the required zeros run past the last hash, as in "0.00", the last zero also sets
        ' the maximum, which gives a maximum of 2.
        If iDigitAt >= 0 AndAlso iHashAt < iDigitAt Then
            iHashAt = iDigitAt
        End If

        If iPrefixEndsAt > 0 Then
            ' The count is used directly as the list index, so item i of the combo must read as
            ' the number i, because MakeFormatString reads the count back from its Text.
            c_cbBeforeMin.SelectedIndex = iPrefixEndsAt
        Else
            ' With no integer zeros, a format that has a point gets a minimum of 0, as in "#.##".
            ' A format with no point gets a minimum of 1.
            If iDecimalAt >= 0 Then
                c_cbBeforeMin.SelectedIndex = 0
            Else
                c_cbBeforeMin.SelectedIndex = 1
            End If
        End If
        If iDecimalAt >= 0 And iHashAt > iDecimalAt Then
            ' Decimals are counted as an offset from the point. For "#,##0.00##" this gives a
            ' maximum of 9-5=4 and a minimum of 7-5=2.
            c_cbAfterMax.SelectedIndex = iHashAt - iDecimalAt
        Else
            c_cbAfterMax.SelectedIndex = 0
        End If
        If iDecimalAt >= 0 And iDigitAt > iDecimalAt Then
            c_cbAfterMin.SelectedIndex = iDigitAt - iDecimalAt
        Else
            c_cbAfterMin.SelectedIndex = 0
        End If
        ApplyFormatToExample()
        m_bNoUpdate = False
    End Sub

    ''' <summary>
    ''' Builds the string in a fixed order: integer zeros padded with hashes to four characters,
    ''' then the grouping comma, point, required zeros, optional hashes, quoted prefix and suffix,
    ''' and finally the "(n)" multiplier.
    ''' </summary>
    Public Function MakeFormatString() As String
        Dim iDigitsAfter, iDigitsAfterMax, iDigitsBefore As Integer
        Dim bHasThousands As Boolean

        Dim mulp As Integer = 0
        ' An empty multiplier box means no multiplier. A non-empty box must hold a whole number,
        ' or CInt throws.
        If c_cmDecMultiplier.Text <> "" Then mulp = CInt(c_cmDecMultiplier.Text)

        iDigitsAfter = CInt(c_cbAfterMin.Text)
        If iDigitsAfter < 0 Then iDigitsAfter = 0
        iDigitsAfterMax = CInt(c_cbAfterMax.Text)
        If iDigitsAfterMax < 0 Then iDigitsAfterMax = 0
        ' The maximum is raised to the minimum. So min 3 with max 1 gives "000".
        If iDigitsAfterMax < iDigitsAfter Then iDigitsAfterMax = iDigitsAfter

        iDigitsBefore = CInt(c_cbBeforeMin.Text)
        bHasThousands = c_chbThousands.Checked
        Dim sResult As String
        Dim sHeaderString As String = c_tbHeader.Text
        Dim sTrailer As String = c_tbTrailer.Text

        If iDigitsAfterMax < iDigitsAfter Then iDigitsAfterMax = iDigitsAfter
        sResult = ""
        For i As Integer = 1 To iDigitsBefore ' 123
            sResult &= "0"
        Next
        ' With one integer digit, "0" is padded to "###0", so the comma below always has three
        ' characters after it. With five digits there is no padding, and "00000" becomes "00,000".
        While sResult.Length < 4
            sResult = "#" & sResult
        End While

        If bHasThousands Then
            Dim ik As Integer = sResult.Length - 3
            sResult = sResult.Substring(0, ik) & "," & sResult.Substring(ik, 3)
        End If

        ' The point is also written when no integer digit is required, so that a format such as
        ' "#,###." still marks where the integer part ends.
        If iDigitsAfter > 0 Or iDigitsAfterMax > 0 Or iDigitsBefore = 0 Then
            sResult &= "."c
        End If

        For i As Integer = 1 To iDigitsAfter
            sResult &= "0"
        Next
        If iDigitsAfterMax > iDigitsAfter Then
            For i As Integer = 1 To iDigitsAfterMax - iDigitsAfter
                sResult &= "#"
            Next
        End If
        ' With grouping, one integer digit, two decimals and header "£", the result is
        ' "\"£\"#,##0.00", the same string as the cash preset.
        If sHeaderString <> "" Then sResult = """" & sHeaderString & """" & sResult
        If sTrailer <> "" Then sResult &= """" & sTrailer & """"

        ' A multiplier of 0 writes nothing, so a format without brackets parses back as the same
        ' value.
        If mulp <> 0 Then
            sResult = "(" & mulp.ToString & ")" & sResult
        End If
        Return sResult
    End Function

    ' Control inteface changed - so read and rebuild format format string
    '  make sure not causing infinate loop!
    Private m_bIgnoreTextChanges As Boolean = False   ' to avoid loop when Getting / updateing formats
    ''' <summary>
    ''' Every control handler funnels into here. Nothing is rebuilt while SetFormat or a handler is
    ''' adjusting linked controls.
    ''' </summary>
    Private Sub Updateformat()
        If m_bNoUpdate Then Return
        ' The flag is True only while MakeFormatString runs.
        m_bIgnoreTextChanges = True
        m_sFormat = MakeFormatString()
        m_bIgnoreTextChanges = False
        ApplyFormatToExample()
    End Sub

    Private Sub c_cbAfterMax_SelectedValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_cbAfterMax.SelectedValueChanged
        ' Keeps the minimum decimals no higher than the maximum. If the maximum drops to 1 while
        ' the minimum is 3, the minimum becomes 1.
        If CInt(c_cbAfterMin.Text) > CInt(c_cbAfterMax.Text) Then
            m_bNoUpdate = True
            c_cbAfterMin.SelectedIndex = CInt(c_cbAfterMax.Text)
            m_bNoUpdate = False
        End If
        Updateformat()
    End Sub

    Private Sub c_cbBeforeMin_SelectedValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_cbBeforeMin.SelectedValueChanged
        Updateformat()
    End Sub

    Private Sub c_cbAfterMin_SelectedValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_cbAfterMin.SelectedValueChanged
        m_bNoUpdate = True
        ' Stops the format from requiring no digits at all: if both the integer and decimal
        ' minimums are 0, the integer minimum is raised to 1.
        If CInt(c_cbBeforeMin.Text) = 0 And CInt(c_cbAfterMin.Text) = 0 Then
            c_cbBeforeMin.SelectedIndex = 1
        End If
        ' Raises the maximum decimals so that it is never below the new minimum.
        If CInt(c_cbAfterMax.Text) < CInt(c_cbAfterMin.Text) Then
            c_cbAfterMax.SelectedIndex = CInt(c_cbAfterMin.Text)
        End If
        m_bNoUpdate = False
        Updateformat()
    End Sub

    Private Sub c_chbThousands_CheckStateChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_chbThousands.CheckStateChanged
        Updateformat()
    End Sub

    Private Sub c_tbHeader_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_tbHeader.TextChanged
        Updateformat()
    End Sub

    Private Sub c_tbTrailer_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_tbTrailer.TextChanged
        Updateformat()
    End Sub

    Private Sub c_cmDecMultiplier_SelectedValueChanged(sender As Object, e As System.EventArgs) Handles c_cmDecMultiplier.SelectedValueChanged
        m_bNoUpdate = True
        ' When a multiplier is chosen and neither an integer digit nor a decimal digit is
        ' required, one decimal digit is made required, and the maximum is raised to match if
        ' needed.
        If c_cbBeforeMin.SelectedIndex = 0 And c_cbAfterMin.SelectedIndex = 0 Then
            c_cbAfterMin.SelectedIndex = 1
            If c_cbAfterMax.SelectedIndex < c_cbAfterMin.SelectedIndex Then
                c_cbAfterMax.SelectedIndex = c_cbAfterMin.SelectedIndex
            End If
        End If
        m_bNoUpdate = False
        Updateformat()
    End Sub
#End Region

    Private m_sFormat As String = ""
    Public Property p_FormatString() As String Implements IFormatEdit.p_FormatString
        Get
            Return m_sFormat
        End Get
        Set(ByVal Value As String)
            ' Setting the property reparses the string and reloads every control and the example.
            SetFormat(Value)
        End Set
    End Property

    Private Sub c_tbExample_Leave(ByVal sender As Object, ByVal e As System.EventArgs)
        ApplyFormatToExample()
    End Sub

    Private Sub c_cbPresets_SelectedValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_cbPresets.SelectedValueChanged
        ' The selected item is cast to CPreset, so the preset list must hold only CPreset items.
        SetFormat(CType(c_cbPresets.SelectedItem, CPreset).p_sFormat)
    End Sub

    Private Sub c_cbExample_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_cbExample.TextChanged
        ApplyFormatToExample()
    End Sub

    Private Function VAlidateAsPreSuff(ByVal c As Control, ByVal e As System.ComponentModel.CancelEventArgs, ByVal sLastVallid As String) As Boolean
        ' Checks the prefix or suffix text for any comma, full stop, dash or digit. OK cancels
        ' validation, so focus stays for the user to edit. Cancel puts back the last accepted
        ' text.
        If c.Text.IndexOfAny(",.-0123456789") >= 0 Then
            If MyMsgBox("The prefix and suffix can NOT contain comma, full stop, dash or any digits ", MsgBoxStyle.OkCancel, "", Nothing) = MsgBoxResult.Ok Then
                e.Cancel = True
            Else
                c.Text = sLastVallid
            End If
        End If
    End Function
    Private Sub c_tbHeader_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles c_tbHeader.Validating
        VAlidateAsPreSuff(c_tbHeader, e, m_sLastVallidHeader)
    End Sub
    Private Sub c_tbTrailer_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles c_tbTrailer.Validating
        VAlidateAsPreSuff(c_tbTrailer, e, m_sLastVallidTrailer)
    End Sub
    ''' <summary>
    ''' These hold the last accepted prefix and suffix. SetFormat and the Validated handlers update
    ''' them, and a rejected edit falls back to them.
    ''' </summary>
    Private m_sLastVallidHeader As String = ""
    Private m_sLastVallidTrailer As String = ""
    Private Sub c_tbHeader_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_tbHeader.Validated
        m_sLastVallidHeader = c_tbHeader.Text
    End Sub
    Private Sub c_tbTrailer_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_tbTrailer.Validated
        m_sLastVallidTrailer = c_tbTrailer.Text
    End Sub
End Class
End Namespace
