' Print preparation states: OffPage (zero), LastVisible, Visible and Minimzed.
Namespace general
    Friend Enum EPrintPrepState
        OffPage
        LastVisible
        Visible
        Minimzed
    End Enum
End Namespace
