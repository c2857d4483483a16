' Hashtable whose GetEnumerator wraps the base enumerator in CDictEmumerator, so Current yields
' values, and whose Add overload takes the value before a String key. debug_pList copies every
' entry into a Collection keyed by the entry's key.
Namespace general

Public Class CHashtable
    Inherits HashTable

    Public Sub New()
        MyBase.new()
    End Sub

    Public Overrides Function GetEnumerator() As IDictionaryEnumerator
        Return New CDictEmumerator(MyBase.GetEnumerator())
    End Function

    ''' <summary>
    ''' The arguments are swapped relative to the base Add(key, value); a duplicate key still throws
    ''' from the base.
    ''' </summary>
    Public Overloads Sub Add(ByVal value As Object, ByVal key As String)
        MyBase.Add(key, value)
    End Sub

    Public ReadOnly Property debug_pList() As Collection
        Get

            Dim zList As New Collection
            Dim de As DictionaryEntry
            ' The base enumerator is used so that Current is a full DictionaryEntry; the
            ' overridden one would yield bare values.
            Dim hasher As IDictionaryEnumerator = MyBase.GetEnumerator
            While hasher.MoveNext
                de = hasher.Current
                zList.Add(de.Value, de.Key)
            End While
            Return zList
        End Get

    End Property
End Class
End Namespace
