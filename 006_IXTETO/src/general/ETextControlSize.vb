' Text control sizing: SingleLine (zero), MultiLine, Automatic or AsPerFormat.
Namespace general
    Friend Enum ETextControlSize
        SingleLine
        MultiLine
        Automatic
        AsPerFormat
    End Enum
End Namespace
