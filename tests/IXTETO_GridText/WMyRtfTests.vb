Imports IXTETO
Imports IXTETO.MyRtf
Imports IXTETO.MyRtf_NodeView
Imports IXTETO.Myrtf_NoteTree
Imports Xunit

Public Class WMyRtfTests

    Private Shared Function TreeOf(ByVal rtf As WMyRtf) As CTree
        For Each c As Control In rtf.Controls
            If TypeOf c Is CTree Then Return CType(c, CTree)
        Next
        Return Nothing
    End Function

    <Fact>
    Public Sub Explore()
        InitAppData()
        Dim rtf As New WMyRtf
        rtf.p_PlainText = "Alpha"
        Dim tree As CTree = TreeOf(rtf)
        Console.WriteLine("A:" & rtf.p_PlainText)
        tree.InsertContentAtSelectionWithRecord(New CContent_Text("Hi "))
        Console.WriteLine("B:" & rtf.p_PlainText & " caret " & tree.p_ceCaretOffset)
        tree.InsertReturnAtCaretWithRecord()
        Console.WriteLine("C:" & rtf.p_PlainText & " caret " & tree.p_ceCaretOffset)
        tree.InsertContentAtSelectionWithRecord(New CContent_Text("Child"))
        tree.TabSelectedSiblingNotesWithRecord()
        Console.WriteLine("D:" & rtf.p_PlainText & "|" & tree.Nodes.Count)
        rtf.Cmd_Undo()
        Console.WriteLine("E:" & rtf.p_PlainText & "|" & tree.Nodes.Count)
        rtf.Cmd_Undo()
        Console.WriteLine("F:" & rtf.p_PlainText & "|" & tree.Nodes.Count)
        Dim buf() As Byte = rtf.GetBinary()
        Dim rtf2 As New WMyRtf
        rtf2.SetBinary(buf)
        Console.WriteLine("G:" & rtf2.p_PlainText)
    End Sub
End Class
