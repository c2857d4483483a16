' Builds undo records for the tree view's edits (property changes, deletions, new notes, typed
' characters), applies them and pushes them onto m_RecordCenter. It also draws the blinking caret,
' binds the view to a rack of notes, and picks brushes and pens by selection state. The public
' *WithRecord methods build a CRecord_Complex through CreaterSelectionPropertiesAlterationRecord
' or MakeDeletionRecordWithCurrentSelection, call Redo on it, and then call AddAction, in that
' order. Where a change is already made directly, as in the return-insertion methods, the record
' is added without Redo. Shared state that steers every branch: m_Selection (Nothing means
' caret-only), p_nodeCaretAt with its offset, m_fdAtomic (a pending font for the next typed
' character) and m_caret.
Imports System.Collections.ObjectModel

Namespace MyRtf_NodeView
Partial Class CTree
    Inherits IXTETO.UI_Page.CMargined
    Implements INodelistContainer

#Region "Apply Complex Record"

    ''' <summary>
    ''' Builds the record but does not apply it: altered content goes into CContentChange lists and
    ''' altered note properties into clones, leaving the notes for the record's Redo to change.
    ''' There are three paths: a content selection, a node selection, or no selection with a caret.
    ''' Apart from the content path, it returns Nothing when nothing changed. In the caret path, a
    ''' content-only change returns Nothing but stores m_fdAtomic as a side effect.
    ''' </summary>
    Function CreaterSelectionPropertiesAlterationRecord(ByVal zProperties As Collection(Of IXTETO.Myrtf_NoteTree.CPropertyValue)) As CRecord_Complex
        Dim bAlterContent As Boolean
        Dim bAlterNoteProps As Boolean
        Dim UR As CRecord_Complex = Nothing

        ' bAlterNoteProps and bAlterContent are assigned nowhere else in this method, so their
        ' state after this call decides whether text content, note properties or both are recorded
        ' in every branch below.
        CharacterizePropValse(zProperties, bAlterNoteProps, bAlterContent)

        'Get the current records (to not become previous record of our record for undo purpose
        'ie: unchanged 'current' properties at time of application of complex record).
        'Do this for selected characters in sole case as well.
        Dim isrCurrent As ISelectionRecord = MakeSelRecFromCurrentSelection(EIndexType.Object)
        ' Used only by the node branch, where the same snapshot serves as both the before and the
        ' after selection, because the selected nodes stay selected.
        Dim selectionResidual As ISelectionRecord

        ' A non-null m_Selection takes the selection branches; otherwise the caret branch below
        ' handles property changes at a bare caret.
        If Not m_Selection Is Nothing Then

            'Sole binding intact. Actyive selection works as follows.

            Select Case m_Selection.m_selectionType
                Case ESelectionType.Content
                    Dim ct As INodelistContainer = Me
                    Dim nLast As CNode = Nothing 'Last selection bit
                    Dim epLast As CEndPoint
                    Dim epBottomLast As CEndPoint
                    Dim epNotFirst As CEndPoint
                    Dim epNotLast As CEndPoint
                    Dim rn As CRackOfNodes
                    Dim rnb As IXTETO.Myrtf_NoteTree.CRackOfNotes

                    ' The offsets come from each endpoint's p_epLast, while the nodes are found
                    ' from m_epTop and m_epBottom themselves; both pairs must describe the same
                    ' two places.
                    epLast = m_Selection.m_epTop.p_epLast
                    epBottomLast = m_Selection.m_epBottom.p_epLast
                    rn = ct.p_Nodes
                    rnb = rn.p_notesBound
                    'Refresh selection
                    epNotFirst = m_Selection.m_epTop
                    epNotLast = m_Selection.m_epBottom

                    Dim nFirst As CNode = epNotFirst.GetNodeAt(Me)
                    Dim noteFirst As IXTETO.Myrtf_NoteTree.CNote = nFirst.m_noteBoundTo,
                        noteLast As IXTETO.Myrtf_NoteTree.CNote

                    'currChar & currCE need to be converted to CE atomic (to really serveas an EDString index) if
                    'if we are to operate entirely atomic

                    Dim CEFirst As Integer = nFirst.BeToCe(epLast.m_beOffset)
                    Dim nBottom As CNode = epNotLast.GetNodeAt(Me)
                    Dim CELast As Integer = nBottom.BeToCe(epBottomLast.m_beOffset)
                    noteLast = nBottom.m_noteBoundTo

                    ' Changes are appended in note order, from the top note down to the bottom
                    ' note.
                    Dim rStack As Collection(Of IContentChange) = New Collection(Of IContentChange)
                    Dim bAtLeastOneSelectionRecordInPair As Boolean = False

                    ' The same selection is snapshotted twice, by Block index here and by Object
                    ' index in isrCurrent; both go into the record.
                    Dim isrux As ISelectionRecord = MakeSelRecFromCurrentSelection(EIndexType.Block)

                    'Notes exist in demarcated coherent selections, per the content change algortihm above.
                    'Breaking on tab positions[edPreTab, edPostTab)
                    Dim noteCurrent As IXTETO.Myrtf_NoteTree.CNote = noteFirst
                    ' Walks noteFirst, noteFirst.p_noteNext and so on, and stops after handling
                    ' noteLast. Do...Loop Until runs at least once, so a selection inside one note
                    ' handles exactly that note. noteLast must be reachable from noteFirst through
                    ' p_noteNext.
                    Do
                        bAtLeastOneSelectionRecordInPair = noteCurrent Is noteLast

                        If bAlterContent Then

                            'Get content per note selection
                            Dim currChar As Integer, currCE As Integer
                            ' Worked example: a selection from Ce 3 of note A to Ce 5 of note C
                            ' gives the ranges A [3, A.p_ceLast], B [0, B.p_ceLast] and C [0, 5].
                            ' When A is also C, the single range is [3, 5].
                            If noteCurrent Is noteFirst Then
                                currChar = CEFirst
                            Else
                                currChar = 0
                            End If

                            If noteCurrent Is noteLast Then
                                currCE = CELast
                            Else
                                currCE = noteCurrent.p_ceLast
                            End If

                            ' Each note is cut into three pieces at currChar and currCE; only
                            ' zBetween is altered, and the three pieces are joined again in order
                            ' to form the new content.
                            Dim zBefore As Collection(Of IXTETO.Myrtf_NoteTree.IContent) = IXTETO.Myrtf_NoteTree.CNote.CopyContentBeforeCe(noteCurrent.p_zContent, currChar, IXTETO.Myrtf_NoteTree.CNote.EEnsureNotEmpty.No)
                            Dim zBetween As Collection(Of IXTETO.Myrtf_NoteTree.IContent) = noteCurrent.CopyContentBetweenCe(currChar, currCE, IXTETO.Myrtf_NoteTree.CNote.EEnsureNotEmpty.No)
                            Dim zAfter As Collection(Of IXTETO.Myrtf_NoteTree.IContent) = IXTETO.Myrtf_NoteTree.CNote.CopyContentAfterCe(noteCurrent.p_zContent, currCE, IXTETO.Myrtf_NoteTree.CNote.EEnsureNotEmpty.No)

                            'NOT reformatting here. Later. Just record

                            If zBetween.Count > 0 Then

                                'Apply Content Alterations to the TExtContent Ranges between font changes etc.
                                For Each cont As IXTETO.Myrtf_NoteTree.IContent In zBetween
                                    cont.ApplyProperties(zProperties)
                                Next

                                Dim ccr As CContentChange = New CContentChange
                                ccr.m_keyNoteTarget = noteCurrent.p_sKey

                                ' Taken after ApplyProperties has run on zBetween, so this holds
                                ' the pre-change content only as long as the Copy* helpers above
                                ' return separate copies.
                                ccr.m_zOldContent = noteCurrent.CopyContent

                                ccr.m_zNewContent = New Collection(Of IXTETO.Myrtf_NoteTree.IContent)
                                ' Each piece is checked for Nothing separately, so a missing piece
                                ' simply contributes nothing to the joined content.
                                If Not zBefore Is Nothing Then
                                    For Each icont As IXTETO.Myrtf_NoteTree.IContent In zBefore
                                        ccr.m_zNewContent.Add(icont)
                                    Next
                                End If
                                If Not zBetween Is Nothing Then
                                    For Each icont As IXTETO.Myrtf_NoteTree.IContent In zBetween
                                        ccr.m_zNewContent.Add(icont)
                                    Next
                                End If
                                If Not zAfter Is Nothing Then
                                    For Each icont As IXTETO.Myrtf_NoteTree.IContent In zAfter
                                        ccr.m_zNewContent.Add(icont)
                                    Next
                                End If
                                rStack.Add(ccr)

                            End If

                        End If

                        ' Applies the values to a clone and compares it with the live properties,
                        ' so re-applying values a note already has adds no record.
                        If bAlterNoteProps Then

                            ' The clone comes from p_prop, but the comparison and the stored old
                            ' value use m_prop.
                            Dim px As IXTETO.Myrtf_NoteTree.CNoteProp = noteCurrent.p_prop.clone

                            px.ApplyNoteProprtyValues(zProperties)

                            If Not px.IsSameAs(noteCurrent.m_prop) Then

                                Dim cProp As New CContentChange_NoteProps
                                cProp.m_keyNoteTarget = noteCurrent.p_sKey
                                cProp.m_propsOld = noteCurrent.m_prop.clone
                                cProp.m_propsNew = px
                                rStack.Add(cProp)

                            End If

                        End If

                        noteCurrent = noteCurrent.p_noteNext
                    Loop Until bAtLeastOneSelectionRecordInPair

                    Dim sKeyOrigin As String = ""
                    If nLast IsNot Nothing Then sKeyOrigin = nLast.p_sKey

                    ' Unlike the node and caret paths, this path returns a record even when rStack
                    ' is empty.
                    Return New CRecord_Complex(Me, Me, sKeyOrigin, rStack, isrux, isrCurrent)

                ' Node selection: every note under a selected node is changed as a whole, with no
                ' character ranges.
                Case ESelectionType.Nodes

                    ' Without a parent rack, or when the integrity check fails, this branch
                    ' returns nothing and the function ends with Nothing.
                    If Not m_Selection.m_rnSelectParent Is Nothing Then
                        'Testing content motion only
                        If m_Selection.CheckNodeSelectionBitIntegrity Then

                            Dim ncbitrCC As Collection(Of IContentChange) = New Collection(Of IContentChange)

                            'NO content records. If this is necessary you need addt'l keys for selected adjacent blocks
                            'nodes not notes.

                            For Each zcsn As CNodeSelectiongBit In m_Selection.m_zNodeSelectiongBits

                                ' Inclusive range: a bit with m_indexTop 2 and m_indexBottom 4
                                ' visits indices 2, 3 and 4 of m_rnSelectParent.
                                For ctrrp As Integer = zcsn.m_indexTop To zcsn.m_indexBottom

                                    Dim noteX As IXTETO.Myrtf_NoteTree.CNote = m_Selection.m_rnSelectParent(ctrrp).m_noteBoundTo
                                    ' Nodes with no bound note are skipped.
                                    If Not noteX Is Nothing Then

                                        If bAlterContent Then

                                            Dim ccr As CContentChange = New CContentChange
                                            ccr.m_keyNoteTarget = noteX.p_sKey

                                            ccr.m_zOldContent = noteX.CopyContent

                                            ' Both lists are full copies; the properties are
                                            ' applied to every element of the new list, so the
                                            ' whole note's text changes.
                                            ccr.m_zNewContent = noteX.CopyContent

                                            'Apply Content Alterations to the TExtContent Ranges between font changes etc.
                                            For Each cont As IXTETO.Myrtf_NoteTree.IContent In ccr.m_zNewContent
                                                cont.ApplyProperties(zProperties)
                                            Next

                                            ncbitrCC.Add(ccr)

                                        End If

                                        If bAlterNoteProps Then

                                            Dim px As IXTETO.Myrtf_NoteTree.CNoteProp = noteX.p_prop.clone

                                            px.ApplyNoteProprtyValues(zProperties)

                                            If Not px.IsSameAs(noteX.m_prop) Then

                                                Dim cProp As New CContentChange_NoteProps
                                                cProp.m_keyNoteTarget = noteX.p_sKey
                                                cProp.m_propsOld = noteX.m_prop.clone
                                                cProp.m_propsNew = px
                                                ncbitrCC.Add(cProp)

                                            End If

                                        End If

                                    End If

                                Next

                            Next

                            ' A record is built only when at least one content or property change
                            ' was collected.
                            If Not ncbitrCC.Count = 0 Then

                                selectionResidual = MakeSelRecFromCurrentSelection(EIndexType.Block)

                                Return New CRecord_Complex(Me, Me, "", ncbitrCC, selectionResidual, selectionResidual)

                            End If

                        End If

                    End If

            End Select

        Else

            'Indicated Note Binding

            If Not p_nodeCaretAt Is Nothing Then

                'Changing properties of caret in place. Could have content only if cannot be applied to
                'characters and/or teh change is move of entire note.
                Dim note As IXTETO.Myrtf_NoteTree.CNote = p_nodeCaretAt.m_noteBoundTo
                ' Only note-property changes fill rStack here; content changes at a bare caret are
                ' kept in m_fdAtomic instead of being recorded.
                Dim rStack As Collection(Of IContentChange) = New Collection(Of IContentChange)

                If bAlterNoteProps Then

                    Dim px As IXTETO.Myrtf_NoteTree.CNoteProp = note.p_prop.clone

                    px.ApplyNoteProprtyValues(zProperties)

                    If Not px.IsSameAs(note.m_prop) Then

                        Dim cProp As New CContentChange_NoteProps
                        cProp.m_keyNoteTarget = note.p_sKey
                        cProp.m_propsOld = note.m_prop.clone
                        cProp.m_propsNew = px
                        rStack.Add(cProp)

                    End If

                End If

                ' With no selected characters, the altered font is only remembered for the next
                ' typed character (see InsertCharAtSelectionWithRecord); the existing text is left
                ' as it is.
                If bAlterContent Then

                    'Change changes the front property for the x settings. If previous characters can have a new property
                    'applied, then thats the one. Otherwise yield to lowest other property. Nothing applies if
                    'no char exists before or after.

                    Dim currCE As Integer = p_nodeCaretAt.BeToCe(p_beCaretOffset)
                    Dim charFirst As IXTETO.modRtf.CFontDesc = Nothing
                    ' The content at the caret's Ce index is the starting point for looking up the
                    ' font on either side of the caret.
                    Dim ctBefore As IXTETO.Myrtf_NoteTree.IContent = note.GetContentAt(currCE)

                    If Not ctBefore Is Nothing Then

                        ' The font before the caret is preferred; the font after it is used only
                        ' when there is none before. If both lookups fail, m_fdAtomic is left
                        ' unchanged.
                        charFirst = GetFontDescAtSelection(note, ctBefore, EDirection.Backwards)
                        If charFirst Is Nothing Then
                            charFirst = GetFontDescAtSelection(note, ctBefore, EDirection.Forwards)
                        End If

                    End If

                    If Not charFirst Is Nothing Then

                        ' Built anew from charFirst before ApplyProperties, so the change lands on
                        ' the new object and not on the one returned for existing text.
                        charFirst = New IXTETO.modRtf.CFontDesc(charFirst)
                        charFirst.ApplyProperties(zProperties)
                        m_fdAtomic = charFirst

                    End If

                End If

                ' With only content properties changed, the function returns Nothing, and the
                ' *WithRecord caller pushes nothing onto the record stack.
                If rStack.Count > 0 Then

                    ' Nothing has been applied yet, so this describes the same caret as
                    ' isrCurrent, only indexed by Block.
                    Dim iSelRecNext As ISelectionRecord = MakeSelRecFromCurrentSelection(EIndexType.Block)
                    Return New CRecord_Complex(Me, Me, "", rStack, iSelRecNext, isrCurrent)

                End If

            End If

        End If

    End Function

    ''' <summary>
    ''' Builds an unapplied deletion record for the selection. In the content case, skeyRet and
    ''' ceRet return the key of the top note and the Ce index where the deletion starts, which is
    ''' also where the caret goes afterward. The result is Nothing in the solo-node state, with no
    ''' selection, or when the node checks fail.
    ''' </summary>
    Function MakeDeletionRecordWithCurrentSelection(Optional ByRef skeyRet As String = "",
                                                    Optional ByRef ceRet As Integer = 0) As CRecord_Complex

        ' mycr stays Nothing unless one of the branches below assigns it.
        Dim mycr As CRecord_Complex, esstate As ESoloBindingState = GetSelectionSoloCharacterization

        ' The solo-node state is excluded, so no record is built for it.
        If Not esstate = ESoloBindingState.Nodes_SoloNode Then

            If Not m_Selection Is Nothing Then
                Dim bAtLeastOneSelectionRecordInPair As Boolean
                Dim ctrr As CContentChange

                'Nodes are same-level-siblings, or in a parent child relationsthip.

                Dim currChar As Integer, currCE As Integer, nLast As CNode = Nothing

                Select Case Me.m_Selection.m_selectionType

                    Case ESelectionType.Content

                        Dim ct As INodelistContainer = Me
                        Dim epLast As CEndPoint
                        Dim epNotFirst As CEndPoint
                        Dim epNotLast As CEndPoint
                        Dim rn As CRackOfNodes
                        Dim rnb As IXTETO.Myrtf_NoteTree.CRackOfNotes

                        'Refresh selection
                        epLast = m_Selection.m_epTop
                        epNotFirst = m_Selection.m_epBottom
                        rn = ct.p_Nodes
                        rnb = rn.p_notesBound
                        epNotLast = m_Selection.m_epTop
                        epNotFirst = m_Selection.m_epBottom

                        'currChar & currCE need to be converted to CE atomic (to really serveas an EDString index) if
                        'if we are to operate entirely atomic
                        'And need a nicer name for atomic now that CE atomic has ben codified as a storage type

                        Dim nFirst As CNode = epNotLast.GetNodeAt(Me)
                        Dim noteFirst As IXTETO.Myrtf_NoteTree.CNote = nFirst.m_noteBoundTo

                        ' currCE is the start of the deletion in the top note; currChar (next line
                        ' but one) is its end in the bottom note.
                        currCE = nFirst.BeToCe(epLast.m_beOffset)
                        Dim nBottom As CNode = epNotFirst.GetNodeAt(Me)
                        currChar = nBottom.BeToCe(epNotFirst.m_beOffset)
                        Dim noteLast As IXTETO.Myrtf_NoteTree.CNote = nBottom.m_noteBoundTo
                        bAtLeastOneSelectionRecordInPair = False

                        ' When the selection lies in one node, only the content change is needed
                        ' and no notes are deleted or moved.
                        bAtLeastOneSelectionRecordInPair = nFirst Is nBottom


                        Dim zCompleteText As Collection(Of IXTETO.Myrtf_NoteTree.IContent)
                        Dim zBefore As Collection(Of IXTETO.Myrtf_NoteTree.IContent)
                        Dim zAfter As Collection(Of IXTETO.Myrtf_NoteTree.IContent) 'Selected =('delted'). not here
                        Dim zMerged As Collection(Of IXTETO.Myrtf_NoteTree.IContent)

                        'TextContent Changes
                        zCompleteText = noteFirst.CopyContent
                        ' The top note's new content is its part before currCE followed by the
                        ' bottom note's part after currChar. If the Ce indexes count characters,
                        ' deleting from Ce 2 of "Hello" to Ce 3 of "World" leaves "Held" in the
                        ' top note.
                        zBefore = noteFirst.CopyContentBeforeCe(currCE, IXTETO.Myrtf_NoteTree.CNote.EEnsureNotEmpty.No)
                        zAfter = noteLast.CopyContentAfterCe(currChar, IXTETO.Myrtf_NoteTree.CNote.EEnsureNotEmpty.No)
                        ' EEnsureAlleastOneBlock.Yes is passed so that deleting everything still
                        ' leaves the top note with content.
                        zMerged = MergeContentLists(zBefore, zAfter, EEnsureAlleastOneBlock.Yes)
                        ctrr = New CContentChange
                        ctrr.m_zNewContent = zMerged
                        ctrr.m_zOldContent = zCompleteText
                        ' The change targets the top note through its node's key, while the caret
                        ' record below uses the note's own key.
                        ctrr.m_keyNoteTarget = nFirst.p_sKey

                        'Description Changes (Temp notes and properties)
                        Dim rstackDeletions As Collection(Of CDeletion) = New Collection(Of CDeletion),
                            zstackMover As Collection(Of CMover) = New Collection(Of CMover)

                        ' For a selection across notes, CreatDelSel fills zstackMover and
                        ' rstackDeletions for the span from noteFirst to noteLast; the record
                        ' carries them along with the content change.
                        If Not bAtLeastOneSelectionRecordInPair Then
                            rnb.CreatDelSel(IXTETO.Myrtf_NoteTree.EDelTraverseMode.Pre, noteFirst, noteLast, zstackMover, rstackDeletions, 0, 0, False)
                        End If

                        Dim skeyNodeOrigin As String = ""
                        If Not nLast Is Nothing Then skeyNodeOrigin = nLast.p_sKey

                        Dim isrux As ISelectionRecord = MakeSelRecFromCurrentSelection(EIndexType.Block)

                        ' The selection after the deletion is an exact caret at the top note, at
                        ' the Ce index where the deleted range began.
                        mycr = New CRecord_Complex(Me, Me, skeyNodeOrigin,
                                                       ctrr,
                                                       zstackMover,
                                                       Nothing,
                                                       rstackDeletions,
                                                       isrux,
                                                       New CSelectionRecord_ExactAt(noteFirst.p_sKey, currCE))

                        ' Only this branch sets the ByRef outputs; otherwise they keep the values
                        ' the caller passed in.
                        skeyRet = noteFirst.p_sKey
                        ceRet = currCE

                    ' Node selection: every note under every selected range is recorded as
                    ' deleted, with no content changes.
                    Case ESelectionType.Nodes

                        If Not m_Selection.m_rnSelectParent Is Nothing Then

                            'Testing content motion only
                            If m_Selection.CheckNodeSelectionBitIntegrity Then

                                Dim rstackDeletions As Collection(Of CDeletion) = New Collection(Of CDeletion)

                                For Each nsbit As CNodeSelectiongBit In m_Selection.m_zNodeSelectiongBits

                                    For ctrrp As Integer = nsbit.m_indexTop To nsbit.m_indexBottom

                                        rstackDeletions.Add(New CDeletion(m_Selection.m_rnSelectParent(ctrrp).m_noteBoundTo, EDeletionType.Delete))

                                    Next

                                Next

                                ' Snapshot of the selection before the deletion; afterward,
                                ' CSelectionRecord_None leaves nothing selected.
                                Dim sir As ISelectionRecord = MakeSelRecFromCurrentSelection(EIndexType.Block)

                                'Bind directly to blocks or notes, but dont resort to herroic measures to fix indices because
                                'there is no changes in the record.
                                mycr = New CRecord_Complex(Me, Me, Nothing, Nothing, Nothing, Nothing, rstackDeletions, sir, New CSelectionRecord_None)

                            End If

                        End If

                End Select

            End If

        End If

        ' Nothing when none of the branches above built a record.
        MakeDeletionRecordWithCurrentSelection = mycr

    End Function

    ''' <summary>
    ''' Unlike the other *WithRecord methods, this one applies the record with DoAction and not
    ''' Redo, and does so before adding it to m_RecordCenter.
    ''' </summary>
    Sub DeleteSelectedNodeSublistsWithRecord()

        If GetSelectionType() = ESelType.Nodes Then

            Dim zstDeletions As New Collection(Of CDeletion)

            'Testing content motion only
            If m_Selection.CheckNodeSelectionBitIntegrity Then

                For Each nsbit As CNodeSelectiongBit In m_Selection.m_zNodeSelectiongBits

                    For ctrrp As Integer = nsbit.m_indexTop To nsbit.m_indexBottom

                        Dim targetNode As CNode = m_Selection.m_rnSelectParent(ctrrp)

                    Next

                Next

                Dim sir As ISelectionRecord = MakeSelRecFromCurrentSelection(EIndexType.Block)

                Dim mycr As CRecord_Complex

                'Bind directly to blocks or notes, but dont resort to herroic measures to fix indices because
                'there is no changes in the record.

                mycr = New CRecord_Complex(Me, Me, Nothing, Nothing, Nothing, zstDeletions, Nothing, sir, New CSelectionRecord_None)

                ' Applied first, so the record stack receives an action already in effect.
                mycr.DoAction(central.ERecActions.UpdateAndSelect)
                m_RecordCenter.AddAction(mycr)

            End If

        End If

    End Sub

    ''' <summary>
    ''' Nothing back means no record was pushed, though in the caret case m_fdAtomic may still have
    ''' changed.
    ''' </summary>
    Function AlterSelectionPropertiesWithRecord(ByVal zProperties As Collection(Of IXTETO.Myrtf_NoteTree.CPropertyValue)) As CRecord_Complex
        'Changes the property set of all selected characters and notes in place.
        'MULTI Only for now(not sole unless implicit forced multi previously occurred).

        Dim crc As CRecord_Complex = CreaterSelectionPropertiesAlterationRecord(zProperties)

        If crc IsNot Nothing Then

            ' Redo performs the change the first time; AddAction then makes it undoable. Reversing
            ' the order would store an action that had not yet taken effect.
            crc.Redo(central.ERecActions.UpdateAndSelect)
            m_RecordCenter.AddAction(crc)

        End If

        Return crc

    End Function

    Function DeleteSelectionWithRecord() As CRecord_Complex

        ' Called with no arguments, so the returned note key and Ce index are discarded here.
        Dim crc As CRecord_Complex = MakeDeletionRecordWithCurrentSelection()

        If crc IsNot Nothing Then

            ' Same order as for property changes: apply first, then push onto the record stack.
            crc.Redo(central.ERecActions.UpdateAndSelect)
            m_RecordCenter.AddAction(crc)

        End If

        Return crc

    End Function

#End Region
#Region "Caret"

    ''' <summary>
    ''' Wraps the node and offset into a CAt and passes it to the other overload.
    ''' </summary>
    Sub EnsureCaretAt(ByVal nodeCaretAt As CNode, ByVal exactAt As Integer)
        EnsureCaretAt(New CAt(nodeCaretAt, exactAt))
    End Sub

    Sub EnsureCaretAt(ByVal natCaret As CAt)
        ' The node itself positions the caret at the given offset.
        natCaret.m_nodeAt.EnsureCaret(natCaret.m_beAt)
    End Sub

    ReadOnly Property p_IsActive() As Boolean
        Get
            ' The caret blinks only while this control's form is the application's active form
            ' (see ApplyCaret).
            Return Form.ActiveForm Is FindForm()
        End Get
    End Property

    Sub InvalidateSelectionAndCaret()
        InvalidateCaret()
        If Not m_Selection Is Nothing Then
            ' The selection repaints its own area through this control.
            m_Selection.Invallidate(Me)
        End If
    End Sub

    Sub InvalidateCaret()
        If Not m_caret Is Nothing Then
            Invalidate(m_caret.m_scsRect)
        End If
    End Sub

    Sub ClearCaret(ByVal owner As Object)
        ' Passing Nothing clears any caret; otherwise only the caret's owner can clear it. The old
        ' area is invalidated first so its pixels repaint.
        If Not m_caret Is Nothing AndAlso (m_caret.m_owner Is owner Or owner Is Nothing) Then
            InvalidateCaret()
            m_caret = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Lets the caret position object recompute its rectangle; it does nothing when m_natCaret is
    ''' Nothing.
    ''' </summary>
    Sub EnsureCaret()
        If Not m_natCaret Is Nothing Then
            m_natCaret.EnsureCaretRectangle()
        End If
    End Sub

    Sub EnsureCaret(ByVal scsRect As Rectangle, ByVal owner As Object)
        ' The old rectangle is invalidated before it is replaced, so a moved caret leaves no mark
        ' at its old place.
        InvalidateCaret()
        If m_caret Is Nothing Then
            m_caret = New CCaret(scsRect, owner)
        ElseIf Not m_caret.m_owner Is owner Then
            m_caret = New CCaret(scsRect, owner)
        Else
            m_caret.m_scsRect = scsRect
        End If
        ' Restarting the clock on every call makes the caret visible at once after each move,
        ' because phase 0 is a visible phase.
        m_caret.m_started = Now
        InvalidateCaret()
    End Sub

    Sub ApplyCaret(ByVal g As Graphics)
        If Not m_caret Is Nothing And m_bVaretVisible Then
            Dim iPhase As Integer
            Dim iRemainder As Integer = 0
            ' A tick is 100 ns, so 6,000,000 ticks is 0.6 s, and CInt rounds to the nearest value.
            ' For example, 1.0 s elapsed is 10,000,000 / 6,000,000 ≈ 1.67, which gives phase 2, an
            ' even phase, so the caret is drawn.
            iPhase = CInt(Now.Subtract(m_caret.m_started).Ticks / 6000000)
            ' Even phases draw the caret and odd phases skip it, which makes the blink.
            Math.DivRem(iPhase, 2, iRemainder)
            If iRemainder = 0 And p_IsActive Then
                ' DestinationInvert ignores the screen source and inverts the pixels already
                ' painted in the rectangle, so the caret shows on any background and vanishes on
                ' the next repaint.
                ' Mono's X11 Graphics has no screen copy, so there the caret is drawn in the text colour.
                Try
                    g.CopyFromScreen(m_caret.m_scsRect.Location, m_caret.m_scsRect.Location, m_caret.m_scsRect.Size, CopyPixelOperation.DestinationInvert)
                Catch ex As NotImplementedException
                    g.FillRectangle(m_brushFore_UnSelected, m_caret.m_scsRect)
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Update forces the invalidated caret area to repaint at once, so ApplyCaret recomputes the
    ''' blink phase on each tick.
    ''' </summary>
    Sub ProcessTheCaretTick()
        If Not m_caret Is Nothing Then
            InvalidateCaret()
            Update()
        End If
    End Sub

#End Region
#Region "Binding"

    ReadOnly Property m_nodeFocussed() As CNode
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Order: drop the notebook, empty the undo stack, then reset all view state.
    ''' </summary>
    Sub ClearEveryThing()
        m_NoteSource = Nothing
        m_RecordCenter.Clear()
        ClearEveryThingExeptTheNotebookAndRecordstack()
    End Sub

    ''' <summary>
    ''' Resets the view to an unbound state with a new, empty rack of nodes, while keeping
    ''' m_NoteSource and the record stack.
    ''' </summary>
    Sub ClearEveryThingExeptTheNotebookAndRecordstack()
        ClearSelectionAndCaret()
        m_dAtPermanentX = 0
        m_epSweepContentDownAt = Nothing
        m_hitresultSweepStart = Nothing
        p_iScale = 0
        m_nodeDownOn = Nothing
        m_ptDataOffset = New Point()
        m_pointMouseLastDownAt = New Point()
        m_rackofnotesBoundTo = Nothing
        m_sizeData = New Size()
        m_SweepMode = ESweepMode.None
        ' A new rack is built for Me, so no nodes from the previous binding survive.
        m_zNodes = New CRackOfNodes(Me)
        m_znsbOriginal = New Collection(Of CNodeSelectiongBit)
        ClearPrimes()
    End Sub

    ''' <summary>
    ''' The first overload clears everything and sets the notebook. The second overload clears again
    ''' but keeps the notebook, so m_NoteSource survives the second clear.
    ''' </summary>
    Sub BindTo(ByVal rn As IXTETO.Myrtf_NoteTree.CRackOfNotes, ByVal NoteSource As IXTETO.Myrtf_NoteTree.CNoteBook)
        ClearEveryThing()
        m_NoteSource = NoteSource
        BindTo(rn, "")
    End Sub

    ''' <summary>
    ''' An empty skeySoleBinding is what the notebook overload passes. EnsureCache reformats the
    ''' nodes from the new rack before the command enablings are reviewed.
    ''' </summary>
    Sub BindTo(ByVal rn As IXTETO.Myrtf_NoteTree.CRackOfNotes, ByVal skeySoleBinding As String)
        ClearEveryThingExeptTheNotebookAndRecordstack()
        m_rackofnotesBoundTo = rn
        m_skeyFocussedNode = skeySoleBinding
        EnsureCache()
        ReviewCmdEnablings()
    End Sub

    Sub EnsureCache()
        Reformat()
    End Sub

    ReadOnly Property p_pointDataTL() As Point
        Get
            Return m_ptDataOffset
        End Get
    End Property

    ''' <summary>
    ''' Example: with Location (10,20) and m_ptDataOffset (5,30), the rectangle moves to (5,-10).
    ''' </summary>
    ReadOnly Property p_dClient() As Rectangle
        Get
            Dim rcClient As Rectangle = New Rectangle(Location, Size)
            rcClient.Offset(-m_ptDataOffset.X, -m_ptDataOffset.Y)
            Return rcClient
        End Get
    End Property

#End Region
#Region "Drawing Tools"

    ''' <summary>
    ''' Each property maps the three selection states to the matching brush or pen; any other state
    ''' gives Nothing.
    ''' </summary>
    Default ReadOnly Property p_brushFore(ByVal SelectionState As ESelectedState) As Brush
        Get
            Select Case SelectionState
                Case ESelectedState.None
                    Return m_brushFore_UnSelected
                Case ESelectedState.Selected
                    Return m_brushFore_Selected
                Case ESelectedState.SelectedOff
                    Return m_brushFore_SelectedOff
                Case Else
                    Return Nothing
            End Select
        End Get
    End Property

    ReadOnly Property p_brushLabel(ByVal SelectionState As ESelectedState) As Brush
        Get
            Select Case SelectionState
                Case ESelectedState.None
                    Return m_brushLabel_UnSelected
                Case ESelectedState.Selected
                    Return m_brushLabel_Selected
                Case ESelectedState.SelectedOff
                    Return m_brushLabel_SelectedOff
                Case Else
                    Return Nothing
            End Select
        End Get
    End Property

    ReadOnly Property p_brushBack(ByVal SelectionState As ESelectedState) As Brush
        Get
            Select Case SelectionState
                Case ESelectedState.None
                    Return m_brushBack_UnSelected
                Case ESelectedState.Selected
                    Return m_brushBack_Selected
                Case ESelectedState.SelectedOff
                    Return m_brushBack_SelectedOff
                Case Else
                    Return Nothing
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Only the unselected state has a separate dark pen; the selected states share
    ''' m_penFore_Selected and m_penFore_SelectedOff with p_penFore.
    ''' </summary>
    ReadOnly Property p_penDarkFore(ByVal SelectionState As ESelectedState) As Pen
        Get
            Select Case SelectionState
                Case ESelectedState.None
                    Return m_penDarkFore_UnSelected
                Case ESelectedState.Selected
                    Return m_penFore_Selected
                Case ESelectedState.SelectedOff
                    Return m_penFore_SelectedOff
                Case Else
                    Return Nothing
            End Select
        End Get
    End Property

    ''' <summary>
    ''' OccupiedList matters only in the unselected state.
    ''' </summary>
    ReadOnly Property p_penFore(ByVal SelectionState As ESelectedState, ByVal OccupiedList As IXTETO.modRtf.EOccupiedList) As Pen
        Get
            Select Case SelectionState
                Case ESelectedState.None
                    If OccupiedList = IXTETO.modRtf.EOccupiedList.Yes Then
                        Return m_penFore_UnSelectedOccupied
                    End If
                    Return m_penFore_UnSelected
                Case ESelectedState.Selected
                    Return m_penFore_Selected
                Case ESelectedState.SelectedOff
                    Return m_penFore_SelectedOff
                Case Else
                    Return Nothing
            End Select
        End Get
    End Property

    ''' <summary>
    ''' The argument is not read; the one shared pen gets its dash style set again on every get.
    ''' </summary>
    ReadOnly Property p_penDashed(ByVal SelectionState As ESelectionState) As Pen
        Get
            m_penDashed.DashStyle = System.Drawing.Drawing2D.DashStyle.Dash
            Return m_penDashed
        End Get
    End Property

    ''' <summary>
    ''' The container's relative scale is reported as the view's own scale.
    ''' </summary>
    ReadOnly Property p_iNetRelScale() As Integer Implements INodelistContainer.p_iNetRelScale
        Get
            Return p_iScale
        End Get
    End Property

#End Region
#Region "Events and Lookups"

    Sub Event_NodeAltClicked(ByVal nodeHit As CNode, ByVal pointAt As Point)
        ' Passes the node and the click point on to event subscribers.
        RaiseEvent Event_NodeAltClick(Me, New CEventArgs_Node(nodeHit, pointAt))
    End Sub

    ReadOnly Property p_cEditAtX() As Integer
        Get
            Return -1
        End Get
    End Property

    Function FindNodeFromKey(ByVal sKey As String) As CNode
        ' The lookup is delegated to the node rack.
        Return Nodes.FindNodeFromKey(sKey)
    End Function

    ReadOnly Property p_dLeftGutter() As Integer
        Get
            Return 0
        End Get
    End Property

#End Region
#Region "NO RECORD EditAction INITIATION"

    ''' <summary>
    ''' Runs only outside the solo-node state. It inserts a new note with the indicated note's
    ''' properties at that note's index, which puts it directly before that note in the parent rack.
    ''' The note is changed directly, so the record is added without Redo.
    ''' </summary>
    Sub InsertReturnAtSoloSelectedNodeWithRecord()

        If Not GetSelectionSoloCharacterization() = ESoloBindingState.Nodes_SoloNode Then

            Dim nTargetTmp As CNode = GetSoloIndicatedNode()

            If Not nTargetTmp Is Nothing Then

                'Target note prior to split
                Dim nbOrigin As IXTETO.Myrtf_NoteTree.CRackOfNotes = Nothing

                Dim skeyNOtesParent As String = "", indexNoteInParent As Integer = 0
                Dim rnParent As CRackOfNodes
                Dim snr As CSelectionRecord_Nodes

                nbOrigin = nTargetTmp.m_noteBoundTo.p_notesParent
                rnParent = nTargetTmp.p_nodesParent
                indexNoteInParent = nTargetTmp.m_noteBoundTo.p_index

                ' The new note takes the old index and the original moves down one place, so the
                ' selection after the insert points at node index + 1. Example: node 3 gives a new
                ' note at 3 and the original at 4.
                snr = New CSelectionRecord_Nodes(skeyNOtesParent, nTargetTmp.p_index + 1)
                Dim sir As ISelectionRecord = MakeSelRecFromCurrentSelection(EIndexType.Block)

                If Not nbOrigin Is Nothing Then

                    Dim hv As IXTETO.Myrtf_NoteTree.CNote = New IXTETO.Myrtf_NoteTree.CNote(m_NoteSource)
                    hv.SetProperties(nTargetTmp.m_noteBoundTo.p_prop)
                    ' Nothing is passed for the font, so the new note gets its minimum content
                    ' with no font taken from the caret.
                    hv.EnsureMinimumContent(Nothing)

                    nbOrigin.Insert(hv, indexNoteInParent)

                    Dim zOfCreations As Collection(Of CDeletion) = New Collection(Of CDeletion)
                    zOfCreations.Add(New CDeletion(hv, EDeletionType.Create))
                    ' The parent node is reformatted before snr.Apply so that the node at the new
                    ' index exists when the selection is applied.
                    ReformatOneNodeAndPropagateResizeWithInvalidation(rnParent.p_nodeParent, EAllwaysPropogate.No)
                    snr.Apply(Me)

                    Dim URNotes As CRecord_Complex = New CRecord_Complex(Me, Me, skeyNOtesParent,
                                                                       Nothing,
                                                                       Nothing,
                                                                       zOfCreations,
                                                                       Nothing,
                                                                       sir,
                                                                       snr)
                    ' Added without Redo because the insertion above has already been done.
                    m_RecordCenter.AddAction(URNotes)

                End If

            End If

            Exit Sub

        End If


    End Sub


    ''' <summary>
    ''' Runs only outside the pseudo-insertion state. InsertReturnAtCaret splits the note, reformats
    ''' and moves the caret itself, so the record is only pushed here.
    ''' </summary>
    Sub InsertReturnAtCaretWithRecord()

        If Not GetSelectionSoloCharacterization() = ESoloBindingState.PseudoInsertionAtSoloNode Then

            Dim URC As CRecord_Complex = InsertReturnAtCaret()

            If Not URC Is Nothing Then
                m_RecordCenter.AddAction(URC)
            End If

            Exit Sub

        End If

    End Sub

    ''' <summary>
    ''' A typed character goes into the text at the caret. Over a selection, beside a block that
    ''' is not text, or after a font change at the bare caret (m_fdAtomic), it goes in as new text.
    ''' </summary>
    Sub InsertCharAtSelectionWithRecord(ByVal charInsert As Char)
        Dim fd As IXTETO.modRtf.CFontDesc = Nothing
        Dim InsertionPermission As IXTETO.Myrtf_NoteTree.EInsertionPermission = IXTETO.Myrtf_NoteTree.EInsertionPermission.None
        ' The insertion point is analysed only when there is no selection, no pending m_fdAtomic
        ' and a caret. In every other case InsertionPermission stays None, and the character goes
        ' in as new text content.
        If m_Selection Is Nothing And m_fdAtomic Is Nothing And Not p_nodeCaretAt Is Nothing Then
            AnalysieInsertionPoint(p_nodeCaretAt.m_noteBoundTo, p_ceCaretOffset, fd, InsertionPermission)
        End If
        If InsertionPermission = IXTETO.Myrtf_NoteTree.EInsertionPermission.GoAhead Then
            ' The fast path records the character by caret node key and Ce offset, applies it with
            ' Redo, then adds it to the record stack.
            Dim URC As New CRecord_InsertChar(Me, Me, p_nodeCaretAt.p_sKey, p_ceCaretOffset, charInsert)
            URC.Redo(central.ERecActions.UpdateAndSelect)
            m_RecordCenter.AddAction(URC)
        Else
            Dim ct As New IXTETO.Myrtf_NoteTree.CContent_Text(charInsert.ToString)
            ' A pending font from a caret-only property change gives the new character its
            ' formatting.
            If Not m_fdAtomic Is Nothing Then ct.p_FontDesc = m_fdAtomic
            InsertContentAtSelectionWithRecord(ct)
        End If
    End Sub


#End Region

End Class
End Namespace
