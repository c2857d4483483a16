' Step paragraph kinds: BigTitle (zero), SmallTitle, Body and Line.
Namespace UI_Step
    Public Enum EStepParaType
        BigTitle
        SmallTitle
        Body
        Line
    End Enum
End Namespace
