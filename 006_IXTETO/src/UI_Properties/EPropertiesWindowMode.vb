' Properties window opened for Creation (the zero default) or Change.
Namespace UI_Properties
    Friend Enum EPropertiesWindowMode
        Creation
        Change
    End Enum
End Namespace
