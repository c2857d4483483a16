' Parses a duration literal into a TimeSpan. The literal is one or more number-and-unit pairs,
' such as 1h30m, with an optional leading minus. GetPositiveFloat reads each unsigned number, and
' the constructor adds that number's ticks for the unit letter after it. The loop goes on only
' while a digit comes straight after a unit. The source text, minus sign included, is kept for
' display, and the value becomes a literal term.
Option Explicit On
Option Strict On

Namespace Parser
Friend Class SDuration
    Inherits STerm

    Friend m_duration As TimeSpan

    Private m_sText As String = ""

    Friend Overrides Function Do_MakeTerm(ByVal pc As CParseContext) As calc.CTerm
        Return New calc.CTermLiteral(pc.m_env, m_duration)
    End Function

    Friend Overrides Function p_Text() As String
        Return m_sText
    End Function
    ''' <summary>
    ''' Reads digits with at most one decimal point and parses them with invariant culture, so '.'
    ''' is always the separator. A second point, an empty run or a lone '.' is a syntax error, and 0
    ''' is returned.
    ''' </summary>
    Private Function GetPositiveFloat(ByVal st As SText) As Double
        Dim value As Double = 0
        Dim iStart As Integer
        Dim bDone As Boolean
        Dim bPointAlreadyEncountered As Boolean
        Dim sNumber As String

        iStart = st.m_at
        bPointAlreadyEncountered = False
        bDone = False
        While Not bDone
            Select Case SText.CharacterizeASNumberPart(st.p_At)
                Case ENumberPart.digit
                    st.Advance()
                Case ENumberPart.point
                    If bPointAlreadyEncountered Then
                        SyntaxError(st, "More than one decimal point found in number")
                        bDone = True
                    Else
                        bPointAlreadyEncountered = True
                    End If
                    st.Advance()
                Case ENumberPart.none
                    bDone = True
            End Select
        End While

        If Not p_bIsSyntaxError Then
            sNumber = st.GetSubString(iStart)
            If sNumber = "" OrElse sNumber = "." Then
                SyntaxError(st, "NumberExpected")
            Else
                value = Double.Parse(sNumber, System.Globalization.CultureInfo.InvariantCulture)
            End If
        End If
        Return value
    End Function
    Friend Sub New(ByVal env As calc.IEnv, ByVal st As SText)
        MyBase.new(env, st.m_at)
        Dim bIsNegative As Boolean
        Dim bWasNan As Boolean
        Dim dbl As Double
        Dim lTickCount As Long

        st.SkipWhiteSpace()
        m_iStart = st.m_at
        bIsNegative = False
        ' The minus is taken once and negates the whole sum at the end, so -1h30m is minus 90
        ' minutes, not minus 30.
        If st.p_At = "-"c Then
            bIsNegative = True
            st.Advance()
        End If
        m_duration = TimeSpan.Zero
        lTickCount = 0
        bWasNan = False
        While Not bWasNan
            dbl = GetPositiveFloat(st)
            bWasNan = p_bIsSyntaxError
            If bWasNan Then Exit While

            Select Case Char.ToLower(st.p_At)
                Case "s"c
                    ' Fractional values scale into ticks and CLng rounds the product. For 1h30m
                    ' the sum is 36,000,000,000 plus 30 × 600,000,000 = 54,000,000,000 ticks,
                    ' which is 1.5 hours. Units may repeat or come in any order, and each adds its
                    ' share.
                    lTickCount += CLng(dbl * CDbl(System.TimeSpan.TicksPerSecond))
                    st.Advance()
                Case "m"c
                    lTickCount += CLng(dbl * CDbl(System.TimeSpan.TicksPerMinute))
                    st.Advance()
                Case "h"c
                    lTickCount += CLng(dbl * CDbl(System.TimeSpan.TicksPerHour))
                    st.Advance()
                Case "d"c
                    lTickCount += CLng(dbl * CDbl(System.TimeSpan.TicksPerDay))
                    st.Advance()
                Case "w"c
                    lTickCount += CLng(dbl * CDbl(7 * System.TimeSpan.TicksPerDay))
                    st.Advance()
                ' Any character other than s, m, h, d or w after a number is a syntax error. Unit
                ' letters are matched case-insensitively because of the ToLower above.
                Case Else
                    SyntaxError(st, "Time unit expected after number")
                    bWasNan = True
            End Select
            If Not bWasNan Then
                ' A space or any other non-digit ends the literal, so in '1h 30m' only 1h is
                ' consumed.
                bWasNan = SText.CharacterizeAsSimple(st.p_At) <> SText.ESimType.digit
            End If
        End While

        If Not p_bIsSyntaxError Then
            m_sText = st.GetSubString(m_iStart)
            If m_sText = "" Then
                SyntaxError(st, "DurationExpected")
            Else
                m_duration = System.TimeSpan.FromTicks(lTickCount)
                If bIsNegative Then m_duration = -m_duration
            End If
        End If
    End Sub
End Class
End Namespace
