' Implements the editing commands of the tree view: tabbing and indenting sibling notes, moving
' the caret, and merging or deleting content. Structural edits gather note groups from the
' selection or caret, and refuse to act when GetSelectionSoloCharacterization reports a solo node
' or an insertion at one. They then describe the change inside a CRecord_Complex with before and
' after selection records, apply it with Redo(UpdateAndSelect), and add it to m_RecordCenter.
' Single-character deletion instead changes the note directly and records the change afterwards.
' Caret moves either shift within the caret node or step to a neighbouring node, and finish in
' SetCharacterEntryLocationFromNodeAndBe.
Option Explicit On
Option Strict Off

Imports System.Collections.ObjectModel
Imports IXTETO.Myrtf_NoteTree

Imports VB = Microsoft.VisualBasic

Namespace MyRtf_NodeView

Partial Class CTree

#Region "Moving"
#Region "Sibling Moveing"
#Region "__Tab / Shift+Tab sibling __Notes / __Blocks ____"

    Sub UbTabSelectedSiblingNotesWithRecord()

        Dim zNoteGroups As Collection(Of IXTETO.myrtf_noteTree.CNoteGroup) = CreateSiblingNoteGroupsFromCurrentSelection()
        If zNoteGroups IsNot Nothing AndAlso zNoteGroups.Count > 0 Then

        End If

    End Sub

    ''' <summary>
    ''' Returns PseudoInsertionAtSoloNode when the rack holding the node is solo-bound. It returns
    ''' None for a Nothing node or for any other rack.
    ''' </summary>
    Public Function GetPseudoInsertionSoloCharacterization(ndPI As CNode) As ESoloBindingState

        Dim eSbs As ESoloBindingState = ESoloBindingState.None
        If ndPI IsNot Nothing AndAlso ndPI.p_nodesParent.p_bSoloBinding Then
            eSbs = ESoloBindingState.PseudoInsertionAtSoloNode
        End If
        Return eSbs

    End Function

    ''' <summary>
    ''' Classifies the current selection for the solo-binding rules. Content selections use the node
    ''' at the top endpoint, and insertions use the caret node. Node selections report
    ''' Nodes_SoloNode when their parent rack is solo-bound, or Nodes_SoloSubList when the node
    ''' owning that rack sits in a solo-bound rack. Tab and indent refuse Nodes_SoloNode and
    ''' PseudoInsertionAtSoloNode; backspace at offset zero refuses only the latter.
    ''' </summary>
    Public Function GetSelectionSoloCharacterization() As ESoloBindingState

        Dim eSbs As ESoloBindingState = ESoloBindingState.None
        ' compute what type of seletion we haven:
        Select Case GetSelectionType()
            Case ESelType.Content
                Dim ndPI As CNode = m_Selection.m_epTop.GetNodeAt(Me)
                eSbs = GetPseudoInsertionSoloCharacterization(ndPI)

            Case ESelType.Insertion
                If m_natCaret.m_nodeAt IsNot Nothing Then
                    If m_natCaret IsNot Nothing Then eSbs = GetPseudoInsertionSoloCharacterization(m_natCaret.m_nodeAt)
                End If

            Case ESelType.Nodes
                If m_Selection.m_rnSelectParent.p_bSoloBinding Then
                    ' we have selected a solo node:
                    eSbs = ESoloBindingState.Nodes_SoloNode
                Else
                    ' we might have selected a solo subnode
                    Dim nodeParent As CNode = m_Selection.m_rnSelectParent.p_nodeParent
                    If nodeParent IsNot Nothing AndAlso nodeParent.p_nodesParent.p_bSoloBinding Then
                        ' we HAVE selected a solo sub node:
                        eSbs = ESoloBindingState.Nodes_SoloSubList
                    End If
                End If
        End Select

        Return eSbs

    End Function


    ''' <summary>
    ''' Builds the note groups for a move. A selection supplies its own groups. A bare caret yields
    ''' one group whose m_znOn holds the caret's note and whose m_znAfter holds every later sibling.
    ''' With neither, the result is an empty collection; callers still test for Nothing because the
    ''' selection's result replaces the empty one.
    ''' </summary>
    Public Function CreateSiblingNoteGroupsFromCurrentSelection() As Collection(Of IXTETO.myrtf_noteTree.CNoteGroup)

        Dim zNoteGroups As New Collection(Of IXTETO.myrtf_noteTree.CNoteGroup)()
        If m_Selection IsNot Nothing Then
            zNoteGroups = m_Selection.GetSiblingNoteGroups(Me)

            ' If we have a mere insertion point
        ElseIf p_nodeCaretAt IsNot Nothing Then
            Dim zNoteGroup As New CNoteGroup()
            ' Just get the note of the caret...
            ' ... and then the set of notes after it at that same level
            Dim noteCaret As CNote = p_nodeCaretAt.m_noteBoundTo
            zNoteGroup.m_znOn.Add(noteCaret)
            ' Example: a caret note at index 2 of five siblings adds the notes at indexes 3 and 4.
            For [iN] As Int32 = noteCaret.p_index + 1 To noteCaret.p_notesParent.Count - 1
                zNoteGroup.m_znAfter.Add(noteCaret.p_notesParent.Note([iN]))
            Next
            zNoteGroups.Add(zNoteGroup)
        End If
        Return zNoteGroups

    End Function


    Public Sub TabSelectedSiblingNotesWithRecord()

        Dim zNoteGroups As Collection(Of IXTETO.myrtf_noteTree.CNoteGroup) = CreateSiblingNoteGroupsFromCurrentSelection()
        If zNoteGroups IsNot Nothing AndAlso zNoteGroups.Count > 0 Then
            TabSiblingNoteGroupsWithRecord(zNoteGroups)
        End If

    End Sub

    ''' <summary>
    ''' Shifts the indent and hang of every note in each group's m_znOn by the given deltas, as one
    ''' undoable step. Each change is a CReProp holding the note key and the full new property set.
    ''' A note whose validated properties end up unchanged adds no entry.
    ''' </summary>
    Public Sub IndentSiblingNoteGroupsWithRecord(zNoteGroups As Collection(Of IXTETO.myrtf_noteTree.CNoteGroup), iDeltaIndent As Int32, iDeltaHang As Int32)

        ' compute what type of seletion we haven:
        Dim eSbs As ESoloBindingState = GetSelectionSoloCharacterization()
        ' Not binds tighter than And, so the test reads: not a solo node, not an insertion at one,
        ' and at least one group.
        If Not eSbs = ESoloBindingState.Nodes_SoloNode And Not eSbs = ESoloBindingState.PseudoInsertionAtSoloNode AndAlso zNoteGroups.Count > 0 Then

            Dim ngIndented As CNoteGroup = zNoteGroups.Item(0)
            Dim noteOldIndented As CNote = ngIndented.m_znOn.Item(0)
            Dim skeyIndentedEntry As String = ""
            Dim zReProps As New Collection(Of CReProp)()
            Dim note As CNote = Nothing
            Dim noteComparedTo As CNote = Nothing

            ' We're in business indent away:
            Dim [iN] As Int32 = 0
            For Each notegrp As CNoteGroup In zNoteGroups

                note = notegrp.m_znOn.Item(0)
                noteComparedTo = note.p_notePrevious

                [iN] = 0
                For Each noteOn As CNote In notegrp.m_znOn

                    ' capture the POST state for indentation:
                    Dim notePropIndent As New CNoteProp(noteOn.m_prop)
                    ' CHANGE THE PROP STATE IF NEEDS BE:
                    notePropIndent.m_iIndent += iDeltaIndent
                    notePropIndent.m_iHang += iDeltaHang
                    ' EnsureValid may adjust the shifted values, so the comparison that follows is
                    ' made on the validated result.
                    notePropIndent.EnsureValid()
                    If Not notePropIndent.IsSameAs(noteOn.p_prop) Then
                        ' PLAY IT FOR THE RECORD
                        zReProps.Add(New CReProp(noteOn.p_sKey, notePropIndent))
                    End If

                    [iN] += 1
                Next
            Next

            ' Both selection records are taken from the same current selection, before Redo runs.
            Dim zSelrecPre As ISelectionRecord = MakeSelRecFromCurrentSelection(EIndexType.[Block])
            Dim zSelrecPost As ISelectionRecord = MakeSelRecFromCurrentSelection(EIndexType.[Block])

            If zSelrecPost Is Nothing Then zSelrecPost = New CSelectionRecord_None()
            Dim zRecAction As New CRecord_Complex(Me, Me, zReProps, zSelrecPre, zSelrecPost)

            ' Redo applies the change and updates the view and selection. Only after that is the
            ' record handed to m_RecordCenter for undo.
            zRecAction.Redo(IXTETO.central.ERecActions.[UpdateAndSelect])
            m_RecordCenter.AddAction(zRecAction)

        End If


    End Sub


    ''' <summary>
    ''' Makes every note of each group a child of the note just before that group's first note, as
    ''' one undoable step. Each note becomes a CMover whose index is its position in its group. For
    ''' example, a group B, C preceded by A moves B to index 0 and C to index 1 under A, keeping
    ''' their order.
    ''' </summary>
    Public Sub TabSiblingNoteGroupsWithRecord(zNoteGroups As Collection(Of IXTETO.myrtf_noteTree.CNoteGroup))

        ' compute what type of seletion we haven:
        Dim eSbs As ESoloBindingState = GetSelectionSoloCharacterization()
        If Not eSbs = ESoloBindingState.Nodes_SoloNode And Not eSbs = ESoloBindingState.PseudoInsertionAtSoloNode AndAlso zNoteGroups.Count > 0 Then
            Dim ngTab As IXTETO.myrtf_noteTree.CNoteGroup = zNoteGroups.Item(0)
            Dim noteOldTab As IXTETO.myrtf_noteTree.CNote = ngTab.m_znOn.Item(0)
            ' Only the first group's previous sibling is checked. Without one there is nothing to
            ' tab under, and the method returns before changing anything.
            Dim noteAboveNewChild As IXTETO.myrtf_noteTree.CNote = noteOldTab.p_notePrevious
            If noteAboveNewChild Is Nothing Then
                ' There is no note above to become the new parent
                Return
            End If

            RegVerLib.Questionaire.modQuestionaire.g_FeatureFlags = RegVerLib.Questionaire.modQuestionaire.g_FeatureFlags Or RegVerLib.Questionaire.FWaspPadFeatureFlags._3WayNoteMergingImprovement

            Dim skeyIndentedEntry As String = ""
            Dim zMover As New Collection(Of CMover)()
            Dim noteNewLastChild As IXTETO.myrtf_noteTree.CNote = Nothing
            Dim noteAboveNewLastChild As IXTETO.myrtf_noteTree.CNote = Nothing
            ' We're in business indent away:
            Dim [iN] As Int32 = 0
            For Each notegrp As CNoteGroup In zNoteGroups
                noteNewLastChild = notegrp.m_znOn.Item(0)
                noteAboveNewLastChild = noteNewLastChild.p_notePrevious
                [iN] = 0
                For Each noteOn As IXTETO.myrtf_noteTree.CNote In notegrp.m_znOn
                    Call zMover.Add(New CMover(noteOn, noteAboveNewLastChild, [iN], CMover.EDelayFromIndex.Yes))
                    [iN] += 1
                Next
            Next

            Dim zSelrecPre As ISelectionRecord = MakeSelRecFromCurrentSelection(EIndexType.[Block])
            ' For a node selection, the post-selection is a node selection in the rack returned by
            ' p_nodesParent of the node bound to the new parent note. It spans positions 0 to the
            ' first group's count minus one, so three notes give bit (0, 2). For a caret, it keeps
            ' the same note key and the caret's content offset from BeToCe.
            Dim zSelrecPost As ISelectionRecord = Nothing

            ' Just select what was selected indirectly
            If Me.m_Selection IsNot Nothing Then

                Dim nodeKeep As CNode = Me.FindNodeFromKey(noteAboveNewChild.p_sKey)
                Dim __parent As CRackOfNodes = nodeKeep.p_nodesParent
                Dim zGrp As New Collection(Of CNodeSelectiongBit)()
                zGrp.Add(New CNodeSelectiongBit(0, ngTab.m_znOn.Count - 1))
                zSelrecPost = New CSelectionRecord_Nodes(__parent, zGrp)
            ElseIf Me.p_nodeCaretAt IsNot Nothing Then
                ' For the caret at case
                zSelrecPost = New CSelectionRecord_ExactAt(p_nodeCaretAt.p_sKey, p_nodeCaretAt.BeToCe(p_beCaretOffset))
            End If
            ' When there is neither a selection nor a caret, an explicit CSelectionRecord_None is
            ' used instead of Nothing.
            If zSelrecPost Is Nothing Then zSelrecPost = New CSelectionRecord_None()
            Dim zRecAction As New CRecord_Complex(
                Me, Me, skeyIndentedEntry,
                Nothing,
                zMover, Nothing,
                Nothing, zSelrecPre, zSelrecPost
            )
            zRecAction.Redo(IXTETO.central.ERecActions.[UpdateAndSelect])
            m_RecordCenter.AddAction(zRecAction)
        End If

    End Sub

#End Region
#End Region
#Region "Content Movement (Moving within shared content space)"

    ''' <summary>
    ''' Moves left within the node using GetBeLeftOf. A negative result means the caret is at the
    ''' node's start, so it moves to the last face offset of the node above, or stays put if there
    ''' is none. ESetPermanentX.Yes resets the remembered column used by later vertical moves.
    ''' </summary>
    Sub MoveCaretLeft()

        If p_nodeCaretAt IsNot Nothing Then
            Dim beLeftof As Int32 = p_nodeCaretAt.GetBeLeftOf(p_beCaretOffset)
            If beLeftof >= 0 Then
                SetCharacterEntryLocationFromNodeAndBe(p_nodeCaretAt, beLeftof, ESetPermanentX.Yes)
            Else
                Dim nodeUp As CNode = p_nodeCaretAt.p_nodeAbove
                If nodeUp IsNot Nothing Then
                    SetCharacterEntryLocationFromNodeAndBe(nodeUp, nodeUp.p_beFaceLast, ESetPermanentX.Yes)
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Moves up while keeping the remembered column m_dAtPermanentX. GetCaretUp tries within the
    ''' node first. A negative result moves to the node above, asking for line index -1 at that
    ''' column made node-relative by subtracting p_dFaceLeft: a column of 300 with a face left of 40
    ''' gives 260. ESetPermanentX.No keeps the column, so repeated Up and Down presses stay aligned.
    ''' </summary>
    Sub MoveCaretUp()

        If p_nodeCaretAt IsNot Nothing Then
            Dim beAbove As Int32 = p_nodeCaretAt.GetCaretUp(p_beCaretOffset, m_dAtPermanentX)
            Dim nodeNewCaretAt As CNode

            If beAbove >= 0 Then
                nodeNewCaretAt = p_nodeCaretAt
            Else
                nodeNewCaretAt = p_nodeCaretAt.p_nodeAbove
                If nodeNewCaretAt IsNot Nothing Then beAbove = nodeNewCaretAt.GetBeFromLineAndScOffset(-1, m_dAtPermanentX - nodeNewCaretAt.p_dFaceLeft)

            End If

            ' The caret moves only when both a node and a non-negative offset were found.
            ' Otherwise it stays put, for example on the top node, which has no node above.
            If Not nodeNewCaretAt Is Nothing And beAbove >= 0 Then
                SetCharacterEntryLocationFromNodeAndBe(nodeNewCaretAt, beAbove, ESetPermanentX.No)
            End If

        End If

    End Sub

    ''' <summary>
    ''' A negative result from GetEbEndOfLine means no move. Otherwise the caret goes to the end of
    ''' its current line and the remembered column is reset.
    ''' </summary>
    Sub MoveCaretToEndOfLine()

        If p_nodeCaretAt IsNot Nothing Then
            Dim beFaceEndOfLine As Int32 = p_nodeCaretAt.GetEbEndOfLine(p_beCaretOffset)
            If beFaceEndOfLine >= 0 Then
                SetCharacterEntryLocationFromNodeAndBe(p_nodeCaretAt, beFaceEndOfLine, ESetPermanentX.Yes)
            End If
        End If

    End Sub


    ''' <summary>
    ''' Mirrors MoveCaretToEndOfLine, using GetEbStartOfLine.
    ''' </summary>
    Sub MoveCaretToStartOfLine()

        If p_nodeCaretAt IsNot Nothing Then
            Dim beFaceStartOfLine As Int32 = p_nodeCaretAt.GetEbStartOfLine(p_beCaretOffset)
            If beFaceStartOfLine >= 0 Then
                SetCharacterEntryLocationFromNodeAndBe(p_nodeCaretAt, beFaceStartOfLine, ESetPermanentX.Yes)
            End If
        End If

    End Sub


    Sub MoveCaretDown()

        If p_nodeCaretAt IsNot Nothing Then
            Dim beBelow As Int32 = p_nodeCaretAt.GetCaretDown(p_beCaretOffset, m_dAtPermanentX)
            Dim nodeNewCaretAt As CNode
            If beBelow >= 0 Then

                nodeNewCaretAt = p_nodeCaretAt
            Else

                nodeNewCaretAt = p_nodeCaretAt.p_nodeBelow
                If nodeNewCaretAt IsNot Nothing Then beBelow = nodeNewCaretAt.GetBeFromLineAndScOffset(0, m_dAtPermanentX - nodeNewCaretAt.p_dFaceLeft)
            End If

            If Not nodeNewCaretAt Is Nothing And beBelow >= 0 Then

                SetCharacterEntryLocationFromNodeAndBe(nodeNewCaretAt, beBelow, ESetPermanentX.No)
            End If
        End If

    End Sub

    ''' <summary>
    ''' At the node's last offset, GetBeRightOf returns a negative value and the caret moves to
    ''' offset 0 of the node below. On the bottom node it stays put.
    ''' </summary>
    Sub MoveCaretRight()

        If p_nodeCaretAt IsNot Nothing Then
            Dim beRightof As Int32 = p_nodeCaretAt.GetBeRightOf(p_beCaretOffset)
            If beRightof >= 0 Then
                SetCharacterEntryLocationFromNodeAndBe(p_nodeCaretAt, beRightof, ESetPermanentX.Yes)
            Else
                Dim nodeDown As CNode = p_nodeCaretAt.p_nodeBelow
                If nodeDown IsNot Nothing Then
                    SetCharacterEntryLocationFromNodeAndBe(nodeDown, 0, ESetPermanentX.Yes)
                End If
            End If

        End If

    End Sub


#End Region
#End Region

#Region "Notes Utilities"

    ''' <summary>
    ''' Returns the note source's p_sMultiFile, or Nothing when no note source is attached.
    ''' </summary>
    ReadOnly Property p_sBoundFile As String
        Get
            If m_NoteSource IsNot Nothing Then
                Return m_NoteSource.p_sMultiFile
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Recalculates one node and invalidates what needs to be redrawn
    ''' </summary>
    ''' <param name="nodeTarget"></param>
    ''' <remarks></remarks>
    Sub ReformatOneNodeAndPropagateResizeWithInvalidation(nodeTarget As CNode, Optional ByVal AllwaysPropogate As EAllwaysPropogate = EAllwaysPropogate.No)

        If nodeTarget IsNot Nothing Then
            Dim __sizeOld As Rectangle = nodeTarget.p_scdRectWholeNode
            nodeTarget.EnsureInterfacePrecalcs(New CRecacheInfo(nodeTarget, Me, Me.p_DisplayStyle), nodeTarget.p_scdTop)

            If __sizeOld <> nodeTarget.p_scdRectWholeNode Or AllwaysPropogate = EAllwaysPropogate.Yes Then
                ' Calling Invalidate suppose a redraw,
                ' Causes onPaint to be called, and then the screen to be redrawn
                Me.Invalidate()
            Else
                nodeTarget.InvalidateTotal()    ' no side effects tho
            End If
        Else
            ReformatOneNodeListAndPropagateResizeWithInvalidation(Me.Nodes)
        End If

    End Sub


    ''' <summary>
    ''' Based on the preclac pattern mechanism of cuuing to see it this is needed at all (precalc of sorts
    ''' </summary>
    ''' <param name="nodesTarget"></param>
    ''' <remarks></remarks>
    Sub ReformatOneNodeListAndPropagateResizeWithInvalidation(nodesTarget As CRackOfNodes)

        Dim __sizeOld As Rectangle = nodesTarget.p_dRect
        nodesTarget.EnsureInterfacePrecalcs(New CRecacheInfo(nodesTarget, Me, Me.p_DisplayStyle), nodesTarget.p_dTop)

        If __sizeOld <> nodesTarget.p_dRect Then
            Me.PostRootFormat()   ' was formatChange
            Me.Invalidate()    ' Redraw -> onPaint-> draw(everything)
        Else
            Me.Invalidate(nodesTarget.GetScsRect(m_ptDataOffset))
        End If

    End Sub

#Region "Deleting"

    ''' <summary>
    ''' Joins noteAt into the note above it as one undoable step. The above note gets the merged
    ''' content list, noteAt is deleted, and the caret lands at the above note's p_exactLen - 1,
    ''' read before Redo runs. Nothing happens when there is no note above.
    ''' </summary>
    Sub DeleteJoinWitnNoteAboveAndRecord(noteAt As IXTETO.myrtf_noteTree.CNote, selrecBefore As CSelectionRecord_ExactAt)

        Dim noteAbove As IXTETO.myrtf_noteTree.CNote = noteAt.p_noteAbove
        If noteAbove Is Nothing Then Return

        Dim zActionRecord As CRecord_Complex
        Dim skeyDeletedEntry As String = ""
        Dim znContentChange As New CContentChange()

        znContentChange.m_keyNoteTarget = noteAbove.p_sKey
        ' The old content is copied before Redo changes it, so undo can restore the exact previous
        ' state.
        znContentChange.m_zOldContent = noteAbove.CopyContent()
        znContentChange.m_zNewContent = MergeContentLists(noteAbove.m_zContentItems, noteAt.m_zContentItems, EEnsureAlleastOneBlock.Yes)

        Dim zeDelete As New Collection(Of CDeletion)()     ' note id to be deleted
        ' Delete the seconbd note (Merge left note with right note)
        zeDelete.Add(New CDeletion(noteAt, EDeletionType.Delete))

        Dim zMover As New Collection(Of CMover)
        Dim priorLenght As Integer = 0

        ' Creation record as a result for the action:

        Dim zSelAfter As New CSelectionRecord_ExactAt(noteAbove.p_sKey, noteAbove.p_exactLen - 1)


        zActionRecord = New CRecord_Complex(
            Me, Me, skeyDeletedEntry,
            znContentChange,
            zMover, Nothing,
            zeDelete, selrecBefore, zSelAfter
            )

        zActionRecord.Redo(IXTETO.central.ERecActions.[UpdateAndSelect])
        m_RecordCenter.AddAction(zActionRecord)

    End Sub


    ''' <summary>
    ''' Performs the same merge for two given notes, with the content lists merged in the order
    ''' note1st, note2nd and note2nd deleted; no movers are involved. The selection afterwards is
    ''' note1st at p_exactLen - 1, read before Redo, so a length of 11 gives offset 10.
    ''' </summary>
    Sub Merge2ndInto1stAndRecord(note1st As IXTETO.myrtf_noteTree.CNote, note2nd As IXTETO.myrtf_noteTree.CNote, selrecBefore As CSelectionRecord_ExactAt)

        Dim zActionRecord As CRecord_Complex
        Dim skeyDeletedEntry As String = ""
        Dim znContentChange As New CContentChange()

        znContentChange.m_keyNoteTarget = note1st.p_sKey
        znContentChange.m_zOldContent = note1st.CopyContent()
        znContentChange.m_zNewContent = MergeContentLists(note1st.m_zContentItems, note2nd.m_zContentItems, EEnsureAlleastOneBlock.Yes)

        Dim zeDelete As New Collection(Of CDeletion)()     ' note id to be deleted
        ' Delete the seconbd note (Merge left note with right note)
        zeDelete.Add(New CDeletion(note2nd, EDeletionType.Delete))

        ' Creation record as a result for the action:

        Dim zSelAfter As New CSelectionRecord_ExactAt(note1st.p_sKey, note1st.p_exactLen - 1)


        zActionRecord = New CRecord_Complex(
            Me, Me, skeyDeletedEntry,
            znContentChange,
            Nothing, Nothing,
            zeDelete, selrecBefore, zSelAfter
            )

        zActionRecord.Redo(IXTETO.central.ERecActions.[UpdateAndSelect])
        m_RecordCenter.AddAction(zActionRecord)

    End Sub

#Region "__ DeleteCharAtCurentCaretViaRecord() ____"

    ''' <summary>
    ''' Handles backspace. At caret offset 0 it merges the caret note into the previous node's note,
    ''' unless the caret is an insertion at a solo node; it does nothing when there is no previous
    ''' node. Anywhere else it deletes the content object before the caret, converting the caret
    ''' offset with BeToCe.
    ''' </summary>
    Sub DeleteCharBeforeCaretViaRecord()
        If p_nodeCaretAt IsNot Nothing Then
            If p_beCaretOffset = 0 Then
                ' Join two notes...
                ' If we are attempting the end solo note, do nothing
                Dim eSbs As ESoloBindingState = GetSelectionSoloCharacterization()
                If eSbs = ESoloBindingState.PseudoInsertionAtSoloNode Then
                    Return

                Else
                    Dim selrecBefore As New CSelectionRecord_ExactAt(p_nodeCaretAt.p_sKey, 0)

                    If p_nodeCaretAt.p_nodePrevious IsNot Nothing Then
                        Merge2ndInto1stAndRecord(p_nodeCaretAt.p_nodePrevious.m_noteBoundTo, p_nodeCaretAt.m_noteBoundTo, selrecBefore)
                    End If


                End If

            Else
                ' Really delete the character
                DeleteCharAtContentExactViaRecord(
                    p_nodeCaretAt.m_noteBoundTo,
                    p_nodeCaretAt.BeToCe(p_beCaretOffset),
                    EDelType.BckSpace
                )
            End If
        End If

    End Sub

    ''' <summary>
    ''' Returns Nothing unless the view is solo-bound; otherwise it returns the note whose key is
    ''' p_skeySoleReqiredNode.
    ''' </summary>
    Public Function GetSoloBoundRootNote() As IXTETO.myrtf_noteTree.CNote
        If Me.p_bIsSoloBound Then
            Return Me.m_NoteSource.FindNoteFromKey(Me.p_skeySoleReqiredNode)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Handles the Delete key. At the node's last face offset it merges the next node's note into
    ''' this one. Otherwise it deletes the next content object at or after the caret.
    ''' </summary>
    Sub DeleteCharAfterCaretViaRecord()

        Dim node As CNode = p_nodeCaretAt
        If node Is Nothing Then Return

        If p_beCaretOffset = node.p_beFaceLast Then
            ' Join two notes...
            Dim bResult As Boolean = True

            ' In a solo-bound view, the join is refused when the caret note is
            ' GetFurthestDescendant of the solo root note.
            If p_bIsSoloBound Then
                Dim note1st As IXTETO.myrtf_noteTree.CNote = p_nodeCaretAt.m_noteBoundTo
                Dim noteRoot_ As IXTETO.myrtf_noteTree.CNote = GetSoloBoundRootNote()
                If noteRoot_ IsNot Nothing Then
                    bResult = (note1st IsNot noteRoot_.GetFurthestDescendant)
                End If

            End If

            If bResult Then
                Dim note1st As IXTETO.myrtf_noteTree.CNote = node.m_noteBoundTo
                If note1st IsNot Nothing Then ' it Should be non anyWays...
                    Dim selrecCurrentCaret As New CSelectionRecord_ExactAt(note1st.p_sKey, note1st.p_exactLen - 1)
                    Dim nodeNext As CNode = node.p_nodeNext
                    If nodeNext IsNot Nothing Then
                        Merge2ndInto1stAndRecord(note1st, nodeNext.m_noteBoundTo, selrecCurrentCaret)
                    End If
                End If
            End If
        Else
            ' Really delete the character
            Dim noteClosest As IXTETO.myrtf_noteTree.CNote = node.m_noteBoundTo
            Dim ceAt As Int32 = p_beCaretOffset
            Dim ceBefore As Int32 = p_nodeCaretAt.BeToCe(ceAt)
            ' Skips forward over positions that hold no content object, stopping at p_exactLen -
            ' 2. For example, with a length of 10 and a start at 4, where 4 is empty and 5 holds
            ' an object, the deletion happens at 5; the search never passes 8.
            While (Not noteClosest.IsContentExactAtObject(ceBefore)) And (ceBefore < noteClosest.p_exactLen - 2)
                ceBefore += 1
            End While
            DeleteCharAtContentExactViaRecord(noteClosest, ceBefore, EDelType.Del)

        End If

    End Sub

    ''' <summary>
    ''' Deletes one content object of a note and records the change.
    ''' The caret position is passed as a BEFORE caret location.
    ''' </summary>
    ''' <param name="noteAt">The note where the character to delete should be</param>
    ''' <param name="ceBefore">original position (before deletion is done)</param>
    ''' <remarks></remarks>
    Sub DeleteCharAtContentExactViaRecord(noteAt As IXTETO.myrtf_noteTree.CNote, ceBefore As Int32, DelType As EDelType)

        ' The change is applied directly by DeleteObject between two content snapshots. The record
        ' built from those snapshots is therefore added to m_RecordCenter without calling Redo.
        Dim zContentBefore As Collection(Of IXTETO.myrtf_noteTree.IContent) = ModNotes.CopyContentList(noteAt.m_zContentItems)

        Dim ceAfter As Int32 = ceBefore
        ' Backspace deletes the nearest object before ceBefore, skipping empty positions: starting
        ' from 6, if 5 holds no object and 4 does, ceAfter is 4. Delete removes the object at
        ' ceBefore itself, so ceAfter equals ceBefore.
        If DelType = EDelType.BckSpace Then
            If ceAfter > 0 Then
                ceAfter -= 1
                While Not noteAt.IsContentExactAtObject(ceAfter) And ceAfter > 0
                    ceAfter -= 1
                End While
            Else
                ' Backspace expects ceBefore to be above zero. DeleteCharBeforeCaretViaRecord
                ' handles caret offset zero by merging instead.
                Debug.Assert(ceAfter > 0)
                modRtf.modDebuging.gStop()
            End If
        End If

        noteAt.DeleteObject(ceAfter)

        Dim zContentAfter As Collection(Of IXTETO.myrtf_noteTree.IContent) = ModNotes.CopyContentList(noteAt.m_zContentItems)
        Dim zChange As New CContentChange()
        zChange.m_zNewContent = zContentAfter
        zChange.m_zOldContent = zContentBefore
        zChange.m_keyNoteTarget = noteAt.p_sKey

        ' Undo puts the caret back at ceBefore and redo puts it at ceAfter, both in the caret
        ' node.
        Dim selBefore As ISelectionRecord = New CSelectionRecord_ExactAt(p_nodeCaretAt.p_sKey, ceBefore)
        Dim selAfter As ISelectionRecord = New CSelectionRecord_ExactAt(p_nodeCaretAt.p_sKey, ceAfter)

        Dim zTextRecord As New CRecord_Complex(
            Me, Me, "", zChange, Nothing, Nothing, Nothing, selBefore, selAfter
            )

        If p_nodeCaretAt IsNot Nothing Then
            p_nodeCaretAt.ReformatHeader_PropogateResizes_AndInvalidate()
        End If

        ' redo new caret position:
        Dim beAtCaret As Int32 = p_nodeCaretAt.CeToBe(ceAfter)
        SetCharacterEntryLocation(New CAt(p_nodeCaretAt, beAtCaret), ESetPermanentX.Yes)

        m_RecordCenter.AddAction(zTextRecord)
    End Sub

#End Region
#End Region
#End Region

#Region "Caret Position"

    ''' <summary>
    ''' The caret accessors default to Nothing or 0 when no caret exists. p_beCaretOffset also
    ''' returns 0 when the caret has no node.
    ''' </summary>
    ReadOnly Property p_nodeCaretAt As CNode
        Get
            Return If(m_natCaret?.m_nodeAt, Nothing)
        End Get
    End Property

    ReadOnly Property p_ceCaretOffset As Int32
        Get
            Return If(m_natCaret?.m_ceAt, 0)
        End Get
    End Property

    ReadOnly Property p_beCaretOffset As Int32
        Get
            If m_natCaret IsNot Nothing AndAlso m_natCaret.m_nodeAt IsNot Nothing Then
                Return m_natCaret.m_beAt
            End If
            Return 0
        End Get
    End Property

#End Region

#Region "Vieport"

    ''' <summary>
    ''' The setter is private and raises Event_VisibleRectangleChanged only when the rectangle
    ''' actually differs. The base hook does nothing; subclasses may override it.
    ''' </summary>
    Friend Property p_rectVisible As Rectangle
        Get
            Return m_rectVisible
        End Get
        Private Set(value As Rectangle)
            If m_rectVisible <> value Then
                m_rectVisible = value
                Me.Event_VisibleRectangleChanged()
            End If
        End Set
    End Property


    Overridable Sub Event_VisibleRectangleChanged()
    End Sub
#End Region

    Property HideSelection As Boolean
        Get
            Return m_bHideSelection
        End Get
        Set(value As Boolean)
            m_bHideSelection = value
        End Set
    End Property

#Region "Selection"

    Function GetSelectedRgn() As Region
        Dim rgnIs As New Region()
        If m_Selection IsNot Nothing AndAlso m_Selection.m_selectionType <> ESelectionType.Content Then
        End If
        Return rgnIs
    End Function

#End Region

#Region "IMenuCmdCommandProcessor"

    ''' <summary>
    ''' Command managers are looked up by name in m_CmdManager_Repository. Each of these properties
    ''' returns Nothing when no repository is set.
    ''' </summary>
    ReadOnly Property p_cmEdit As IXTETO.UI_Commands.CCmdManager
        Get
            Return m_CmdManager_Repository?.GetCmdManager("Edit")
        End Get
    End Property

    ReadOnly Property p_cmInsert As IXTETO.UI_Commands.CCmdManager
        Get
            Return m_CmdManager_Repository?.GetCmdManager("Insert")
        End Get
    End Property

    ReadOnly Property p_cmSelection As IXTETO.UI_Commands.CCmdManager
        Get
            Return m_CmdManager_Repository?.GetCmdManager("Selection")
        End Get
    End Property

    ''' <summary>
    ''' Gaining focus shows the caret and losing focus hides it, through p_bCaretVisible, which
    ''' repaints only on change.
    ''' </summary>
    Protected Overrides Sub OnGotFocus(e As EventArgs)
        MyBase.OnGotFocus(e)
        Me.p_bCaretVisible = True

    End Sub

    Protected Overrides Sub OnLostFocus(e As EventArgs)

        MyBase.OnLostFocus(e)

        ' Hide caret upon no focus:
        Me.p_bCaretVisible = False

    End Sub

#End Region

End Class

End Namespace
