' Empty class used as a type for browser references elsewhere.
Namespace UI_Clause
Friend Class WBase
    Public Sub New()
    End Sub

End Class
End Namespace
