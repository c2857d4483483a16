' Keeps a parent's child notes in two structures that must stay in step: a list that fixes their
' order, and a CHashtable_Notes keyed by p_sKey for lookup and membership tests. Add, Insert,
' Remove, RemoveByKey and Clear update both and report the change to the owning IRNotesParent.
' Lookups by key check this level first and then search each child's own notes. CreatDelSel walks
' the notes with a traversal mode passed by reference, so the mode reached in this rack carries
' back to the caller.
Imports IXTETO.MyRtf_NodeView

Namespace Myrtf_NoteTree

Friend Class CRackOfNotes
    Implements IList 'this is weird: it has functions with the same name with both ints and strings

    'a hashtable allows you to easeily get notes by ID, and finding out whether a note is here.
    'an arraylist allows you to order notes.

    Private m_Hashtable As New CHashtable_Notes
    ''' <summary>
    ''' Holds the order of the notes. Indexes, enumeration and Sort use this list, while key lookups
    ''' use the hashtable.
    ''' </summary>
    Private m_ArrayList As New Generic.List(Of CNote)

    ''' <summary>
    ''' Owner that receives Event_NoteAdded, Event_NoteRemoved and Event_SubNotesCleared, and
    ''' supplies the indent used by GetIndendentSlowly.
    ''' </summary>
    Private m_Parent As IRNotesParent

    Private m_iRelScale As Int32

    Public Sub GetCollectionOfParagraphs(ByVal zParas As System.Collections.ObjectModel.Collection(Of String), ByVal iIndent As Int32)
        Dim n As CNote
        For Each n In m_ArrayList
            n.GetCollectionOfParagraphs(zParas, iIndent)
        Next
    End Sub
    Public Property p_iRelScale() As Int32
        Get
            Return m_iRelScale
        End Get
        Set(ByVal Value As Int32)
            m_iRelScale = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns a sorted copy and leaves the rack's own order unchanged. A pair is swapped whenever
    ''' String.Compare of their plain texts is not equal to mult. For Up, mult is -1, so "a","b"
    ''' stays and the result is ascending. For Down, mult is 1, so that pair is swapped, giving
    ''' descending order. An empty rack gives an empty array.
    ''' </summary>
    Public Function Sort(ByVal SortDirection As ESortDirection) As CNote()
        Dim nts() As CNote
        ReDim nts(m_ArrayList.Count - 1)
        m_ArrayList.CopyTo(nts)

        Dim mult As Integer = 1
        If SortDirection = ESortDirection.Up Then
            mult = -1
        End If

        Dim i2, i As Integer
        Dim s1, s2 As String
        For i2 = 0 To nts.Length 'bubble sort
            For i = 0 To nts.Length - 2
                s1 = nts(i).GetPlainText
                s2 = nts(i + 1).GetPlainText
                If String.Compare(s1, s2) <> mult Then
                    Dim temp As CNote = nts(i)
                    nts(i) = nts(i + 1)
                    nts(i + 1) = temp
                End If
            Next
        Next
        Return nts
    End Function
    ''' <summary>
    ''' This rack's notes sit one level deeper than its parent, and the parent's indent is computed
    ''' again on each call.
    ''' </summary>
    Public Function GetIndendentSlowly() As Int32
        Return m_Parent.GetIndentSlowly + 1
    End Function
    'This feature might be beefed up, as the time to bring this recursive function ends up getting very long for large number of notes.
    Public Function FindNoteFromKey(ByVal sKey As String) As CNote
        Dim n As CNote
        n = Note(sKey)
        If n Is Nothing Then
            Dim nt As CNote
            For Each nt In m_ArrayList
                n = nt.GetNoteFromKey(sKey)
                If Not n Is Nothing Then
                    Exit For
                End If
            Next
        End If
        Return n
    End Function

    ''' <summary>
    ''' Walks the notes with dtm moving from Pre to During at nTop, and from During to Post at nBot.
    ''' Each note after nTop up to and including nBot becomes a Delete entry when zDeletions is
    ''' given; nTop itself gets no entry here. In Post, the following notes are handled only when
    ''' bParentDeleted is true; otherwise the walk stops at the first of them.
    ''' </summary>
    Friend Sub CreatDelSel(ByRef dtm As EDelTraverseMode, ByVal nTop As CNote, ByVal nBot As CNote, ByVal zMovers As System.Collections.ObjectModel.Collection(Of CMover), ByVal zDeletions As System.Collections.ObjectModel.Collection(Of CDeletion), ByVal Base As eBase, ByRef indexDescendantOfTopInsertion As Int32, ByVal bParentDeleted As Boolean)
        Dim indentTopInsertion As Int32 = -1
        Dim iDescendantsDeleted As Int32 = 0
        Dim n As CNote
        For Each n In m_ArrayList
            Select Case dtm
                Case EDelTraverseMode.Pre
                    If n Is nTop Then
                        dtm = EDelTraverseMode.During
                    End If
                Case EDelTraverseMode.During
                    If n Is nBot Then
                        If Not zDeletions Is Nothing Then
                            zDeletions.Add(New CDeletion(n, EDeletionType.Delete))
                        End If
                        dtm = EDelTraverseMode.Post
                    Else
                        If Not zDeletions Is Nothing Then
                            zDeletions.Add(New CDeletion(n, EDeletionType.Delete))
                        End If
                    End If
                Case EDelTraverseMode.Post
                    If bParentDeleted Then
                        Dim iIndentTopInsertion As Int32 = nTop.GetIndentSlowly
                        If indentTopInsertion = -1 Then
                            indentTopInsertion = GetIndendentSlowly()
                        End If
                        ' Indent difference between this rack and nTop. This rack's indent is
                        ' computed once and reused. Example: a rack indent of 3 and an nTop indent
                        ' of 1 give 2, so the note is queued as a CMover toward nTop at
                        ' indexDescendantOfTopInsertion, which then advances. Equal indents give
                        ' 0, and the note is only counted.
                        Dim iNewIndent As Int32 = indentTopInsertion - iIndentTopInsertion
                        If iNewIndent >= 1 Then
                            zMovers.Add(New CMover(n, nTop, indexDescendantOfTopInsertion, CMover.EDelayFromIndex.Yes))
                            indexDescendantOfTopInsertion += 1
                        Else
                            Dim indexInsertion As Int32 = nTop.p_index
                            iDescendantsDeleted += 1
                        End If
                    Else
                        Exit For
                    End If
            End Select
        Next
    End Sub

    Public Function IndexOf(ByVal node As CNote) As Int32
        Return m_ArrayList.IndexOf(node)
    End Function
    ''' <summary>
    ''' Removes only a note whose key is present. TearDown runs first, then both structures are
    ''' updated. The parent is told of the removal and, when this was the last note, that the rack
    ''' is empty.
    ''' </summary>
    Public Sub Remove(ByVal node As CNote)
        If m_Hashtable.ContainsKey(node.p_sKey) Then
            node.TearDown()
            m_Hashtable.Remove(node.p_sKey)
            m_ArrayList.Remove(node)
            m_Parent.Event_NoteRemoved(node)
            If m_Hashtable.Count = 0 Then m_Parent.Event_SubNotesCleared()
        End If
    End Sub
    Public Function ContainsKey(ByVal sKey As String) As Boolean
        Return m_Hashtable.ContainsKey(sKey)
    End Function

    ''' <summary>
    ''' Unlike Remove, this neither calls TearDown on the note nor raises Event_SubNotesCleared when
    ''' the rack becomes empty.
    ''' </summary>
    Public Sub RemoveByKey(ByVal sKey As String)
        If m_Hashtable.ContainsKey(sKey) Then
            Dim n As CNote = m_Hashtable.Item(sKey)
            m_Hashtable.Remove(sKey)
            m_ArrayList.Remove(n)
            m_Parent.Event_NoteRemoved(n)
        End If
    End Sub

    Public Sub New(ByVal Parent As IRNotesParent)
        m_Parent = Parent
    End Sub
    ''' <summary>
    ''' An index of -1 means append, and an index beyond Count is refused with False and changes
    ''' nothing. Example: with 3 notes, index 3 or -1 appends and index 4 returns False.
    ''' </summary>
    Public Function Insert(ByVal tn As CNote, ByVal index As Int32) As Boolean
        If index = -1 Then index = m_ArrayList.Count
        If index > m_ArrayList.Count Then
            Return False
        Else
            If m_ArrayList.Count = index Then
                m_ArrayList.Add(tn)
            Else
                m_ArrayList.Insert(index, tn)
            End If
            m_Hashtable.Add(tn)
            m_Parent.Event_NoteAdded(tn)
            Return True
        End If
    End Function
    ''' <summary>
    ''' Appends the note and returns its index, which is Count - 1.
    ''' </summary>
    Public Function Add(ByVal tn As CNote) As Int32
        m_ArrayList.Add(tn)
        m_Hashtable.Add(tn)
        m_Parent.Event_NoteAdded(tn)
        Return m_ArrayList.Count - 1
    End Function
    ''' <summary>
    ''' Enumerates in list order, not hashtable order.
    ''' </summary>
    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return m_ArrayList.GetEnumerator
    End Function
    Public ReadOnly Property Count() As Int32
        Get
            Return m_ArrayList.Count
        End Get
    End Property
    Public Sub CopyTo(ByVal array As System.Array, ByVal index As Integer) Implements System.Collections.ICollection.CopyTo
        Debugger.Break()
    End Sub

    'I have no idea what this is, just stubs required to get to compile
    Private ReadOnly Property Count1() As Integer Implements System.Collections.ICollection.Count
        Get
            Return Count
        End Get
    End Property
    Public ReadOnly Property IsSynchronized() As Boolean Implements System.Collections.ICollection.IsSynchronized
        Get
            Return True
        End Get
    End Property
    Public ReadOnly Property SyncRoot() As Object Implements System.Collections.ICollection.SyncRoot
        Get
            Return Me
        End Get
    End Property
    ''' <summary>
    ''' Only a value whose runtime type is exactly CNote is added; other values add nothing.
    ''' </summary>
    Public Function Add(ByVal value As Object) As Integer Implements System.Collections.IList.Add
        If value.GetType Is GetType(CNote) Then
            Return Me.Add(CType(value, CNote))
        End If
    End Function
    ''' <summary>
    ''' Clearing an empty rack raises no event. Otherwise Event_SubNotesCleared is raised once,
    ''' without Event_NoteRemoved for each note.
    ''' </summary>
    Public Sub Clear() Implements System.Collections.IList.Clear
        If Count > 0 Then
            m_Hashtable.Clear()
            m_ArrayList.Clear()
            m_Parent.Event_SubNotesCleared()
        End If
    End Sub
    Public Function Contains(ByVal value As Object) As Boolean Implements System.Collections.IList.Contains
        If value.GetType Is GetType(CNote) Then
            Return m_Hashtable.Contains(CType(value, CNote).p_sKey)
        End If
    End Function
    Public Function IndexOf(ByVal value As Object) As Integer Implements System.Collections.IList.IndexOf
        Debugger.Break()
    End Function
    ''' <summary>
    ''' The argument order differs from the typed Insert(note, index).
    ''' </summary>
    Public Sub Insert(ByVal index As Integer, ByVal value As Object) Implements System.Collections.IList.Insert
        If value.GetType Is GetType(CNote) Then
            Me.Insert(CType(value, CNote), index)
        End If
    End Sub
    Public ReadOnly Property IsFixedSize() As Boolean Implements System.Collections.IList.IsFixedSize
        Get
            Return False
        End Get
    End Property
    Public ReadOnly Property IsReadOnly() As Boolean Implements System.Collections.IList.IsReadOnly
        Get
            Return False
        End Get
    End Property
    Public Property Item(ByVal index As Integer) As Object Implements System.Collections.IList.Item
        Get
            Return m_ArrayList.Item(index)
        End Get
        Set(ByVal Value As Object)
            Debugger.Break()
        End Set
    End Property
    ''' <summary>
    ''' Looks up by position in list order; the String overload below looks up by key in the
    ''' hashtable instead.
    ''' </summary>
    Public ReadOnly Property Note(ByVal index As Int32) As CNote
        Get
            Return m_ArrayList.Item(index)
        End Get
    End Property
    Public ReadOnly Property Note(ByVal sNodeId As String) As CNote
        Get
            Return m_Hashtable.Item(sNodeId)
        End Get
    End Property
    Public Sub Remove(ByVal value As Object) Implements System.Collections.IList.Remove
        Debugger.Break()
    End Sub
    Public Sub RemoveAt(ByVal index As Integer) Implements System.Collections.IList.RemoveAt
        Debugger.Break()
    End Sub
End Class
End Namespace
