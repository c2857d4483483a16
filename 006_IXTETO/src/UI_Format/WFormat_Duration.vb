' Edits the format string for duration values with check boxes for weeks, days, hours, minutes,
' seconds and abbreviations, plus combo boxes for the maximum and minimum number of decimal
' places. Every control change calls UpdateFormat, which rebuilds m_sFormat from the controls and
' refreshes the example label. SetFormat works the other way: it parses a string (an empty one
' becomes the default) into the controls, then stores it. Picking a preset sends the preset's
' string through SetFormat. CDurationFormat both reads the flags and renders the sample shown in
' c_lbExample.
Option Strict On
Option explicit On

Namespace UI_Format
Public Class WFormat_Duration
	Implements IFormatEdit

    ''' <summary>
    ''' No check is done, so every state of the editor returns the same result.
    ''' </summary>
    Public Function GetReasonForInvalidIfAny() As String Implements IFormatEdit.GetReasonForInvalidIfAny
        Return ""
    End Function

    ''' <summary>
    ''' Gives each child control a name made of this window's name, a dot and the child's name
    ''' without its c_ prefix. ClearWinName below must clear the same list of controls.
    ''' </summary>
    Overrides Sub SetWinName(ByVal sWinName As String)
        MyBase.SetWinName(sWinName)
        Label13.SetWinName(sWinName & ".Label13")
        c_cbPresets.SetWinName(sWinName & ".cbPresets")
        Label2.SetWinName(sWinName & ".Label2")
        Label3.SetWinName(sWinName & ".Label3")
        GroupBox1.SetWinName(sWinName & ".GroupBox1")
        Label4.SetWinName(sWinName & ".Label4")
        c_cbWeeks.SetWinName(sWinName & ".cbWeeks")
        c_cbDays.SetWinName(sWinName & ".cbDays")
        c_cbHours.SetWinName(sWinName & ".cbHours")
        c_cbMinutes.SetWinName(sWinName & ".cbMinutes")
        c_cbSeconds.SetWinName(sWinName & ".cbSeconds")
        c_cbDecPlMax.SetWinName(sWinName & ".cbDecPlMax")
        c_cbDecPlMin.SetWinName(sWinName & ".cbDecPlMin")
        c_lbExample.SetWinName(sWinName & ".lbExample")
        c_cbAbreviations.SetWinName(sWinName & ".cbAbreviations")
    End Sub
    Overrides Sub ClearWinName()
        MyBase.ClearWinName()
        Label13.ClearWinName()
        c_cbPresets.ClearWinName()
        Label2.ClearWinName()
        Label3.ClearWinName()
        GroupBox1.ClearWinName()
        Label4.ClearWinName()
        c_cbWeeks.ClearWinName()
        c_cbDays.ClearWinName()
        c_cbHours.ClearWinName()
        c_cbMinutes.ClearWinName()
        c_cbSeconds.ClearWinName()
        c_cbDecPlMax.ClearWinName()
        c_cbDecPlMin.ClearWinName()
        c_lbExample.ClearWinName()
        c_cbAbreviations.ClearWinName()
    End Sub
    Sub New()
        MyBase.New()
        'This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Each preset string ends in F followed by the maximum and then the minimum decimal
        ' places, so "WDHMSF60" allows up to 6 places and requires none.
        c_cbPresets.Items.Add(New CPreset("Full", "WDHMSF60"))
        c_cbPresets.Items.Add(New CPreset("Abbreviated", "WDHMSAF60"))

        c_cbPresets.Items.Add(New CPreset("Weeks", "WF61"))
        c_cbPresets.Items.Add(New CPreset("Days", "DF61"))
        c_cbPresets.Items.Add(New CPreset("Hours", "HF61"))
        c_cbPresets.Items.Add(New CPreset("Minutes", "MF61"))
        c_cbPresets.Items.Add(New CPreset("Seconds", "SF61"))

        ' Both decimal combos start at "0" before SetDefaultFormat runs, so UpdateFormat finds
        ' numeric text if a check-box event fires during loading.
        c_cbDecPlMax.Text = "0"
        c_cbDecPlMin.Text = "0"
        SetDefaultFormat()
        Font = New System.Drawing.Font(Font.FontFamily, 11, FontStyle.Regular, GraphicsUnit.Pixel)
    End Sub

    ''' <summary>
    ''' This initial value is replaced by the default format when the constructor calls
    ''' SetDefaultFormat.
    ''' </summary>
    Dim m_sFormat As String = "WDHMSF20"

    Public Property p_FormatString() As String Implements IFormatEdit.p_FormatString
        Get
            Return m_sFormat
        End Get
        Set(ByVal Value As String)
            SetFormat(Value)
        End Set
    End Property

    ''' <summary>
    ''' Letters are always written in the order W, D, H, M, S, A, whatever order the boxes were
    ''' ticked in. Then comes F, the maximum and the minimum. For example, weeks, days and hours
    ''' ticked, abbreviations off, maximum 2 and minimum 1 give "WDHF21".
    ''' </summary>
    Private Sub UpdateFormat()
        Dim nDP As Integer
        Dim nDPMin As Integer
        Dim sFormat As String

        sFormat = ""
        If c_cbWeeks.Checked = True Then
            sFormat &= "W"
        End If
        If c_cbDays.Checked = True Then
            sFormat &= "D"
        End If
        If c_cbHours.Checked = True Then
            sFormat &= "H"
        End If
        If c_cbMinutes.Checked = True Then
            sFormat &= "M"
        End If
        If c_cbSeconds.Checked = True Then
            sFormat &= "S"
        End If
        If c_cbAbreviations.Checked = True Then
            sFormat &= "A"
        End If

        ' An empty combo counts as 0 places.
        nDPMin = 0
        If c_cbDecPlMin.Text <> "" Then
            nDPMin = CInt(c_cbDecPlMin.Text)
        End If

        nDP = 0
        If c_cbDecPlMax.Text <> "" Then
            nDP = CInt(c_cbDecPlMax.Text)
        End If

        sFormat &= "F"
        sFormat &= nDP.ToString
        sFormat &= nDPMin.ToString

        m_sFormat = sFormat

        UpdateExample()
    End Sub


    Private Sub UpdateExample()
        Dim oFormat As CDurationFormat
        ' TimeSpan ticks are 100 nanoseconds, so one millisecond is 10000 ticks.
        Const nMillisecondTicks As Long = 10000
        Const nSecondTicks As Long = nMillisecondTicks * 1000
        Const nMinuteTicks As Long = nSecondTicks * 60
        Const nHourTicks As Long = nMinuteTicks * 60
        Const nDayTicks As Long = nHourTicks * 24
        Const nWeekTicks As Long = nDayTicks * 7
        Dim t As Long

        ' The sample is 1 week, 3 days, 2 hours, 3 minutes and 4 seconds. The extra 5678900 ticks
        ' add 0.56789 seconds, which leaves digits to show how the decimal settings round or pad.
        t = nWeekTicks + (3 * nDayTicks) + 2 * nHourTicks + 3 * nMinuteTicks + 4 * nSecondTicks + 5678900
        oFormat = New CDurationFormat(m_sFormat)

        c_lbExample.Text = oFormat.MakeFormattedString(New TimeSpan(t))
    End Sub

    ''' <summary>
    ''' Items are matched by their ToString text. If no item matches, the selection is left
    ''' unchanged.
    ''' </summary>
    Private Sub SelectItem(ByVal cb As IXTETO.UI_General.CComboBox, ByVal s As String)
        Dim n As Integer
        Dim Item As Object

        n = 0
        For Each Item In cb.Items.Itterator
            If s = Item.ToString Then
                cb.SelectedIndex = n
                Exit For
            End If
            n += 1
        Next
    End Sub

    Private Sub SetDefaultFormat()
        SetFormat("")
    End Sub

    Private Sub SetFormat(ByVal sFormat As String)
        Dim oFormat As CDurationFormat
        Dim oText As IXTETO.Parser.SText


        ' An empty string stands for the default duration format, so the editor can be reset by
        ' setting the property to "".
        If sFormat = "" Then
            sFormat = Format_GetDefaultFormatString(EFormatType.Duration)
        End If

        oFormat = New CDurationFormat(sFormat)
        c_cbWeeks.p_checked = oFormat.GetBitState(EDurationFormatBit.Weeks)
        c_cbDays.p_checked = oFormat.GetBitState(EDurationFormatBit.Days)
        c_cbHours.p_checked = oFormat.GetBitState(EDurationFormatBit.Hours)
        c_cbMinutes.p_checked = oFormat.GetBitState(EDurationFormatBit.Minutes)
        c_cbSeconds.p_checked = oFormat.GetBitState(EDurationFormatBit.Seconds)
        c_cbAbreviations.p_checked = oFormat.GetBitState(EDurationFormatBit.Abreviation)
        oText = New IXTETO.Parser.SText(sFormat)
        ' Indexes 1 and 2 are read as the maximum and then the minimum, the order UpdateFormat
        ' writes them after F. A string without F sets both to "0".
        If oText.SkipToChar("F"c) = True Then
            SelectItem(c_cbDecPlMax, CType(oText(1), String))
		    SelectItem(c_cbDecPlMin, CType(oText(2), String))
	    Else
            SelectItem(c_cbDecPlMax, "0")
            SelectItem(c_cbDecPlMin, "0")
        End If

        ' Storing sFormat directly means the property returns the given string (or the default),
        ' not one rebuilt from the controls.
        m_sFormat = sFormat
        UpdateExample()
    End Sub

    ''' <summary>
    ''' Keeps maximum ≥ minimum by raising the maximum. With a minimum of 3 and a typed maximum of
    ''' 1, the maximum becomes 3 and the format is rebuilt.
    ''' </summary>
    Private Sub c_cbDecPlMax_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles c_cbDecPlMax.Validating
        If CInt(c_cbDecPlMax.Text) < CInt(c_cbDecPlMin.Text) Then
            c_cbDecPlMax.Text = c_cbDecPlMin.Text
            UpdateFormat()
        End If
    End Sub

    ''' <summary>
    ''' Mirrors the handler above: a minimum typed above the maximum is lowered to equal it.
    ''' </summary>
    Private Sub c_cbDecPlMin_Validating(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles c_cbDecPlMin.Validating
        If CInt(c_cbDecPlMin.Text) > CInt(c_cbDecPlMax.Text) Then
            c_cbDecPlMin.Text = c_cbDecPlMax.Text
            UpdateFormat()
        End If
    End Sub

    Private Sub c_cbAbreviations_CheckStateChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_cbAbreviations.CheckStateChanged
        UpdateFormat()
    End Sub
    Private Sub c_cbDays_CheckStateChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_cbDays.CheckStateChanged
        UpdateFormat()
    End Sub
    Private Sub c_cbHours_CheckStateChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_cbHours.CheckStateChanged
        UpdateFormat()
    End Sub

    Private Sub c_cbMinutes_CheckStateChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_cbMinutes.CheckStateChanged
        UpdateFormat()
    End Sub
    Private Sub c_cbSeconds_CheckStateChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_cbSeconds.CheckStateChanged
        UpdateFormat()
    End Sub

    Private Sub c_cbWeeks_CheckStateChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_cbWeeks.CheckStateChanged
        UpdateFormat()
    End Sub

    Private Sub c_cbDecPlMax_SelectedValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_cbDecPlMax.SelectedValueChanged
        UpdateFormat()
    End Sub
    Private Sub c_cbDecPlMin_SelectedValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_cbDecPlMin.SelectedValueChanged
        UpdateFormat()
    End Sub

    ''' <summary>
    ''' The selected item must be a CPreset. Its string goes through SetFormat so that every check
    ''' box and combo shows the preset.
    ''' </summary>
    Private Sub c_cbPresets_SelectedValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_cbPresets.SelectedValueChanged
        SetFormat(CType(c_cbPresets.SelectedItem, CPreset).p_sFormat)
    End Sub

End Class

End Namespace
