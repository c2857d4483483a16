Namespace general
Public Class Items
    Inherits CollectionBase


#Region "Events"

    Friend Event Event_ListChanged As EventType_NoArgs

    Default Public Property Item(ByVal index As Integer) As Object
        Get
            ' Return the 'Item' property of the inner collection.
            Return List(index)

        End Get
        Set(ByVal Value As Object)
            ' Raise the Changed event whenever a new value was assigned.
            ' (assuming the assignment was successful)
            List(index) = Value
            OnListChanged()
        End Set
    End Property

#End Region


    Protected Sub OnListChanged()
        ' If other code has subscribed to our Changed event...
        RaiseEvent Event_ListChanged(Me, New EventArgs)
    End Sub

    Public Function Add(ByVal value As Object) As Integer
        Dim i As Integer
        i = List.Add(value)
        OnListChanged()
        Return i
    End Function

    Public Function IndexOf(ByVal value As Object) As Integer
        IndexOf = List.IndexOf(value)
    End Function

    Public Sub Insert(ByVal index As Integer, ByVal value As Object)
        List.Insert(index, value)
        OnListChanged()
    End Sub

    ''' <summary>
    ''' CollectionBase throws when asked to remove a value it does not hold. The check turns that
    ''' into a silent no-op that raises no event.
    ''' </summary>
    Public Sub Remove(ByVal value As Object)
        If List.Contains(value) Then
            List.Remove(value)
            OnListChanged()
        End If
    End Sub

    Public Function Contains(ByVal value As Object) As Boolean
        Contains = List.Contains(value)
    End Function

    ''' <summary>
    ''' OnInsert runs before the value is stored, so handlers see the list without it. Add and
    ''' Insert raise the event again once the value is in.
    ''' </summary>
    Protected Overrides Sub OnInsert(ByVal index As Integer, ByVal value As Object)
        'raise the event so that the CPopupMenuItem can update its explorable item
        OnListChanged()
    End Sub

    Protected Overrides Sub OnRemove(ByVal index As Integer, ByVal value As Object)
        'raise the event so that the CPopupMenuItem can update its explorable item
        OnListChanged()
    End Sub

    ' Clear method.
    Protected Overrides Sub OnClear()
        ' OnClear runs before the items are removed, so handlers still see the old contents.
        MyBase.OnClear()
        OnListChanged()
    End Sub

End Class
End Namespace
