' Holds small data classes: a directory string with a collection of lines, and an event argument
' carrying one link string.
Option Strict Off
Option Explicit On

Imports IXTETO.Store
Imports IXTETO.general.modGeneral
Imports IXTETO.UI_Step.modStep

Namespace UI_Step
Public Class CStep_Desc

    Public m_sDir As String = ""
    Public m_zLines As New Collection

End Class

Public Class CEventArgs_OnLink

    Public m_sLink As String = ""
    Public Sub New(ByVal sLink As String)
        m_sLink = sLink
    End Sub
End Class
End Namespace
