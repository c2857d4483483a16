' Parses an unsigned decimal with an optional leading minus into a Double, keeping the text read
' for display and yielding a literal term.
Option Explicit On
Option Strict On

Namespace Parser
Friend Class SNumber
    Inherits STerm

    Friend m_number As Double = 0

    Private m_sText As String = ""

    Friend Overrides Function Do_MakeTerm(ByVal pc As CParseContext) As calc.CTerm
        Return New calc.CTermLiteral(pc.m_env, m_number)
    End Function

    Friend Overrides Function p_Text() As String
        Return m_sText
    End Function
    Friend Sub New(ByVal env As calc.IEnv, ByVal st As SText)
        MyBase.new(env, st.m_at)
        Dim bWasNan As Boolean
        Dim bIsNegative As Boolean

        st.SkipWhiteSpace()
        m_iStart = st.m_at
        bIsNegative = False
        ' Whitespace is skipped only before the minus, so '- 5' leaves nothing after the sign and
        ' fails with NumberExpected.
        If st.p_At = "-"c Then
            bIsNegative = True
            st.Advance()
        End If
        Dim iStartOfNumber As Integer
        Dim bPointAlreadyEncountered As Boolean
        Dim sNumber As String

        iStartOfNumber = st.m_at
        bPointAlreadyEncountered = False
        bWasNan = False
        While Not bWasNan
            ' A second decimal point stops the scan with a syntax error. Any other non-number
            ' character just ends the number.
            Select Case SText.CharacterizeASNumberPart(st.p_At)
                Case ENumberPart.digit
                    st.Advance()
                Case ENumberPart.point
                    If bPointAlreadyEncountered Then
                        SyntaxError(st, "More than one decimal point found in number")
                        bWasNan = True
                    Else
                        bPointAlreadyEncountered = True
                    End If
                    st.Advance()
                Case ENumberPart.none
                    bWasNan = True
            End Select
        End While

        If Not p_bIsSyntaxError Then
            sNumber = st.GetSubString(iStartOfNumber)
            m_sText = sNumber
            If sNumber = "" OrElse sNumber = "." Then
                SyntaxError(st, "NumberExpected")
            Else
                ' Invariant culture fixes '.' as the separator, so '.5' gives 0.5. For '-3.25' the
                ' minus is applied afterwards, giving m_number -3.25 and m_sText '-3.25'.
                m_number = Double.Parse(sNumber, System.Globalization.CultureInfo.InvariantCulture)

                If bIsNegative Then
                    m_number = -m_number
                    m_sText = "-" & m_sText
                End If
            End If
        End If
    End Sub
End Class
End Namespace
