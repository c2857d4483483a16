Imports System.IO
Imports System.Net.Sockets
Imports System.Reflection
Imports Xunit
Imports CustomActions.Act_Shared

' EnsureDeactivation reads the activation state from the stored licence key ("Synch") and
' activation key ("Bus") under Intel_686\Cache; these tests store plain text there, not keys.
Public Class Installer1Tests
    Implements IDisposable

    Private Const k_sDeactivateTitle As String = "Do you want to deactivate the Brabevik License on this computer?"
    Private Const k_sQuestionnaireTitle As String = "BrabeVik 2.0.1 questionnaire"

    ''' <summary>
    ''' These three fields read the stored values before each test, and Dispose writes them back, so
    ''' the tests leave the user's own licence, activation and questionnaire settings as they found
    ''' them.
    ''' </summary>
    Private m_sLicenceKey As String = GetSetting("Intel_686", "Cache", "Synch", "")
    Private m_sActivationKey As String = GetSetting("Intel_686", "Cache", "Bus", "")
    Private m_sQuestionnaireAnswer As String = GetSetting("IXTETO", "RegVerLib", "iTerminalQuestionaireReason", "")

    Public Sub New()
        ' Removes any earlier questionnaire answer, because the questionnaire is skipped for a
        ' user who has already answered it.
        SaveSetting("IXTETO", "RegVerLib", "iTerminalQuestionaireReason", "")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        SaveSetting("Intel_686", "Cache", "Synch", m_sLicenceKey)
        SaveSetting("Intel_686", "Cache", "Bus", m_sActivationKey)
        SaveSetting("IXTETO", "RegVerLib", "iTerminalQuestionaireReason", m_sQuestionnaireAnswer)
        ' The paid flag lives only in memory and one test sets it, so it is reset here before the
        ' next test in the same process.
        RegVerLib.modRegistry.p_bIsPaidfor = False
    End Sub

    Private Sub StoreKeys(ByVal sLicenceKey As String, ByVal sActivationKey As String)
        SaveSetting("Intel_686", "Cache", "Synch", sLicenceKey)
        SaveSetting("Intel_686", "Cache", "Bus", sActivationKey)
    End Sub

    ' Runs EnsureDeactivation, answering No (or closing) every window it opens on this thread;
    ' returns their titles.
    Private Function WindowsShownByEnsureDeactivation() As List(Of String)
        ' Titles are kept once each, because a window can still be open on the next tick.
        Dim lsTitles As New List(Of String)
        ' This is a Windows Forms timer, so its Tick runs on this thread only while a message loop
        ' is pumping, that is, while EnsureDeactivation has a modal window up.
        Dim timer As New Timer With {.Interval = 100}
        AddHandler timer.Tick, Sub()
                                   ' The forms are copied with ToList because closing a form
                                   ' changes Application.OpenForms during the loop. The
                                   ' InvokeRequired filter keeps to forms that were created on
                                   ' this thread.
                                   For Each f As Form In Application.OpenForms.Cast(Of Form).Where(Function(fo) Not fo.InvokeRequired).ToList
                                       If Not lsTitles.Contains(f.Text) Then lsTitles.Add(f.Text)
                                       ' The "&" is removed because it marks an access key, so a
                                       ' button labelled "&No" also matches.
                                       Dim btnNo As Button = f.Controls.OfType(Of Button).FirstOrDefault(Function(b) b.Text.Replace("&", "") = "No")
                                       If btnNo IsNot Nothing Then btnNo.PerformClick() Else f.Close()
                                   Next
                               End Sub
        timer.Start()
        Try
            ' This blocks until every window the call opened has been answered or closed by the
            ' timer.
            Call New Global.CustomActions.Installer1().EnsureDeactivation()
        Finally
            ' The timer is disposed in Finally so it cannot click windows in a later test if
            ' EnsureDeactivation throws.
            timer.Dispose()
        End Try
        Return lsTitles
    End Function

    <Fact>
    Public Sub NotActivated_Unpaid_GetsQuestionnaire()
        StoreKeys("", "")
        Dim lsTitles As List(Of String) = WindowsShownByEnsureDeactivation()
        Assert.Contains(k_sQuestionnaireTitle, lsTitles)
        Assert.DoesNotContain(k_sDeactivateTitle, lsTitles)
    End Sub

    <Fact>
    Public Sub LicenceKeyWithoutActivationKey_CountsAsNotActivated()
        ' A licence key alone does not count as activated, so no deactivation question is shown.
        StoreKeys("SOMELICENCE", "")
        Assert.DoesNotContain(k_sDeactivateTitle, WindowsShownByEnsureDeactivation())
    End Sub

    <Fact>
    Public Sub NotActivated_Paid_GetsNothing()
        StoreKeys("", "")
        ' When the product is paid for and not activated, neither the questionnaire nor the
        ' deactivation question may appear.
        RegVerLib.modRegistry.p_bIsPaidfor = True
        Assert.Empty(WindowsShownByEnsureDeactivation())
    End Sub

    <Fact>
    Public Sub StoredKeys_OfferDeactivation_AndNoKeepsThem()
        StoreKeys("SOMELICENCE", "SOMEACTIVATION")
        Dim lsTitles As List(Of String) = WindowsShownByEnsureDeactivation()
        Assert.Contains(k_sDeactivateTitle, lsTitles)
        Assert.DoesNotContain(k_sQuestionnaireTitle, lsTitles)
        ' Answering No to the deactivation question must leave the stored activation key
        ' unchanged.
        Assert.Equal("SOMEACTIVATION", GetSetting("Intel_686", "Cache", "Bus", ""))
    End Sub

    ' The dialog's web call, made against the activation service stand-in (port 8085, as the
    ' CustomActions settings name it), comes back as the failure that OK_Button_Click reports.
    <Fact>
    Public Sub DeactivationWebCall_AgainstServiceStandIn_Fails()
        Dim sFolder As String = AppDomain.CurrentDomain.BaseDirectory
        Do Until Directory.Exists(Path.Combine(sFolder, "stubs", "ActivationService"))
            sFolder = Path.GetDirectoryName(sFolder.TrimEnd(Path.DirectorySeparatorChar))
        Loop
        sFolder = Path.Combine(sFolder, "stubs", "ActivationService")
        ' The service gets its port and its own folder as arguments.
        Dim proc As Process = Process.Start("mono", """" & Path.Combine(sFolder, "bin", "ActivationService.exe") & """ 8085 """ & sFolder & """")
        Try
            ' This polls up to 50 times, 200 ms apart (about 10 s), until a TCP connection to the
            ' port succeeds, which shows that the service is listening.
            For i As Integer = 1 To 50
                Try
                    Using tcp As New TcpClient("127.0.0.1", 8085)
                    End Using
                    Exit For
                Catch ex As SocketException
                    Threading.Thread.Sleep(200)
                End Try
            Next

            ' The dialog type is not public, so it is created by reflection with non-public
            ' constructors allowed. Its private SafeDeactivationWebCall is then called the same
            ' way.
            Dim dlg As Form = CType(Activator.CreateInstance(GetType(Global.CustomActions.Installer1).Assembly.GetType("CustomActions.Un_WDeactivationDlg"), True), Form)
            Dim r As CDeactivationResult = CType(dlg.GetType.GetMethod("SafeDeactivationWebCall", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(dlg, New Object() {"SOMELICENCE", "SOMECODE"}), CDeactivationResult)
            dlg.Dispose()

            Assert.Equal(EDeActivationResult.DeActivationFailed, r.m_DeActivationResult)
            Assert.NotEqual("", r.m_sComment)
        Finally
            ' The service is killed in Finally so it does not keep holding port 8085 after the
            ' test.
            If Not proc.HasExited Then proc.Kill()
        End Try
    End Sub
End Class
