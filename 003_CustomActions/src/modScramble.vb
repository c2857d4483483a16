''' <summary>
''' Reverses a string and lowers each character code by one; Nothing returns "".
''' </summary>
Module modScramble

Public Function UnScramble(ByVal s As String) As String
    Dim sUnScrambles As String = ""

    If (s IsNot Nothing) Then
        For Each c As Char In s
            sUnScrambles = ChrW(AscW(c) - 1) & sUnScrambles
        Next
    End If

    Return sUnScrambles
End Function
End Module
