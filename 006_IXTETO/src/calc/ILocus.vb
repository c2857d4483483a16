Namespace calc
    ''' <summary>
    ''' The place a solo term is resolved from, handed to SetDataTypeAndDetectLoop.
    ''' </summary>
    Friend Interface ILocus
    End Interface
End Namespace
