' Serializable pre-print command: GetDetail (zero) or SetDetail.
Namespace general
    <Serializable()>
    Enum EPrePrintCmd
        GetDetail
        SetDetail
    End Enum

End Namespace
