' Holds shared image-index fields for row commands, which stay 0 until assigned, plus
' view-management enums for field kinds, bound representation and table type.
Imports IXTETO.GenericUI.helpers

#Region "Command Id functions"

Namespace GenericUI
    Friend Module modRow

        Friend g_iImgIndex_RowNew As Int32
        Friend g_iImgIndex_RowDelete As Int32
        Friend g_iImgIndex_RowUp As Int32
        Friend g_iImgIndex_RowDown As Int32
        Friend g_iImgIndex_RowProperties As Int32

    End Module
End Namespace
#End Region

Namespace GenericUI.ViewManagement
    ''' <summary>
    ''' Values are the powers of two 1 to 8, so field kinds can be combined with Or.
    ''' </summary>
    Friend Enum FFieldTypes
        RealSubList = 1
        FlatList = 2
        Simple = 4
        Column = 8
    End Enum

    Friend Enum EBoundFieldRepType
        Simple
        List
    End Enum
    Friend Enum ETableType
        Count
        Summary
    End Enum
    Friend Enum ENonGridTypes
        Yes
        No
    End Enum

End Namespace
