Namespace UI_Clause
    Friend Module modMDIwin
        ''' <summary>
        ''' Icon indexes in the calc image list, the same numbers GetIconImgIndexFromFieldType gives.
        ''' </summary>
        Friend Enum EImageIndex
            Atom = 1
            ObjList = 3
            ObjElement = 5
            FlagList = 9
            Field = 17
        End Enum
    End Module
End Namespace
