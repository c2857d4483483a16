Namespace UI_Help
    ''' <summary>
    ''' The header of a tutorial file: after the title line, the lines before the first "*s" page
    ''' give the template and then the data file (empty when absent).
    ''' </summary>
    Friend Class CTutorial
        Friend m_sTemplate As String = ""
        Friend m_sDataFile As String = ""

        Sub New(ByVal sTutorialFile As String)
            Using sr As New IO.StreamReader(sTutorialFile)
                sr.ReadLine()
                Dim iLine As Integer = 1
                While Not sr.EndOfStream
                    Dim sLine As String = sr.ReadLine()
                    If sLine.StartsWith("*s") Then Exit While
                    If iLine = 1 Then
                        m_sTemplate = sLine
                    ElseIf iLine = 2 Then
                        m_sDataFile = sLine
                    End If
                    iLine += 1
                End While
            End Using
        End Sub
    End Class
End Namespace
