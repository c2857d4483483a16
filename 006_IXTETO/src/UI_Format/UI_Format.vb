' Declares the format enums and two interfaces: IFormat turns a value into a string, and
' IFormatEdit holds a format string and reports the reason it is invalid, if any.
Namespace UI_Format

#Region "General Enums"

    Friend Enum EDurationFormatBit
        Weeks
        Days
        Hours
        Minutes
        Seconds
        Abreviation
    End Enum
    Friend Enum EFormatType
        None
        Number
        DateTime
        Duration
        Bool
        Obj
        ObjList
        NumList
        Reference
        Enumeration
        [String]
    End Enum

#End Region

#Region "Interfaces"

    Friend Interface IFormatEdit
        Property p_FormatString() As String
        Function GetReasonForInvalidIfAny() As String
    End Interface

    Friend Interface IFormat
        Function FormatToString(ByVal value As Object) As String
    End Interface

#End Region

End Namespace
