' Wraps another IDictionaryEnumerator so that Current yields only each entry's value instead of a
' DictionaryEntry, while Entry, Key and Value pass through unchanged. A Nothing inner enumerator
' is accepted and behaves as an empty sequence: MoveNext returns False, Key, Value and Current
' return Nothing, and Entry returns an empty DictionaryEntry. CHashtable returns this wrapper from
' its GetEnumerator.
Namespace general
Public Class CDictEmumerator
    Implements IDictionaryEnumerator
    Private m_denum As IDictionaryEnumerator
    Public ReadOnly Property Entry() As System.Collections.DictionaryEntry Implements System.Collections.IDictionaryEnumerator.Entry
        Get
            If m_denum IsNot Nothing Then
                Return m_denum.Entry()
            Else
                Dim de As New DictionaryEntry
                Return de
            End If
        End Get
    End Property

    Public ReadOnly Property Key() As Object Implements System.Collections.IDictionaryEnumerator.Key
        Get
            If m_denum IsNot Nothing Then
                Return m_denum.Key
            Else
                Return Nothing
            End If
        End Get
    End Property

    Public ReadOnly Property Value() As Object Implements System.Collections.IDictionaryEnumerator.Value
        Get
            If m_denum IsNot Nothing Then
                Return m_denum.Value
            Else
                Return Nothing
            End If
        End Get
    End Property

    Public ReadOnly Property Current() As Object Implements System.Collections.IEnumerator.Current
        Get
            If m_denum IsNot Nothing Then
                ' The inner DictionaryEntry is unwrapped, so a caller going through IEnumerator
                ' gets values only and must use Key or Entry to see keys.
                Return CType(m_denum.Current(), DictionaryEntry).Value
            Else
                Return Nothing
            End If
        End Get
    End Property

    Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
        ' The short-circuit keeps a missing inner enumerator from being called.
        Return m_denum IsNot Nothing AndAlso m_denum.MoveNext()
    End Function

    Public Sub Reset() Implements System.Collections.IEnumerator.Reset
        If m_denum IsNot Nothing Then
            m_denum.Reset()
        End If
    End Sub

    Public Sub New(ByVal denum As IDictionaryEnumerator)
        m_denum = denum
    End Sub
End Class
End Namespace
