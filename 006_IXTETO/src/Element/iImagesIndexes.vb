Namespace Element
    ''' <summary>
    ''' Property icon indexes, as p_imgindIcon gives them: 4 is the single row icon.
    ''' </summary>
    Friend Enum iImagesIndexes
        iRow = 4
    End Enum
End Namespace
