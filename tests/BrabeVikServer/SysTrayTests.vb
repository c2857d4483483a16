Imports Xunit

''' <summary>
''' The server as the README starts it, with a system tray program on the display: its tray icon
''' docked, started from the saved settings and quit from the control window.
''' </summary>
Public Class SysTrayTests

    Private Shared Function Run(ByVal sFile As String, ByVal sArgs As String) As Process
        Return Process.Start(New ProcessStartInfo(sFile, sArgs) With {.UseShellExecute = False, .RedirectStandardError = True, .WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory})
    End Function

    <Fact>
    Public Sub QuitEndsTheServerCleanly()
        SaveSetting("DataEaseServer", "general", "SystemFolder", modTestApp.InitAppData())
        Using tray As Process = Run("trayer", "")
            Run("xdotool", "search --sync --name ^panel$").WaitForExit(15000)
            Using server As Process = Run("mono", "BrabeVikServer.exe")
                Try
                    Run("xdotool", "search --sync --name ^Quit$ mousemove --window %1 10 10 click 1").WaitForExit(15000)
                    Assert.True(server.WaitForExit(15000), "still running after Quit")
                    ' Mono's X keyboard set-up now and then writes "Could not set X locale modifiers".
                    Assert.DoesNotContain("Exception", server.StandardError.ReadToEnd())
                    Assert.Equal(0, server.ExitCode)
                Finally
                    If Not server.HasExited Then server.Kill()
                    tray.Kill()
                End Try
            End Using
        End Using
    End Sub
End Class
