Namespace TestScript
    Public Module modTestScript
        ''' <summary>
        ''' The arrangement a letter on the command line names: Q quarters, S short and wide, T tall
        ''' and thin. Any other letter gives 0, which matches no arrangement.
        ''' </summary>
        Public Function LetterToArrangement(ByVal sLetter As String) As EArrangement
            Select Case sLetter
                Case "Q" : Return EArrangement.Quarters
                Case "S" : Return EArrangement.ShortWide
                Case "T" : Return EArrangement.TallThin
            End Select
            Return 0
        End Function
    End Module
End Namespace
