' Formats values for display. CBoolFormat turns a Boolean into one of two configurable texts and
' reads such text back, and CDurationFormat turns a TimeSpan into text such as "1 Hour 30
' Minutes". The duration format string is parsed once, in the constructor, into unit flags and
' decimal-place limits. MakeFormattedString then walks the units from weeks down to seconds
' through AddBit, and each call takes its share of the ticks and passes the remainder on to the
' next.
Option Strict On
Option Explicit On
Option Compare Binary

Imports System

Imports IXTETO.Parser.SText
Imports IXTETO.UI_General
Imports IXTETO.Util

Namespace UI_Format
    Friend Class CBoolFormat
        Implements IFormat

        Friend m_sFalse As String = "False"
        Friend m_sTrue As String = "True"

        ''' <summary>
        ''' Only text that matches the true text, ignoring case, gives True; any other text gives
        ''' False, including text that matches neither form.
        ''' </summary>
        Friend Function StringToBoolean(ByVal sBoolean As String) As Boolean
            Return String.Compare(sBoolean, m_sTrue, True) = 0
        End Function

        ''' <summary>
        ''' Field initialisers run before this body, so both fields hold "True" and "False" when
        ''' they are handed to BreakDownBoolFormat.
        ''' </summary>
        Public Sub New(ByVal sFormat As String)
            If sFormat = "" Then
                sFormat = Format_GetDefaultFormatString(EFormatType.Bool)
            End If
            BreakDownBoolFormat(sFormat, m_sTrue, m_sFalse)
        End Sub

        Public Function FormatToString(ByVal value As Object) _
                                     As String _
                                     Implements IFormat.FormatToString
            ' CBool throws InvalidCastException for values it cannot convert, such as text that is
            ' neither numeric nor "True" or "False".
            If CBool(value) Then
                Return m_sTrue
            Else
                Return m_sFalse
            End If
        End Function
    End Class

    Friend Class CDurationFormat

        Private m_bWeeks As Boolean = False
        Private m_bDays As Boolean = False
        Private m_bHours As Boolean = False
        Private m_bMinutes As Boolean = False
        Private m_bSeconds As Boolean = False
        Private m_sLastFormat As String = ""
        Private m_bAbreviation As Boolean
        ''' <summary>
        ''' Maximum and minimum decimal places for the smallest selected unit, taken from the digits
        ''' after F.
        ''' </summary>
        Private m_iLastDpMax As Integer = 0
        Private m_iLastDpMin As Integer = 0

        Friend ReadOnly Property p_sLastFormat() As String
            Get
                Return m_sLastFormat
            End Get
        End Property

        Friend Function GetBitState(ByVal DurationFormatBit As EDurationFormatBit) As Boolean
            Select Case DurationFormatBit
                Case EDurationFormatBit.Abreviation
                    Return m_bAbreviation
                Case EDurationFormatBit.Days
                    Return m_bDays
                Case EDurationFormatBit.Hours
                    Return m_bHours
                Case EDurationFormatBit.Minutes
                    Return m_bMinutes
                Case EDurationFormatBit.Seconds
                    Return m_bSeconds
                Case EDurationFormatBit.Weeks
                    Return m_bWeeks
            End Select
        End Function

        Public Sub New(ByVal sFormat As String)
            If sFormat = "" Then
                ' The default selects all five units and allows up to two decimals on the last
                ' one, with no decimals forced.
                sFormat = "WDHMSF20"
            End If

            Dim st As New IXTETO.Parser.SText(sFormat)
            While Not st.p_bIsAtEnd
                ' Letters match in either case, and any unrecognised character is skipped by the
                ' shared Advance below.
                Select Case st.p_At
                    Case "W"c, "w"c
                        m_bWeeks = True
                    Case "D"c, "d"c
                        m_bDays = True
                    Case "H"c, "h"c
                        m_bHours = True
                    Case "M"c, "m"c
                        m_bMinutes = True
                    Case "S"c, "s"c
                        m_bSeconds = True
                    Case "A"c, "a"c
                        m_bAbreviation = True
                    Case "F"c, "f"c
                        ' Up to two digits may follow F: the first sets the maximum number of
                        ' decimals and the second the minimum, so "F31" allows three and forces
                        ' one. Continue While skips the shared Advance because the pointer is
                        ' already past the F and its digits.
                        st.Advance()
                        If st.p_CharacterizeAt = ESimType.digit Then
                            m_iLastDpMax = CInt(st.p_At.ToString)
                            st.Advance()
                        End If
                        If st.p_CharacterizeAt = ESimType.digit Then
                            m_iLastDpMin = CInt(st.p_At.ToString)
                            st.Advance()
                        End If
                        Continue While
                End Select
                st.Advance()
            End While
        End Sub

        Private Function MakeLastFormatString() As String
            Dim i As Integer
            Dim sRet As String = "#,##0."

            ' The pattern is the forced zeros followed by optional digits: maximum 2 and minimum 0
            ' give "#,##0.##", and "F31" gives "#,##0.0##".
            For i = 0 To m_iLastDpMin - 1
                sRet &= "0"
            Next
            For i = m_iLastDpMin To m_iLastDpMax - 1
                sRet &= "#"
            Next
            Return sRet
        End Function

        Friend Function MakeFormattedString(ByVal t As TimeSpan) As String
            Dim lTicks As Long
            Dim fbLast As EDurationFormatBit
            Dim bNonZero As Boolean
            Dim sRet As String = ""

            lTicks = t.Ticks
            If lTicks < 0 Then
                lTicks = Math.Abs(lTicks)
                sRet &= "-"
            End If
            ' fbLast ends as the smallest selected unit; if no unit is selected it keeps
            ' Abreviation and no units are written, so only a sign can appear.
            fbLast = EDurationFormatBit.Abreviation
            If m_bSeconds Then
                fbLast = EDurationFormatBit.Seconds
            ElseIf m_bMinutes Then
                fbLast = EDurationFormatBit.Minutes
            ElseIf m_bHours Then
                fbLast = EDurationFormatBit.Hours
            ElseIf m_bDays Then
                fbLast = EDurationFormatBit.Days
            ElseIf m_bWeeks Then
                fbLast = EDurationFormatBit.Weeks
            End If

            If fbLast <> EDurationFormatBit.Abreviation Then
                ' bNonZero records whether the whole duration was non-zero, so a zero duration
                ' still prints the last unit, with a zero count and its plural name.
                bNonZero = lTicks <> 0
                ' Unit sizes are in 100-nanosecond ticks, from 10,000,000 per second up to one
                ' week. Example with the default format: 90 minutes is 54,000,000,000 ticks. Weeks
                ' and days are skipped. Hours takes 1 and leaves 18,000,000,000, and minutes takes
                ' 30 and leaves 0. Seconds is the last unit and is skipped because the remainder
                ' is zero while the total was not, so the result is "1 Hour 30 Minutes".
                lTicks = AddBit(lTicks, bNonZero, EDurationFormatBit.Weeks, 6048000000000, m_bWeeks, fbLast, "w", "Week", "Weeks", sRet)
                lTicks = AddBit(lTicks, bNonZero, EDurationFormatBit.Days, 864000000000, m_bDays, fbLast, "d", "Day", "Days", sRet)
                lTicks = AddBit(lTicks, bNonZero, EDurationFormatBit.Hours, 36000000000, m_bHours, fbLast, "h", "Hour", "Hours", sRet)
                lTicks = AddBit(lTicks, bNonZero, EDurationFormatBit.Minutes, 600000000, m_bMinutes, fbLast, "m", "Minute", "Minutes", sRet)
                lTicks = AddBit(lTicks, bNonZero, EDurationFormatBit.Seconds, 10000000, m_bSeconds, fbLast, "s", "Second", "Seconds", sRet)
            End If

            Return sRet
        End Function

        Private Function AddBit(ByVal d As Long, _
                                ByVal bNonZero As Boolean, _
                                ByVal fbBit As EDurationFormatBit, _
                                ByVal iBitSize As Long, _
                                ByVal bIncluded As Boolean, _
                                ByVal fbLast As EDurationFormatBit, _
                                ByVal sUab As String, _
                                ByVal sUSingle As String, _
                                ByVal sUPlural As String, _
                                ByRef sRet As String) As Long
            Dim bEmptyString As Boolean
            Dim sFormat As String = ""

            bEmptyString = Not bNonZero
            ' A unit is written when it is selected and either covers at least one whole unit, or
            ' is the last selected unit and something is left or the whole duration was zero;
            ' empty larger units are left out.
            If bIncluded And (d >= iBitSize Or (fbLast = fbBit And (d <> 0 Or bEmptyString))) Then
                Dim dblResult As Double
                Dim sFrontPiece As String = ""

                dblResult = CDbl(d) / CDbl(iBitSize)
                ' Units before the last take only their whole count and pass the remainder on. The
                ' last unit takes everything that is left as a fraction and zeroes the remainder:
                ' with "MF1", 90 seconds becomes 1.5 and prints as "1.5 Minutes".
                If fbLast <> fbBit Then
                    dblResult = Int(dblResult)
                    d = d - CLng(dblResult * iBitSize)
                    sFrontPiece = "0"
                Else
                    d = 0
                    sFrontPiece = MakeLastFormatString()
                End If

                Dim sU As String
                sU = sUab
                If Not m_bAbreviation Then
                    ' Only an exact 1 takes the singular name, so 0 and 1.5 take the plural; with
                    ' abbreviation on, the short letter is used regardless.
                    If dblResult <> 1.0# Then
                        sU = sUPlural
                    Else
                        sU = sUSingle
                    End If
                End If

                If sRet <> "" Then
                    sRet &= " "
                End If
                ' Whole units use the "0" pattern, which does not group thousands, while the last
                ' unit uses the grouped pattern with its decimal limits.
                sRet &= Format(dblResult, sFrontPiece) & " " & sU
            End If

            Return d
        End Function

    End Class

End Namespace
