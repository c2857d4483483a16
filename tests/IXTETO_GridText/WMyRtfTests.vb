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
End Class
