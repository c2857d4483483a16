Namespace UI_Page
    Partial Friend Class CTriButton
        ''' <summary>
        ''' None is the first member, so it is the default value (0) of any field of this type.
        ''' </summary>
        Private Enum EGraphiState
            None
            Over
            Down
        End Enum
    End Class
End Namespace
