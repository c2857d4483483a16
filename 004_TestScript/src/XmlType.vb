''' <summary>
''' Declares the shared types for comparison outcomes, the actor and check-state callbacks, layout
''' arrangements and act kinds.
''' </summary>
Public Enum ECompareResult
    Passed
    Failed_Abort
    Failed_SaveAndContinue
    Failed_Continue
End Enum

Public Interface IActor
    ''' <summary>
    ''' The byte buffer is passed ByRef, so an implementation may replace the caller's array as well
    ''' as returning a string.
    ''' </summary>
    Function DoAct(ByVal idAct As String, ByVal arg As CActArg, ByRef bufferAck As Byte()) As String
End Interface

Public Interface ICheckstateSuppler
    Function GetCheckState() As CCheckState
End Interface


''' <summary>
''' Values start at 1, so zero matches no named arrangement.
''' </summary>
Public Enum EArrangement
    Quarters = 1
    ShortWide = 2
    TallThin = 3
    ''' <summary>
    ''' Each value from 1 to 3 has several names, so Corner equals Quarters, and ToString on 1 may
    ''' return any of its aliases.
    ''' </summary>
    Corner = 1
    TopLeft = 1
    Bar = 2
    Wide = 2
    Vertical = 3
    Narrow = 3

End Enum

Public Enum EActType
    Actor
    Cmd
End Enum
