''' <summary>
''' Prepends each character with its code lowered by one, so the output is reversed and shifted;
''' Nothing gives "".
''' </summary>
Module modScramble
    Public Function UnScramble(ByVal s As String) As String
        Dim iChar As Char
        UnScramble = ""
        If s Is Nothing = False Then
            For Each iChar In s
                UnScramble = ChrW(AscW(iChar) - 1) + UnScramble
            Next
        End If
    End Function
End Module
