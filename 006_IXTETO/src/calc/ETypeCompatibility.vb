' Type lookup outcomes: NotFound (zero default) or Found, each with naming variants.
Namespace calc
    Enum ETypeCompatibility
        NotFound
        NotFound_NameConflict
        Found
        Found_DifferentNames
        Found_ImvalidName
    End Enum
End Namespace
