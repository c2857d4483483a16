Imports System.IO
Imports IXTETO
Imports IXTETO.general
Imports IXTETO.Store
Imports IXTETO.UI_DataDesign
Imports Xunit

Public Class BluePrintTests

    ' Save Template of a design with the program's test row types (AAA to DDD), then a new
    ' database made from that template file has them too.
    <Fact>
    Public Sub Template_SavedAndLoaded_MakesTheRowTypesInANewDatabase()
        Dim sFolder As String = InitAppData()
        Dim wMain As New GenericUI.WMain
        GenericUI.[Global].g_wMain = wMain
        Dim store As CStore = wMain.g_store
        store.ReviewRunningRights(Now) ' what the main window's start does, without its dialog
        Dim GrandPath As New Storage.CGrandPath(sFolder, Storage.EStorage.Disk)
        Assert.True(store.CreateNewDatabase_Att(GrandPath, "Source", Nothing, EUserFeedBack.Quiet, "Designer", EAutoLogonType.Silent))
        MakeDataDesignTestTypes(store)
        Assert.NotNull(store.p_dd.GetElementType("AAA"))

        Dim sFile As String = Path.Combine(sFolder, "Design.dwt")
        Dim BluePrint As New CBluePrint
        BluePrint.Init_val(store, Nothing)
        Using bw As New BinaryWriter(File.Create(sFile))
            BluePrint.WriteToBw_io(store, bw)
        End Using

        Dim sError As String = ""
        Dim BluePrintIn As New CBluePrint
        Assert.True(BluePrintIn.Load(sFile, sError), sError)
        Assert.True(store.CreateNewDatabase_Att(GrandPath, "Target", BluePrintIn, EUserFeedBack.Quiet, "Designer", EAutoLogonType.Silent))
        Assert.True(store.p_bFullyConnected)
        Dim et As Element.CElementType = store.p_dd.GetElementType("AAA")
        Assert.NotNull(et)
        Assert.NotNull(et.p_FieldDef("intTest"))
        Assert.NotNull(store.p_dd.GetElementType("DDD"))
        wMain.Dispose()
    End Sub

    ' Load Template reports an unreadable file with a message rather than failing later.
    <Fact>
    Public Sub Template_MissingFile_FailsWithAMessage()
        Dim sError As String = ""
        Assert.False(New CBluePrint().Load(Path.Combine(InitAppData(), "None.dwt"), sError))
        Assert.NotEqual("", sError)
    End Sub
End Class
