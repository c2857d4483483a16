' Parses a date literal written between hash marks into a Date, keeps its text with the marks for
' display, and yields it as a literal term.
Namespace Parser
Friend Class SDate
    Inherits STerm

    Private m_date As Date

    Private m_sText As String = ""

    Friend Overrides Function p_Text() As String
        Return m_sText
    End Function
    Friend Sub New(ByVal env As calc.IEnv, ByVal st As SText)
        ' The base position is one before the current character, so the term also covers the '#'
        ' just before the date text.
        MyBase.new(env, st.m_at - 1)
        Dim sDate As String
        Dim bWasNan As Boolean

        m_iStart = st.m_at
        bWasNan = False
        While Not bWasNan
            Select Case st.p_CharacterizeAt
                Case SText.ESimType.Hash
                    sDate = st.GetSubString(m_iStart)
                    Try
                        ' CDate follows the current culture's date settings, so one literal can
                        ' parse differently on other machines. Any failure becomes a syntax error.
                        m_date = CDate(sDate)
                        m_sText = "#" & sDate & "#"
                    Catch ex As Exception
                        SyntaxError(st, "Date string '" & sDate & "' is not formatted correctly")
                    End Try
                    bWasNan = True
                Case SText.ESimType.EOL
                    SyntaxError(st, "Expecting '#' at end of date.")
                    bWasNan = True
            End Select
            st.Advance()
        End While
    End Sub
    Friend Overrides Function Do_MakeTerm(ByVal pc As CParseContext) As calc.CTerm
        Return New calc.CTermLiteral(pc.m_env, m_date)
    End Function

End Class
End Namespace
