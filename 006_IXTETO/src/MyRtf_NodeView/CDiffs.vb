' Records undo and redo steps for the node-view editor, together with the selection state to
' restore around them. The selection record classes each clear the tree's selection and caret in
' Apply before re-establishing their own state, so applying one fully replaces what was there.
' CRecord_Complex bundles content changes, note insertions, property changes, moves and deletions
' against a note source. It replays them in a fixed order on Redo and in a largely reversed order
' on Undo, reformats the affected nodes and then applies the after or before selection record,
' depending on the ERecActions flags. CRecord_InsertChar handles one inserted object by note key
' and offset, putting the caret just after it on redo and at it on undo.
Imports System.Collections.ObjectModel
Imports IXTETO.Myrtf_NoteTree
Imports IXTETO.central

Namespace MyRtf_NodeView
''' <summary>
''' Stores the selection as note key plus oe offset pairs, converted from tree endpoints in the
''' constructor, so Apply rebuilds fresh endpoints with MakeEndPoint instead of keeping endpoint
''' objects.
''' </summary>
Friend Class CSelectionRecord_Object
    Implements ISelectionRecord

    Friend m_sKeyTop As String
    Friend m_oeTop As Integer
    Friend m_sKeyBot As String
    Friend m_oeBot As Integer
    ''' <summary>
    ''' An empty key means no caret was recorded, so Apply skips placing one.
    ''' </summary>
    Friend m_skeyCaretAt As String = ""
    Friend m_oeCaretAt As Integer = 0
    Public Sub Apply(ByVal tree As IXTETO.MyRtf_NodeView.CTree) Implements ISelectionRecord.Apply
        tree.ClearSelectionAndCaret()
        If m_skeyCaretAt <> "" Then
            ' The caret is placed before the range is set, and the view is then scrolled to the
            ' top endpoint.
            tree.SetCharacterEntryLocationFromKeyAndOe(m_skeyCaretAt, m_oeCaretAt, CNode.EFavor.Right)
        End If
        Dim epTop As CEndPoint = tree.MakeEndPoint(m_sKeyTop, m_oeTop)
        Dim epBot As CEndPoint = tree.MakeEndPoint(m_sKeyBot, m_oeBot)
        tree.SetContentSelection(epTop, epBot)
        tree.EnsureNodeVisible(epTop)
    End Sub
    Public ReadOnly Property p_type() As ESelRecType Implements ISelectionRecord.p_type
        Get
            Return ESelRecType.Content
        End Get
    End Property
    Public Sub New(ByVal tree As CTree, ByVal epTop As CEndPoint, ByVal epBot As CEndPoint, ByVal skeyCaret As String, ByVal oeCaret As Integer)

        ' m_indexAt indexes tree.Nodes, and BeToOe turns the endpoint's be offset into the node's
        ' oe offset, so only key and offset need storing.
        Dim ndTop As CNode = tree.Nodes(epTop.m_indexAt)
        Me.m_sKeyTop = ndTop.p_sKey
        Me.m_oeTop = ndTop.BeToOe(epTop.m_beOffset)

        Dim ndBot As CNode = tree.Nodes(epBot.m_indexAt)
        Me.m_sKeyBot = ndBot.p_sKey
        Me.m_oeBot = ndBot.BeToOe(epBot.m_beOffset)
        Me.m_skeyCaretAt = skeyCaret
        Me.m_oeCaretAt = oeCaret
    End Sub
End Class
''' <summary>
''' Unlike CSelectionRecord_Object, keeps the endpoints themselves (through Copy) and records the
''' caret as a ce offset rather than an oe offset.
''' </summary>
Friend Class CSelectionRecord_Content
    Implements ISelectionRecord
    Friend m_epTop As CEndPoint = Nothing
    Friend m_epBot As CEndPoint = Nothing
    Friend m_skeyCaretAt As String = ""
    Friend m_ceCaretAt As Integer = 0
    Public Sub Apply(ByVal tree As IXTETO.MyRtf_NodeView.CTree) Implements ISelectionRecord.Apply
        tree.ClearSelectionAndCaret()
        If m_skeyCaretAt <> "" Then
            tree.SetCharacterEntryLocationFromKeyAndCe(m_skeyCaretAt, m_ceCaretAt)
        End If
        tree.SetContentSelection(m_epTop, m_epBot)
        tree.EnsureNodeVisible(m_epTop)
    End Sub
    Public ReadOnly Property p_type() As ESelRecType Implements ISelectionRecord.p_type
        Get
            Return ESelRecType.Content
        End Get
    End Property
    Public Sub New(ByVal epTop As CEndPoint, ByVal epBot As CEndPoint, ByVal skeyCaret As String, ByVal ceCaret As Integer)
        Me.m_epTop = epTop.Copy
        Me.m_epBot = epBot.Copy
        Me.m_skeyCaretAt = skeyCaret
        Me.m_ceCaretAt = ceCaret
    End Sub

End Class
''' <summary>
''' Records that nothing was selected; applying it only clears the selection and caret.
''' </summary>
Friend Class CSelectionRecord_None
    Implements ISelectionRecord


    Public Sub New()
    End Sub
    Public Sub Apply(ByVal tree As IXTETO.MyRtf_NodeView.CTree) Implements ISelectionRecord.Apply
        tree.ClearSelectionAndCaret()
    End Sub
    Public ReadOnly Property p_type() As ESelRecType Implements ISelectionRecord.p_type
        Get
            Return ESelRecType.None
        End Get
    End Property
End Class
''' <summary>
''' Records only a caret position (note key and ce offset) with no range; Apply places the caret
''' there and scrolls that note into view by key.
''' </summary>
Friend Class CSelectionRecord_ExactAt
    Implements ISelectionRecord

    Friend m_skeyNoteKeyFocussed As String = ""
    Friend m_ceFocussed As Integer = 0
    Public Sub New(ByVal skeyNoteKeyFocussed As String, ByVal ceFocussed As Integer)
        Me.m_skeyNoteKeyFocussed = skeyNoteKeyFocussed
        Me.m_ceFocussed = ceFocussed
    End Sub
    Public Sub Apply(ByVal tree As CTree) Implements ISelectionRecord.Apply
        tree.ClearSelectionAndCaret()
        tree.SetCharacterEntryLocationFromKeyAndCe(m_skeyNoteKeyFocussed, m_ceFocussed)
        tree.EnsureNodeVisible(m_skeyNoteKeyFocussed)
    End Sub
    Public ReadOnly Property p_type() As ESelRecType Implements ISelectionRecord.p_type
        Get
            Return ESelRecType.AtExact
        End Get
    End Property
End Class


' This class has been designed to apply redo and undo stubstantial changes to entire
' notes.  For example, redo would delete a note, whereas undo would add it back in.
Partial Friend Class CRecord_Complex
    Implements IXTETO.central.IRecord

    ''' <summary>
    ''' Root whose bound note list Redo and Undo alter; every change in this record is applied
    ''' against it and the edit tree's own note source.
    ''' </summary>
    Friend m_NoteSource As INodelistContainer
    Friend m_zContentChanges As Collection(Of IContentChange)
    Friend m_zNew As Collection(Of CDeletion)
    Friend m_zDeletions As Collection(Of CDeletion)
    Friend m_zMovers As Collection(Of CMover)
    Friend m_skeyCommonBaseNote As String = ""
    Friend m_selrecBefore As ISelectionRecord
    Friend m_selrecAfter As ISelectionRecord
    Friend m_SecondaryRecord As IXTETO.central.IRecord
    ''' <summary>
    ''' Placeholder note created on the first Redo that leaves the note source with no bound notes;
    ''' later redos re-add the same note, and Undo removes it before anything else.
    ''' </summary>
    Friend m_noteLastDitch As CNote = Nothing
    Friend m_zReProps As Collection(Of CReProp)
    ''' <summary>
    ''' Snapshot of each targeted note's properties taken before the first Redo overwrote them; it
    ''' stays Nothing until Redo has run, and Undo restores from it.
    ''' </summary>
    Friend m_zPreReProps As Collection(Of CReProp)
    Public Sub SetSecondaryRecord(ByVal record As IRecord)
        Me.m_SecondaryRecord = record
    End Sub
    ''' <summary>
    ''' Constructor for structural edits; a single content change is wrapped in a new collection,
    ''' and any collection passed as Nothing is simply skipped by Redo and Undo.
    ''' </summary>
    Public Sub New(ByVal noteRoot As INodelistContainer, ByVal treeEdit As CTree, ByVal skeyCommonBaseNote As String, ByVal ContentChange As IContentChange, ByVal zMovers As Collection(Of CMover), ByVal zNew As Collection(Of CDeletion), ByVal zDeletions As Collection(Of CDeletion), ByVal selrecBefore As ISelectionRecord, ByVal selrecAfter As ISelectionRecord)

        Me.m_NoteSource = noteRoot
        Me.m_treeEdit = treeEdit

        If ContentChange IsNot Nothing Then
            Me.m_zContentChanges = New Collection(Of IContentChange)
            Me.m_zContentChanges.Add(ContentChange)
        End If

        Me.m_zNew = zNew

        Me.m_zDeletions = zDeletions
        Me.m_zMovers = zMovers
        Me.m_skeyCommonBaseNote = skeyCommonBaseNote
        Me.m_selrecBefore = selrecBefore
        Me.m_selrecAfter = selrecAfter

    End Sub
    ''' <summary>
    ''' Constructor for property-only changes; the common base note key is left empty, so
    ''' reformatting gets an empty key.
    ''' </summary>
    Public Sub New(ByVal noteRoot As INodelistContainer, ByVal treeEdit As CTree, ByVal zReProps As Collection(Of CReProp), ByVal selrecBefore As ISelectionRecord, ByVal selrecAfter As ISelectionRecord)

        Me.m_NoteSource = noteRoot
        Me.m_treeEdit = treeEdit


        Me.m_zReProps = zReProps

        Me.m_skeyCommonBaseNote = ""
        Me.m_selrecBefore = selrecBefore
        Me.m_selrecAfter = selrecAfter

    End Sub
    Public Sub New(ByVal noteRoot As INodelistContainer, ByVal treeEdit As CTree, ByVal skeyCommonBaseNote As String, ByVal zContentChanges As Collection(Of IContentChange), ByVal selrecBefore As ISelectionRecord, ByVal selrecAfter As ISelectionRecord)

        Me.m_NoteSource = noteRoot
        Me.m_treeEdit = treeEdit

        Me.m_zContentChanges = zContentChanges

        Me.m_skeyCommonBaseNote = skeyCommonBaseNote
        Me.m_selrecBefore = selrecBefore
        Me.m_selrecAfter = selrecAfter

    End Sub
    ''' <summary>
    ''' Replaces any earlier before-selection with a caret-only record.
    ''' </summary>
    Public Sub SetBeforeCaretPos(ByVal skeyNodeAt As String, ByVal ceFocussed As Integer)
        Me.m_selrecBefore = New CSelectionRecord_ExactAt(skeyNodeAt, ceFocussed)
    End Sub
    Public Sub SetAfterCaretPos(ByVal skeyNodeAt As String, ByVal ceFocussed As Integer)
        Me.m_selrecAfter = New CSelectionRecord_ExactAt(skeyNodeAt, ceFocussed)
    End Sub

    ''' <summary>
    ''' Applies content changes, new-note records, property changes, moves, deletions and the
    ''' secondary record, in that order. Nodes returned by content and property changes are
    ''' collected so that only they are reformatted.
    ''' </summary>
    Friend Sub DoAction(ByVal UpdateAndSel As ERecActions)

        Dim znodeAffected As New Collection(Of CNode)
        Dim fneedsReposition As Boolean = False
        If Me.m_zContentChanges IsNot Nothing Then
            For Each ContentChange As IContentChange In Me.m_zContentChanges
                Dim nodeAffected As CNode = ContentChange.Redo(Me.m_NoteSource, Me.m_treeEdit)
                If nodeAffected IsNot Nothing Then znodeAffected.Add(nodeAffected)
            Next
        End If

        If Me.m_zNew IsNot Nothing Then
            For Each deletion As CDeletion In m_zNew
                deletion.Redo(Me.m_NoteSource, Me.m_treeEdit.m_NoteSource)
            Next
        End If

        If Me.m_zReProps IsNot Nothing Then
            ' Pre-change properties are captured only on the first Redo, from the notes' current
            ' state; notes whose keys are not found are skipped, so Undo restores only notes that
            ' existed then.
            If Me.m_zPreReProps Is Nothing Then
                Me.m_zPreReProps = New Collection(Of CReProp)
                For Each reProp As CReProp In Me.m_zReProps
                    Dim note As CNote = Me.m_treeEdit.GetNoteFromKey(reProp.m_sKey)
                    If note IsNot Nothing Then
                        Me.m_zPreReProps.Add(New CReProp(note.p_sKey, note.m_prop))
                    End If
                Next

            End If
            For Each reProp As CReProp In Me.m_zReProps

                Dim note As CNote = Me.m_treeEdit.GetNoteFromKey(reProp.m_sKey)
                If note IsNot Nothing Then
                    note.SetProperties(reProp.m_NoteProp)

                    Dim node As CNode = Me.m_treeEdit.FindNodeFromKey(reProp.m_sKey)
                    If node IsNot Nothing Then znodeAffected.Add(node)
                End If
            Next
        End If
        If Me.m_zMovers IsNot Nothing Then
            For Each mover As CMover In Me.m_zMovers
                mover.Redo(Me.m_NoteSource, Me.m_treeEdit.m_NoteSource)
            Next
        End If
        If Me.m_zDeletions IsNot Nothing Then
            For Each deletion As CDeletion In m_zDeletions
                deletion.Redo(Me.m_NoteSource, Me.m_treeEdit.m_NoteSource)
            Next
            fneedsReposition = True
        End If
        If Me.m_SecondaryRecord IsNot Nothing Then
            ' The secondary record is redone with None so it neither redraws nor selects; this
            ' record does both itself afterwards.
            Me.m_SecondaryRecord.Redo(ERecActions.None)
        End If
        ' If the changes emptied the bound note list, a note with minimum content is added so the
        ' list is never left empty, and the after-selection then points the caret at its start (ce
        ' 0).
        If Me.m_NoteSource.p_notesBoundSublist.Count = 0 Then
            If m_noteLastDitch Is Nothing Then
                m_noteLastDitch = New CNote(Me.m_treeEdit.m_NoteSource)
                m_noteLastDitch.EnsureMinimumContent(Nothing)
                Me.m_selrecAfter = New CSelectionRecord_ExactAt(m_noteLastDitch.p_sKey, 0)
            End If
            Me.m_NoteSource.p_notesBoundSublist.Add(m_noteLastDitch)
        End If


        ' ERecActions is tested as bit flags, so Update and Select act independently.
        If (UpdateAndSel And ERecActions.Update) Then
            For Each nodeAffected As CNode In znodeAffected
                Me.ReformatAndInvallidate(nodeAffected)
                fneedsReposition = False
            Next
        End If
        If fneedsReposition Then
            Me.m_treeEdit.Reformat()
            Me.m_treeEdit.EnsureCaretVisible()
            Me.m_treeEdit.Invalidate()
        End If
        If (UpdateAndSel And ERecActions.Select) Then
            Me.ApplySelRecAfter()
        End If

    End Sub

    Public Sub Redo(ByVal UpdateAndSel As ERecActions) Implements IRecord.Redo
        Me.DoAction(UpdateAndSel)
    End Sub
    ''' <summary>
    ''' Passes this record's common base note key along with the node to the tree's reformat.
    ''' </summary>
    Public Sub ReformatAndInvallidate(ByVal nodeAffected As CNode)
        Me.m_treeEdit.ReformatAndInvallidate(nodeAffected, Me.m_skeyCommonBaseNote)
    End Sub
    ''' <summary>
    ''' Reverses Redo: it removes the placeholder note, undoes the secondary record and content
    ''' changes, restores saved properties, then undoes deletions, moves (reversed) and new-note
    ''' records.
    ''' </summary>
    Public Sub Undo(ByVal UpdateAndSel As ERecActions) Implements IRecord.Undo
        If Me.m_noteLastDitch IsNot Nothing Then
            Me.m_NoteSource.p_notesBoundSublist.Remove(m_noteLastDitch)
        End If
        If Me.m_SecondaryRecord IsNot Nothing Then
            Me.m_SecondaryRecord.Undo(ERecActions.None)
        End If
        Dim znodeAffected As New Collection(Of CNode)
        If Me.m_zContentChanges IsNot Nothing Then
            For Each contentchange As IContentChange In Me.m_zContentChanges
                Dim nodeAffected As CNode = contentchange.Undo(Me.m_NoteSource, Me.m_treeEdit)
                If nodeAffected IsNot Nothing Then znodeAffected.Add(nodeAffected)
            Next

        End If

        If Me.m_zPreReProps IsNot Nothing Then
            For Each reProp As CReProp In Me.m_zPreReProps

                Dim note As CNote = Me.m_treeEdit.GetNoteFromKey(reProp.m_sKey)
                If note IsNot Nothing Then
                    note.SetProperties(reProp.m_NoteProp)

                    Dim node As CNode = Me.m_treeEdit.FindNodeFromKey(reProp.m_sKey)
                    If node IsNot Nothing Then znodeAffected.Add(node)
                End If
            Next
        End If

        If Me.m_zDeletions IsNot Nothing Then
            ' If the rec is a deletion, they undo needs to re-insert the deleted note.
            ' But it should be inserted as the vnode's child, as that is how its physical
            ' position was marked: the node to which it is going to be restored is mark as
            ' its child, when the deletion was saved in the 
            ' unsaved silent note.
            For Each deletion As CDeletion In m_zDeletions
                deletion.Undo(Me.m_treeEdit, Me.m_treeEdit.m_NoteSource)
            Next
        End If

        If Me.m_zMovers IsNot Nothing Then
            ' Note that the order is reversed here: if a note was first moved and then the
            ' parent was moved, we need to undo first the parent and then the note
            ' since the note was inserted relative to parent when we did the note move
            ' the first time.
            Dim zMoversRev As New Collection(Of CMover)
            ' Inserting each mover at index 0 reverses the list; for movers A, B, C the undo order
            ' is C, B, A.
            For Each mover As CMover In Me.m_zMovers
                zMoversRev.Insert(0, mover)
            Next

            For Each mover As CMover In zMoversRev
                mover.Undo(Me.m_NoteSource, Me.m_treeEdit.m_NoteSource)
            Next
        End If
        If Me.m_zNew IsNot Nothing Then
            For Each deletion As CDeletion In m_zNew
                deletion.Undo(Me.m_NoteSource, Me.m_treeEdit.m_NoteSource)
            Next
        End If
        If (UpdateAndSel And ERecActions.Update) Then
            If znodeAffected IsNot Nothing Then
                For Each nodeAffected As CNode In znodeAffected
                    Me.ReformatAndInvallidate(nodeAffected)
                Next
            End If
        End If
        If (UpdateAndSel And ERecActions.Select) Then
            ' Undo applies this record's own before-selection directly, never the secondary
            ' record's.
            If Me.m_selrecBefore IsNot Nothing Then
                Me.m_selrecBefore.Apply(Me.m_treeEdit)
            End If
        End If
    End Sub
    ''' <summary>
    ''' When a secondary record is set, its after-selection wins and this record's own one,
    ''' including the placeholder-note caret, is not applied.
    ''' </summary>
    Public Sub ApplySelRecAfter() Implements IRecord.ApplySelRecAfter
        If Me.m_SecondaryRecord IsNot Nothing Then
            Me.m_SecondaryRecord.ApplySelRecAfter()
        ElseIf Me.m_selrecAfter IsNot Nothing Then
            Me.m_selrecAfter.Apply(Me.m_treeEdit)
        End If
    End Sub
End Class
' This class has been designed to apply the most simplistic Redo and Undo changes,
' to a character insert
Partial Friend Class CRecord_InsertChar
    Implements IXTETO.central.IRecord

    Private m_NoteRoot As INodelistContainer = Nothing
    Private m_keyNoteAt As String = ""
    ''' <summary>
    ''' Held as Object so Init can take any insertable object, though the constructor passes a Char.
    ''' </summary>
    Private m_charInsert As Object = Nothing
    Private m_ceInsertAt As Integer = 0

    ''' <summary>
    ''' Delta 1 puts the caret just past the inserted object.
    ''' </summary>
    Public Sub ApplySelRecAfter() Implements IRecord.ApplySelRecAfter
        Me.SetSelect(1)
    End Sub
    Public Sub New(ByVal NoteRoot As INodelistContainer, ByVal treeEdit As CTree, ByVal skeyAt As String, ByVal ceAt As Integer, ByVal charInsert As Char)
        Me.Init(NoteRoot, treeEdit, skeyAt, ceAt, charInsert)
    End Sub
    Public Sub Redo(ByVal UpdateAndSel As ERecActions) Implements IXTETO.central.IRecord.Redo
        ' The note is looked up by key on every call, so the record keeps no note reference; if
        ' the key is not found, gStop is called and nothing changes.
        Dim note As IXTETO.Myrtf_NoteTree.CNote = Me.m_treeEdit.m_NoteSource.FindNoteFromKey(Me.m_keyNoteAt)
        If note IsNot Nothing Then
            note.InsertObject(Me.m_charInsert, Me.m_ceInsertAt)
            If (UpdateAndSel And ERecActions.Update) Then
                Me.UpdateDisplay()
            End If
            If (UpdateAndSel And ERecActions.Select) Then
                Me.SetSelect(1)
            End If
        Else
            modRtf.modDebuging.gStop()
        End If
    End Sub
    Public Sub Undo(ByVal UpdateAndSel As ERecActions) Implements IXTETO.central.IRecord.Undo
        Dim note As IXTETO.Myrtf_NoteTree.CNote = Me.m_treeEdit.m_NoteSource.FindNoteFromKey(Me.m_keyNoteAt)
        If note IsNot Nothing Then
            ' Removes the object at the same ce offset where Redo inserted it.
            note.DeleteObject(Me.m_ceInsertAt)
            If (UpdateAndSel And (ERecActions.Update Or ERecActions.Select)) Then
                If (UpdateAndSel And ERecActions.Update) Then
                    Me.UpdateDisplay()
                End If
                If (UpdateAndSel And ERecActions.Select) Then
                    ' Delta 0 leaves the caret where the removed object was.
                    Me.SetSelect(0)
                End If
            End If
        Else
            modRtf.modDebuging.gStop()
        End If
    End Sub
    Public Sub Init(ByVal NoteRoot As INodelistContainer, ByVal treeEdit As CTree, ByVal skeyAt As String, ByVal ceAt As Integer, ByVal charInsert As Object)
        Me.m_NoteRoot = NoteRoot
        Me.m_treeEdit = treeEdit
        Me.m_keyNoteAt = skeyAt
        Me.m_ceInsertAt = ceAt
        Me.m_charInsert = charInsert
    End Sub
    Public Sub UpdateDisplay()
        If Me.m_treeEdit IsNot Nothing Then
            Dim node As CNode = Me.m_treeEdit.FindNodeFromKey(Me.m_keyNoteAt)
            If node IsNot Nothing Then

                node.ReformatHeader_PropogateResizes_AndInvalidate()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Moves the caret to the insert offset plus the delta, turned into a be offset by CeToBe.
    ''' Example: insert at ce 5, Redo places it at ce 6 and Undo at ce 5. If the node is not found,
    ''' only the selection is cleared.
    ''' </summary>
    Public Sub SetSelect(ByVal iDeltaLocation As Integer)
        Me.m_treeEdit.ClearSelection()

        Dim node As CNode = Me.m_treeEdit.FindNodeFromKey(Me.m_keyNoteAt)
        If node IsNot Nothing Then
            Dim be As Integer = node.CeToBe(Me.m_ceInsertAt + iDeltaLocation)
            Me.m_treeEdit.SetCharacterEntryLocation(New CAt(node, be), CTree.ESetPermanentX.Yes)
        End If
    End Sub
End Class
End Namespace
