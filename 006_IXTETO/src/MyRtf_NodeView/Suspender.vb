' Holds the undo/redo records for a note-tree editor, along with small helpers: a suspension
' counter, node event arguments, a caret holder and a text position. Each record stores note keys
' instead of note objects and finds the notes again through FindNoteFromKey when it is applied.
' Content, property and scale changes implement IContentChange, and their Redo and Undo call one
' shared helper with the stored "after" or "before" data. CMover and CDeletion work on the note
' source's bound sublist, and they depend on order: a delayed-index move must be redone before it
' is undone, and a deletion's Create reinserts the note object captured by an earlier Delete.
' CRecord_Focus and CSelectionRecord_Nodes restore focus and selection on a CTree.
Imports System.Collections.ObjectModel
Imports IXTETO.modRtf
Namespace MyRtf_NodeView
''' <summary>
''' Nested suspension counter: each Suspend adds one level, each Resumme removes one, and only the
''' call that brings the count back to zero may raise Event_DoSuspendedAction.
''' </summary>
Friend Class CSuspender

  Private m_iSuspensionCounter As Integer = 0
  Private m_bMissed As Boolean

  Event Event_DoSuspendedAction As EventType_NoArgs
  Protected Sub OnDoSuspended()
    RaiseEvent Event_DoSuspendedAction(Me, New System.EventArgs)
  End Sub

  Public Property p_bMissed() As Boolean
    Get
      Return m_bMissed
    End Get
    Set(ByVal Value As Boolean)
      m_bMissed = Value

    End Set
  End Property
  Friend ReadOnly Property p_bSuspended() As Boolean

    Get
      Return m_iSuspensionCounter > 0
    End Get
  End Property

  ''' <summary>
  ''' Returns the new depth, so the first Suspend on an idle counter returns 1.
  ''' </summary>
  Friend Function Suspend() As Integer
    m_iSuspensionCounter += 1
    Return m_iSuspensionCounter
  End Function

  ''' <summary>
  ''' Calls pair with Suspend. For example, Suspend twice (counter 2), Resumme gives 1 and raises
  ''' nothing, and a second Resumme gives 0 and applies the policy. With IfMissed, the event fires
  ''' only when p_bMissed is True. An extra Resumme drops the counter below zero, so p_bSuspended
  ''' reads False and the zero check no longer matches.
  ''' </summary>
  Friend Sub Resumme(ByVal iSuspensionCounter As Integer, Optional ByVal RZP As EResumeAtZeroPolicy = EResumeAtZeroPolicy.IfMissed)
    m_iSuspensionCounter -= 1

    If m_iSuspensionCounter = 0 Then
      Select Case RZP
        Case EResumeAtZeroPolicy.Allways
          OnDoSuspended()
        Case EResumeAtZeroPolicy.IfMissed
          If p_bMissed Then
            OnDoSuspended()
          End If
        Case EResumeAtZeroPolicy.Never
      End Select
    ElseIf RZP = EResumeAtZeroPolicy.Allways Then
    End If

  End Sub

End Class

''' <summary>
''' Carries the node an event concerns and the point where it happened; it does not derive from
''' System.EventArgs.
''' </summary>
Friend Class CEventArgs_Node
  Friend m_node As CNode
  Friend m_pointAt As Point
  Public Sub New(ByVal node As CNode, ByVal pointAt As Point)
    m_node = node
    m_pointAt = pointAt
  End Sub
End Class

Friend Class CCaret
  Friend m_scsRect As Rectangle
  ''' <summary>
  ''' Set once, when the instance is created.
  ''' </summary>
  Friend m_started As Date = Now
  Friend m_owner As Object

  Public Sub New()

  End Sub

  Public Sub New(ByVal scRect As Rectangle, ByVal owner As Object)
    Me.New()
    m_scsRect = scRect
    m_owner = owner
  End Sub


End Class
''' <summary>
''' A position inside a node, kept in two index forms: m_beAt and m_ceAt, converted through the
''' node's CeToBe and BeToCe.
''' </summary>
Friend Class CAt

  Friend m_nodeAt As CNode = Nothing
  Friend m_beAt As Integer = 0
  Friend m_ceAt As Integer = 0

  ''' <summary>
  ''' Rebuilds m_beAt from m_ceAt; with no node the stored values are left unchanged.
  ''' </summary>
  Public Sub RecalcBlockExact()
    If m_nodeAt IsNot Nothing Then m_beAt = m_nodeAt.CeToBe(m_ceAt)
  End Sub

  ''' <summary>
  ''' Only the node and m_beAt are passed on, so the copy's m_ceAt is recalculated from the node's
  ''' current state.
  ''' </summary>
  Public Function Copy() As CAt
    Return New CAt(m_nodeAt, m_beAt)
  End Function

  ''' <summary>
  ''' nodeAt is used right away by BeToCe, so it must not be Nothing.
  ''' </summary>
  Public Sub New(ByVal nodeAt As CNode, ByVal beAt As Integer)
    m_nodeAt = nodeAt
    m_beAt = beAt
    m_ceAt = m_nodeAt.BeToCe(beAt, Nothing, 0, 0)
  End Sub
  ''' <summary>
  ''' Treats m_ceAt as the value that holds, refreshes m_beAt from it and then updates the node's
  ''' caret for the new value; unlike RecalcBlockExact it needs m_nodeAt to be set.
  ''' </summary>
  Public Sub RedoBe()
    m_beAt = m_nodeAt.CeToBe(m_ceAt)
    Me.EnsureCaretRectangle()
  End Sub
  Public Sub EnsureCaretRectangle()
    If m_nodeAt IsNot Nothing Then
      m_nodeAt.EnsureCaret(m_beAt)
    End If
  End Sub

End Class

''' <summary>
''' Undo record for a zoom step: keeps the relative scale before and after the change.
''' </summary>
Friend Class CContentChange_zoom
  Implements IContentChange

  Friend m_skeyNotesParent As String
  Friend m_iScalePre As Integer
  Friend m_iScalePost As Integer

  Public Sub New(ByVal skeyNotesParent As String, ByVal iScalePre As Integer, ByVal iScalePost As Integer)
    m_skeyNotesParent = skeyNotesParent
    m_iScalePre = iScalePre
    m_iScalePost = iScalePost

  End Sub

  ''' <summary>
  ''' Writes iScale to the note rack of NoteSource as its relative scale; if the source has no rack,
  ''' nothing changes.
  ''' </summary>
  Sub Apply(ByVal NoteSource As INodelistContainer, ByVal iScale As Integer, ByVal notebook As IXTETO.Myrtf_NoteTree.CNoteBook)
    Dim zRack As IXTETO.MyRtf_NoteTree.CRackOfNotes
    zRack = NoteSource.p_zNotes

    If m_skeyNotesParent <> "" Then

      Dim noteParent As IXTETO.Myrtf_NoteTree.CNote
      noteParent = notebook.FindNoteFromKey(m_skeyNotesParent)
    End If

    If zRack IsNot Nothing Then
      zRack.p_iRelScale = iScale
    End If


  End Sub

  ''' <summary>
  ''' Returns Nothing, so the caller gets no node to update or select after a zoom.
  ''' </summary>
  Public Function Redo(ByVal NoteRoot As INodelistContainer, ByVal TreeEdit As CTree) As CNode Implements IContentChange.Redo
    Apply(NoteRoot, m_iScalePost, TreeEdit.m_NoteSource)
    Return Nothing
  End Function

  Public Function Undo(ByVal NoteRoot As INodelistContainer, ByVal TreeEdit As CTree) As CNode Implements IContentChange.Undo
    Apply(NoteRoot, m_iScalePre, TreeEdit.m_NoteSource)
    Return Nothing

  End Function

End Class
Partial Friend Class CRecord_Focus
  Implements central.IRecord

  Friend m_skeyFocusBefore As String
  Friend m_skeyFocusAfter As String
  Friend m_selrecAfter As ISelectionRecord
  Friend m_selrecBefore As ISelectionRecord


  Public Sub New(ByVal treeEdit As CTree, ByVal skeyFocusBefore As String, ByVal skeyFocusAfter As String, ByVal selrecBefore As ISelectionRecord, ByVal selrecAfter As ISelectionRecord)
    m_tree = treeEdit
    m_skeyFocusBefore = skeyFocusBefore
    m_skeyFocusAfter = skeyFocusAfter
    m_selrecBefore = selrecBefore
    m_selrecAfter = selrecAfter

  End Sub

  ''' <summary>
  ''' An empty key clears focus; a key with no matching note leaves the current focus as it is.
  ''' </summary>
  Sub ApplyFocus(ByVal skeyFocus As String)
    Dim notesChildren As IXTETO.Myrtf_NoteTree.CRackOfNotes = Nothing
   
    If skeyFocus <> "" Then
      Dim noteFocus As IXTETO.Myrtf_NoteTree.CNote
      noteFocus = m_tree.m_NoteSource.FindNoteFromKey(skeyFocus)
      If noteFocus IsNot Nothing Then

        m_tree.FocusOn(noteFocus)
      End If
    Else
      m_tree.FocusOn(Nothing)
    End If

  End Sub

  Sub ApplySelRecAfter() Implements central.IRecord.ApplySelRecAfter
    If m_selrecAfter IsNot Nothing Then
      ' The call to Apply goes through CObj, so it is late-bound at run time.
      CObj(m_selrecAfter).Apply(m_tree)
    End If
  End Sub


  ''' <summary>
  ''' Focus is restored first, then the "after" selection, but only for Select or UpdateAndSelect;
  ''' Update restores focus alone.
  ''' </summary>
  Public Sub Redo(ByVal UpdateAndSel As central.ERecActions) Implements central.IRecord.Redo

    ApplyFocus(m_skeyFocusAfter)
    Select Case UpdateAndSel
      Case central.ERecActions.Select, central.ERecActions.UpdateAndSelect
        ApplySelRecAfter()
      Case central.ERecActions.Update

    End Select

  End Sub

  ''' <summary>
  ''' Mirrors Redo with the "before" key and selection record.
  ''' </summary>
  Public Sub Undo(ByVal UpdateAndSel As central.ERecActions) Implements central.IRecord.Undo
    ApplyFocus(m_skeyFocusBefore)
    Select Case UpdateAndSel
      Case central.ERecActions.Select, central.ERecActions.UpdateAndSelect
        If m_selrecBefore IsNot Nothing Then CObj(m_selrecBefore).Apply(m_tree)
      Case central.ERecActions.Update

    End Select
  End Sub

End Class

''' <summary>
''' Undo record for a note's property set: keeps the old and the new CNoteProp for one note key.
''' </summary>
Friend Class CContentChange_NoteProps
  Implements IContentChange
  Friend m_keyNoteTarget As String = ""
  Friend m_propsNew As IXTETO.Myrtf_NoteTree.CNoteProp
  Friend m_propsOld As IXTETO.Myrtf_NoteTree.CNoteProp

  ''' <summary>
  ''' If the note is found, it receives props. The tree node for the same key is looked up either
  ''' way and may be Nothing.
  ''' </summary>
  Public Function CopyPropsToTarget(ByVal TreeEdit As CTree, ByVal props As IXTETO.Myrtf_NoteTree.CNoteProp) As CNode

    Dim nodeTarget As CNode = Nothing
    Dim noteTarget As IXTETO.Myrtf_NoteTree.CNote
    noteTarget = TreeEdit.m_NoteSource.FindNoteFromKey(m_keyNoteTarget)
    If noteTarget IsNot Nothing Then
      noteTarget.SetProperties(props)


    End If

    Return TreeEdit.FindNodeFromKey(m_keyNoteTarget)
  End Function

  Public Function Redo(ByVal NoteRoot As INodelistContainer, ByVal TreeEdit As CTree) As CNode Implements IContentChange.Redo
    Return CopyPropsToTarget(TreeEdit, m_propsNew)

  End Function


  Public Function Undo(ByVal NoteRoot As INodelistContainer, ByVal TreeEdit As CTree) As CNode Implements IContentChange.Undo
    Return CopyPropsToTarget(TreeEdit, m_propsOld)

  End Function

End Class

''' <summary>
''' Undo record for a note's content list: keeps snapshots of the old and the new content for one
''' note key.
''' </summary>
Friend Class CContentChange
  Implements IContentChange
  Friend m_keyNoteTarget As String = ""
  Friend m_zNewContent As Collection(Of IXTETO.Myrtf_NoteTree.IContent)
  Friend m_zOldContent As Collection(Of IXTETO.Myrtf_NoteTree.IContent)

  Public Function CopyStoredContentToTarget(ByVal NoteRoot As INodelistContainer, ByVal TreeEdit As CTree, ByVal zContent As Collection(Of IXTETO.Myrtf_NoteTree.IContent)) As CNode
    Dim nodeTarget As CNode = Nothing

    Dim noteTarget As IXTETO.Myrtf_NoteTree.CNote
    noteTarget = TreeEdit.m_NoteSource.FindNoteFromKey(m_keyNoteTarget)
    If noteTarget IsNot Nothing Then
      ' The note gets a fresh copy in which each item is made with Copy(0, -1), so the stored
      ' snapshot stays separate and can be applied again on later undo and redo. A Nothing
      ' snapshot gives an empty list. The note is then expanded so the change can be seen.
      noteTarget.m_zContentItems = IXTETO.Myrtf_NoteTree.ModNotes.CopyCollectionOfContent(zContent)
      noteTarget.ExpandToVisibility()

    End If

    ' Returns the tree node for the key, or Nothing if the tree has none.
    Return TreeEdit.FindNodeFromKey(m_keyNoteTarget)

  End Function

  Public Function Redo(ByVal NoteRoot As INodelistContainer, ByVal TreeEdit As CTree) As CNode Implements IContentChange.Redo
    Return CopyStoredContentToTarget(NoteRoot, TreeEdit, m_zNewContent)

  End Function

  Public Function Undo(ByVal NoteRoot As INodelistContainer, ByVal TreeEdit As CTree) As CNode Implements IContentChange.Undo
    Return CopyStoredContentToTarget(NoteRoot, TreeEdit, m_zOldContent)
  End Function

End Class



''' <summary>
''' Undo record for moving one note inside the note source's bound sublist.
''' </summary>
Friend Class CMover

  'from here and on we should now assume that the to/from parents have already been
  '  grafted. Because they must be before any bound list can be accessed and they might not otherwise
  '  exist by know.
  Friend m_keyTarget As String = ""
  Friend m_keyFromParent As String = ""
  ''' <summary>
  ''' -1 means "index not yet taken"; Redo fills it in from the note's position at that moment.
  ''' </summary>
  Friend m_indexFromAt As Integer = -1
  Friend m_keyToParent As String = ""
  Friend m_indexToAt As Integer = 0


  ''' <summary>
  ''' With the default EDelayFromIndex.Yes the source index is left at -1, so the first Redo has to
  ''' run before any Undo.
  ''' </summary>
  Public Sub New(ByVal nMover As IXTETO.Myrtf_NoteTree.CNote, ByVal nDestParent As IXTETO.Myrtf_NoteTree.CNote, ByVal indexDest As Integer, Optional ByVal DelayFromIndex As EDelayFromIndex = EDelayFromIndex.Yes)

    If DelayFromIndex = EDelayFromIndex.No Then
      m_indexFromAt = nMover.p_index
    End If
    m_indexToAt = indexDest

    m_keyTarget = nMover.p_sKey

    If nDestParent IsNot Nothing Then
      m_keyToParent = nDestParent.p_sKey
    End If


  End Sub
  ''' <summary>
  ''' Removes the note from its current parent rack, then inserts it into the bound sublist at
  ''' m_indexToAt. Because removal comes first, the target index counts positions in a list without
  ''' the mover. For example, a note at index 2 moved to index 0 is recorded with a source index of
  ''' 2 and ends up first.
  ''' </summary>
  Public Sub Redo(ByVal NoteSource As INodelistContainer, ByVal notebook As IXTETO.Myrtf_NoteTree.CNoteBook)
    Dim notesRackToChange As IXTETO.Myrtf_NoteTree.CRackOfNotes
    notesRackToChange = NoteSource.p_notesBoundSublist
    If notesRackToChange IsNot Nothing Then
      Dim noteMover As IXTETO.Myrtf_NoteTree.CNote
      noteMover = notebook.FindNoteFromKey(Me.m_keyTarget)
      If Not (noteMover Is Nothing) Then

        ' Taken here, before removal, so that Undo can put the note back where it was, for example
        ' at index 2.
        If Me.m_indexFromAt = -1 Then     '"don't know which index it is from"
          m_indexFromAt = noteMover.p_index
          m_keyFromParent = ""
        End If
        Dim notesparentStart As IXTETO.Myrtf_NoteTree.CRackOfNotes
        notesparentStart = noteMover.p_notesParent
        ' A note with no parent rack is simply inserted without being removed first.
        If notesparentStart IsNot Nothing Then
          '7/09 Will this cause a problem when we DoUpdates on the destination parent -
          '  will that find that its an invalid node?
          notesparentStart.RemoveByKey(m_keyTarget)
        End If
        Dim notesparentDest As IXTETO.Myrtf_NoteTree.CRackOfNotes
        notesparentDest = notesRackToChange
        If m_keyToParent <> "" Then
          Dim noteParentDest As IXTETO.Myrtf_NoteTree.CNote

          noteParentDest = notebook.FindNoteFromKey(m_keyToParent)

        End If

        If notesparentDest IsNot Nothing Then
          notesparentDest.Insert(noteMover, m_indexToAt)
        End If

      End If
    End If

  End Sub

  ''' <summary>
  ''' Removes the note from wherever it now sits and inserts it back into the bound sublist at the
  ''' recorded source index.
  ''' </summary>
  Public Sub Undo(ByVal NoteSource As INodelistContainer, ByVal notebook As IXTETO.Myrtf_NoteTree.CNoteBook)
    Dim notesRackToChange As IXTETO.Myrtf_NoteTree.CRackOfNotes
    notesRackToChange = NoteSource.p_notesBoundSublist
    If notesRackToChange IsNot Nothing Then
      Dim noteMover As IXTETO.Myrtf_NoteTree.CNote
      noteMover = notebook.FindNoteFromKey(Me.m_keyTarget)
      If noteMover IsNot Nothing Then
        Dim notesparentDest As IXTETO.Myrtf_NoteTree.CRackOfNotes
        notesparentDest = noteMover.p_notesParent
        If notesparentDest IsNot Nothing Then
          notesparentDest.RemoveByKey(m_keyTarget)
        End If


        Dim noteParentFrom As IXTETO.Myrtf_NoteTree.CNote
        Dim notesFrom As IXTETO.Myrtf_NoteTree.CRackOfNotes

        noteParentFrom = notebook.FindNoteFromKey(m_keyFromParent)
        notesFrom = notesRackToChange

        notesFrom.Insert(noteMover, m_indexFromAt)
      End If

    End If

  End Sub

  Friend Enum EDelayFromIndex
    Yes
    No
  End Enum

End Class

''' <summary>
''' Undo record for deleting or re-creating one note. The type decides which of Delete and Create
''' counts as the forward action.
''' </summary>
Friend Class CDeletion
  Friend m_DeletionType As EDeletionType = EDeletionType.Delete
  Friend m_keyTarget As String = "" 'although this is the note that maybe doesn't change, it might have a changing parent. ck or
  Friend m_indexTarget As Integer = 0
  Friend m_keyParent As String = ""
  Friend m_zContent As Collection(Of IXTETO.Myrtf_NoteTree.IContent)
  Friend m_znodeimgsSub As Collection(Of IXTETO.Myrtf_NoteTree.CNoteImg)
  Friend m_noteDeleted As IXTETO.Myrtf_NoteTree.CNote

  Public Sub New(ByVal nTarget As IXTETO.Myrtf_NoteTree.CNote, Optional ByVal DeletionType As EDeletionType = EDeletionType.Delete)
    MyBase.New()
    m_DeletionType = DeletionType
    m_indexTarget = nTarget.p_index

    m_keyTarget = nTarget.p_sKey
    ' Keeps the index and a copy of the content at the time of recording. Create puts the note
    ' back at this index.
    m_zContent = nTarget.CopyContent

  End Sub

  ''' <summary>
  ''' Before removing the note from its parent rack, stores the note object in m_noteDeleted so that
  ''' Create can insert the same object again.
  ''' </summary>
  Public Sub Delete (
    ByVal NoteSource as INodelistContainer, ByVal notebook as IXTETO.Myrtf_NoteTree.CNoteBook)

    Dim notesRackToChange As IXTETO.Myrtf_NoteTree.CRackOfNotes
      notesRackToChange = NoteSource.p_notesBoundSublist
      If notesRackToChange IsNot Nothing Then
      m_noteDeleted = notebook.FindNoteFromKey (
        Me.m_keyTarget)
      If   m_noteDeleted  Is Nothing Then

      Else
        Dim notesRackParent As IXTETO.Myrtf_NoteTree.CRackOfNotes
      notesRackParent  =  m_noteDeleted .p_notesParent
        If notesRackParent IsNot Nothing Then
          notesRackParent.RemoveByKey (m_keyTarget)
        End If
        End If
      End If
  End Sub
  ''' <summary>
  ''' Inserts m_noteDeleted into the bound sublist at m_indexTarget, and only when no note matches
  ''' m_keyParent. If a parent note is found, zrackDest stays Nothing and nothing is inserted.
  ''' </summary>
  Public Sub Create(
    ByVal NoteSource As INodelistContainer, ByVal notebook As IXTETO.Myrtf_NoteTree.CNoteBook)
    'did it from undo, so needs accurate data
    Dim zrackDest As IXTETO.Myrtf_NoteTree.CRackOfNotes = Nothing

    Dim noteParentDest As IXTETO.Myrtf_NoteTree.CNote
    noteParentDest = notebook.FindNoteFromKey(m_keyParent)
    If noteParentDest Is Nothing Then
      zrackDest = NoteSource.p_notesBoundSublist
    End If
    If zrackDest IsNot Nothing Then
      zrackDest.Insert(m_noteDeleted, m_indexTarget)
    End If

  End Sub
  ''' <summary>
  ''' A Delete-type record deletes on Redo and creates on Undo; any other type does the reverse.
  ''' </summary>
  Public Sub Redo(ByVal NoteSource As INodelistContainer, ByVal notebook As IXTETO.Myrtf_NoteTree.CNoteBook)

    If m_DeletionType = EDeletionType.Delete Then
      Delete(NoteSource, notebook)
    Else
      Create(NoteSource, notebook)
    End If

  End Sub


  Public Sub Undo(ByVal NoteSource As INodelistContainer, ByVal notebook As IXTETO.Myrtf_NoteTree.CNoteBook)
    If m_DeletionType = EDeletionType.Delete Then
      Create(NoteSource, notebook)
    Else
      Delete(NoteSource, notebook)
    End If

  End Sub

End Class
''' <summary>
''' Stored node selection: a parent key plus selection bits that each hold an index range.
''' </summary>
Friend Class CSelectionRecord_Nodes
  Implements ISelectionRecord
  Private m_skeyParent As String = ""
  Private m_zNodeSelectiongBits As New Collection(Of CNodeSelectiongBit)

  ''' <summary>
  ''' A single node gives one bit whose start and end are both its index; the parent key stays
  ''' empty.
  ''' </summary>
  Public Sub New(
    ByVal ndSolo As CNode)
    Dim iSoloIndex As Integer = ndSolo.p_index
    m_zNodeSelectiongBits.Add(New CNodeSelectiongBit(iSoloIndex, iSoloIndex))

  End Sub

  Public Sub New(ByVal keyParent As String, ByVal indexSolo As Integer)

    m_skeyParent = keyParent
    m_zNodeSelectiongBits.Add(New CNodeSelectiongBit(indexSolo, indexSolo))

  End Sub

  ''' <summary>
  ''' Stores the result of each bit's Copy instead of the caller's items.
  ''' </summary>
  Public Sub New(ByVal keyParent As String, ByVal zs As Collection(Of CNodeSelectiongBit))
    m_skeyParent = keyParent
    For Each nsb As CNodeSelectiongBit In zs
      m_zNodeSelectiongBits.Add(nsb.Copy)  'careful--this needs to be a deep copy down to all bound list members.... I guess its just a copy of the addresses (because we don't change those bounds at this time) that we need. -5-29,09
    Next

  End Sub

  Public Sub New(ByVal nodes As CRackOfNodes, ByVal zs As Collection(Of CNodeSelectiongBit))
    Dim nd As CNode = nodes.p_nodeParent
    If nd IsNot Nothing Then
      m_skeyParent = nd.p_sKey
    End If
    For Each nsb As CNodeSelectiongBit In zs
      m_zNodeSelectiongBits.Add(nsb.Copy) 'careful--this needs to be a deep copy down to all bound list members.... I guess its just a copy of the addresses (because we don't change those bounds at this time) that we need. -5-29,09
    Next


  End Sub

  ''' <summary>
  ''' Clears the current selection and caret first. Next, if the parent note can be found, expands
  ''' it so it is visible, and reformats the tree only when the expansion changed something. The
  ''' bits are then applied to the tree's top-level Nodes rack, and the view scrolls to the first
  ''' bit's top node. The scroll needs at least one bit.
  ''' </summary>
  Public Sub Apply(ByVal tree As CTree) Implements ISelectionRecord.Apply
    tree.ClearSelectionAndCaret()

    Dim zNodes As CRackOfNodes = tree.Nodes

    If m_skeyParent <> "" Then
      Dim noteParent As IXTETO.Myrtf_NoteTree.CNote = tree.m_NoteSource.GetNoteFromKey(m_skeyParent)
      If noteParent IsNot Nothing Then
        Dim bChangedSomething As Boolean = noteParent.ExpandToVisibility()
        If bChangedSomething Then
          tree.Reformat()
        End If

        Dim node As CNode = tree.FindNodeFromKey(m_skeyParent)
      End If

    End If

    If zNodes IsNot Nothing Then

      tree.SetNodesSelection(zNodes, m_zNodeSelectiongBits)

      If m_zNodeSelectiongBits.Count > 0 Then
        Dim vNode As CNode = zNodes(m_zNodeSelectiongBits(0).m_indexTop)
        tree.EnsureNodeVisible(vNode)
      End If
    End If

  End Sub

  Public ReadOnly Property p_type() As ESelRecType Implements ISelectionRecord.p_type
    Get
      Return ESelRecType.Nodes

    End Get
  End Property


End Class


End Namespace
