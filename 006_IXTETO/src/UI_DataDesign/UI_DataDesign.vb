' Declares data-design enums for fields, element types, properties and data types, and the
' IFieldImg interface, which exposes a field id and a marker and compares two field images.
Imports IXTETO.class_Dates
Imports IXTETO.UI_Format


Namespace UI_DataDesign

#Region "General Enums"

    Friend Enum ELockDuringChange
        Yes
        No
    End Enum
    Friend Enum EElementTypeImgParts
        WithFields
        WithoutFilds
    End Enum
    Friend Enum ERelType
        Et
        Ent
    End Enum
    Friend Enum ECreating
        Yes
        no
    End Enum
    Friend Enum EElementTypeProperties
        Name
    End Enum
    Friend Enum EFieldProperties
        Name
        Type
        RefType
        EnumType
        Calculation
        StringLengh
    End Enum
    Friend Enum EPropIdEnum
        Name
        Hint
    End Enum
    Friend Enum EPropsEt
        Name
        Hint
        DefaultInstanceView
        DefaultListView
    End Enum
    Friend Enum EEnumTypeProperties
        Name
    End Enum
    Friend Enum EProp_CalcProp
        Name
        Hint
        Term
    End Enum


    ''' <summary>
    ''' There are ten implicit members, from Float 0 to Duration 9.
    ''' </summary>
    Friend Enum EFieldDataType
        Float
        [Integer]
        AnsiString
        CalendarDate
        Flag
        Enumeration
        Sublist
        Contained
        Reference
        Duration
    End Enum

    ''' <summary>
    ''' The explicit values start at 1 and leave 7 unassigned: Hint is 8, so code that loops from 1
    ''' to 10 meets one value with no member.
    ''' </summary>
    Friend Enum EPropFieldDef
        Name = 1
        Type = 2
        MaxStringSize = 3
        ReferenceType = 4
        ListType = 5
        EnumType = 6
        Hint = 8
        SoloType = 9
        DefaultFormat = 10
    End Enum

#End Region

#Region "Interfaces"

    Friend Interface IFieldImg
        ReadOnly Property p_fid() As Integer
        ReadOnly Property p_sMarker() As String
        Function IsFunctionallyIdenticalTo(ByVal fi As IFieldImg) As Boolean 'Called by sheet managers.
    End Interface

#End Region

End Namespace
