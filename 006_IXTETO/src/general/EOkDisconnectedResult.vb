' Two-way result: OK (the zero default) or Disconnected.
Imports IXTETO.general
Namespace general
    Enum EOkDisconnectedResult
        OK
        Disconnected
    End Enum
End Namespace
