Namespace GenericUI.ViewManagement
    Partial Friend Class WNamed_Props_Format
        ''' <summary>
        ''' Typed as Control, so it can hold an instance of any Control-derived type.
        ''' </summary>
        Private c_format As Control
    End Class
End Namespace
