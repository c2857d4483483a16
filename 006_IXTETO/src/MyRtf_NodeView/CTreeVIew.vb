' Commands and helpers for the note tree view: inserting pictures, tabs and check boxes, sorting
' and moving notes, changing fonts, finding text, and focusing the view on a note or on the root.
' Most edits build a record, apply it with DoAction or Redo, and then add it to m_RecordCenter.
' Each one captures the current selection as a record before applying, so that record can bring
' the selection back. Content scans cross note boundaries through GetNextContent and
' GetPrevContent, which move a by-reference note variable along p_noteBelow or p_noteAbove. The
' find settings are kept in the m_sFind_ and m_bFind_ fields: Cmd_Find sets them, and Cmd_FindNext
' reuses them through FindFrom.
Imports IXTETO.Element

Namespace MyRtf_NodeView
    Partial Friend Class CTree
        Inherits UI_Page.CMargined
        Implements INodelistContainer

        Public Sub Cmd_InsertPicture()
            ' The command runs only for a plain insertion point that has a caret node. With a
            ' range selected, or with no caret node, nothing happens.
            If (GetSelectionType() = ESelType.Insertion) Then
                Dim ntnAt As CNode = p_nodeCaretAt
                If (ntnAt IsNot Nothing) Then
                    RegVerLib.Questionaire.modQuestionaire.g_FeatureFlags = RegVerLib.Questionaire.modQuestionaire.g_FeatureFlags Or RegVerLib.Questionaire.FWaspPadFeatureFlags.ImagePaste
                    ' The dialog starts at the last picture path saved in the registry, or at the
                    ' user's Documents folder if none was saved.
                    Dim sDefaultFile = m_registry.ReadSetting_str(IXTETO.MyRtf.ERegValues.LastLoadPicturePath, "")
                    If sDefaultFile = "" Then
                        sDefaultFile = My.Computer.FileSystem.SpecialDirectories.MyDocuments
                    End If
                    Const sfilter As String = "Jpg(*.jpg)|*.jpg|Bmp(*.bmp)|*.bmp|All(*.*)|*.*"
                    Dim ofd As New OpenFileDialog
                    ofd.FileName = sDefaultFile
                    ofd.Title = "Insert Picture "
                    ofd.CheckFileExists = True
                    ofd.DefaultExt = "ntp"
                    ofd.ValidateNames = True
                    ofd.Filter = sfilter

                    Dim result As System.Windows.Forms.DialogResult = ofd.ShowDialog(Me)
                    If result = Windows.Forms.DialogResult.OK = True Then
                        Dim sNewFile As String = ofd.FileName
                        Dim img As Image
                        ' A file that cannot be loaded as an image is caught here and leaves img
                        ' as Nothing, so the command then ends without inserting anything.
                        Try
                            img = Image.FromFile(sNewFile)
                        Catch ex As Exception
                            img = Nothing
                        End Try

                        If (img IsNot Nothing) Then
                            ' The displayed size uses the caret node's net scale. The content is
                            ' inserted through the recorded path, so it can be undone.
                            Dim size As Size = GetAppropriateImgSize(img, ntnAt.p_iNetScale)
                            InsertContentAtSelectionWithRecord(New MyRtf_Picture.CContent_Picture(size, img))
                            ' The path is remembered only after a successful load, so the next
                            ' dialog opens at the last picture that worked.
                            m_registry.WriteSetting(IXTETO.MyRtf.ERegValues.LastLoadPicturePath, sNewFile)
                        End If
                    End If
                End If
            End If
        End Sub

        ''' --------------------------------------------------------------------------------
        ''' <summary>Use when instertting an image into the tree.</summary>
        ''' <param name="img"></param>
        ''' <param name="iNetScale"></param>
        ''' <returns>The apropriate hight and width.</returns>
        ''' <remarks></remarks>
        ''' --------------------------------------------------------------------------------
        Public Function GetAppropriateImgSize(ByVal img As Image, ByVal iNetScale As Int32) As Size
            ' Height over width keeps the image's proportions. For example, an 800 x 600 image
            ' gives 0.75.
            Dim dRatio As Double = img.Size.Height / img.Size.Width
            Dim fMult As Double = modRtf.modScale.ScaleToMultiplier(iNetScale)

            ' The width is fixed at 15 times the default font's height at scale 0, whatever the
            ' image's own size. With a 20-pixel font height the width is 300.
            Dim iHeightSoft = CInt(modRtf.modScale.GetFont(0, modRtf.CFontDesc.g_dfDefault).m_scFontHeight * 15.0)
            ' The height follows the aspect ratio. With the width of 300 and the ratio of 0.75
            ' above, the height is 225, so the result is Size(300, 225).
            Dim iHeight As Int32 = CInt(iHeightSoft * dRatio)

            Return New Size(iHeightSoft, iHeight)

        End Function

        ''' <summary>
        ''' This walks forward through content, crossing into the notes below. Because ntAt is
        ''' ByRef, the caller's variable ends on the note where the content was found, or on Nothing
        ''' when the tree runs out.
        ''' </summary>
        Public Function GetNextContent(ByRef ntAt As Myrtf_NoteTree.CNote, ByVal c As Myrtf_NoteTree.IContent) As Myrtf_NoteTree.IContent
            Dim bFound As Boolean = False
            Do Until ntAt Is Nothing
                c = ntAt.GetNextContent(c)
                ' When the current note has no more content, c is Nothing at this point. The next
                ' note is therefore asked with Nothing as its starting content.
                If (c IsNot Nothing) Then Return c
                ntAt = ntAt.p_noteBelow
            Loop

            Return Nothing
        End Function

        ''' <summary>
        ''' This mirrors GetNextContent but walks backward through the notes above. ntAt is left on
        ''' the note that holds the returned content, or on Nothing.
        ''' </summary>
        Public Function GetPrevContent(ByRef ntAt As Myrtf_NoteTree.CNote, ByVal c As Myrtf_NoteTree.IContent) As Myrtf_NoteTree.IContent
            Dim bFound As Boolean = False
            Do Until ntAt Is Nothing
                c = ntAt.GetPrevContent(c)
                If (c IsNot Nothing) Then Return c
                ntAt = ntAt.p_noteAbove
            Loop

            Return Nothing
        End Function

        ''' --------------------------------------------------------------------------------
        ''' <summary>
        ''' Returns stence you look back then forwards from the current point in the 
        ''' current note. if it hits the end of the note it keps looking for the next 
        ''' note that hase contentage unteel it necesarily hits the start of the tree
        ''' and backs up from there.
        ''' </summary>
        ''' <param name="cAt"></param>
        ''' <param name="Direction"></param>
        ''' <returns></returns>
        ''' <remarks>Used to figger out what font is should be useing.</remarks>
        ''' --------------------------------------------------------------------------------
        Public Function GetFontDescAtSelection(ByVal ntAt As Myrtf_NoteTree.CNote, ByVal cAt As Myrtf_NoteTree.IContent, ByVal Direction As EDirection) As modRtf.CFontDesc
            ' Content that has its own font description wins at once. cAt must not be Nothing,
            ' because its property is read before any check.
            If cAt.p_FontDesc IsNot Nothing Then
                Return cAt.p_FontDesc
            End If

            Dim fdescFound As modRtf.CFontDesc = Nothing

            Select Case Direction
                Case EDirection.Backwards
                    ' The backward scan stops at the first earlier content with a font
                    ' description. It also stops when GetPrevContent returns Nothing at the top of
                    ' the tree, and then the result is Nothing.
                    Do While fdescFound Is Nothing And Not cAt Is Nothing
                        cAt = GetPrevContent(ntAt, cAt)
                        If cAt IsNot Nothing Then fdescFound = cAt.p_FontDesc
                    Loop
                    Return fdescFound
                Case EDirection.Forwards
                    ' Copies are scanned here because GetNextContent moves the note by reference.
                    ' The backward fallback must still start from the original note and content.
                    Dim cScan As Myrtf_NoteTree.IContent = cAt
                    Dim ntScan As Myrtf_NoteTree.CNote = ntAt
                    Do While fdescFound Is Nothing And Not cScan Is Nothing
                        cScan = GetNextContent(ntScan, cScan)
                        If cScan IsNot Nothing Then fdescFound = cScan.p_FontDesc
                    Loop
                    If fdescFound Is Nothing Then
                        ' you didnt find anything going forwards, so look backwards.
                        fdescFound = GetFontDescAtSelection(ntAt, cAt, EDirection.Backwards)
                    End If

                    Return fdescFound
                Case Else
                    Return Nothing
            End Select
        End Function

        Public Sub InsertTabAtSelection()

            InsertContentAtSelectionWithRecord(New Myrtf_NoteTree.CContent_Tab)

        End Sub

#Region " Cmds "

        Public Sub Cmd_InsertCheckBox()
            ' The checkbox is inserted through the recorded path. The insertion becomes one
            ' undoable action.
            RegVerLib.Questionaire.modQuestionaire.g_FeatureFlags = RegVerLib.Questionaire.modQuestionaire.g_FeatureFlags Or RegVerLib.Questionaire.FWaspPadFeatureFlags.InsertCheckBox
            InsertContentAtSelectionWithRecord(New Myrtf_NoteTree.CContent_CheckBox)
        End Sub

        Public Sub Cmd_Sort(ByVal SortDirection As Myrtf_NoteTree.ESortDirection)
            'do all the sort stuff....
            Dim ntn As CNode = GetSoloIndicatedNode()
            If (ntn IsNot Nothing) Then

                m_FeatureFlags = m_FeatureFlags Or RegVerLib.Questionaire.FWaspPadFeatureFlags.SortByList

                Dim note As Myrtf_NoteTree.CNote = ntn.m_noteBoundTo

                ' Sort returns the siblings in their new order. Each one then gets a mover that
                ' takes it to its position in that array.
                Dim rnod As Myrtf_NoteTree.CNote() = note.p_notesParent.Sort(SortDirection)
                Dim selrecBefore As ISelectionRecord
                Dim sBlank As String = ""
                Dim zMover As New Collections.ObjectModel.Collection(Of CMover)

                Dim i As Int32
                For i = 0 To rnod.Length - 1
                    zMover.Add(New CMover(rnod(i), Nothing, i, CMover.EDelayFromIndex.Yes))
                Next

                ' The selection must be captured before DoAction changes the tree, so that undoing
                ' the sort can restore it.
                selrecBefore = MakeSelRecFromCurrentSelection(EIndexType.Block)

                Dim rec As CRecord_Complex
                ' After the sort, no selection is kept.
                rec = New CRecord_Complex(Me, Me, sBlank, Nothing, zMover, Nothing, Nothing, selrecBefore, New CSelectionRecord_None)
                rec.DoAction(central.ERecActions.UpdateAndSelect)

                m_RecordCenter.AddAction(rec)
            End If

        End Sub

        Public Sub Cmd_Properties()
            ' This needs a caret and no range selection. The properties belong to the block under
            ' the caret.
            If m_natCaret IsNot Nothing And m_Selection Is Nothing Then
                Dim ib As IBlock = m_natCaret.m_nodeAt.GetBlockFromBe(m_natCaret.m_beAt)
                If (ib IsNot Nothing) Then
                    ' The bound content runs its own property editing. The node is then
                    ' reformatted, because the edit may change its size.
                    ib.p_contentBound.ServiceUserPropertyEditRequest(Me)

                    ReformatOneNodeAndPropagateResizeWithInvalidation(m_natCaret.m_nodeAt, EAllwaysPropogate.No)
                End If

            End If
        End Sub

        ''' --------------------------------------------------------------------------------
        ''' <summary>
        ''' Makes a node go down one, swaping places with the node bellow.
        ''' </summary>
        ''' <param name="iDelta">+1 for down one.  -1 for up one.</param>
        ''' <remarks>
        ''' When the node is moved, it still has all its correct ancestors.
        ''' </remarks>
        ''' --------------------------------------------------------------------------------
        Public Sub Cmd_MoveNode(ByVal iDelta As Int32)


            m_FeatureFlags = m_FeatureFlags Or RegVerLib.Questionaire.FWaspPadFeatureFlags.MoveNodesUpAndDown


            Dim TypeBindingType As ESoloBindingState = GetSelectionSoloCharacterization()
            ' Either of these two solo states skips the move and jumps straight to the label at
            ' the end.
            If TypeBindingType = ESoloBindingState.Nodes_SoloNode Then GoTo DoCleanup
            If TypeBindingType = ESoloBindingState.PseudoInsertionAtSoloNode Then GoTo DoCleanup

            Dim ntn As CNode = GetSoloIndicatedNode()
            If (ntn IsNot Nothing) Then

                Dim note As Myrtf_NoteTree.CNote = ntn.m_noteBoundTo
                Dim iCurrentIndex As Int32 = note.p_index
                Dim iNewIndex As Int32
                iNewIndex = iCurrentIndex + iDelta

                ' The target index must stay inside the sibling list. For example, the first note
                ' (index 0) with iDelta -1 gives -1, and the last note with +1 gives Count, so
                ' both are ignored.
                If (iNewIndex >= 0) And (iNewIndex < note.p_notesParent.Count) Then
                    Dim rec As CRecord_Complex
                    Dim selrecAfter As CSelectionRecord_Nodes
                    Dim selrecBefore As ISelectionRecord
                    Dim sBlank As String = ""
                    Dim zMover As New Collections.ObjectModel.Collection(Of CMover)
                    ' One mover takes the note to iNewIndex among its siblings. Afterwards the
                    ' selection is set to the nodes at that new index.
                    zMover.Add(New CMover(note, Nothing, iNewIndex, CMover.EDelayFromIndex.Yes))

                    selrecBefore = MakeSelRecFromCurrentSelection(EIndexType.Block)
                    selrecAfter = New CSelectionRecord_Nodes(sBlank, iNewIndex)

                    rec = New CRecord_Complex(Me, Me, sBlank, Nothing, zMover, Nothing, Nothing, selrecBefore, selrecAfter)
                    rec.DoAction(central.ERecActions.UpdateAndSelect)
                    m_RecordCenter.AddAction(rec)
                End If
            End If

DoCleanup:

        End Sub

        Public Sub Cmd_Font()

            Dim fdialog As New System.Windows.Forms.FontDialog

            fdialog.AllowVerticalFonts = False
            fdialog.AllowScriptChange = True
            fdialog.AllowSimulations = True
            fdialog.ShowColor = False
            fdialog.ScriptsOnly = False
            fdialog.ShowEffects = True
            fdialog.AllowVectorFonts = True


            Dim fd As modRtf.CFontDesc
            Dim FontBeginning As modRtf.CFont
            Dim prnewFont As MyRtf.CPropertiesReport = GetSelectionReport()
            ' The starting font comes from the best font description in the selection report,
            ' resolved at scale 0.
            fd = prnewFont.GetBestFontDesc

            FontBeginning = modRtf.modScale.GetFont(0, fd)

            Dim flDifference As Double = FontBeginning.m_font.Size / FontBeginning.m_font.SizeInPoints
            If Not (FontBeginning Is Nothing) Then fdialog.Font = FontBeginning.m_font

            ' Nothing changes if the dialog is cancelled.
            If fdialog.ShowDialog() = Windows.Forms.DialogResult.OK Then
                Dim newFont As Drawing.Font
                ' The new font takes the family and style from the dialog, keeping the starting
                ' size, in pixel units.
                newFont = New Drawing.Font(fdialog.Font.FontFamily, FontBeginning.m_font.Size,
                                           fdialog.Font.Style, Drawing.GraphicsUnit.Pixel)
                Dim eol As New Collections.ObjectModel.Collection(Of Myrtf_NoteTree.CPropertyValue)

                ' Only the style flags that differ from the starting font are added. Unchanged
                ' styles are left as they are on the selected text.
                If (FontBeginning.m_font.Style And FontStyle.Bold) <> (newFont.Style And FontStyle.Bold) Then
                    eol.Add(New Myrtf_NoteTree.CPropertyValue("Bold", (newFont.Style And FontStyle.Bold) <> 0))
                End If
                If (FontBeginning.m_font.Style And FontStyle.Italic) <> (newFont.Style And FontStyle.Italic) Then
                    eol.Add(New Myrtf_NoteTree.CPropertyValue("Italics", (newFont.Style And FontStyle.Italic) <> 0))
                End If
                If (FontBeginning.m_font.Style And FontStyle.Underline) <> (newFont.Style And FontStyle.Underline) Then
                    eol.Add(New Myrtf_NoteTree.CPropertyValue("Underlined", (newFont.Style And FontStyle.Underline) <> 0))
                End If
                If (FontBeginning.m_font.Style And FontStyle.Underline) <> (newFont.Style And FontStyle.Underline) Then
                    eol.Add(New Myrtf_NoteTree.CPropertyValue("Underlined", (newFont.Style And FontStyle.Underline) <> 0))
                End If

                ' The font family name is always sent, even when it did not change.
                eol.Add(New Myrtf_NoteTree.CPropertyValue("Font", newFont.FontFamily.Name))

                ' A point-size change is turned into a new pixel height, keeping the
                ' pixels-per-point ratio of the starting font. For example, 16 px at 12 pt changed
                ' to 18 pt gives 16 * 18 / 12 = 24.
                If FontBeginning.m_font.SizeInPoints <> fdialog.Font.SizeInPoints Then
                    eol.Add(New Myrtf_NoteTree.CPropertyValue("Height", CInt(FontBeginning.m_font.Size *
                                                                 (fdialog.Font.SizeInPoints / FontBeginning.m_font.SizeInPoints))))
                End If

                ' All the changed properties are applied together as one recorded edit of the
                ' selection.
                AlterSelectionPropertiesWithRecord(eol)
            End If

        End Sub

        Public Sub Cmd_Find()
            Dim WinFind As New MyRtf.WFind
            ' The dialog is filled in from the previous search's settings.
            WinFind.p_bWholeWord = m_bFind_WholeWord
            WinFind.p_bCaseSensitive = m_bFind_CaseSensitive
            WinFind.p_sText = m_sFind_String
            ' A cancelled dialog, or an empty search text, leaves the stored settings unchanged
            ' and does not search.
            If WinFind.ShowDialog(FindForm) = Windows.Forms.DialogResult.OK And
            (WinFind.p_sText = "") = False Then
                RegVerLib.Questionaire.modQuestionaire.g_FeatureFlags = RegVerLib.Questionaire.modQuestionaire.g_FeatureFlags Or RegVerLib.Questionaire.FWaspPadFeatureFlags.FindAndFind
                '--- now those rather cuse edditure parametures 
                m_sFind_String = WinFind.p_sText
                ' For a case-insensitive search the stored text is lowercased. FindFrom lowercases
                ' each note's text too, so the two compare alike.
                If WinFind.p_bCaseSensitive = False Then m_sFind_String = m_sFind_String.ToLower
                m_bFind_CaseSensitive = WinFind.p_bCaseSensitive
                m_bFind_WholeWord = WinFind.p_bWholeWord
                ' A new search always starts at the first note of the source, at offset 0.
                FindFrom(Me.m_NoteSource.Notes.Note(0), 0)
            End If
            WinFind.Dispose()
        End Sub

        Public Sub Cmd_FindNext()
            If p_bFindNextAvailable = True And Not (p_nodeCaretAt Is Nothing) Then
                ' The search continues in the caret's note, from the caret offset turned into an
                ' index in the note's plain text.
                FindFrom(p_nodeCaretAt.m_noteBoundTo, p_nodeCaretAt.m_noteBoundTo.CExactToObjectIndex(p_ceCaretOffset))
            End If
        End Sub

        ''' <summary>
        ''' This searches each note's plain text from oiAt onward, then each later note from offset
        ''' 0. The first match is selected, with the caret at the end of the match. If no match is
        ''' found, a message box is shown.
        ''' </summary>
        Public Sub FindFrom(ByVal ntAt As Myrtf_NoteTree.CNote, ByVal oiAt As Int32)
            Dim bFound As Boolean = False
            Do Until ntAt Is Nothing
                Dim rt As String = ntAt.GetPlainTextCe
                ' A note with empty text, or a start offset past the end of its text, is skipped.
                If (rt = "") = False And oiAt < rt.Length Then
                    If m_bFind_CaseSensitive = False Then
                        rt = rt.ToLower
                    End If
                    Dim iStart As Int32 = 0
                    Dim iFinish As Int32 = 0
                    '--- this remains -1 so long us nomor ceckes are needed.
                    Dim iSt As Int32 = -1
                    Dim ic_Start_Full As Int32
                    Dim ic_Finish_Full As Int32
                    Do
                        ic_Start_Full = 0
                        ic_Finish_Full = 0
                        ' IndexOf starts at oiAt. If the match found is rejected, oiAt is moved
                        ' one past it and the search repeats in the same note.
                        iSt = rt.IndexOf(m_sFind_String, oiAt)
                        If iSt <> -1 Then
                            '--- found something.  now i see what to do with it.
                            iStart = iSt
                            ' iFinish is the index of the last matched character, not one past it.
                            iFinish = iStart + m_sFind_String.Length - 1

                            ' The plain-text positions are changed into content positions. The end
                            ' conversion uses iFinish + 1 so that the span covers the last
                            ' character.
                            ic_Start_Full = ntAt.OeToCe(iStart, Myrtf_NoteTree.CNote.EFavour.Start)
                            ic_Finish_Full = ntAt.OeToCe(iFinish + 1, Myrtf_NoteTree.CNote.EFavour.Finish)
                            '=== test for whole word.
                            If m_bFind_WholeWord Then
                                Dim bStartOK As Boolean = False
                                Dim bFinishOK As Boolean = False
                                ' For whole words, each side of the match must be the text's edge,
                                ' a space, or a boundary between contents. For example, searching
                                ' "cat" in "category cat" rejects index 0, because 'e' follows it,
                                ' unless that spot is a content boundary. It then accepts index 9,
                                ' which comes after a space and ends the text.
                                If iStart = 0 Then
                                    ' if a str starts the whole text.
                                    bStartOK = True
                                ElseIf rt.Chars(iStart - 1) = " "c Then
                                    ' if a str is directly preciaded by a space
                                    bStartOK = True
                                Else
                                    ' if the character before is a soft wrap. (crack between contents
                                    bStartOK = ntAt.IsCeAtContentBoundry(ic_Start_Full)
                                End If

                                If iFinish >= rt.Length - 1 Then
                                    ' if the str is at the end of the array
                                    bFinishOK = True
                                ElseIf rt.Chars(iFinish + 1) = " "c Then
                                    ' if a str is directly following by a space
                                    bFinishOK = True
                                Else
                                    ' if the character after is a soft wrap.
                                    bFinishOK = ntAt.IsCeAtContentBoundry(ic_Finish_Full)
                                End If
                                bFound = bStartOK And bFinishOK
                            Else
                                ' if you are not carran about whole words, hay, good.
                                bFound = True
                            End If

                            If bFound Then
                                ' The note is expanded and the view reformatted first, so that a
                                ' view node exists for the note's key before the selection is set.
                                ntAt.ExpandToVisibility()
                                Reformat()
                                Dim nt As CNode = FindNodeFromKey(ntAt.p_sKey)
                                If Not (nt Is Nothing) Then
                                    Dim epStart As CEndPoint
                                    Dim epFinish As CEndPoint
                                    epStart = nt.MakeEndPoint(nt.CeToBe(ic_Start_Full))
                                    epFinish = nt.MakeEndPoint(nt.CeToBe(ic_Finish_Full))
                                    InvalidateSelectionAndCaret()
                                    ' The match is selected from start to finish, and the
                                    ' character entry point goes to the finish, so a following
                                    ' find continues after this match.
                                    SetContentSelection(epStart, epFinish)
                                    SetCharacterEntryLocationFromKeyAndCe(ntAt.p_sKey, ic_Finish_Full)
                                    InvalidateSelectionAndCaret()
                                End If

                            Else
                                ' The retry begins one character after the rejected match. It goes
                                ' on only while there are characters left to check.
                                oiAt = iSt + 1
                                If oiAt < rt.Length - 1 Then
                                    ' if you are not all ready at the end, keep going
                                    GoTo DoFind
                                End If
                            End If
                        End If
                        ' This Exit Do is reached only when there is no match, or when a rejected
                        ' match leaves no room to retry. A retry jumps past it to DoFind, which
                        ' loops back to the IndexOf.
                        Exit Do  '--- if you havent found it by this point, your not going to.
DoFind:
                    Loop
                    ' A match ends the whole search, skipping the later notes and the not-found
                    ' message.
                    If bFound Then GoTo DoCleanup

                End If
                ntAt = ntAt.p_noteBelow
                ' Every later note is searched from its start.
                oiAt = 0
            Loop
            If Not bFound Then
                MsgBox("'" & m_sFind_String & "' not found.", MsgBoxStyle.OkOnly, "Not found.")
            End If

DoCleanup:
            ' The command enablings are reviewed after each search, whether or not it found a
            ' match.
            ReviewCmdEnablings()
        End Sub

        Public Sub FocusOn(ByVal ntFocus As Myrtf_NoteTree.CNote)
            ' With a note given, the view binds to that note's parent list under the note's key.
            ' With Nothing, it binds to the source's top-level notes with an empty key.
            ClearSelectionAndCaret()
            If Not ntFocus Is Nothing Then
                '--- if you sefred a not then look at it.
                Me.BindTo(ntFocus.p_notesParent, ntFocus.p_sKey)
            Else
                '--- if this is nothing, loock at the actual root.
                Me.BindTo(Me.m_NoteSource.Notes, "")
            End If
            Invalidate()
        End Sub

        Public Sub Cmd_Focus()
            Dim ntn As CNode = GetSoloIndicatedNode()

            If (ntn IsNot Nothing) Then
                RegVerLib.Questionaire.modQuestionaire.g_FeatureFlags = RegVerLib.Questionaire.modQuestionaire.g_FeatureFlags Or RegVerLib.Questionaire.FWaspPadFeatureFlags.FocusOnNode

                Dim rec As CRecord_Focus
                ' The record keeps the previous required-node key and the new one, so undo can
                ' bring back the earlier focus. Redo applies the focus.
                rec = New CRecord_Focus(Me, p_skeySoleReqiredNode, ntn.p_sKey, MakeSelRecFromCurrentSelection(EIndexType.Block), New CSelectionRecord_None)
                rec.Redo(central.ERecActions.UpdateAndSelect)
                m_RecordCenter.AddAction(rec)
            End If
        End Sub

        Public Sub Cmd_FocusOnRoot()

            Dim rec As CRecord_Focus
            ' An empty key is passed as the target of the focus.
            rec = New CRecord_Focus(Me, p_skeySoleReqiredNode, "", MakeSelRecFromCurrentSelection(EIndexType.Block), New CSelectionRecord_None)
            rec.Redo(central.ERecActions.UpdateAndSelect)
            m_RecordCenter.AddAction(rec)
        End Sub

#End Region

        Public Property p_bIsVallid() As Boolean Implements INodelistContainer.p_bIsVallid
            Get
                ' This always reports True, and assigning a value has no effect.
                Return True
            End Get
            Set(ByVal value As Boolean)
            End Set
        End Property

        ''' <summary>
        ''' Pairs a rack of nodes with an endpoint.
        ''' </summary>
        Public Class CTopBit
            Public m_rn As CRackOfNodes
            Public m_ep As CEndPoint
            Sub New(ByVal rn As CRackOfNodes, ByVal ep As CEndPoint)
                m_rn = rn
                m_ep = ep
            End Sub
        End Class

        Partial Friend Class CAtInitial
            Public Sub New()
                ' A new instance starts with no end and no endpoint.
                m_End = EEnd.None
                m_ep = Nothing
            End Sub
        End Class

        Public Class CTimerScroll

            Public Sub New()
            End Sub

        End Class

    End Class
End Namespace
