Namespace calc
    ''' <summary>
    ''' Carried through SetDataTypeAndDetectLoop to catch a term that refers back to itself.
    ''' </summary>
    Friend Class CLoopDetection
    End Class
End Namespace
