' Command-management lifecycle events: Initiaize (zero) and Terminate.
Namespace UI_Page
    Friend Enum ECmdManageemntEvent
        Initiaize
        Terminate
    End Enum
End Namespace
