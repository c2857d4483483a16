' Two exception types with no extra state: a formatting error with an optional message, and a
' database-disconnected signal that uses the default message.
Namespace general

Friend Class CException_FormatingError
    Inherits Exception

    Public Sub New()
        MyBase.new()
    End Sub
    Public Sub New(ByVal sMessage As String)
        MyBase.new(sMessage)
    End Sub
End Class

Friend Class CException_DbDisconnected
    Inherits Exception

    Public Sub New()
        MyBase.new()
    End Sub
End Class
End Namespace
