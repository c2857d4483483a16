' Edit context: Creation (zero default), Change or Review.
Imports IXTETO.general
Namespace UI_Page
    Friend Enum EEditType
        Creation
        Change
        Review
    End Enum
End Namespace
