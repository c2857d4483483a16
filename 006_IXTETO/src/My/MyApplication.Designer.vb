Option Strict On
Option Explicit On


Namespace My

    Partial Friend Class MyApplication

        <Global.System.Diagnostics.DebuggerStepThroughAttribute()> _
        Public Sub New()
            MyBase.New(Global.Microsoft.VisualBasic.ApplicationServices.AuthenticationMode.Windows)
            Me.IsSingleInstance = false
            Me.EnableVisualStyles = true
            Me.SaveMySettingsOnExit = true
            Me.ShutDownStyle = Global.Microsoft.VisualBasic.ApplicationServices.ShutdownMode.AfterMainFormCloses
        End Sub

        <Global.System.Diagnostics.DebuggerStepThroughAttribute()> _
        Protected Overrides Sub OnCreateMainForm()
            ' WMain finds its icons and files through the application's folders.
            Dim AppData As New Global.IXTETO.general.CAppData
            AppData.ExecutablePath = Global.System.Windows.Forms.Application.ExecutablePath
            AppData.LocalUserAppDataPath = Global.System.Windows.Forms.Application.LocalUserAppDataPath
            AppData.StartupPath = Global.System.Windows.Forms.Application.StartupPath
            AppData.UserAppDataPath = Global.System.Windows.Forms.Application.UserAppDataPath
            Global.IXTETO.general.PubGen.p_AppData = AppData
            Me.MainForm = Global.IXTETO.GenericUI.WMain
        End Sub

        ''' <summary>
        ''' Under Mono the message queue's connection threads would keep a macro instance running
        ''' after its window has closed.
        ''' </summary>
        Protected Overrides Sub OnShutdown()
            MyBase.OnShutdown()
            If Global.CmdMessaging.modReceiver.GetLocalAddress() <> "" Then Global.System.Environment.Exit(0)
        End Sub
    End Class
End Namespace
