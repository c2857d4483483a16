Imports IXTETO.calc
Imports IXTETO.general
Imports IXTETO.UI_Format
Imports Xunit

' Typed formats as a field stores them: a type letter, then the format itself.
Public Class FormatTests

    Public Sub New()
        InitAppData()
    End Sub

    <Fact>
    Public Sub ValuesShowInTheirTypedFormat()
        Dim env As New CNullEnv
        Assert.Equal("12.5", Format_ObjectToString(env, 0.125, "N(2)0.0"))
        Assert.Equal("2003-07-01", Format_ObjectToString(env, New Date(2003, 7, 1), "Dyyyy-MM-dd"))
        Assert.Equal("1 Minute 30.5 Seconds", Format_ObjectToString(env, TimeSpan.FromSeconds(90.5), "TMSF20"))
        Assert.Equal("No", Format_ObjectToString(env, False, "BYes No"))
    End Sub

    ' What is typed into a formatted cell is read back through the same format.
    <Fact>
    Public Sub TypedTextReadsBackThroughTheFormat()
        Assert.Equal(0.125, Format_StringToNumber_fe("12.5%", "(2)0.0", EErrorResponse.ThrowError))
        Assert.Equal(TimeSpan.FromMinutes(-90), Format_StringToDuration_fe("-1h 30m", "", EErrorResponse.ThrowError))
        Assert.True(Format_StringToBool_fe("yes", "Yes No", EErrorResponse.ThrowError))
    End Sub

    ' A date typed as its field shows it is read by that format, not by the culture alone.
    <Fact>
    Public Sub TypedDateReadsBackThroughItsFormat()
        Assert.Equal(New Date(2003, 7, 1), Format_StringToDateTime_fe("Jul/03", "MMM/yy", EErrorResponse.ThrowError))
    End Sub

    <Fact>
    Public Sub BadTypedText_IsAFormattingError()
        Assert.Throws(Of CException_FormatingError)(Function() Format_StringToNumber_fe("1.2.3", "", EErrorResponse.ThrowError))
        Assert.Throws(Of CException_FormatingError)(Function() Format_StringToDuration_fe("5", "", EErrorResponse.ThrowError))
        Assert.Throws(Of CException_FormatingError)(Function() Format_StringToBool_fe("maybe", "Yes No", EErrorResponse.ThrowError))
    End Sub

    ' A date format picked in the format editor with the time set to None, under a culture whose
    ' long date begins with the weekday name, keeps the day once, in the culture's order, and ends
    ' with no space.
    <Fact>
    Public Sub DateFormatEditor_DateWithoutTime_ShowsTheDayOnceAndNoTrailingSpace()
        Dim ciWas As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-US")
        Try
            Using w As New WFormat_Date
                For Each cb As IXTETO.UI_General.CComboBox In {w.c_cbDateFormat, w.c_cbTimeFormat}
                    ' Picked as the list's item click picks it: the item, then its change notice.
                    cb.SelectedIndex = If(cb Is w.c_cbDateFormat, 1, 0)
                    GetType(IXTETO.UI_General.CComboBox).GetMethod("OnSelectedItemChanged", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(cb, {EventArgs.Empty})
                Next
                Assert.Equal("MMM/d/yy", w.p_FormatString)
            End Using
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = ciWas
        End Try
    End Sub

    ' The number format editor gives back a format with a multiplier and leading text as loaded.
    <Fact>
    Public Sub NumberFormatEditor_KeepsLeadingTextAfterAMultiplier()
        Using w As New WFormat_Number("(2)""$""#,##0.00")
            Assert.Equal("(2)""$""#,##0.00", w.MakeFormatString())
        End Using
    End Sub
End Class
