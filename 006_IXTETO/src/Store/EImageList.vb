Namespace Store
    ''' <summary>
    ''' Property icon indexes, as p_imgindIcon gives them: 2 is the collection icon.
    ''' </summary>
    Friend Enum EImageList
        Table = 2
    End Enum
End Namespace
