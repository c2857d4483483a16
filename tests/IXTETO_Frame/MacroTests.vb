Imports System.IO
Imports System.Messaging
Imports CmdMessaging
Imports IXTETO.Macro
Imports IXTETO.UI_Commands
Imports TestScript
Imports Xunit

''' <summary>
''' Records acts through g_MacroManager into a macro file, then plays the file back as the master
''' does: each act goes to this instance as a "DoAct" command message and g_MacroManager.Tick runs it.
''' </summary>
Public Class MacroTests
    Implements IDisposable

    Private Const k_sSlave As String = "SlaveFrameTest"

    ''' <summary>
    ''' Writes every recorded act to the macro file, as the master does with the acts it receives.
    ''' </summary>
    Private Class CFileRecorder : Implements IActRecorder
        Friend m_bw As BinaryWriter
        Public Sub Event_ActRecorded(ByVal act As CActt) Implements IActRecorder.Event_ActRecorded
            act.WritToBw(m_bw)
        End Sub
    End Class

    ''' <summary>
    ''' A window that takes acts and commands, noting each one it is given.
    ''' </summary>
    Private Class CWin : Implements IActor, ICmdHandler
        Friend m_zDone As New List(Of String)
        Public Function DoAct(ByVal idAct As String, ByVal arg As CActArg, ByRef bufferAck As Byte()) As String Implements IActor.DoAct
            If arg Is Nothing Then m_zDone.Add(idAct) Else m_zDone.Add(idAct & " " & arg.p_sDescription)
            Return ""
        End Function
        Public Sub DoCommand_Val(ByVal sID As String, ByVal CmdId As Integer, ByVal context As Object) Implements ICmdHandler.DoCommand_Val
            m_zDone.Add(sID & " " & CType(CmdId, ECmd).ToString)
        End Sub
        Public ReadOnly Property p_sWinName() As String Implements ICmdHandler.p_sWinName
            Get
                Return "WinA"
            End Get
        End Property
    End Class

    Public Sub New()
        modReceiver.StopReceving()
        modReceiver.FlushCmdMessageQueue()
        modReceiver.SetLocalAddress(k_sSlave)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        g_MacroManager.SetMode(CMacroManager.EMode.None)
        g_MacroManager.UnRegisterWindow("WinA")
        modReceiver.FlushCmdMessageQueue()
    End Sub

    ''' <summary>
    ''' Sends act to this instance as the master does and runs Tick until it is taken; returns the
    ''' ack text the master receives.
    ''' </summary>
    Private Shared Function PlayAct(ByVal act As CActt, ByVal id As Integer) As String
        Dim ms As New MemoryStream
        act.WritToBw(New BinaryWriter(ms))
        CmdMessaging.CmdMessaging.SendCmdMsg(New CCmdMsg("master", k_sSlave, "DoAct", "", ms.ToArray(), id))
        Using q As New MessageQueue(".\private$\testcommands")
            Dim dtEnd As Date = Date.Now.AddSeconds(10)
            Do While Date.Now < dtEnd
                g_MacroManager.Tick()
                Try
                    Dim msg As Message = q.Peek(TimeSpan.FromMilliseconds(100))
                    msg.BodyStream.Position = 0
                    Dim cm As New CCmdMsg(New BinaryReader(msg.BodyStream))
                    If cm.m_sTo = "master" Then
                        q.Receive()
                        Assert.Equal(id, cm.m_id)
                        Return cm.m_sText
                    End If
                Catch ex As MessageQueueException
                End Try
            Loop
        End Using
        Return "no ack"
    End Function

    <Fact>
    Public Sub RecordedActsPlayBackFromMacroFile()
        modTestApp.InitAppData()
        Dim sMacroFile As String = Path.Combine(Path.GetTempPath(), "IXTETO_Macro_" & Guid.NewGuid.ToString("N") & ".mac")
        Dim win As New CWin
        Dim cmr As New CCmdManager_Repository(New WToolBarWindow)
        Dim cm As New CCmdManager("FrameTestCmds", CType(Nothing, IToolBar), "Frame test", GetType(ECmd))
        cmr.RegisterCmdManagerWithougToolBar(cm)
        Dim cmd As CCmd = cm.aAddCommand("Find", ECmd.Find, -1, ECmdType.Click, Keys.None)
        cmr.EnableCmdManager("FrameTestCmds", win)
        cmd.p_bEnabled = True
        g_MacroManager.SetCmdReposatory(cmr)

        ' Record: scrolls in a row keep only the last one.
        Dim rec As New CFileRecorder
        rec.m_bw = New BinaryWriter(File.Create(sMacroFile))
        g_MacroManager.SetActRecorder(rec)
        g_MacroManager.SetMode(CMacroManager.EMode.Recording)
        g_MacroManager.AddActorAct("WinA", k_sActId_Click, New CActArg_Int(3))
        g_MacroManager.AddActorAct("WinA", k_sActId_Scroll, New CActArg_Int(1))
        g_MacroManager.AddActorAct("WinA", k_sActId_Scroll, New CActArg_Int(2))
        g_MacroManager.AddActorAct("WinA", k_sActId_Focus)
        Assert.True(cmd.Execute())
        g_MacroManager.SetActRecorder(Nothing)
        rec.m_bw.Close()
        Assert.Equal({"FrameTestCmds Find"}, win.m_zDone)

        ' Play back.
        win.m_zDone.Clear()
        g_MacroManager.SetMode(CMacroManager.EMode.Playback)
        g_MacroManager.RegisterWindow(win, "WinA")
        modReceiver.StartRecieveing()
        Dim zAcks As New List(Of String)
        Using fs As FileStream = File.OpenRead(sMacroFile)
            Dim br As New BinaryReader(fs)
            Dim id As Integer = 1
            Do While fs.Position < fs.Length
                zAcks.Add(PlayAct(New CActt(br), id))
                id += 1
            Loop
        End Using
        File.Delete(sMacroFile)
        Assert.Equal({"Click 3", "Scroll 2", "Focus", "FrameTestCmds Find"}, win.m_zDone)
        Assert.All(zAcks, Sub(sAck) Assert.Equal("", sAck))

        ' An act for a window that is not registered reports it to the master.
        Assert.Equal("Target actor 'WinB' not found", PlayAct(New CActt(EActType.Actor, "WinB", True, k_sActId_Click, Nothing), 9))
    End Sub

    ''' <summary>
    ''' Started as "SlaveFrameTest Record", the main window records for the master: its placement,
    ''' held as a window change, goes out before the menu command that follows it.
    ''' </summary>
    <Fact>
    Public Sub StartWithRecordArgumentsSendsActsToMaster()
        modTestApp.InitAppData()
        Dim pCommandLine As Reflection.PropertyInfo = GetType(ApplicationServices.ConsoleApplicationBase).GetProperty("InternalCommandLine", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        pCommandLine.SetValue(IXTETO.My.MyProject.Application, Array.AsReadOnly({k_sSlave, "Record"}))
        Try
            Using WMainTests.ContinueEvaluationWhenShown()
                Dim w As New IXTETO.GenericUI.WMain
                w.Show()
                Assert.Equal(Color.LightPink, w.BackColor)
                Dim tsiHelp As ToolStripMenuItem = w.Controls.OfType(Of MenuStrip)().First().Items.OfType(Of ToolStripMenuItem)().Last()
                tsiHelp.DropDownItems.Cast(Of ToolStripItem)().First(Function(i) i.Text.StartsWith("Show 'Getting Started'")).PerformClick()
                w.Close()
            End Using
        Finally
            pCommandLine.SetValue(IXTETO.My.MyProject.Application, Array.AsReadOnly(New String() {}))
        End Try
        Dim zActs As New List(Of String)
        Using q As New MessageQueue(".\private$\testcommands")
            Try
                Do
                    Dim msg As Message = q.Receive(TimeSpan.FromMilliseconds(500))
                    msg.BodyStream.Position = 0
                    Dim cm As New CCmdMsg(New BinaryReader(msg.BodyStream))
                    If cm.m_sTo = "master" Then zActs.Add(New CActt(New BinaryReader(New MemoryStream(cm.m_buffer))).m_idAct)
                Loop
            Catch ex As MessageQueueException
            End Try
        End Using
        Assert.Equal({k_sActId_AlterWindow, k_sActId_Cmd}, zActs)
    End Sub

    ''' <summary>
    ''' Records the acts done in DoActs; returns them from the start.
    ''' </summary>
    Private Shared Function Record(ByVal DoActs As Action) As MemoryStream
        Dim rec As New CFileRecorder
        Dim ms As New MemoryStream
        rec.m_bw = New BinaryWriter(ms)
        g_MacroManager.SetActRecorder(rec)
        g_MacroManager.SetMode(CMacroManager.EMode.Recording)
        DoActs()
        g_MacroManager.SetActRecorder(Nothing)
        ms.Position = 0
        Return ms
    End Function

    ''' <summary>
    ''' A combo named "ComboT" holding "apple" and "pear"; menu is its drop-down list.
    ''' </summary>
    Private Shared Function NamedCombo(ByRef menu As Object) As IXTETO.UI_General.CComboBox
        modTestApp.InitAppData()
        Dim cbo As New IXTETO.UI_General.CComboBox
        cbo.Items.Add("apple")
        cbo.Items.Add("pear")
        cbo.SetWinName("ComboT")
        menu = GetType(IXTETO.UI_General.CComboBox).GetProperty("m_menu", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(cbo)
        Return cbo
    End Function

    ''' <summary>
    ''' F8 pressed on a named combo's list records the combo's state as a check state, the same
    ''' state the combo answers with when the act is played back to it.
    ''' </summary>
    <Fact>
    Public Sub F8OnDropDownListRecordsCheckState()
        Dim menu As Object = Nothing
        Dim cbo As IXTETO.UI_General.CComboBox = NamedCombo(menu)
        Dim ms As MemoryStream = Record(Sub() Assert.True(CBool(menu.GetType().GetMethod("ProcessCmdKey", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(menu, New Object() {New System.Windows.Forms.Message, Keys.F8}))))
        cbo.ClearWinName()

        ' A window change held from an earlier test may come first.
        Dim br As New BinaryReader(ms)
        Dim act As CActt = Nothing
        Do While ms.Position < ms.Length
            act = New CActt(br)
        Loop
        Assert.Equal("CheckState", act.m_idAct)
        Assert.Equal("ComboT", act.m_sTarget)
        Assert.True(act.m_bAckRequired)
        Dim cs As New CCheckState(New BinaryReader(New MemoryStream(act.m_bufferArg)))
        Assert.Equal({"", "apple", "pear"}, cs.p_zSubStates.Cast(Of CCheckState)().Select(Function(c) c.p_sDescription))
        Dim bufferAck As Byte() = Nothing
        Assert.Equal("", cbo.DoAct("CheckState", New CActArg_Text(act.m_textArg, CType(Nothing, BinaryReader)), bufferAck))
        Assert.Equal(act.m_bufferArg, bufferAck)
    End Sub

    ''' <summary>
    ''' A recorded click played back to a check button checks it, as the click did.
    ''' </summary>
    <Fact>
    Public Sub ReplayedClickChecksTheCheckButton()
        Dim btn As New IXTETO.UI_General.CCheckButton
        Dim bufferAck As Byte() = Nothing
        Assert.Equal("", btn.DoAct("Click", New CActArg_Text("x"), bufferAck))
        Assert.True(btn.Checked)
    End Sub

    ''' <summary>
    ''' A page in a tab strip, such as a table's, is named under the strip by its tab's title, so the
    ''' acts inside it reach it in playback; a removed tab's page gives its name up.
    ''' </summary>
    <Fact>
    Public Sub TabPagesAreNamedUnderTheirStrip()
        Dim tabs As New IXTETO.UI_Tabbed.WTabs
        tabs.AddTabWithKey(New IXTETO.UI_General.CPanel, "Alpha", "12")
        tabs.SetWinName("TabsT")
        tabs.AddTabWithKey(New IXTETO.UI_General.CPanel, "Beta", "13")
        Assert.True(g_MacroManager.IsWinRegistered("TabsT.Alpha"))
        Assert.True(g_MacroManager.IsWinRegistered("TabsT.Beta"))
        tabs.RemoveTab(tabs.GetTabByName("Alpha"), IXTETO.UI_Tabbed.WTabs.EWithTearDown.Yes)
        Assert.False(g_MacroManager.IsWinRegistered("TabsT.Alpha"))
        tabs.ClearWinName()
        Assert.False(g_MacroManager.IsWinRegistered("TabsT.Beta"))
    End Sub

    ''' <summary>
    ''' Records the acts done in DoActs, calls Reset and plays back the acts for sTarget as the
    ''' master does; each must be acknowledged with ''.
    ''' </summary>
    Private Shared Sub RecordAndPlayBack(ByVal sTarget As String, ByVal DoActs As Action, ByVal Reset As Action)
        Dim ms As MemoryStream = Record(DoActs)
        Reset()
        g_MacroManager.SetMode(CMacroManager.EMode.Playback)
        modReceiver.StartRecieveing()
        Dim br As New BinaryReader(ms)
        Dim id As Integer = 1
        Do While ms.Position < ms.Length
            Dim act As New CActt(br)
            ' A window change held from an earlier test may come first.
            If act.m_sTarget = sTarget Then Assert.Equal("", PlayAct(act, id))
            id += 1
        Loop
    End Sub

    ''' <summary>
    ''' A pick in a drop-down list, recorded with the item's index and text, picks the same item
    ''' when played back.
    ''' </summary>
    <Fact>
    Public Sub ListPickPlaysBack()
        Dim menu As Object = Nothing
        Dim cbo As IXTETO.UI_General.CComboBox = NamedCombo(menu)
        Dim list As Control = menu.GetType().GetProperty("m_listbox", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(menu)
        RecordAndPlayBack("ComboT.m_menu.list", Sub()
                                                    CType(list, IXTETO.general.CListBox).SelectedIndex = 1
                                                    GetType(Control).GetMethod("OnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(list, {EventArgs.Empty})
                                                    Assert.Equal("pear", cbo.Text)
                                                End Sub, Sub() cbo.Text = "")
        cbo.ClearWinName()
        Assert.Equal("pear", cbo.Text)
    End Sub

    ''' <summary>
    ''' A click on a three-part button, such as New Table, raises its Click once when played back.
    ''' </summary>
    <Fact>
    Public Sub TriButtonClickPlaysBack()
        modTestApp.InitAppData()
        Dim btn As New IXTETO.UI_Page.CTriButton("New Table", Color.Green, 80)
        btn.SetWinName("BtnT")
        Dim iClicks As Integer = 0
        AddHandler btn.Click, Sub() iClicks += 1
        Dim e As New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0)
        ' A mouse click as Mono raises it: down, Click, up.
        RecordAndPlayBack("BtnT", Sub()
                                      For Each sHandler As String In {"OnMouseDown", "OnClick", "OnMouseUp"}
                                          GetType(Control).GetMethod(sHandler, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(btn, {If(sHandler = "OnClick", EventArgs.Empty, e)})
                                      Next
                                  End Sub, Sub() iClicks = 0)
        btn.ClearWinName()
        Assert.Equal(1, iClicks)
    End Sub

    ''' <summary>
    ''' A retitled tab's page, such as a renamed table's, is named after its new title, so a click
    ''' in a new page with the old title plays back into the new page.
    ''' </summary>
    <Fact>
    Public Sub RetitledTabPageTakesItsNewName()
        modTestApp.InitAppData()
        Dim tabs As New IXTETO.UI_Tabbed.WTabs
        tabs.SetWinName("TabsT")
        Dim pnlRenamed As New IXTETO.UI_General.CPanel
        tabs.AddTabWithKey(pnlRenamed, "Animals", "12").EnsureTitle("Cats")
        Dim pnlNew As New IXTETO.UI_General.CPanel
        tabs.AddTabWithKey(pnlNew, "Animals", "13")
        Dim zClicked As New List(Of String)
        AddHandler pnlRenamed.Click, Sub() zClicked.Add("Cats")
        AddHandler pnlNew.Click, Sub() zClicked.Add("Animals")
        RecordAndPlayBack("TabsT.Animals", Sub() GetType(Control).GetMethod("OnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(pnlNew, {EventArgs.Empty}), Sub() zClicked.Clear())
        Assert.True(g_MacroManager.IsWinRegistered("TabsT.Cats"))
        tabs.ClearWinName()
        Assert.Equal({"Animals"}, zClicked)
    End Sub
End Class
