Imports System.IO
Imports IXTETO
Imports IXTETO.general
Imports IXTETO.Element
Imports IXTETO.Store
Imports IXTETO.UI_DataDesign
Imports Xunit

Public Class CStoreDiskTests

    <Fact>
    Public Sub CreateAddRowsReopen()
        Dim sFolder As String = InitAppData()
        PubGen.p_AppData.StartupPath = AppDomain.CurrentDomain.BaseDirectory 'TEMP
        Dim wMain As New GenericUI.WMain
        GenericUI.[Global].g_wMain = wMain
        Dim store As CStore = wMain.g_store
        Dim GrandPath As New Storage.CGrandPath(sFolder, Storage.EStorage.Disk)
        Assert.True(store.CreateNewDatabase_Att(GrandPath, "TestDb", Nothing, EUserFeedBack.Quiet, "User1", EAutoLogonType.Silent))
        Assert.True(store.p_bFullyConnected)
    End Sub
End Class
