' Two setting identifiers about the getting-started display; HideGettingStarted is zero.
Imports IXTETO.general
Namespace general
    Enum EReg
        HideGettingStarted
        ToldAboutReshowingGetttingStarted
    End Enum
End Namespace
