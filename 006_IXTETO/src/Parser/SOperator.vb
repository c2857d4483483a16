' Reads one operator token, either a word or a run of operator characters, and maps its display
' text to a maths operation. Unknown or missing operators are reported as syntax errors.
Namespace Parser
Friend Class SOperator
    Inherits SSyntax

    Friend m_Op As calc.EMathsOp
    Friend m_sOp As String = ""

    Friend Overrides Function p_Text() As String
        Return m_sOp
    End Function
    Friend Sub New(ByVal env As calc.IEnv, ByVal st As SText)
        MyBase.new(env, st.m_at)
        Dim sOp As String
        Dim c As Char

        c = st.SkipWhiteSpace()
        ' A minus is always a one-character subtraction and is never joined to other operator
        ' characters.
        If c = "-"c Then
            m_Op = calc.EMathsOp.Subtract
            st.Advance()
            Exit Sub
        Else
            sOp = ""

            If st.p_CharacterizeAt = SText.ESimType.AlphaUnderscore Then
                sOp = st.GetWordOfContinusousSimpleCharacterization
            ElseIf st.p_CharacterizeAt = SText.ESimType.OpChar Then
                Dim iStart As Integer
                iStart = st.m_at

                ' The run stops before any '-', so in '*-2' only '*' is taken and the minus is
                ' left for what follows.
                While st.p_CharacterizeAt = SText.ESimType.OpChar And Not st.p_At = "-"c
                    st.Advance()
                End While
                sOp = st.GetSubString(iStart)
            End If
        End If
        If sOp <> "" Then
            m_sOp = sOp
            m_Op = calc.modCalcNames.GetOpFromDisplay(sOp)
            If m_Op = calc.EMathsOp.None Then
                SyntaxError(st, "Operator not recognized")
            End If
        Else
            SyntaxError(st, "Operator expected")
        End If
    End Sub
End Class
End Namespace
