' Direction of arrival: Up (0), Down, Left or Right.
Imports IXTETO.general
Namespace UI_Page
    Friend Enum EDirectionFrom
        Up
        Down
        Left
        Right
    End Enum

End Namespace
