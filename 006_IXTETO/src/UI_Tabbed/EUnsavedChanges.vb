Imports IXTETO.general
Namespace UI_Tabbed
    ''' <summary>
    ''' Plain sequential values, unlike the bit values of the watching EChageType; do not combine
    ''' them with Or.
    ''' </summary>
    Friend Enum EChangeType
        None
        Closing 'closing a file - all new data must be written to file
        LeavingViewEditMode 'leaveing viewdata mode and going to viewwdesign - all vdata on sheet must go into the temp element objects (some don'r have to, but deal with that in the implimentation of that message)
        UserReview
    End Enum
    ''' <summary>
    ''' Yes is 0, so an unset value reads as Yes.
    ''' </summary>
    Friend Enum EUnsavedChanges
        Yes
        No
    End Enum
End Namespace
