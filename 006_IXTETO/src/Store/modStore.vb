' Declares one registry key name constant for the Store namespace.
Namespace Store
Module modStore

    Friend Const k_sRegistryKey_FreeTrial As String = "IoCacheManager"

End Module
End Namespace
