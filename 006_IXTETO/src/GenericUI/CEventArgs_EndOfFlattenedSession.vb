' Event data for the end of a flattened session: it carries the collected change description, or,
' when given Nothing, sets m_bUnableToContinue.
Option Explicit On
Option Strict On

Imports System
Imports IXTETO.Watching

Namespace GenericUI
Friend Class CEventArgs_EndOfFlattenedSession
    Inherits EventArgs

    Friend m_ced_flattened As CChangeEventDescription_Flattened

    ''' <summary>
    ''' True only when the constructor received Nothing; m_ced_flattened then stays Nothing.
    ''' </summary>
    Friend m_bUnableToContinue As Boolean = False
    Public Sub New(ced_flattened As CChangeEventDescription_Flattened)
        If ced_flattened Is Nothing Then m_bUnableToContinue = True Else m_ced_flattened = ced_flattened


    End Sub
End Class
End Namespace
