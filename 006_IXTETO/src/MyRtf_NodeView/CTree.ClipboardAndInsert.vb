' Sizes the scroll bars and visible area, acts as the root container for the tree's nodes, and
' carries out copy, cut, paste, delete, zoom and insert commands as undoable records. Clipboard
' data becomes a CNoteListImg from a bitmap, a serialized buffer or plain text, then is spliced
' into the note list around the caret or after a selected node. Each edit builds a
' CRecord_Complex, sometimes chaining secondary records, and hands it to m_RecordCenter so one
' undo reverses the whole edit. The methods share m_Selection, p_nodeCaretAt, p_ceCaretOffset and
' m_ptDataOffset, and most edits end with a reformat followed by applying a selection record.
Option Strict On
Option Explicit On 

Imports system.Drawing
Imports system.Drawing.Printing
Imports system.Drawing.Graphics
Imports System.Windows.Forms.PageSetupDialog

Imports IXTETO.modRTF.modPrintParams
Imports IXTETO.MyRtf_NodeView
Imports IXTETO.Myrtf_NoteTree
Imports IXTETO.Myrtf_NoteTree.modGraphics
Imports IXTETO.MyRtf_NodeView.CTree
Imports IXTETO.Myrtf_NoteTree.modFont
Imports IXTETO.MyRtf_NodeView.modRender
Imports IXTETO.MyRtf_NodeView.CNode
Imports IXTETO.Myrtf_NoteTree.CNote



Namespace MyRtf_NodeView
Partial Class CTree
   Inherits UI_Page.CMargined
   Implements INodelistContainer
   '-----------------------------------------------------------------------------------------
   Private Sub ReformatScrollBars()
      ' Works out which scroll bars the data needs, configures their ranges, and stores the client
      ' area left over in p_rectVisible. Each bar shrinks the room for the other, so the
      ' horizontal test is made against the width already reduced by a vertical bar.
      Dim bVVisibleOld, bHVisibleOld As Boolean
      Dim iHeight, iWidth As Integer
      Dim iNewWidth, iNewHeight As Integer
      Dim rect As Rectangle = New Rectangle(0, 0, Width, Height)

      '-------------------------------------
      iHeight = m_sizeData.Height
      iWidth = m_sizeData.Width
      ' The available viewport starts as the full gap and is reduced for each bar that turns out
      ' to be needed.
      iNewHeight = p_VGap
      iNewWidth = p_HGap

      c_vscroll.Top = 0
      c_vscroll.Height = Height
      c_vscroll.Left = Width - c_vscroll.Width

      c_hscroll.Top = Height - c_hscroll.Height
      c_hscroll.Width = Width
      c_hscroll.Left = 0

      bVVisibleOld = c_vscroll.Visible
      bHVisibleOld = c_hscroll.Visible

      ' Data taller than the viewport needs a vertical bar, which takes its width away from the
      ' horizontal room.
      If iHeight > iNewHeight Then
         iNewWidth = iNewWidth - c_vscroll.Width
         p_bVScrollVisible = True
      Else
         p_bVScrollVisible = False
      End If

      ' A horizontal bar takes height away, which can create the need for a vertical bar. With a
      ' 400x300 gap, 17-pixel bars and data 410x290: no vertical bar at first, 410 > 400 adds a
      ' horizontal bar, height drops to 283, and 290 > 283 now needs a vertical bar too.
      If iWidth > iNewWidth Then
         iNewHeight = iNewHeight - c_hscroll.Height
         If iHeight > iNewHeight Then
            ' Subtract the vertical bar's width only if it was not already taken off in the first
            ' test, which happens exactly when the data fitted the full gap height.
            If iHeight <= p_VGap Then iNewWidth -= c_vscroll.Width
            p_bVScrollVisible = True
         Else
            p_bVScrollVisible = False
         End If
      Else
         c_hscroll.Visible = False
      End If
      c_hscroll.Visible = iWidth > iNewWidth

      ' Ranges are set only when some viewport remains after the bars are subtracted.
      If (iNewHeight > 0 And iNewWidth > 0) Then
         If iHeight > iNewHeight Then
            ' The offset is zero or negative when scrolled down; if the data bottom would sit
            ' above the bottom edge (for example after the data shrank), pull the offset back so
            ' the bottom lines up with it.
            If (iHeight + m_ptDataOffset.Y < p_BottomEdge) Then
               m_ptDataOffset.Y = p_BottomEdge - iHeight
            End If
            c_vscroll.Minimum = 0
            ' LargeChange is the visible height and Maximum the data height, so the thumb covers
            ' the visible fraction of the data.
            c_vscroll.LargeChange = iNewHeight
            c_vscroll.Maximum = iHeight
            ' One arrow click scrolls by the height of the default font at the current scale,
            ' roughly one line.
            c_vscroll.SmallChange = CInt(modRtf.modScale.GetFont(p_iScale, modRtf.CFontDesc.g_dfDefault).m_scFontHeight)
            ' A bar that has just appeared starts at the top; one that was already visible is
            ' clamped so it cannot scroll past the end of the data.
            If Not bVVisibleOld Then
               c_vscroll.Value = c_vscroll.Minimum
               m_ptDataOffset.Y = 0
            ElseIf c_vscroll.Value > (c_vscroll.Maximum - c_vscroll.LargeChange) Then
               c_vscroll.Value = c_vscroll.Maximum - c_vscroll.LargeChange
            End If
         Else
            ' With no vertical scrolling the data always starts at the top.
            m_ptDataOffset.Y = 0
         End If
         If iWidth > iNewWidth Then
            If (iWidth + m_ptDataOffset.X < p_RightEdge) Then
               m_ptDataOffset.X = p_RightEdge - iWidth
            End If
            c_hscroll.Minimum = 0
            c_hscroll.LargeChange = iNewWidth
            c_hscroll.Maximum = iWidth
            ' One arrow click moves a fifth of the data width; data 1000 wide scrolls 200 per
            ' click.
            c_hscroll.SmallChange = CInt(iWidth / 5)
            If Not bHVisibleOld Then
               c_hscroll.Value = 0
               m_ptDataOffset.X = 0
            ElseIf c_hscroll.Value > (c_hscroll.Maximum - c_hscroll.LargeChange) Then
               c_hscroll.Value = c_hscroll.Maximum - c_hscroll.LargeChange
            End If
         Else
            m_ptDataOffset.X = 0
         End If
      End If

      ' The visible rectangle excludes the area covered by visible bars.
      If c_vscroll.Visible Then rect.Width = c_vscroll.Left
      If c_hscroll.Visible Then rect.Height = c_hscroll.Top
      p_rectVisible = rect
   End Sub
   '-----------------------------------------------------------------------------------------
   Private Sub c_hscroll_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_hscroll.ValueChanged
      ' The offset is the negative scroll value, so scrolling right moves the data left. Update
      ' paints at once rather than waiting for the message queue.
      m_ptDataOffset.X = -c_hscroll.Value
      Invalidate()
      Update()
   End Sub
   '-----------------------------------------------------------------------------------------
   Private Sub c_vscroll_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_vscroll.ValueChanged
      ' Unlike horizontal scrolling, vertical scrolling also repositions the caret to follow the
      ' moved content.
      m_ptDataOffset.Y = -c_vscroll.Value
      EnsureCaret()
      Invalidate()
      Update()
   End Sub
   '-----------------------------------------------------------------------------------------
   Sub LoadAdHocGraphics()
      ' Any earlier ad hoc Graphics is disposed before being replaced.
      If Not (m_graphicsAdhoc Is Nothing) Then
         m_graphicsAdhoc.Dispose()
         m_graphicsAdhoc = Nothing
      End If
      ' When a print Graphics is set it is used for measurement; otherwise a Graphics for this
      ' control is created.
      If Not (m_graphicsPrint Is Nothing) Then
         m_graphicsAdhoc = m_graphicsPrint
      Else
         m_graphicsAdhoc = CreateGraphics
      End If
   End Sub
   '-----------------------------------------------------------------------------------------
   Protected Overrides Sub OnSizeChanged(ByVal e As System.EventArgs)
      MyBase.OnSizeChanged(e)
      ' Nothing is recalculated while the view has no width.
      If p_ViewRect.Width > 0 Then
         If (m_scPageWidth <> Me.Width) Then
            ' The page width leaves room for the vertical bar; the new width feeds the indent
            ' cache, which must be rebuilt before Reformat uses it.
            m_scPageWidth = p_ViewRect.Width - c_vscroll.Width
            m_scTotalPageWidth = p_ViewRect.Width
            EnsureScaledIndentCache()
            Reformat()
         End If
         ' Scroll bars and the ad hoc Graphics are refreshed on every resize with a width, even
         ' when no reformat was needed.
         ReformatScrollBars()
         Invalidate()
         LoadAdHocGraphics()
      End If
   End Sub
   '-----------------------------------------------------------------------------------------
   Friend Sub EnsureNodeIsnotSelected(ByVal node As CNode)
   End Sub
   '-----------------------------------------------------------------------------------------
   Public Sub Event_NodeAdded(ByVal Node As CNode) Implements INodelistContainer.Event_NodeAdded
      ' The tree itself becomes the parent of top-level nodes added to it.
      Node.p_treeParent = Me
   End Sub
   '-----------------------------------------------------------------------------------------
   Public Sub Event_NodeRemoved(ByVal Node As CNode) Implements INodelistContainer.Event_NodeRemoved
      ' A removed node loses its back-reference to the tree and is handed to the selection
      ' cleanup.
      Node.p_treeParent = Nothing
      EnsureNodeIsnotSelected(Node)
   End Sub
   '-----------------------------------------------------------------------------------------
   Public Overridable Sub Event_SubNodesCleared() Implements INodelistContainer.Event_SubNodesCleared
      ' The node remembered from the last mouse press may no longer exist once the list is
      ' cleared.
      m_nodeDownOn = Nothing
   End Sub
   '-----------------------------------------------------------------------------------------
   'INodelistContainer implentation:
   '-----------------------------------------------------------------------------------------
   Public ReadOnly Property p_treeParent() As CTree Implements INodelistContainer.p_treeParent
      Get
         ' The tree is the root container, so it is its own tree parent.
         Return Me
      End Get
   End Property
   '-----------------------------------------------------------------------------------------
   Public ReadOnly Property p_zNotes() As CRackOfNotes Implements INodelistContainer.p_zNotes
      Get
         ' Both note-list properties return the same bound rack of notes, since the root's sublist
         ' is the whole rack.
         Return m_rackofnotesBoundTo
      End Get
   End Property
   '-----------------------------------------------------------------------------------------
   Public ReadOnly Property p_Nodes() As CRackOfNodes Implements INodelistContainer.p_Nodes
      Get
         Return Nodes
      End Get
   End Property
   '-----------------------------------------------------------------------------------------
   Public ReadOnly Property p_notesBoundSublist() As CRackOfNotes Implements INodelistContainer.p_notesBoundSublist
      Get
         Return m_rackofnotesBoundTo
      End Get
   End Property
   '-----------------------------------------------------------------------------------------
   Public Function GetNoteFromKey(ByVal sKey As String) As Myrtf_NoteTree.CNote
      ' Looks up a note by key in the note source.
      Return m_NoteSource.FindNoteFromKey(sKey)
   End Function
   '-----------------------------------------------------------------------------------------
   Public Sub PropogateResizeWarningBackToRoot() Implements INodelistContainer.PropogateResizeWarningBackToRoot
   End Sub
   '-----------------------------------------------------------------------------------------
   Public Sub PropogateVirticalResizeBackToRoot() Implements INodelistContainer.PropogateVirticalResizeBackToRoot
      ' As the root there is nowhere further to pass a vertical resize, so the root format is
      ' posted here.
      Me.PostRootFormat()
   End Sub
   '-----------------------------------------------------------------------------------------
   Public Function GetIndentSlowly() As Integer Implements INodelistContainer.GetIndentSlowly
      ' The root has no indent of its own, so -1 is returned.
      Return -1
   End Function
   '-----------------------------------------------------------------------------------------
   Sub CopySelectionToClipboard()
      Dim sCopy As String = ""
      ' The serializer fills sCopy with a plain-text form alongside the returned buffer.
      Dim sb As CSerializableBuffer = CopySelectionToSerializableObject(sCopy)

      ' Text and the buffer go into one DataObject so other programs can read the text while
      ' Cmd_Paste can rebuild the exact notes; with no buffer the clipboard is left unchanged.
      If Not (sb Is Nothing) Then
         Dim data As DataObject = New DataObject()
         data.SetData(DataFormats.Text, sCopy)
         data.SetData(GetType(CSerializableBuffer), sb)
         Clipboard.SetDataObject(data)
      End If
   End Sub
   '-----------------------------------------------------------------------------------------
   Public Sub Cmd_Copy()
      If Not (m_Selection Is Nothing) Then
         CopySelectionToClipboard()
      End If
   End Sub
   '-----------------------------------------------------------------------------------------
   Public Sub Cmd_Cut()
      If Not (m_Selection Is Nothing) Then
         ' Copy happens before the delete so the clipboard still receives the content; the
         ' deletion goes through a record so it can be undone.
         CopySelectionToClipboard()
         DeleteSelectionWithRecord()
      End If
   End Sub
   '-----------------------------------------------------------------------------------------
   Public Sub Cmd_DeleteSelectedNodes()
      ' A bare insertion point has nothing to delete, so only content and node selections act.
      Select Case GetSelectionType()
         Case CTree.ESelType.Content, CTree.ESelType.Nodes
            DeleteSelectionWithRecord()
      End Select
   End Sub
   '-----------------------------------------------------------------------------------------
   Public Sub Cmd_DeleteSelectedNodeSublists()
      If GetSelectionType() = CTree.ESelType.Nodes Then
         DeleteSelectedNodeSublistsWithRecord()
      End If
   End Sub
   '-----------------------------------------------------------------------------------------
   Public Sub Cmd_Resize(ByVal iDelta As Integer)
      ' Marks the font feature as used before resizing.
      m_FeatureFlags = m_FeatureFlags Or RegVerLib.Questionaire.FWaspPadFeatureFlags.font

      Dim nt As CNote = Nothing

      ' The zoom target is the caret's note for an insertion, or the first note of the first
      ' sibling group for a content or node selection.
      Select Case GetSelectionType()
         Case CTree.ESelType.Insertion
            nt = p_nodeCaretAt.m_noteBoundTo
         Case CTree.ESelType.Content, CTree.ESelType.Nodes
            Dim zng As Collections.ObjectModel.Collection(Of Myrtf_NoteTree.CNoteGroup) = m_Selection.GetSiblingNoteGroups(Me)
            If Not (zng Is Nothing) AndAlso zng.Count > 0 Then
               nt = zng(0).m_znOn(0)
            End If
      End Select
      If Not (nt Is Nothing) Then
         Dim rc As CRecord_Complex
         Dim sKeyOut As String = ""
         ' The zoom change goes from the parent list's relative scale to that scale plus iDelta;
         ' with scale 2 and iDelta -1 it goes from 2 to 1.
         Dim ccg As CContentChange_zoom = New CContentChange_zoom(sKeyOut, nt.p_notesParent.p_iRelScale, nt.p_notesParent.p_iRelScale + iDelta)
         rc = New CRecord_Complex(Me, Me, sKeyOut, ccg, Nothing, Nothing, Nothing, Nothing, Nothing)
         ' The record is carried out first and then registered so it can be undone.
         rc.DoAction(central.ERecActions.UpdateAndSelect)
         m_RecordCenter.AddAction(rc)
      End If
   End Sub
   '-----------------------------------------------------------------------------------------
   Function GetListOfIndictedSiblingNotes() As Collections.ObjectModel.Collection(Of CNote)
      ' Collects the notes the selection touches, flattened from the sibling groups in order;
      ' selection types not matched give an empty collection.
      Dim zntRet As Collections.ObjectModel.Collection(Of CNote) = New Collections.ObjectModel.Collection(Of CNote)
      Select Case GetSelectionType()
         Case CTree.ESelType.Insertion
            zntRet.Add(Me.p_nodeCaretAt.m_noteBoundTo)
         Case CTree.ESelType.Content, CTree.ESelType.Nodes
            Dim zng As Collections.ObjectModel.Collection(Of Myrtf_NoteTree.CNoteGroup) = m_Selection.GetSiblingNoteGroups(Me)
            For Each ng As Myrtf_NoteTree.CNoteGroup In zng
               For Each nt As CNote In ng.m_znOn
                  zntRet.Add(nt)
               Next
            Next
      End Select
      Return zntRet
   End Function
   '-----------------------------------------------------------------------------------------
   Function InsertNoteListImgAtCaret(ByVal nli As Myrtf_NoteTree.CNoteListImg) As CRecord_Complex
      Dim rc As CRecord_Complex = Nothing
      If Not (nli Is Nothing) Then
         ' The caret node and caret offset must be set when this is called.
         Dim nd As CNode = Me.p_nodeCaretAt
         rc = InsertNoteListImgAtCe(nli, nd.m_noteBoundTo, p_ceCaretOffset)
      End If
      Return rc
   End Function
   '-----------------------------------------------------------------------------------------
   Function PasteNodeListImgAfterNote(ByVal nli As Myrtf_NoteTree.CNoteListImg, ByVal ntTarget As Myrtf_NoteTree.CNote) As CRecord_Complex
      ' Inserts each note image as a new note directly after ntTarget in its parent list, selects
      ' the last inserted node, and returns a record describing what has already been done.
      Dim rc As CRecord_Complex = Nothing
      If Not (nli Is Nothing) Then
         Dim sKey As String = ""
         Dim selOld As ISelectionRecord = MakeSelRecFromCurrentSelection(CTree.EIndexType.Block)
         Dim selNew As ISelectionRecord = Nothing
         Dim index As Integer = 0
         Dim sKeyOut = ""

         ' Starts from the target's node index so it can be advanced by one per inserted note.
         Dim nd As CNode = FindNodeFromKey(ntTarget.p_sKey)
         If Not (nd Is Nothing) Then
            index = nd.p_index
         End If
         Dim zdel As Collections.ObjectModel.Collection(Of CDeletion) = New Collections.ObjectModel.Collection(Of CDeletion)

         ' New notes go right after the target, each one after the previous, keeping the image
         ' order.
         Dim indexNote As Integer = ntTarget.p_index + 1

         For Each ni As Myrtf_NoteTree.CNoteImg In nli.m_zSubNotes
            Dim nt As CNote = New CNote(ni, m_NoteSource)
            ntTarget.p_notesParent.Insert(nt, indexNote)
            indexNote += 1
            index += 1
            ' Each created note is recorded as a Create entry so undo can remove it again.
            zdel.Add(New CDeletion(nt, EDeletionType.Create))
         Next
         Dim zncb As Collections.ObjectModel.Collection(Of CNodeSelectiongBit) = New Collections.ObjectModel.Collection(Of CNodeSelectiongBit)
         ' index now points at the last inserted node; with the target at node 3 and two notes
         ' pasted the selection covers node 5 only.
         zncb.Add(New CNodeSelectiongBit(index, index))
         selNew = New CSelectionRecord_Nodes(sKeyOut, zncb)
         ' The display is reformatted before the selection is applied, so the new nodes exist when
         ' it is selected.
         ReformatAndInvallidate(Nothing, sKey)
         selNew.Apply(Me)

         ' The record is built after the change and not executed, since the notes are already
         ' inserted.
         rc = New CRecord_Complex(Me, Me, sKey, Nothing, Nothing, zdel, Nothing, selOld, selNew)

      End If
      Return rc
   End Function
   '-----------------------------------------------------------------------------------------
   Function InsertNoteListImgAtCe(ByVal nli As Myrtf_NoteTree.CNoteListImg, ByVal ntTarget As Myrtf_NoteTree.CNote, ByVal ceAt As Integer) As CRecord_Complex
      ' Splits ntTarget at ceAt, places the pasted notes between the two halves, and optionally
      ' merges the first pasted note back into the head and the tail into the last pasted note.
      ' All changes are carried out here; the returned record, with its chained secondary records,
      ' undoes them together.
      Dim rc As CRecord_Complex = Nothing
      Dim sel As ISelectionRecord = Nothing
      If Not (nli Is Nothing) Then
         Dim bCaretAtENd As Boolean = ceAt = ntTarget.p_ceLast
         Dim sCarryOnString As String = ""

         Dim ceAt2 As Integer = ceAt
         ' The head and tail halves are copied from the note; neither copy is left empty.
         Dim zcPre As Collections.ObjectModel.Collection(Of Myrtf_NoteTree.IContent) = ntTarget.CopyContentBeforeCe(ceAt2, Myrtf_NoteTree.CNote.EEnsureNotEmpty.yes)
         Dim zcPost As Collections.ObjectModel.Collection(Of Myrtf_NoteTree.IContent) = ntTarget.CopyContentAfterCe(ceAt2, Myrtf_NoteTree.CNote.EEnsureNotEmpty.yes)

         Dim sKey As String = ""
         Dim ntLast As Myrtf_NoteTree.CNote = ntTarget

         Dim ntToBeDot As Myrtf_NoteTree.CNote = Nothing

         ' The target keeps only the head; old and new content are kept in the record for undo and
         ' redo.
         Dim ccTarget As CContentChange = New CContentChange
         ccTarget.m_keyNoteTarget = ntTarget.p_sKey
         ccTarget.m_zNewContent = Myrtf_NoteTree.ModNotes.CopyContentList(zcPre)
         ccTarget.m_zOldContent = ntTarget.CopyContent
         ntTarget.SetNewContent(zcPre)

         Dim zdel As Collections.ObjectModel.Collection(Of CDeletion) = New Collections.ObjectModel.Collection(Of CDeletion)
         ' Pasted notes go immediately after the target, in image order.
         Dim iIndex As Integer = ntTarget.p_index + 1
         Dim iNliCount As Integer = 0
         For Each ni As Myrtf_NoteTree.CNoteImg In nli.m_zSubNotes
            Dim nt As CNote = New CNote(ni, m_NoteSource)
            ntTarget.p_notesParent.Insert(nt, iIndex)
            iIndex += 1
            zdel.Add(New CDeletion(nt, EDeletionType.Create))
            ' ntLast becomes the deepest last descendant of the final pasted note, the point the
            ' tail can be joined to.
            If iNliCount = nli.m_zSubNotes.Count - 1 Then ntLast = nt.GetFurthestDescendant
            iNliCount += 1
         Next

         ' A new note holding the tail goes after the pasted notes, so the order is head, pasted
         ' notes, tail.
         ntToBeDot = New CNote(m_NoteSource)
         ntToBeDot.SetNewContent(zcPost)
         ntTarget.p_notesParent.Insert(ntToBeDot, iIndex)
         iIndex += 1
         zdel.Add(New CDeletion(ntToBeDot, EDeletionType.Create))

         Dim selOld As ISelectionRecord = MakeSelRecFromCurrentSelection(CTree.EIndexType.Block)
         ' By default the caret lands at the start of the tail note.
         sel = New CSelectionRecord_ExactAt(ntToBeDot.p_sKey, 0)
         rc = New CRecord_Complex(Me, Me, sCarryOnString, ccTarget, Nothing, zdel, Nothing, selOld, sel)
         Dim rcSub As CRecord_Complex = Nothing
         ' Top-sticky content joins the line the caret was on: the first pasted note's content is
         ' appended to the target and that note is deleted.
         If nli.p_bIsTopSticky Then
            Dim ntNext As Myrtf_NoteTree.CNote = ntTarget.p_noteNext
            If Not (ntNext Is Nothing) Then
               Dim zdelS As Collections.ObjectModel.Collection(Of CDeletion) = New Collections.ObjectModel.Collection(Of CDeletion)
               Dim iIndexDeath As Integer = 0
               Dim ccS As CContentChange = New CContentChange
               ccS.m_keyNoteTarget = ntTarget.p_sKey
               ccS.m_zOldContent = ntTarget.CopyContent
               ccS.m_zNewContent = MergeContentLists(ntTarget.m_zContentItems, ntNext.m_zContentItems, CTree.EEnsureAlleastOneBlock.yes)
               sKey = ntNext.p_sKey
               zdelS.Add(New CDeletion(ntNext, EDeletionType.Delete))
               ' If the merged note was also the join point for the tail, the tail now joins the
               ' target instead.
               If ntLast Is ntNext Then ntLast = ntTarget
               rcSub = New CRecord_Complex(Me, Me, sCarryOnString, ccS, Nothing, Nothing, zdelS, Nothing, sel)
               ' Secondary records run without updating so that a single reformat at the end
               ' covers all steps.
               rcSub.DoAction(central.ERecActions.None)
               rc.SetSecondaryRecord(rcSub)
            End If
         End If
         ' Bottom-sticky content joins the tail back onto the last pasted line and deletes the
         ' tail note.
         If nli.p_bIsBottomSticky AndAlso Not (ntLast Is Nothing) Then
            Dim zm As Collections.ObjectModel.Collection(Of CMover) = New Collections.ObjectModel.Collection(Of CMover)
            Dim zdelS As Collections.ObjectModel.Collection(Of CDeletion) = New Collections.ObjectModel.Collection(Of CDeletion)
            Dim iIndexDeath As Integer = 0
            Dim ccS As CContentChange = New CContentChange
            ccS.m_keyNoteTarget = ntLast.p_sKey
            ccS.m_zOldContent = ntLast.CopyContent
            ccS.m_zNewContent = MergeContentLists(ntLast.m_zContentItems, ntToBeDot.m_zContentItems, CTree.EEnsureAlleastOneBlock.yes)
            zdelS.Add(New CDeletion(ntToBeDot, EDeletionType.Delete))
            ' The caret offset is read before the merge runs, so the caret lands where the pasted
            ' content ends and the old tail begins. Pasting one sticky line "abc" into "hello
            ' world" at offset 5 gives "helloabc world" with the caret after "abc".
            sel = New CSelectionRecord_ExactAt(ntLast.p_sKey, ntLast.p_ceLast)
            Dim rcTerminal As CRecord_Complex = New CRecord_Complex(Me, Me, sCarryOnString, ccS, zm, Nothing, zdelS, Nothing, sel)
            rcTerminal.DoAction(central.ERecActions.None)
            ' Chaining keeps one undo path: rc, then the top merge, then the bottom merge.
            If Not (rcSub Is Nothing) Then
               rcSub.SetSecondaryRecord(rcTerminal)
            Else
               rc.SetSecondaryRecord(rcTerminal)
            End If
         End If
         ReformatAndInvallidate(Nothing, sCarryOnString)
         sel.Apply(Me)
      End If
      Return rc
   End Function
   '-----------------------------------------------------------------------------------------
   Sub InsertNoteListImgAtCaretWithRecord(ByVal nli As Myrtf_NoteTree.CNoteListImg)
      ' The insert is already carried out, so the record only needs registering.
      Dim rc As CRecord_Complex = InsertNoteListImgAtCaret(nli)
      If Not (rc Is Nothing) Then
         m_RecordCenter.AddAction(rc)
      End If
   End Sub
   '-----------------------------------------------------------------------------------------
   Shared Function MakeNoteListImgFromText(ByVal sText As String) As Myrtf_NoteTree.CNoteListImg
      ' Turns plain text into note images, one per carriage-return-ended line; the result is
      ' marked sticky so it joins the surrounding line.
      Dim nli As Myrtf_NoteTree.CNoteListImg = New Myrtf_NoteTree.CNoteListImg
      Dim s As String = ""
      If sText = "" Then
         ' Empty text still gives one empty note.
         nli.m_zSubNotes.Add(New Myrtf_NoteTree.CNoteImg(""))
      Else
         Dim bFirstChar As Boolean = True
         For Each c As Char In sText
            Select Case c
               Case ControlChars.Cr
                  nli.m_zSubNotes.Add(New Myrtf_NoteTree.CNoteImg(s))
                  s = ""
                  bFirstChar = True
               ' Line feeds and nulls are dropped, so a CR LF pair yields a single break; text
               ' holding only line feeds yields a list with no notes.
               Case ControlChars.NullChar, ControlChars.Lf
               Case " "c
                  ' Spaces before a line's first visible character are dropped; later spaces are
                  ' kept, including trailing ones.
                  If bFirstChar Then
                  Else
                     s = s & c
                  End If
               Case ControlChars.Tab
                  If bFirstChar Then
                  Else
                     ' Leading tabs are dropped; a later tab becomes three spaces, so "  a" Tab
                     ' "b" CR LF "c" gives notes "a   b" and "c".
                     s = s & "   "
                  End If
               Case Else
                  ' Other control characters are discarded and do not end the leading-blank run.
                  If Not Char.IsControl(c) Then
                     s = s & c
                     bFirstChar = False
                  End If
            End Select
         Next
         ' A last line without a carriage return still becomes a note, while text ending in a
         ' carriage return adds no empty note.
         If s <> "" Then
            nli.m_zSubNotes.Add(New Myrtf_NoteTree.CNoteImg(s))
         End If
      End If
      nli.m_bSticky = True

      Return nli
   End Function
   '-----------------------------------------------------------------------------------------
   Sub Cmd_Paste()
      Dim ess As CTree.ESoloBindingState = GetSelectionSoloCharacterization()
      If ess = CTree.ESoloBindingState.Nodes_SoloNode Then  'You can't really write something in a note on a pasted node. (at least not yet)
      Else
         ' Clipboard formats are tried in order: bitmap, then the serialized note buffer, then
         ' plain text as a fallback.
         Dim dat As IDataObject = Clipboard.GetDataObject()
         Dim nliNew As Myrtf_NoteTree.CNoteListImg = Nothing
         Dim snStarter As CNode
         If Not (dat Is Nothing) Then
            Dim zs As String() = dat.GetFormats()
            If dat.GetDataPresent(DataFormats.Bitmap) Then
               snStarter = p_nodeCaretAt
               If Not (snStarter Is Nothing) Then
                  Dim img As Image = DirectCast(dat.GetData(DataFormats.Bitmap), Image)
                  If Not img Is Nothing Then
                     ' The picture is sized for the caret node's scale and becomes a single sticky
                     ' note open at both ends.
                     Dim sz As Size = GetAppropriateImgSize(img, snStarter.p_iNetScale)
                     nliNew = New Myrtf_NoteTree.CNoteListImg
                     nliNew.m_bSticky = True
                     nliNew.m_zSubNotes.Add(New Myrtf_NoteTree.CNoteImg(New MyRtf_Picture.CContent_Picture(sz, img), Myrtf_NoteTree.EEndOpenness.both))
                  End If
               End If
            ElseIf dat.GetDataPresent(GetType(Myrtf_NoteTree.CSerializableBuffer)) Then
               Dim serialBuff As Myrtf_NoteTree.CSerializableBuffer = CType(dat.GetData(GetType(Myrtf_NoteTree.CSerializableBuffer)), Myrtf_NoteTree.CSerializableBuffer)
               If Not (serialBuff Is Nothing) Then
                  Select Case serialBuff.m_sType
                     ' Only buffers of type "NodeImgList" are read; an IOException while reading
                     ' discards the result so the text fallback is tried.
                     Case "NodeImgList"
                        nliNew = New Myrtf_NoteTree.CNoteListImg()
                        Dim ms As System.IO.MemoryStream = New System.IO.MemoryStream(serialBuff.m_buffer)
                        Dim br As System.IO.BinaryReader = New System.IO.BinaryReader(ms)
                        Try
                           nliNew.ReadFromBr_io(br)
                        Catch ex As System.IO.IOException
                           nliNew = Nothing
                        End Try
                  End Select
               End If
            End If

         End If

         If nliNew Is Nothing Then
            Dim sText As String = Clipboard.GetText
            If sText <> "" Then
               nliNew = MakeNoteListImgFromText(sText)
            End If
         End If

         If Not (nliNew Is Nothing) Then
            Dim notesmultiple As Boolean
            ' Content counts as multiple when it is not sticky or holds more than one note.
            notesmultiple = Not nliNew.m_bSticky Or nliNew.m_zSubNotes.Count > 1

            ' The paste goes ahead unless multi-note content would land on a pseudo insertion at a
            ' solo node.
            If Not notesmultiple Or ess <> CTree.ESoloBindingState.PseudoInsertionAtSoloNode Then 'There's never been any need for you to separate your paste from a note.

               Select Case GetSelectionType()
                  Case CTree.ESelType.Content
                     ' Pasting over selected content deletes the selection first, then inserts at
                     ' the key and offset the deletion reports; the insert is chained to the
                     ' deletion so one undo restores both.
                     nliNew.m_bSticky = True
                     Dim sKey As String = ""
                     Dim iCe As Integer = 0
                     Dim rc As CRecord_Complex
                     rc = MakeDeletionRecordWithCurrentSelection(sKey, iCe)
                     If sKey <> "" Then
                        Dim nt As Myrtf_NoteTree.CNote = m_NoteSource.GetNoteFromKey(sKey)
                        If Not (nt Is Nothing) Then
                           rc.DoAction(central.ERecActions.UpdateAndSelect)
                           Dim rcS As central.IRecord = InsertNoteListImgAtCe(nliNew, nt, iCe)
                           If Not (rcS Is Nothing) Then
                              rc.SetSecondaryRecord(rcS)
                              m_RecordCenter.AddAction(rc)
                           End If
                        End If
                     End If
                  Case CTree.ESelType.Insertion
                     InsertNoteListImgAtCaretWithRecord(nliNew)
                  Case CTree.ESelType.Nodes 'Pasting notes on top of nodes
                     snStarter = GetSoloIndicatedNode()
                     If Not (snStarter Is Nothing) Then
                        ' Pasting onto a node selection adds whole notes after the indicated node,
                        ' so stickiness is turned off.
                        nliNew.m_bSticky = False
                        Dim rc As central.IRecord = PasteNodeListImgAfterNote(nliNew, snStarter.m_noteBoundTo)
                        If Not (rc Is Nothing) Then
                           m_RecordCenter.AddAction(rc)
                        End If
                     End If
               End Select
            End If
         End If
      End If
   End Sub
   '-----------------------------------------------------------------------------------------
   Function InsertContentIntoListRecord(ByVal ntAT As CNote, ByVal ceAt As Integer, ByVal cInsert As Myrtf_NoteTree.IContent, ByRef ceStartOfInsertedContent As Integer) As Collections.ObjectModel.Collection(Of Myrtf_NoteTree.IContent)
      ' Builds the content a note would have with cInsert placed at ceAt; the note itself is not
      ' changed, only copies.
      Dim zcPre As Collections.ObjectModel.Collection(Of Myrtf_NoteTree.IContent) = ntAT.CopyContentBeforeCe(ceAt, CNote.EEnsureNotEmpty.yes)
      Dim zcPost As Collections.ObjectModel.Collection(Of Myrtf_NoteTree.IContent) = ntAT.CopyContentAfterCe(ceAt, CNote.EEnsureNotEmpty.yes)

      ' Counts the objects before the insertion point so that position can be found again after
      ' merging, which may renumber offsets.
      Dim iOeCount As Integer = 0
      For Each c As Myrtf_NoteTree.IContent In zcPre
         iOeCount += c.p_iObjectCount
      Next
      zcPre.Add(cInsert)
      Dim zNew As Collections.ObjectModel.Collection(Of Myrtf_NoteTree.IContent) = MergeContentLists(zcPre, zcPost, CTree.EEnsureAlleastOneBlock.yes)
      ' The object count is converted back to an offset in the merged list, favouring the start,
      ' and returned through ceStartOfInsertedContent.
      ceStartOfInsertedContent = Myrtf_NoteTree.CNote.OeToCe(zNew, iOeCount, Myrtf_NoteTree.CNote.EFavour.Start)
      Return zNew
   End Function
   '-----------------------------------------------------------------------------------------
   Function MakeInsertContentRecord(ByVal c As Myrtf_NoteTree.IContent, ByVal ntAt As CNote, ByVal ceAt As Integer) As CRecord_Complex
      Dim index As Integer = 0
      Dim rcStart As CContentChange = New CContentChange
      rcStart.m_keyNoteTarget = ntAt.p_sKey
      ' The new content is computed from copies, so the old content copied next is still the
      ' original.
      rcStart.m_zNewContent = InsertContentIntoListRecord(ntAt, ceAt, c, index)
      rcStart.m_zOldContent = ntAt.CopyContent

      Dim selOld As ISelectionRecord = MakeSelRecFromCurrentSelection(CTree.EIndexType.Block)
      ' The caret goes on the last position of the inserted item: its start offset plus its exact
      ' length minus one.
      Dim selNew As ISelectionRecord = New CSelectionRecord_ExactAt(ntAt.p_sKey, index + c.p_exactLen - 1)
      ' The returned record has not been carried out; callers run it.
      Return New CRecord_Complex(Me, Me, "", rcStart, Nothing, Nothing, Nothing, selOld, selNew)
   End Function
   '-----------------------------------------------------------------------------------------
   Sub InsertContentWithRecord(ByVal c As Myrtf_NoteTree.IContent, ByVal ntAt As CNote, ByVal ceAt As Integer)
      Dim rc = MakeInsertContentRecord(c, ntAt, ceAt)
      ' Carried out first, then registered for undo.
      rc.DoAction(central.ERecActions.UpdateAndSelect)
      m_RecordCenter.AddAction(rc)
   End Sub
   '-----------------------------------------------------------------------------------------
   Sub InsertContentAtSelectionWithRecord(ByVal c As Myrtf_NoteTree.IContent)
      If Not (m_Selection Is Nothing) Then
         ' A selection that is not content makes this do nothing; the caret path runs only when
         ' there is no selection at all.
         If m_Selection.m_selectionType = ESelectionType.Content Then
            Dim rcs As CRecord_Complex
            Dim sKey As String = ""
            Dim index As Integer = 0
            ' The selection is deleted first with a plain update; the insert then redoes with
            ' selection and is chained so one undo reverts both.
            rcs = MakeDeletionRecordWithCurrentSelection(sKey, index)

            If sKey <> "" Then
               rcs.DoAction(central.ERecActions.Update)
               Dim nt As CNote = m_NoteSource.GetNoteFromKey(sKey)
               If Not (nt Is Nothing) Then
                  Dim rc As central.IRecord = MakeInsertContentRecord(c, nt, index)
                  rc.Redo(central.ERecActions.UpdateAndSelect)
                  rcs.SetSecondaryRecord(rc)
               End If
            End If
            ' The deletion record is registered even when no key came back.
            m_RecordCenter.AddAction(rcs)
         End If
      ElseIf Not (p_nodeCaretAt Is Nothing) Then
         Dim nt As CNote = p_nodeCaretAt.m_noteBoundTo
         Dim ce As Integer = p_ceCaretOffset
         InsertContentWithRecord(c, nt, ce)
      End If
   End Sub
   '-----------------------------------------------------------------------------------------
   Public Sub IndentAtSelectionWithRecord(ByVal iDeltaIndent As Integer, ByVal iDeltaHang As Integer)
      ' Does nothing when the selection yields no sibling note groups.
      Dim zng As Collections.ObjectModel.Collection(Of Myrtf_NoteTree.CNoteGroup) = CreateSiblingNoteGroupsFromCurrentSelection()
      If Not (zng Is Nothing) AndAlso zng.Count > 0 Then
         IndentSiblingNoteGroupsWithRecord(zng, iDeltaIndent, iDeltaHang)
      End If

   End Sub
   '-----------------------------------------------------------------------------------------
   Sub Cmd_InsertURL()
      ' Marks the feature flag, then inserts a link built from the dialog's text and address only
      ' when the dialog returns OK.
      RegVerLib.Questionaire.modQuestionaire.g_FeatureFlags = RegVerLib.Questionaire.modQuestionaire.g_FeatureFlags Or RegVerLib.Questionaire.FWaspPadFeatureFlags.alternateoss
      Dim url As MyRtf.mrtf_WLinkProperties = New MyRtf.mrtf_WLinkProperties
      If url.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
         InsertContentAtSelectionWithRecord(New Myrtf_NoteTree.CContent_URL(url.p_sText, url.p_sURL))
      End If
      ' The dialog is disposed whether or not it was confirmed.
      url.Dispose()
   End Sub
   '-----------------------------------------------------------------------------------------
   Sub Cmd_InsertClip()
      RegVerLib.Questionaire.modQuestionaire.g_FeatureFlags = RegVerLib.Questionaire.modQuestionaire.g_FeatureFlags Or RegVerLib.Questionaire.FWaspPadFeatureFlags.clip
      Dim dlgClip As IXTETO.Clip.WClipProperties = New IXTETO.Clip.WClipProperties
      ' Clipboard text, when present, prefills the clip with a default label of "Copy".
      Dim sClip As String = Clipboard.GetText
      If sClip <> "" Then
         dlgClip.p_sClip = sClip
         dlgClip.p_sText = "Copy"
      End If
      If dlgClip.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
         InsertContentAtSelectionWithRecord(New IXTETO.Clip.CContent_Clip(dlgClip.p_sText, dlgClip.p_sClip))
      End If
      ' The dialog is disposed whether or not it was confirmed.
      dlgClip.Dispose()
   End Sub
End Class
End Namespace
