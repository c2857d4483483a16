Namespace UI_calc
    ''' <summary>
    ''' Ids of the environment properties a view sheet supplies: 1 the view page, 2 the rows that
    ''' host the view.
    ''' </summary>
    Friend Enum EEnvStandardProps
        View = 1
        ViewHostObjs = 2
    End Enum
End Namespace
