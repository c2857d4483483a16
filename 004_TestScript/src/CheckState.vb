Namespace CheckState
    Public Module modCheckState
        ''' <summary>
        ''' Shows the script's state beside the returned one, each with its first differing node
        ''' selected, and gives the button the user chose. With no returned state only the script's
        ''' root is selected.
        ''' </summary>
        Public Function ShowCheckError(ByVal csScript As CCheckState, ByVal csReturned As CCheckState, ByVal sMsg As String) As ECheckStateErrorResult
            Dim iScriptPos As Integer = 0
            Dim iReturnedPos As Integer = -1
            If csReturned IsNot Nothing Then csScript.FindFirstDifference(csReturned, iScriptPos, iReturnedPos)
            Using w As New WCheckError
                w.SetCheckStates(csScript, iScriptPos, csReturned, iReturnedPos, sMsg)
                w.ShowDialog()
                Return w.m_CheckStateErrorResult
            End Using
        End Function
    End Module
End Namespace
