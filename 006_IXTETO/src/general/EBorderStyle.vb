' Border styles: none (zero), Fixed3D, FlatSingle or NotSupported.
Namespace general
    Friend Enum EBorderStyle
        none
        Fixed3D
        FlatSingle
        NotSupported
    End Enum
End Namespace
