Imports System.IO
Imports System.Net.Sockets
Imports IXTETO
Imports Xunit

' The seat's activation state lives under Intel_686\Cache (modClient_Friend); each test keeps
' what was there and puts it back.
Public Class ActivationTests
    Implements IDisposable

    ''' <summary>
    ''' Names of the settings that are blanked before each test and put back after it.
    ''' </summary>
    Private ReadOnly m_asKeys() As String = {"Synch", "Bus", "OP12", "OpSynch", "Optimization", "BusWidth"}
    ''' <summary>
    ''' Each setting's value from before the test, or "" if it had none.
    ''' </summary>
    Private m_zSaved As New Dictionary(Of String, String)

    Public Sub New()
        InitAppData()
        For Each sKey As String In m_asKeys
            m_zSaved(sKey) = GetSetting("Intel_686", "Cache", sKey, "")
            ' Each setting is blanked, so the test starts from a seat with no stored activation.
            SaveSetting("Intel_686", "Cache", sKey, "")
        Next
    End Sub

    ''' <summary>
    ''' xUnit disposes the test class after each test, so the saved values are put back even when an
    ''' assertion fails.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        For Each sKey As String In m_asKeys
            SaveSetting("Intel_686", "Cache", sKey, m_zSaved(sKey))
        Next
    End Sub

    ' No licence, or a licence with an activation key that was never issued: evaluation for 30
    ' days from the first run, then nothing.
    <Fact>
    Public Sub SeatWithoutActivation_RunsAsEvaluation()
        Dim iDays As Integer = -1
        ' iDays is set through the ByRef argument; 30 days remain on the first run.
        Assert.Equal(ERunningRights.Evaluation, modClient_public.GetRunningRights(iDays, Now).m_RunningRights)
        Assert.Equal(30, iDays)

        ' With values written to Synch and Bus, the result is still Evaluation.
        SaveSetting("Intel_686", "Cache", "Synch", "ABCDE-12345-FGHIJ")
        SaveSetting("Intel_686", "Cache", "Bus", "ABCDE-FGHJK-LMNPQ-RSTUV")
        Assert.Equal(ERunningRights.Evaluation, modClient_public.GetRunningRights(iDays, Now).m_RunningRights)

        ' Checked 31 days later, the rights drop to None and iDays reads 0.
        Assert.Equal(ERunningRights.None, modClient_public.GetRunningRights(iDays, Now.AddDays(31)).m_RunningRights)
        Assert.Equal(0, iDays)
    End Sub

    ' Tools > Activate: the options dialog, Activate Now, the licence dialog's Submit, and the
    ' service stand-in's refusal shown as "Activation failed."; no key is stored.
    <Fact>
    Public Sub ActivateCommand_AgainstServiceStandIn_ShowsFailure()
        ' The web service setting is pointed at port 8085 on the local machine, where the process
        ' started below listens.
        Global.IXTETO.My.MySettings.Default("IXTETO_com_torritia_www_Service") = "http://127.0.0.1:8085/Service.asmx"
        Dim sFolder As String = AppDomain.CurrentDomain.BaseDirectory
        ' Walks up from the test assembly's folder until a folder holding stubs\ActivationService
        ' is found.
        Do Until Directory.Exists(Path.Combine(sFolder, "stubs", "ActivationService"))
            sFolder = Path.GetDirectoryName(sFolder.TrimEnd(Path.DirectorySeparatorChar))
        Loop
        sFolder = Path.Combine(sFolder, "stubs", "ActivationService")
        ' The service runs as a separate process under mono, given the port and its own folder.
        Dim proc As Process = Process.Start("mono", """" & Path.Combine(sFolder, "bin", "ActivationService.exe") & """ 8085 """ & sFolder & """")
        Dim wMain As GenericUI.WMain = Nothing
        Dim lsTitles As New List(Of String)
        Dim bActivate As Boolean = False
        Dim bSubmitted As Boolean = False
        Dim timer As New Timer With {.Interval = 200}
        AddHandler timer.Tick, Sub()
                                   ' The last visible form opened is the one to answer; nothing is
                                   ' done when there is none or when it is the main window.
                                   Dim f As Form = Application.OpenForms.Cast(Of Form).LastOrDefault(Function(fo) fo.Visible)
                                   If f Is Nothing OrElse f Is wMain Then Return
                                   If TypeOf f Is WActivationOptionsDlg Then
                                       Dim dlg As WActivationOptionsDlg = CType(f, WActivationOptionsDlg)
                                       ' BeginInvoke holds the click until the tick handler
                                       ' returns, so a modal dialog the click opens does not block
                                       ' the tick. The first options dialog after the command gets
                                       ' Activate Now; once any title has been noted, later ones
                                       ' get Continue.
                                       f.BeginInvoke(New Action(AddressOf If(bActivate And lsTitles.Count = 0, dlg.c_btnActivateNow, dlg.c_btnContinue).PerformClick))
                                       Return
                                   End If
                                   lsTitles.Add(f.Text)
                                   If TypeOf f Is UnA_WActivationDlg Then
                                       Dim dlg As UnA_WActivationDlg = CType(f, UnA_WActivationDlg)
                                       ' A second licence dialog is cancelled, which ends the
                                       ' command.
                                       If bSubmitted Then dlg.c_btnCancel.PerformClick() : Return
                                       bSubmitted = True
                                       dlg.c_tbLicenceKey.Text = "ABCDE-12345-FGHIJ"
                                       dlg.c_tbComment.Text = "The build machine's test seat"
                                       f.BeginInvoke(New Action(AddressOf dlg.c_btnSubmit.PerformClick))
                                   Else
                                       ' Any other form is answered with its OK button, with the &
                                       ' accelerator mark ignored, or is closed if it has no such
                                       ' button.
                                       Dim btn As Button = f.Controls.OfType(Of Button).FirstOrDefault(Function(b) b.Text.Replace("&", "") = "OK")
                                       If btn IsNot Nothing Then btn.PerformClick() Else f.Close()
                                   End If
                               End Sub
        Try
            ' Up to 50 tries, 200 ms apart (about 10 seconds), wait for the service to accept
            ' connections; a SocketException means it is not listening yet.
            For i As Integer = 1 To 50
                Try
                    Using tcp As New TcpClient("127.0.0.1", 8085)
                    End Using
                    Exit For
                Catch ex As SocketException
                    Threading.Thread.Sleep(200)
                End Try
            Next
            wMain = New GenericUI.WMain
            timer.Start()
            wMain.Show()
            ' Until this is set, an options dialog that opens with the main window is answered
            ' with Continue.
            bActivate = True
            ' The Tools Activate command shows its dialogs modally, so it returns only once they
            ' have all been closed.
            wMain.DoCommand_Val("Tools", CInt(GenericUI.WMain.ECmdsTools.Activate), Nothing)
        Finally
            timer.Dispose()
            If wMain IsNot Nothing Then wMain.Dispose()
            ' The service process is killed if it is still running, even when the test fails.
            If Not proc.HasExited Then proc.Kill()
        End Try

        Assert.Contains("Activation failed.", lsTitles)
        ' Seeing the failure title and not the cannot-find-server title shows the request reached
        ' the service.
        Assert.DoesNotContain("Unable to find the activation server.", lsTitles)
        ' Bus stays blank, so no activation was stored, and the running rights stay Evaluation.
        Assert.Equal("", GetSetting("Intel_686", "Cache", "Bus", ""))
        Assert.Equal(ERunningRights.Evaluation, wMain.g_store.p_RunninRights)
    End Sub
End Class
