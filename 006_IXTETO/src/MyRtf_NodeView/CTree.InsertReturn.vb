Imports System.Collections.ObjectModel

Namespace MyRtf_NodeView
Partial Class CTree
    Inherits IXTETO.UI_Page.CMargined

#Region "Insert, Reformat --> Invalidate --> InsertCaret Ops"

    ''' <summary>
    ''' Splits the caret's note. At CE 0, an empty note is inserted before the origin and the caret
    ''' stays at its start. Otherwise, "Hello world" split at CE 5 keeps "Hello" and moves " world"
    ''' to a new note after it.
    ''' </summary>
    Function InsertReturnAtCaret() As CRecord_Complex

        'Creates a new note immediately after the current note in the current block depth in which cursor is.
        'Calls to reformat and sets up for caret.
        InsertReturnAtCaret = Nothing

        'Target note prior to split
        Dim ns As CNode = p_nodeCaretAt

        If Not ns Is Nothing Then

            Dim nbOrigin As IXTETO.Myrtf_NoteTree.CNote = ns.m_noteBoundTo

            If Not nbOrigin Is Nothing Then

                Dim cePre As Integer = ns.BeToCe(p_beCaretOffset)

                Dim NCRGen As CContentChange
                Dim NodeCreated As CNode
                Dim noteCreated As IXTETO.Myrtf_NoteTree.CNote
                Dim NoteEnsuingCaret As ISelectionRecord
                Dim SelRecNextEnsuingCaret As CSelectionRecord_ExactAt
                Dim skeySelNode As String, zDeletionsCre As Collection(Of CDeletion), MoverEmpty As Collection(Of CMover)

                Dim fdc As IXTETO.modRtf.CFontDesc

                NodeCreated = ns
                skeySelNode = ""
                NCRGen = Nothing
                MoverEmpty = New Collection(Of CMover)
                zDeletionsCre = New Collection(Of CDeletion)

                SelRecNextEnsuingCaret = New CSelectionRecord_ExactAt(ns.p_sKey, cePre)

                noteCreated = New IXTETO.Myrtf_NoteTree.CNote(m_NoteSource)
                noteCreated.SetProperties(nbOrigin.p_prop)

                If cePre = 0 Then

                    'Have fdc but no content yet
                    fdc = Nothing

                    Dim blk As IBlock = ns.GetBlockFromBe(p_beCaretOffset)
                    If blk IsNot Nothing Then fdc = blk.p_FontDesc
                    ' The new empty note takes the font of the block at the caret, or the default
                    ' font when there is none.
                    If fdc Is Nothing Then fdc = modRtf.CFontDesc.g_dfDefault

                    noteCreated.EnsureMinimumContent(fdc)
                    nbOrigin.p_notesParent.Insert(noteCreated, nbOrigin.p_index)

                    NoteEnsuingCaret = New CSelectionRecord_ExactAt(nbOrigin.p_sKey, 0)

                Else

                    Dim targetnoteTrailingContent As Collection(Of IXTETO.Myrtf_NoteTree.IContent) = nbOrigin.CopyContentAfterCe(cePre, IXTETO.Myrtf_NoteTree.CNote.EEnsureNotEmpty.Yes)

                    'Remember old stuff for undo, new stuff not for applyied stuff
                    Dim content = nbOrigin.CopyContent
                    Dim currentmodified As Collection(Of IXTETO.Myrtf_NoteTree.IContent) = nbOrigin.CopyContentBeforeCe(cePre, IXTETO.Myrtf_NoteTree.CNote.EEnsureNotEmpty.Yes)

                    nbOrigin.SetNewContent(currentmodified)

                    noteCreated.SetNewContent(targetnoteTrailingContent)

                    nbOrigin.p_notesParent.Insert(noteCreated, nbOrigin.p_index + 1)

                    NCRGen = New CContentChange

                    NCRGen.m_keyNoteTarget = ns.p_sKey
                    'New content is post-edit.
                    NCRGen.m_zNewContent = IXTETO.Myrtf_NoteTree.ModNotes.CopyCollectionOfContent(currentmodified)

                    'Old content is the pre-edit content.
                    NCRGen.m_zOldContent = IXTETO.Myrtf_NoteTree.ModNotes.CopyCollectionOfContent(content)

                    NoteEnsuingCaret = New CSelectionRecord_ExactAt(noteCreated.p_sKey, 0)

                End If

                ' Both branches record a Create entry, so undo removes the new note.
                zDeletionsCre.Add(New CDeletion(noteCreated, EDeletionType.Create))

                InsertReturnAtCaret = New CRecord_Complex(Me, Me, skeySelNode, NCRGen, MoverEmpty, zDeletionsCre, Nothing, SelRecNextEnsuingCaret, NoteEnsuingCaret)

                ReformatOneNodeListAndPropagateResizeWithInvalidation(Nodes) 'we need to invalidae after contnet mods 

                'A response to new Caret Changes is required to make the caret in place, invalidate appropriate places 
                'and set the display properly
                NoteEnsuingCaret.Apply(Me)

            End If

        End If

    End Function

#End Region

End Class
End Namespace
