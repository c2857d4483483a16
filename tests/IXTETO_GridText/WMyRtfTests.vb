Imports IXTETO.MyRtf
Imports IXTETO.MyRtf_NodeView
Imports IXTETO.Myrtf_NoteTree
Imports Xunit

''' <summary>
''' The rich-text node tree as the program's text editor holds it: a WMyRtf with its CTree.
''' </summary>
Public Class WMyRtfTests

    Private Shared Function TreeOf(ByVal rtf As WMyRtf) As CTree
        For Each c As Control In rtf.Controls
            If TypeOf c Is CTree Then Return CType(c, CTree)
        Next
        Return Nothing
    End Function

    <Fact>
    Public Sub TypeAddNodeUndoAndReadBack()
        InitAppData()
        Dim rtf As New WMyRtf
        rtf.p_PlainText = "Alpha"
        Dim tree As CTree = TreeOf(rtf)

        tree.InsertContentAtSelectionWithRecord(New CContent_Text("Hi "))
        Assert.Equal("Hi Alpha", rtf.p_PlainText)
        tree.InsertReturnAtCaretWithRecord()
        tree.InsertContentAtSelectionWithRecord(New CContent_Text("Next "))
        Assert.Equal("Hi " & vbCrLf & "Next Alpha", rtf.p_PlainText)
        Assert.Equal(2, tree.Nodes.Count)

        Assert.True(rtf.p_bUndoAvailable)
        rtf.Cmd_Undo()
        Assert.Equal("Hi " & vbCrLf & "Alpha", rtf.p_PlainText)
        rtf.Cmd_Undo()
        Assert.Equal("Hi Alpha", rtf.p_PlainText)
        Assert.Equal(1, tree.Nodes.Count)
        rtf.Cmd_Undo()
        Assert.Equal("Alpha", rtf.p_PlainText)
        rtf.Cmd_Redo()
        Assert.Equal("Hi Alpha", rtf.p_PlainText)
    End Sub

    ''' <summary>
    ''' Raises a key or mouse event on the tree as Windows Forms does when the user types or clicks.
    ''' </summary>
    Private Shared Sub Raise(ByVal tree As CTree, ByVal sHandler As String, ByVal e As EventArgs)
        tree.GetType().GetMethod(sHandler, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(tree, New Object() {e})
    End Sub

    Private Shared Function PointAtCe(ByVal tree As CTree, ByVal iNode As Integer, ByVal ce As Integer) As Point
        Dim nd As CNode = tree.Nodes(iNode)
        Dim pt As Point = nd.GetScdFromBe(nd.CeToBe(ce))
        pt.Offset(tree.m_ptDataOffset)
        pt.Offset(1, nd.p_scFontHeight \ 2)
        Return pt
    End Function

    ''' <summary>
    ''' An editor filling the form f, which is shown.
    ''' </summary>
    Private Shared Function ShownRtf(ByVal f As Form) As WMyRtf
        Dim rtf As New WMyRtf With {.Dock = DockStyle.Fill}
        f.Controls.Add(rtf)
        f.Show()
        Return rtf
    End Function

    ''' <summary>
    ''' A press at ptFrom, a move to ptTo with the left button held, and a release there.
    ''' </summary>
    Private Shared Sub SweepWithMouse(ByVal tree As CTree, ByVal ptFrom As Point, ByVal ptTo As Point)
        Raise(tree, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, ptFrom.X, ptFrom.Y, 0))
        Raise(tree, "OnMouseMove", New MouseEventArgs(MouseButtons.Left, 0, ptTo.X, ptTo.Y, 0))
        Raise(tree, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, ptTo.X, ptTo.Y, 0))
    End Sub

    <Fact>
    Public Sub TypedTextAndASweptWordMadeBoldAreKept()
        InitAppData()
        Dim f As New Form With {.Width = 500, .Height = 300}
        Dim rtf As WMyRtf = ShownRtf(f)
        rtf.p_PlainText = ""
        Dim tree As CTree = TreeOf(rtf)
        Dim ptStart As Point = PointAtCe(tree, 0, 0)
        Raise(tree, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, ptStart.X, ptStart.Y, 0))
        Raise(tree, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, ptStart.X, ptStart.Y, 0))
        For Each ch As Char In "one twx"
            Raise(tree, "OnKeyPress", New KeyPressEventArgs(ch))
        Next
        Raise(tree, "OnKeyDown", New KeyEventArgs(Keys.Back))
        Raise(tree, "OnKeyPress", New KeyPressEventArgs("o"c))
        Raise(tree, "OnKeyDown", New KeyEventArgs(Keys.Return))
        For Each ch As Char In "three"
            Raise(tree, "OnKeyPress", New KeyPressEventArgs(ch))
        Next
        Assert.Equal("one two" & vbCrLf & "three", rtf.p_PlainText)

        ' a sweep over "two" selects it, and Bold acts on the selection
        Dim ptFrom As Point = PointAtCe(tree, 0, 4)
        Dim ptTo As Point = PointAtCe(tree, 0, 7)
        SweepWithMouse(tree, ptFrom, ptTo)
        Assert.Equal(CTree.ESelType.Content, tree.GetSelectionType())
        rtf.AlterSelectionPropertiesWithRecord(New ObjectModel.Collection(Of CPropertyValue)({New CPropertyValue("Bold", True)}))

        Dim rtfRead As New WMyRtf
        rtfRead.SetBinary(rtf.GetBinary())
        f.Close()
        Assert.Equal("one two" & vbCrLf & "three", rtfRead.p_PlainText)
        Dim sBold As String = ""
        For Each c As IContent In TreeOf(rtfRead).Nodes(0).m_noteBoundTo.m_zContentItems
            If c.p_FontDesc IsNot Nothing AndAlso c.p_FontDesc.m_chr.p_bBold Then sBold &= c.GetPlainTextVersion()
        Next
        Assert.Equal("two", sBold)
    End Sub

    ''' <summary>
    ''' "bold" made bold, then a sweep from its end into "ital" made italic: the text stays as it
    ''' was typed and only " ital" is italic. The sweep starts on the right of the "d", at the end
    ''' of the bold run.
    ''' </summary>
    <Fact>
    Public Sub ASweepFromTheEndOfAFormattedRunKeepsTheText()
        InitAppData()
        Dim f As New Form With {.Width = 500, .Height = 300}
        Dim rtf As WMyRtf = ShownRtf(f)
        rtf.p_PlainText = "bold italic."
        Dim tree As CTree = TreeOf(rtf)
        For Each sweep As Object() In {New Object() {0, 4, "Bold", 0}, New Object() {4, 10, "Italics", -2}}
            Dim ptFrom As Point = PointAtCe(tree, 0, sweep(0))
            ptFrom.Offset(sweep(3), 0)
            Dim ptTo As Point = PointAtCe(tree, 0, sweep(1))
            SweepWithMouse(tree, ptFrom, ptTo)
            rtf.AlterSelectionPropertiesWithRecord(New ObjectModel.Collection(Of CPropertyValue)({New CPropertyValue(sweep(2), True)}))
        Next

        Dim rtfRead As New WMyRtf
        rtfRead.SetBinary(rtf.GetBinary())
        f.Close()
        Assert.Equal("bold italic.", rtfRead.p_PlainText)
        Dim sItalic As String = ""
        For Each c As IContent In TreeOf(rtfRead).Nodes(0).m_noteBoundTo.m_zContentItems
            If c.p_FontDesc IsNot Nothing AndAlso c.p_FontDesc.m_chr.p_bItalics Then sItalic &= c.GetPlainTextVersion()
        Next
        Assert.Equal(" ital", sItalic)
    End Sub

    ''' <summary>
    ''' The editor inside a row's page: a right click leaves the selection to the context menu,
    ''' Return makes a new line before the page's paragraph can take it, and a run ending in a
    ''' space is laid out with the space's width.
    ''' </summary>
    <Fact>
    Public Sub InAPageTheEditorKeepsItsSelectionItsReturnAndItsSpaces()
        InitAppData()
        Dim f As New Form With {.Width = 500, .Height = 300}
        Dim rtf As WMyRtf = ShownRtf(f)
        rtf.p_PlainText = "one two"
        Dim tree As CTree = TreeOf(rtf)
        Dim ptFrom As Point = PointAtCe(tree, 0, 4)
        Dim ptTo As Point = PointAtCe(tree, 0, 7)
        SweepWithMouse(tree, ptFrom, ptTo)
        Raise(tree, "OnMouseDown", New MouseEventArgs(MouseButtons.Right, 1, ptFrom.X, ptFrom.Y, 0))
        Raise(tree, "OnMouseUp", New MouseEventArgs(MouseButtons.Right, 1, ptFrom.X, ptFrom.Y, 0))
        Assert.Equal(CTree.ESelType.Content, tree.GetSelectionType())

        Dim miProcessCmdKey As Reflection.MethodInfo = tree.GetType().GetMethod("ProcessCmdKey", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
        Assert.True(CBool(miProcessCmdKey.Invoke(tree, New Object() {New Message, Keys.Return})))
        Assert.Equal("one " & vbCrLf, rtf.p_PlainText)

        Using g As Graphics = tree.CreateGraphics()
            Assert.True(CContent_Text.MyMeasureText(g, tree.Font, "one ", 0, 4, IXTETO.UI_General.EDisplayStyle.Screen).Width > CContent_Text.MyMeasureText(g, tree.Font, "one", 0, 3, IXTETO.UI_General.EDisplayStyle.Screen).Width)
        End Using
        f.Close()
    End Sub

    ''' <summary>
    ''' In the main window, the document text's Insert Picture and Insert Hyperlink are clicked
    ''' with the mouse on the tool bar, where it finds them beside the formatting bar, and each
    ''' opens its dialog and inserts a picture and a link.
    ''' </summary>
    <Fact>
    Public Sub InsertPictureAndHyperlinkClickedOnTheToolBarInsertThem()
        Dim sPng As String = IO.Path.Combine(InitAppData(), "dot.png")
        Using bmp As New Bitmap(4, 4)
            bmp.Save(sPng, Imaging.ImageFormat.Png)
        End Using
        Dim t As New Timer With {.Interval = 100}
        AddHandler t.Tick, Sub()
                               For Each f As Form In Application.OpenForms.Cast(Of Form).ToArray()
                                   If TypeOf f Is IXTETO.WActivationOptionsDlg Then
                                       f.BeginInvoke(New Action(AddressOf CType(f, IXTETO.WActivationOptionsDlg).c_btnContinue.PerformClick))
                                   ElseIf TypeOf f Is IXTETO.UI_General.WGenericDlg_HyperLinkPicker Then
                                       For Each tb As TextBox In FindDescendants(f).OfType(Of TextBox)() ' its text and its link
                                           tb.Text = "http://example.com/"
                                       Next
                                       CType(f, IXTETO.UI_General.WGenericDlg).DoOkClicked()
                                   ElseIf f.Modal AndAlso f.AcceptButton IsNot Nothing Then ' the file dialog
                                       FindDescendants(f).OfType(Of ComboBox).First(Function(cb) cb.DropDownStyle = ComboBoxStyle.DropDown).Text = sPng
                                       f.AcceptButton.PerformClick()
                                   End If
                               Next
                           End Sub
        t.Start()
        Dim w As New IXTETO.GenericUI.WMain
        w.Show()
        Dim cmr As IXTETO.UI_Commands.CCmdManager_Repository = CType(GetType(IXTETO.GenericUI.WMain).GetProperty("m_CmdManager_Reposatory", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(w), IXTETO.UI_Commands.CCmdManager_Repository)
        Dim editor As New IXTETO.UI_DocText.CRichTextEditor(w.g_store) With {.Dock = DockStyle.Bottom}
        editor.SetCmdManamgerReposotory(cmr)
        w.Controls.Add(editor)
        Dim rtf As WMyRtf = FindDescendants(editor).OfType(Of WMyRtf).First()
        rtf.p_PlainText = ""
        Assert.True(editor.MyFocus())

        ' a press and release go to the bar the mouse finds at the button's centre, as X delivers them
        Dim tb2 As ToolBar = CType(cmr.GetCmdManager("RTF2").GetToolBar(), ToolBar)
        For Each sTip As String In {"Insert Picture", "Insert Hyperlink"}
            Dim r As Rectangle = tb2.Buttons.Cast(Of ToolBarButton)().First(Function(b) b.ToolTipText = sTip).Rectangle
            Dim ptScreen As Point = tb2.PointToScreen(New Point(r.X + r.Width \ 2, r.Y + r.Height \ 2))
            Dim cHit As Control = w.c_toolbar.GetChildAtPoint(w.c_toolbar.PointToClient(ptScreen), GetChildAtPointSkip.Invisible)
            Dim pt As Point = cHit.PointToClient(ptScreen)
            For Each iMsg As Integer In {&H201, &H202} ' WM_LBUTTONDOWN, WM_LBUTTONUP
                GetType(Control).GetMethod("WndProc", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(cHit, {Message.Create(cHit.Handle, iMsg, New IntPtr(1), New IntPtr(pt.Y << 16 Or pt.X))})
            Next
        Next
        t.Dispose()
        w.Close()
        Assert.Equal("Picture" & "http://example.com/", rtf.p_PlainText)
    End Sub

    ''' <summary>
    ''' The note that the selection's first node shows, once the nodes follow the notes again.
    ''' </summary>
    Private Shared Function SelectedNote(ByVal tree As CTree) As CNote
        tree.Reformat()
        Return tree.m_Selection.m_rnSelectParent(tree.m_Selection.m_zNodeSelectiongBits(0).m_indexTop).m_noteBoundTo
    End Function

    ''' <summary>
    ''' Tab on a note selected as a whole node keeps that note selected, after undo and redo too.
    ''' </summary>
    <Fact>
    Public Sub TabOnASelectedNodeKeepsItSelectedThroughUndoAndRedo()
        InitAppData()
        Dim rtf As New WMyRtf
        rtf.p_PlainText = "A" & vbCrLf & "B" & vbCrLf & "C"
        Dim tree As CTree = TreeOf(rtf)
        Dim noteB As CNote = tree.Nodes(1).m_noteBoundTo
        tree.SetNodesSelection(tree.Nodes, 1, 1)
        tree.TabSelectedSiblingNotesWithRecord()
        Assert.Same(noteB, SelectedNote(tree))
        rtf.Cmd_Undo()
        Assert.Equal("A" & vbCrLf & "B" & vbCrLf & "C", rtf.p_PlainText)
        Assert.Same(noteB, SelectedNote(tree))
        rtf.Cmd_Redo()
        Assert.Same(noteB, SelectedNote(tree))
    End Sub

    ''' <summary>
    ''' Text loaded as a stored value, then edited, is handed on as a finished edit when the editor
    ''' is left.
    ''' </summary>
    <Fact>
    Public Sub AnEditOfLoadedTextIsFinishedOnLeaving()
        InitAppData()
        Dim source As New IXTETO.UI_DocText.CRichTextEditor(Nothing)
        source.p_PlainText = "One"
        Dim editor As New IXTETO.UI_DocText.CRichTextEditor(Nothing)
        editor.SetValue(source.p_Value)
        Dim abFinished() As Byte = Nothing
        AddHandler editor.EditFinished, Sub(sender As Object, e As IXTETO.UI_General.CEventArgs_EditFinished) abFinished = CType(e.m_valueProposed, Byte())
        Dim rtf As WMyRtf = FindDescendants(editor).OfType(Of WMyRtf).First()
        TreeOf(rtf).InsertContentAtSelectionWithRecord(New CContent_Text("First "))
        GetType(IXTETO.UI_DocText.CRichTextEditor).GetMethod("OnValidated", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(editor, {EventArgs.Empty})

        Assert.NotNull(abFinished)
        Dim rtfRead As New WMyRtf
        rtfRead.SetBinary(abFinished)
        Assert.Equal("First One", rtfRead.p_PlainText)
    End Sub

    ''' <summary>
    ''' Loaded text cleared with the Clear command, answered Yes, is handed on as a final edit of
    ''' empty text by the time the editor is left.
    ''' </summary>
    <Fact>
    Public Sub ClearedTextIsFinishedOnLeaving()
        InitAppData()
        Dim source As New IXTETO.UI_DocText.CRichTextEditor(Nothing)
        source.p_PlainText = "One"
        Dim editor As New IXTETO.UI_DocText.CRichTextEditor(New IXTETO.Store.CStore)
        editor.SetValue(source.p_Value)
        Dim eaFinished As IXTETO.UI_General.CEventArgs_EditFinished = Nothing
        AddHandler editor.EditFinished, Sub(sender As Object, e As IXTETO.UI_General.CEventArgs_EditFinished) eaFinished = e
        Using t As New Timer With {.Interval = 100}
            AddHandler t.Tick, Sub() Application.OpenForms.OfType(Of IXTETO.UI_General.WGenericDlg_MsgBox)().FirstOrDefault(Function(f) f.Visible)?.DoOkClicked()
            t.Start()
            editor.DoCommand_Val("RTF3", CInt(IXTETO.UI_General.ECmdsRTF3.Clear), Nothing)
        End Using
        GetType(IXTETO.UI_DocText.CRichTextEditor).GetMethod("OnValidated", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(editor, {EventArgs.Empty})

        Assert.NotNull(eaFinished)
        Assert.Equal(IXTETO.UI_General.EFinality.Final, eaFinished.m_Finality)
        Dim rtfRead As New WMyRtf
        rtfRead.SetBinary(CType(eaFinished.m_valueProposed, Byte()))
        Assert.Equal("", rtfRead.p_PlainText)
    End Sub

    ''' <summary>
    ''' A text with a link is drawn on past the link: the line below it gets ink too.
    ''' </summary>
    <Fact>
    Public Sub TextIsDrawnOnPastALink()
        Dim tr As New IXTETO.general.CTextRender()
        Using bmp As New Bitmap(300, 100), g As Graphics = Graphics.FromImage(bmp), f As New Font(FontFamily.GenericSansSerif, 10)
            g.Clear(Color.White)
            tr.SetText(IXTETO.general.CTextRender.MakeLink("here", "t1") & vbCr & "Next", g, f, f.Height, 300)
            tr.LayoutText(g, True, f, f.Height, Brushes.Black, 0, 0, 300, 0, 0)
            Dim iInked As Integer = 0
            For y As Integer = f.Height To 2 * f.Height - 1
                For x As Integer = 0 To 99
                    If bmp.GetPixel(x, y).R < 128 Then iInked += 1
                Next
            Next
            Assert.True(iInked > 0)
        End Using
    End Sub

    ''' <summary>
    ''' A shorter text set without a layout is laid out whole at the next layout, without reading
    ''' past its end.
    ''' </summary>
    <Fact>
    Public Sub AShorterTextSetUnformattedIsLaidOut()
        Dim tr As New IXTETO.general.CTextRender()
        Using bmp As New Bitmap(300, 100), g As Graphics = Graphics.FromImage(bmp), f As New Font(FontFamily.GenericSansSerif, 10)
            tr.SetText("One Two", g, f, f.Height, 300)
            tr.SetTextUnformatted("One")
            tr.LayoutText(g, False, f, f.Height, Nothing, 0, 0, 300, 0, 0)
            Assert.Equal(f.Height, tr.p_iPreferedHeight)
        End Using
    End Sub

    ''' <summary>
    ''' A word wider than the width, then a Return that ends the text, spaces or no, is laid out as
    ''' one line.
    ''' </summary>
    <Fact>
    Public Sub AReturnAfterAWrappedWordEndsTheText()
        Dim tr As New IXTETO.general.CTextRender()
        Using bmp As New Bitmap(300, 100), g As Graphics = Graphics.FromImage(bmp), f As New Font(FontFamily.GenericSansSerif, 10)
            tr.SetText("Overlong" & vbCr, g, f, f.Height, 10)
            Assert.Equal(f.Height, tr.p_iPreferedHeight)
            tr.SetText("Overlong" & vbCr & " ", g, f, f.Height, 10)
            Assert.Equal(f.Height, tr.p_iPreferedHeight)
        End Using
    End Sub

    <Fact>
    Public Sub SaveAndReadBinary()
        InitAppData()
        Dim editor As New IXTETO.UI_DocText.CRichTextEditor(Nothing)
        editor.p_PlainText = "One" & vbCrLf & "Two"
        Dim abData() As Byte = CType(editor.p_Value, Byte())

        Dim editorRead As New IXTETO.UI_DocText.CRichTextEditor(Nothing)
        editorRead.SetValue(abData)
        Assert.Equal("One" & vbCrLf & "Two", editorRead.p_PlainText)
    End Sub

    <Fact>
    Public Sub BinaryRecordsItsTrueLengthAndDropsUndo()
        InitAppData()
        Dim rtf As New WMyRtf
        rtf.p_PlainText = "One"
        TreeOf(rtf).InsertContentAtSelectionWithRecord(New CContent_Text("First "))
        Dim iTrueLen As Integer
        Dim abData() As Byte = rtf.GetBinary(iTrueLen)
        Assert.Equal(iTrueLen, BitConverter.ToInt32(abData, 2))

        Dim rtfRead As New WMyRtf
        rtfRead.SetBinary(abData)
        Assert.Equal("First One", rtfRead.p_PlainText)
        Assert.False(rtfRead.p_bUndoAvailable)
    End Sub

    <Fact>
    Public Sub BinaryOfUnknownVersionIsRefused()
        InitAppData()
        Dim rtf As New WMyRtf
        rtf.p_PlainText = "Kept"
        Assert.Throws(Of IO.IOException)(Sub() rtf.SetBinary(New Byte() {1, 2, 3, 4, 5, 6}))
        rtf.SetBinary(Nothing)
        Assert.Equal("", rtf.p_PlainText)
    End Sub

    <Fact>
    Public Sub PlainTextSplitsParagraphsAndTrimsLeadingBlanks()
        InitAppData()
        Dim rtf As New WMyRtf
        rtf.p_PlainText = "  a" & vbTab & "b" & vbCrLf & vbTab & "c" & vbCr
        Assert.Equal("a   b" & vbCrLf & "c", rtf.p_PlainText)
    End Sub

    <Fact>
    Public Sub FilePathTypeFollowsTheExtension()
        Assert.Equal(WMyRtf.EFiletype.NodeFile, WMyRtf.GetAndQualifyFilepathType("notes.NTP", WMyRtf.ETreatNoneAs.Text))
        Assert.Equal(WMyRtf.EFiletype.Text, WMyRtf.GetAndQualifyFilepathType("notes.txt", WMyRtf.ETreatNoneAs.NodeFile))
        Assert.Equal(WMyRtf.EFiletype.NodeFile, WMyRtf.GetAndQualifyFilepathType("notes", WMyRtf.ETreatNoneAs.NodeFile))
        Assert.Equal(WMyRtf.EFiletype.Text, WMyRtf.GetAndQualifyFilepathType("notes", WMyRtf.ETreatNoneAs.Text))
    End Sub

    <Fact>
    Public Sub SweptTextIsTheSelectedText()
        InitAppData()
        Dim f As New Form With {.Width = 500, .Height = 300}
        Dim rtf As WMyRtf = ShownRtf(f)
        rtf.p_PlainText = "one two"
        Dim tree As CTree = TreeOf(rtf)
        SweepWithMouse(tree, PointAtCe(tree, 0, 4), PointAtCe(tree, 0, 7))
        Dim sSelected As String = rtf.GetSelectedText()
        f.Close()
        Assert.Equal("two", sSelected)
    End Sub

    <Fact>
    Public Sub NotesPastedOverANodeFollowIt()
        InitAppData()
        Dim rtf As New WMyRtf
        rtf.p_PlainText = "A" & vbCrLf & "B"
        Dim tree As CTree = TreeOf(rtf)
        tree.PasteNodeListImgAfterNote(CTree.MakeNoteListImgFromText("X"), tree.Nodes(0).m_noteBoundTo)
        Assert.Equal("A" & vbCrLf & "X" & vbCrLf & "B", rtf.p_PlainText)
    End Sub
End Class
