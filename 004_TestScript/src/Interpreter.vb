Imports System.IO
Imports TestScript.CheckState

Namespace Interpreter
    Public Module modInterpreter
        ''' <summary>
        ''' Checks a recorded CheckState act against the state the player returned in its ack buffer.
        ''' A difference, or no returned state, is put to the user in WCheckError: Abort and Continue
        ''' keep their meaning, and saving or any accept means the script takes the returned state.
        ''' </summary>
        Public Function CompareCheckState(ByVal argScript As CActArg_CheckState, ByVal bufferAck As Byte()) As ECompareResult
            Dim csReturned As CCheckState = Nothing
            If bufferAck IsNot Nothing Then csReturned = New CCheckState(New BinaryReader(New MemoryStream(bufferAck)))
            If csReturned IsNot Nothing Then
                Dim iPos, iReturnedPos As Integer
                argScript.m_cs.FindFirstDifference(csReturned, iPos, iReturnedPos)
                If iPos < 0 Then Return ECompareResult.Passed
            End If
            Select Case ShowCheckError(argScript.m_cs, csReturned, "Check state '" & argScript.p_sText0 & "' differs.")
                Case ECheckStateErrorResult.AbortCheck_AbortScript
                    Return ECompareResult.Failed_Abort
                Case ECheckStateErrorResult.AbortCheck_ContinueWithScript
                    Return ECompareResult.Failed_Continue
                Case Else
                    Return ECompareResult.Failed_SaveAndContinue
            End Select
        End Function
    End Module
End Namespace
