''' <summary>
''' Disk databases made and opened from the main window's System menu, with the "/" paths that
''' the file dialog gives under Mono.
''' </summary>
Public Class DiskDatabaseTests
    ''' <summary>
    ''' Path that the timer types into the file dialog. Each test sets it before the System command
    ''' that opens one.
    ''' </summary>
    Private m_sFileName As String
    ''' <summary>
    ''' Titles of the program's own dialogs that the timer confirmed, in the order shown. The
    ''' missing-database test compares this list.
    ''' </summary>
    Private m_zShown As New List(Of String)

    ''' <summary>
    ''' Answers as a user would: continues the evaluation, types m_sFileName into the file dialog,
    ''' and confirms the program's own dialogs (account, logon, messages), noting their titles.
    ''' </summary>
    Private Function AnswerDialogs() As Timer
        ' This is a Windows Forms timer, so it ticks on the UI thread even while a modal dialog
        ' runs its own message loop. That is what lets it answer dialogs that block the test's
        ' call.
        Dim t As New Timer With {.Interval = 100}
        AddHandler t.Tick, Sub()
                               For Each f As Form In Application.OpenForms
                                   If TypeOf f Is IXTETO.WActivationOptionsDlg Then
                                       ' The click is queued with BeginInvoke, so it runs after
                                       ' this tick handler returns rather than inside it.
                                       f.BeginInvoke(New Action(AddressOf CType(f, IXTETO.WActivationOptionsDlg).c_btnContinue.PerformClick))
                                   ElseIf TypeOf f Is IXTETO.UI_General.WGenericDlg AndAlso f.Visible Then
                                       m_zShown.Add(f.Text)
                                       CType(f, IXTETO.UI_General.WGenericDlg).DoOkClicked()
                                   ElseIf f.Modal AndAlso f.AcceptButton IsNot Nothing AndAlso f.Visible Then
                                       ' Any visible modal form with an accept button counts as
                                       ' the file dialog. Its first combo with DropDown style is
                                       ' taken as the file-name box, and First throws if there is
                                       ' none.
                                       Dim cbFile As ComboBox = FindDescendants(f).OfType(Of ComboBox).First(Function(cb) cb.DropDownStyle = ComboBoxStyle.DropDown)
                                       cbFile.Text = m_sFileName
                                       f.AcceptButton.PerformClick()
                                   Else
                                       ' Forms that match no case are skipped, so the search moves
                                       ' on to the next open form.
                                       Continue For
                                   End If
                                   ' At most one dialog is answered per tick; any others wait for
                                   ' the next 100 ms tick.
                                   Exit For
                               Next
                           End Sub
        ' The running timer is returned so that each test's Using block disposes it, which stops
        ' the answering when the test ends.
        t.Start()
        Return t
    End Function

    ''' <summary>
    ''' Starts the main window as the program does, past the evaluation dialog.
    ''' </summary>
    Private Shared Function StartMain() As IXTETO.GenericUI.WMain
        Dim w As New IXTETO.GenericUI.WMain
        w.Show()
        Return w
    End Function

    Private Shared Sub DoSystem(ByVal w As IXTETO.GenericUI.WMain, ByVal cmd As IXTETO.GenericUI.WMain.ECmdsSystem)
        ' Every System command reaches the window as the "System" handler id plus the enum's
        ' integer value.
        w.DoCommand_Val("System", CInt(cmd), Nothing)
    End Sub

    <Xunit.Fact>
    Public Sub CreateOnDiskAtTheChosenPath()
        Dim sFolder As String = modTestApp.InitAppData()
        Using AnswerDialogs()
            Dim w As IXTETO.GenericUI.WMain = StartMain()
            ' A "/" path as the file dialog gives it under Mono. Creating "Alpha" there gives the
            ' folder sFolder/Alpha holding Alpha.rhs, which the next two asserts check.
            m_sFileName = sFolder & "/Alpha"
            DoSystem(w, IXTETO.GenericUI.WMain.ECmdsSystem.NewDatabase)
            Xunit.Assert.Equal("Connected to " & sFolder & "/Alpha/Alpha as '" & Environment.UserName & "' ", w.Text)
            Xunit.Assert.True(IO.File.Exists(sFolder & "/Alpha/Alpha.rhs"))
            DoSystem(w, IXTETO.GenericUI.WMain.ECmdsSystem.cinc_DisconnectFromDatabase)
            w.Close()
        End Using
    End Sub

    <Xunit.Fact>
    Public Sub LoadDisconnectAndReconnectFromTheRecentListAndAtStart()
        Dim sFolder As String = modTestApp.InitAppData()
        Dim sConnected As String = "Connected to " & sFolder & "/Beta/Beta as '" & Environment.UserName & "' "
        Using AnswerDialogs()
            Dim w As IXTETO.GenericUI.WMain = StartMain()
            ' Creates Beta through the store, quietly and without dialogs, so only the connect
            ' path below uses the file dialog.
            Xunit.Assert.True(w.g_store.CreateNewDatabase_Att(New IXTETO.Storage.CGrandPath(sFolder & "/", IXTETO.Storage.EStorage.Disk), "Beta", Nothing, IXTETO.general.EUserFeedBack.Quiet, Environment.UserName, IXTETO.Store.EAutoLogonType.Silent))
            DoSystem(w, IXTETO.GenericUI.WMain.ECmdsSystem.cinc_DisconnectFromDatabase)

            ' Selects the .rhs file that the create above wrote into its own Beta folder.
            m_sFileName = sFolder & "/Beta/Beta.rhs"
            DoSystem(w, IXTETO.GenericUI.WMain.ECmdsSystem.cinc_ConnectToDisk)
            Xunit.Assert.Equal(sConnected, w.Text)
            DoSystem(w, IXTETO.GenericUI.WMain.ECmdsSystem.cinc_DisconnectFromDatabase)
            Xunit.Assert.Equal("Disconnected.", w.Text)
            ' The first recent-list entry is Beta, from the connect above.
            DoSystem(w, IXTETO.GenericUI.WMain.ECmdsSystem.MRU1)
            Xunit.Assert.Equal(sConnected, w.Text)
            ' Closed while logged on, the next start reconnects.
            w.Close()
            ' The previous window was closed while still connected, so this new one reconnects on
            ' start with no command.
            w = StartMain()
            Xunit.Assert.Equal(sConnected, w.Text)
            DoSystem(w, IXTETO.GenericUI.WMain.ECmdsSystem.cinc_DisconnectFromDatabase)
            w.Close()
        End Using
    End Sub

    <Xunit.Fact>
    Public Sub DisconnectFromAMissingDatabaseClearsThePartialConnection()
        Dim sFolder As String = modTestApp.InitAppData()
        Using AnswerDialogs()
            Dim w As IXTETO.GenericUI.WMain = StartMain()
            m_sFileName = sFolder & "/Nope"
            DoSystem(w, IXTETO.GenericUI.WMain.ECmdsSystem.cinc_ConnectToDisk)
            ' Exactly one generic dialog appears, and it is the partial-connection notice.
            Xunit.Assert.Equal({"Partial connection."}, m_zShown)
            Xunit.Assert.Equal("Partially connected to " & sFolder & "/Nope", w.Text)
            DoSystem(w, IXTETO.GenericUI.WMain.ECmdsSystem.cinc_DisconnectFromDatabase)
            Xunit.Assert.Equal("Disconnected.", w.Text)
            w.Close()
        End Using
    End Sub
End Class
