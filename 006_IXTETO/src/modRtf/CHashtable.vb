Namespace modRtf

''' <summary>
''' Keyed store of the rich text nodes and notes, taking the key first as Hashtable does.
''' </summary>
Friend Class CHashtable
    Inherits Hashtable

    Public Sub New()
        MyBase.New()
    End Sub
End Class

End Namespace
