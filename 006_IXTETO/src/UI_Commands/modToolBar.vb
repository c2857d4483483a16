' Helpers for tool strips and check states. IsSeparator tests for the exact separator type.
' MakeCmdCheckState gives a placeholder node when there is no command manager and otherwise calls
' the manager. AddCmdCheckState attaches that node to a parent state.
Option Strict On
Option Explicit On 

Imports System.Windows.Forms
Imports TestScript

Namespace UI_Commands
Friend Module modToolBar

    Public Function IsSeparator(tsi As System.Windows.Forms.ToolStripItem) As Boolean
        ' Exact type match: classes derived from ToolStripSeparator return False.
        Return tsi.GetType Is GetType(System.Windows.Forms.ToolStripSeparator)
    End Function

    Friend Function MakeCmdCheckState(cm As CCmdManager) As CCheckState

        If cm Is Nothing Then
            ' Placeholder node so that callers always get a state, even without a command manager.
            Return New CCheckState("NoCmdManager", Nothing)
        End If

        Return cm.MakeCheckState()

    End Function
    Friend Sub AddCmdCheckState(cs As CCheckState, cm As CCmdManager)
        cs.AddSubState(MakeCmdCheckState(cm), 0)
    End Sub

    Friend Const k_sCheckType_CmdMngrReposatry As String = "CmdMngrReposatry"

End Module
End Namespace
