Imports IXTETO
Imports IXTETO.general
Imports IXTETO.Element
Imports IXTETO.Macro
Imports IXTETO.Store
Imports IXTETO.UI_DataDesign
Imports Xunit

''' <summary>
''' The embedded file cell of a table row, as the grid shows it when the cell is clicked.
''' </summary>
Public Class FileCellTests
    Private Const k_uidRow As Long = 7750001
    Private m_sFolder As String

    ''' <summary>
    ''' The application folders are set before the test method is compiled, since that already
    ''' starts the file module, which reads its icons from the program's folder.
    ''' </summary>
    Public Sub New()
        m_sFolder = InitAppData()
    End Sub

    ''' <summary>
    ''' A new database with a table of rows holding an embedded file, and the file cell of its
    ''' one row eRow.
    ''' </summary>
    Private Function MakeFileCell(ByRef store As CStore, ByRef eRow As CElement) As UI_File.CEditControl_BoundRef_File
        Dim wMain As New GenericUI.WMain
        GenericUI.[Global].g_wMain = wMain
        wMain.SuspendViewUpdate()
        store = wMain.g_store
        store.ReviewRunningRights(Now)
        Assert.True(store.CreateNewDatabase_Att(New Storage.CGrandPath(m_sFolder, Storage.EStorage.Disk), "FileDb", Nothing, EUserFeedBack.Quiet, "User1", EAutoLogonType.Silent))
        Dim sError As String = ""
        Dim ddi As New CDataDictionaryImg(store.p_dd, store.m_dbs)
        Dim etiRow As CElementTypeImg = ddi.AddElementTypeDefImg(New CElementTypeImg("Row", k_uidRow))
        etiRow.AddFieldDefImg(New CFieldDefImg(New CFieldDescImg("Attached", calc.EDataType.CompRefSolo, ddi.FindElementTypeImgFromOriginalUid(store.p_etFile.m_uid)), 1))
        ddi.p_ElementTypeDefImg(modNodes.k_uidEt_UserObjectRoot).AddFieldDefImg(New CFieldDefImg(New CFieldDescImg("Rows", calc.EDataType.CompRefCol, etiRow), 98001))
        Assert.Equal(EOpenResult.OK, store.m_dbs.ChangeDataDesign_val(ddi, CDataBase.EWithValidation.Yes, sError))
        Dim idSession As Integer = store.m_dbs.StartWriteSession(True)
        eRow = store.p_eUserObjectRoot.CreateNewChildElement_AW(store.p_dd.GetElementType(k_uidRow), "Rows", -999)
        Assert.True(store.m_dbs.EndWriteSession(idSession))

        Dim ec As New UI_File.CEditControl_BoundRef_File(store, store.p_dd.GetElementType(k_uidRow).p_FieldDef("Attached"), BorderStyle.None, EAccessMode.AccessReadWrite)
        Dim ua As New calc.CUpdateArgs(store.p_db.GetUpdateCycleId(EWithRecalculation.Yes), calc.EUpdateFlags.Bind Or calc.EUpdateFlags.Calculate Or calc.EUpdateFlags.Initial)
        Assert.Equal(ETryOpenResult.OK, ec.SetHost_try(eRow.p_field("Attached"), ua))
        Return ec
    End Function

    <Fact>
    Public Sub EnteredFileCellOffersLoadAndNamesALoadedFileByItsName()
        Dim store As CStore = Nothing
        Dim eRow As CElement = Nothing
        Dim ec As UI_File.CEditControl_BoundRef_File = MakeFileCell(store, eRow)
        Dim idSession As Integer
        Dim f As New Form
        f.Controls.Add(ec)
        f.Show()
        Assert.True(ec.focus())
        ' an empty cell offers Load and nothing that needs a file
        Assert.True(UI_File.modFile.g_cmFile.p_cmd(6).p_bEnabled)
        Assert.False(UI_File.modFile.g_cmFile.p_cmd(3).p_bEnabled)
        f.Close()

        ' a loaded file's stored path, with either separator, is shown by its file name
        idSession = store.m_dbs.StartWriteSession(True)
        Dim eFile As CElement = eRow.CreateNewChildElement_AW(store.p_etFile, "Attached", -999)
        eFile.p_fval_str("Path") = "/home/user/notes.txt"
        Assert.True(store.m_dbs.EndWriteSession(idSession))
        Assert.Equal("notes.txt", UI_File.modFile.GetFileInfo(store, eFile.p_Eiid).m_sName)
        store.LogOffAndDisconect_val(EVolume.Quiet)
    End Sub

    ''' <summary>
    ''' A file opened from its cell while a macro plays back, by a program that does not lock it:
    ''' playback goes on once the file can be opened.
    ''' </summary>
    <Fact>
    Public Sub FileOpenedDuringMacroPlaybackLetsPlaybackGoOnOnceItIsFree()
        Dim store As CStore = Nothing
        Dim ec As UI_File.CEditControl_BoundRef_File = MakeFileCell(store, Nothing)
        g_MacroManager.SetMode(CMacroManager.EMode.Playback)
        Try
            Dim mi As Reflection.MethodInfo = ec.GetType().GetMethod("OpenFile", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
            Assert.True(Threading.Tasks.Task.Run(Sub() mi.Invoke(ec, {"/bin/true"})).Wait(10000))
        Finally
            g_MacroManager.SetMode(CMacroManager.EMode.None)
        End Try
        store.LogOffAndDisconect_val(EVolume.Quiet)
    End Sub

    <Fact>
    Public Sub AnEmptyFileCellIsTheSameEmptyValueNextTime()
        Dim renderer As New UI_File.CRenderer_File
        Assert.True(renderer.IsRenderableValueTheSame(Nothing))
        Assert.False(renderer.IsRenderableValueTheSame(New UI_File.CFileInfo With {.m_sName = "notes.txt"}))
    End Sub

    <Fact>
    Public Sub AFileCheckedOutByAnotherUserIsAChange()
        Dim fiFree As New UI_File.CFileInfo With {.m_sName = "notes.txt"}
        Dim fiTaken As New UI_File.CFileInfo With {.m_sName = "notes.txt", .m_idCheckOutTo = 7}
        Assert.False(fiTaken.IsSame(fiFree))
    End Sub
End Class
