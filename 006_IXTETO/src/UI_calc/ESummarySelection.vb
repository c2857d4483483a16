' Summary choice: All (zero), Count, Summary or an [Error] marker.
Namespace UI_calc
    Enum ESummarySelection
        All
        Count
        Summary
        [Error]
    End Enum

End Namespace
