Imports System.IO
Imports TestScript
Imports TestScript.CheckState
Imports TestScript.Interpreter
Imports Xunit

''' <summary>
''' Tests the check-error dialog, and checks that CheckState and text acts round-trip through a
''' binary recording. Each dialog test starts a polling timer and then calls the function that shows
''' the dialog. While the dialog waits, the timer finds it, stores the text of the selected node in
''' each of its two trees in the shared fields, and clicks a button so the call can return. The
''' record tests write an act to a memory stream, rewind it and rebuild the act and its argument
''' from the bytes.
''' </summary>
Public Class WCheckErrorTests
    Private m_sSelectedScript As String
    Private m_sSelectedReturned As String

    ''' <summary>
    ''' Builds Root with children X and Y, where Y holds sLeaf; bWithZ adds Z as a third child.
    ''' Different leaves make two states differ under Y, and leaving out Z makes one state a child
    ''' short under Root.
    ''' </summary>
    Private Shared Function MakeState(ByVal sLeaf As String, ByVal bWithZ As Boolean) As CCheckState
        Dim cs As New CCheckState("Root", Nothing)
        cs.AddSubState("X", 0)
        cs.AddSubState("Y", 0).AddSubState(sLeaf, 0)
        If bWithZ Then cs.AddSubState("Z", 0)
        Return cs
    End Function

    ''' <summary>
    ''' Once the check-error dialog shows, notes the node selected in each tree and clicks sButton.
    ''' </summary>
    Private Function ClickWhenShown(ByVal sButton As String) As Timer
        ' Ticks every 200 ms. The timer stops before clicking so a later tick cannot click again,
        ' and the caller's Using disposes it even if no dialog appeared.
        Dim t As New Timer With {.Interval = 200}
        AddHandler t.Tick, Sub()
                               For Each f As Form In Application.OpenForms
                                   If TypeOf f Is WCheckError Then
                                       t.Stop()
                                       m_sSelectedScript = SelectedText(f, "c_CheckState1")
                                       m_sSelectedReturned = SelectedText(f, "c_CheckState2")
                                       CType(f.Controls.Find(sButton, True)(0), Button).PerformClick()
                                       Exit For
                                   End If
                               Next
                           End Sub
        t.Start()
        Return t
    End Function

    Private Shared Function SelectedText(ByVal f As Form, ByVal sCheckState As String) As String
        ' Each check-state control holds a tree named c_tree, and the first match is taken; this
        ' returns Nothing when no node is selected.
        Dim tree As TreeView = f.Controls.Find(sCheckState, True)(0).Controls.Find("c_tree", True)(0)
        If tree.SelectedNode Is Nothing Then Return Nothing
        Return tree.SelectedNode.Text
    End Function

    <Fact>
    Public Sub ShowsFirstDifferenceAndReportsChosenButton()
        ' Leaves "one" and "two" are the first difference, so each tree should select its own
        ' leaf; No maps to AbortCheck_ContinueWithScript.
        Using ClickWhenShown("c_tbnNo")
            Assert.Equal(ECheckStateErrorResult.AbortCheck_ContinueWithScript, ShowCheckError(MakeState("one", True), MakeState("two", True), "differs"))
        End Using
        Assert.Equal("one", m_sSelectedScript)
        Assert.Equal("two", m_sSelectedReturned)
    End Sub

    <Fact>
    Public Sub MissingSubStateSelectsExtraOneAndParent()
        ' Only the script state has Z, so its tree selects Z and the returned tree selects Z's
        ' parent, Root.
        Using ClickWhenShown("c_btnAccept_1")
            Assert.Equal(ECheckStateErrorResult.AccceptDifference_1, ShowCheckError(MakeState("one", True), MakeState("one", False), "differs"))
        End Using
        Assert.Equal("Z", m_sSelectedScript)
        Assert.Equal("Root", m_sSelectedReturned)
    End Sub

    ''' <summary>
    ''' A recorded CheckState act, written and read back as a macro file does, against the state a
    ''' player returns: the same state passes without a dialog, another one asks and aborts.
    ''' </summary>
    <Fact>
    Public Sub RecordedCheckStateComparesWithReturnedState()
        Dim ms As New MemoryStream
        Dim actRecorded As New CActt(EActType.Actor, "Win", False, "CheckState", New CActArg_CheckState("Combo", MakeState("one", True)))
        actRecorded.WritToBw(New BinaryWriter(ms))
        ' Rewinds the stream so reading starts at the written act.
        ms.Position = 0
        Dim act As New CActt(New BinaryReader(ms))
        Dim arg As New CActArg_CheckState(act.m_textArg, New BinaryReader(New MemoryStream(act.m_bufferArg)))
        Assert.Equal("Combo", arg.p_sText0)
        ' No timer runs here, because an identical state compares as Passed without a dialog.
        Assert.Equal(ECompareResult.Passed, CompareCheckState(arg, MakeState("one", True).MakeBuffer()))
        Using ClickWhenShown("c_btnAbort")
            Assert.Equal(ECompareResult.Failed_Abort, CompareCheckState(arg, MakeState("two", True).MakeBuffer()))
        End Using
    End Sub

    ''' <summary>
    ''' Texts holding the separators read back whole from a recorded act.
    ''' </summary>
    <Fact>
    Public Sub RecordedTextActReadsBackWhole()
        Dim ms As New MemoryStream
        ' The text holds a comma and a colon, and True sets the acknowledgement flag checked
        ' below.
        Dim actRecorded As New CActt(EActType.Cmd, "Main", True, "Cmd", New CActArg_Text("a,1:b", ""))
        actRecorded.WritToBw(New BinaryWriter(ms))
        ms.Position = 0
        Dim act As New CActt(New BinaryReader(ms))
        Assert.Equal("Text", act.m_sArgType)
        Assert.True(act.m_bAckRequired)
        Dim arg As New CActArg_Text(act.m_textArg, New BinaryReader(New MemoryStream(act.m_bufferArg)))
        Assert.Equal("a,1:b", arg.p_sText0)
        Assert.Equal("", arg.p_sText1)
    End Sub
End Class
