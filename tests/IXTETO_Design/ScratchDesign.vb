Imports IXTETO
Imports Xunit

Public Class ScratchDesign
    <Fact>
    Public Sub Scratch()
        Dim sFolder As String = InitAppData()
        general.PubGen.p_AppData.StartupPath = AppDomain.CurrentDomain.BaseDirectory
        Dim w As New GenericUI.WMain
        GenericUI.Global.g_wMain = w
        Dim b As Boolean = w.g_store.CreateNewDatabase_Att(New Storage.CGrandPath(sFolder, Storage.EStorage.Disk), "Db1", Nothing, general.EUserFeedBack.Quiet, "Tester", Store.EAutoLogonType.Silent)
        Console.WriteLine("created " & b & " full " & w.g_store.p_bFullyConnected)
        Assert.True(b)
    End Sub
End Class
