' Declares two public delegates: one for prime-calculation completion and one for progress
' changes.
Namespace ThreadEvent

    Public Delegate Sub CalculatePrimeCompletedEventHandler(ByVal sender As Object, ByVal e As CalculatePrimeCompletedEventArgs)
    Public Delegate Sub ProgressChangedEventHandler(ByVal e As System.ComponentModel.ProgressChangedEventArgs)

End Namespace
