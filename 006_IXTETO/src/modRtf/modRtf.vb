' Enums, two event delegates and a focus interface for the modRtf namespace; none of them holds
' state.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports System.Drawing

Namespace modRtf

    ''' <summary>
    ''' OK is 0, so an EGeneralResult that was never assigned reads as OK; likewise Stream and Yes
    ''' are the defaults of the other two enums.
    ''' </summary>
    Friend Enum EGeneralResult
        OK = 0
        Failled = 1
        Desaster = 2
        CancelledByUser = 3
    End Enum

    Friend Enum EImgDest
        Stream = 0
        Store = 1
    End Enum

    Friend Enum EOccupiedList
        Yes = 0
        No = 1
    End Enum

    Friend Delegate Sub EventType_ExtSigUsrAct(ByVal sender As Object, ByVal e As CEVentArgs_ExtSigUsrAct)
    Public Delegate Sub EventType_NoArgs(ByVal sender As Object, ByVal e As System.EventArgs)

#Region "STRUCT_STACK"
    ''' <summary>
    ''' This interface is distinct from IXTETO.general.IFocusable. Implementing one does not
    ''' satisfy the other.
    ''' </summary>
    Friend Interface IFocusable
        Function MyFocus() As Boolean
        ReadOnly Property p_Focused() As Boolean
    End Interface
#End Region '"STRUCT_STACK"

End Namespace
