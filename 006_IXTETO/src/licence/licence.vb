' Licence key kinds and nag states; None and Unregistered are 0, the default value.
Option Strict Off
Option Explicit On

Namespace licence
    Friend Enum ELicenceKeyType
        None = 0
        Full = 1
        FixedPeriod = 2
    End Enum

    Public Enum ENagType
        Unregistered = 0
        InTrialPeriod = 1
        TrialPeriodExpired = 2
        FullyLicenced = 3
    End Enum
End Namespace
