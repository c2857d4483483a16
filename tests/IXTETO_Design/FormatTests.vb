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

    <Fact>
    Public Sub BadTypedText_IsAFormattingError()
        Assert.Throws(Of CException_FormatingError)(Function() Format_StringToNumber_fe("1.2.3", "", EErrorResponse.ThrowError))
        Assert.Throws(Of CException_FormatingError)(Function() Format_StringToDuration_fe("5", "", EErrorResponse.ThrowError))
        Assert.Throws(Of CException_FormatingError)(Function() Format_StringToBool_fe("maybe", "Yes No", EErrorResponse.ThrowError))
    End Sub
End Class
