Imports System.IO
Imports IXTETO.general

' IXTETO keeps global state (the store, the macro manager), so the tests run one at a time.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Gives IXTETO the application folders that its start sets: the program's files (icons,
''' tutorials) beside the test assembly, the user's data in a new temporary folder.
''' </summary>
Friend Module modTestApp
    Friend Function InitAppData() As String
        Dim sUserFolder As String = Path.Combine(Path.GetTempPath(), "IXTETO_Tests_" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(sUserFolder)
        Dim AppData As New CAppData
        AppData.StartupPath = AppDomain.CurrentDomain.BaseDirectory.TrimEnd(Path.DirectorySeparatorChar)
        AppData.ExecutablePath = Path.Combine(AppData.StartupPath, "IXTETO.exe")
        AppData.UserAppDataPath = sUserFolder
        AppData.LocalUserAppDataPath = sUserFolder
        PubGen.p_AppData = AppData
        Return sUserFolder
    End Function

    ''' <summary>
    ''' Every control inside c, children before their own children.
    ''' </summary>
    Friend Function FindDescendants(ByVal c As Control) As IEnumerable(Of Control)
        Return c.Controls.Cast(Of Control).SelectMany(Function(cChild) {cChild}.Concat(FindDescendants(cChild)))
    End Function
End Module
