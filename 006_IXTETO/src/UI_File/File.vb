' Defines the File element type and the UI around it: four system fields, a command menu, two
' shared icons, helpers that read a file element or write bytes to disk, and test-data builders.
' MakeFileTypess adds the type to a data-dictionary image. RegisterCmdManagers builds g_cmFile and
' its context strip. GetFileInfo reads the Path, CheckOutPath and CheckedOutTo fields into a
' CFileInfo. The module's SFile field loads the icons into g_ilFile when the module's shared
' fields are initialised. The test module defines an AAA type that holds file references and fills
' the store with sample elements inside one write session.
Option Strict On
Option Explicit On

Imports IXTETO.general.modGeneral
Imports IXTETO.Store.modStoreCommandIDs
Imports IXTETO.Element.modElement
Imports IXTETO.general.modGenerlPublic
Imports IXTETO.Store.modNodes

Namespace UI_File
Friend Class SFile
    ''' <summary>
    ''' Loads the two file icons into g_ilFile. The index globals are set to 0 and 1 to match the
    ''' order of Images.Add on a fresh list, so adding images before or between these calls would
    ''' misalign them. Image.FromFile throws if an icon file is missing.
    ''' </summary>
    Public Sub New()
        g_iImgIndex_FileGeneric = 0
        g_ilFile.Images.Add(Image.FromFile(g_sIconPath() & "/FileGeneric.ico"))
        g_iImgIndex_FileGeneric_NoneLoaded = 1
        g_ilFile.Images.Add(Image.FromFile(g_sIconPath() & "/FileNone.ico"))
    End Sub
End Class

Module modFileTest
    ''' <summary>
    ''' Builds type images only. It adds a new AAA type and a CompRefCol "AAAs" on the user root.
    ''' AAA gets eight solo file references, fileTest to fileTest7, plus a nested AAAs collection of
    ''' its own type and a Files collection. Nothing reaches the real dictionary until
    ''' ApplyChanges_Att_Vali, which runs quietly and shows no errors to the user.
    ''' </summary>
    Private Sub MakeTestDataTypes_File(ByVal store As Store.CStore)
        Dim dbs As Element.CDataBase = store.m_dbs
        Dim ddType As Element.CDataDictionary = dbs.m_DataDictionary
        Dim ddiType As New UI_DataDesign.CDataDictionaryImg(ddType, CType(store.m_dbs, calc.IEnv))
        '...Element types

        Dim etiAAA_type As UI_DataDesign.CElementTypeImg = ddiType.AddElementTypeDefImg(New UI_DataDesign.CElementTypeImg("AAA", 51231))
        ' The existing File type is found by the uid of store.p_etFile.
        Dim etiFile_type As UI_DataDesign.CElementTypeImg = ddiType.FindElementTypeImgFromOriginalUid(store.p_etFile.m_uid)
        Dim etiDoc_type As UI_DataDesign.CElementTypeImg = ddiType.FindElementTypeImgFromOriginalUid(store.p_etDocText.m_uid)

        Dim etiRoot As UI_DataDesign.CElementTypeImg = ddiType.p_ElementTypeDefImg(k_uidEt_UserObjectRoot)
        etiRoot.AddFieldDefImg(New UI_DataDesign.CFieldDefImg(New UI_DataDesign.CFieldDescImg("AAAs", calc.EDataType.CompRefCol, etiAAA_type), 100))

        etiAAA_type.AddFieldDefImg(New UI_DataDesign.CFieldDefImg(New UI_DataDesign.CFieldDescImg("fileTest", calc.EDataType.CompRefSolo, etiFile_type), 0))
        etiAAA_type.AddFieldDefImg(New UI_DataDesign.CFieldDefImg(New UI_DataDesign.CFieldDescImg("fileTest1", calc.EDataType.CompRefSolo, etiFile_type), 0))
        etiAAA_type.AddFieldDefImg(New UI_DataDesign.CFieldDefImg(New UI_DataDesign.CFieldDescImg("fileTest2", calc.EDataType.CompRefSolo, etiFile_type), 0))
        etiAAA_type.AddFieldDefImg(New UI_DataDesign.CFieldDefImg(New UI_DataDesign.CFieldDescImg("fileTest3", calc.EDataType.CompRefSolo, etiFile_type), 0))
        etiAAA_type.AddFieldDefImg(New UI_DataDesign.CFieldDefImg(New UI_DataDesign.CFieldDescImg("fileTest4", calc.EDataType.CompRefSolo, etiFile_type), 0))
        etiAAA_type.AddFieldDefImg(New UI_DataDesign.CFieldDefImg(New UI_DataDesign.CFieldDescImg("fileTest5", calc.EDataType.CompRefSolo, etiFile_type), 0))
        etiAAA_type.AddFieldDefImg(New UI_DataDesign.CFieldDefImg(New UI_DataDesign.CFieldDescImg("fileTest6", calc.EDataType.CompRefSolo, etiFile_type), 0))
        etiAAA_type.AddFieldDefImg(New UI_DataDesign.CFieldDefImg(New UI_DataDesign.CFieldDescImg("fileTest7", calc.EDataType.CompRefSolo, etiFile_type), 0))
        etiAAA_type.AddFieldDefImg(New UI_DataDesign.CFieldDefImg(New UI_DataDesign.CFieldDescImg("AAAs", calc.EDataType.CompRefCol, etiAAA_type), 0))

        etiAAA_type.AddFieldDefImg(New UI_DataDesign.CFieldDefImg(New UI_DataDesign.CFieldDescImg("Files", calc.EDataType.CompRefCol, etiFile_type), 0))
        ddiType.ApplyChanges_Att_Vali(store, ddType, Element.EVolume.Quiet, general.EErrorDisplayedToUser.No)
    End Sub 'MakeTestDataTypes_File

    ''' <summary>
    ''' The types must be applied first, because GetElementType("AAA") resolves the new type from
    ''' the real dictionary. Every element is created between StartWriteSession and EndWriteSession,
    ''' using the same session id.
    ''' </summary>
    Friend Sub MakeTestTypes_File(ByVal store As Store.CStore)
        Dim dbs As Element.CDataBase = store.m_dbs
        Dim ddType As Element.CDataDictionary = dbs.m_DataDictionary
        Dim etiFile_type As Element.CElementType
        Dim etiAAA_type As Element.CElementType
        MakeTestDataTypes_File(store)
        Dim idSession As Int32 = dbs.StartWriteSession(True)
        etiAAA_type = ddType.GetElementType("AAA")
        etiFile_type = store.p_etFile
        Dim eiid As Element.CElement

        ' Ten AAA elements go under the user root. Only the first is kept in eiid, and it receives
        ' ten children in Files and ten in AAAs, each addressed by field name.
        eiid = store.p_eUserObjectRoot.CreateNewChildElement_AW(etiAAA_type, 100, -999)
        store.p_eUserObjectRoot.CreateNewChildElement_AW(etiAAA_type, 100, -999)
        store.p_eUserObjectRoot.CreateNewChildElement_AW(etiAAA_type, 100, -999)
        store.p_eUserObjectRoot.CreateNewChildElement_AW(etiAAA_type, 100, -999)
        store.p_eUserObjectRoot.CreateNewChildElement_AW(etiAAA_type, 100, -999)
        store.p_eUserObjectRoot.CreateNewChildElement_AW(etiAAA_type, 100, -999)
        store.p_eUserObjectRoot.CreateNewChildElement_AW(etiAAA_type, 100, -999)
        store.p_eUserObjectRoot.CreateNewChildElement_AW(etiAAA_type, 100, -999)
        store.p_eUserObjectRoot.CreateNewChildElement_AW(etiAAA_type, 100, -999)
        store.p_eUserObjectRoot.CreateNewChildElement_AW(etiAAA_type, 100, -999)
        eiid.CreateNewChildElement_AW(store.p_etFile, "Files", -999)
        eiid.CreateNewChildElement_AW(store.p_etFile, "Files", -999)
        eiid.CreateNewChildElement_AW(store.p_etFile, "Files", -999)
        eiid.CreateNewChildElement_AW(store.p_etFile, "Files", -999)
        eiid.CreateNewChildElement_AW(store.p_etFile, "Files", -999)
        eiid.CreateNewChildElement_AW(store.p_etFile, "Files", -999)
        eiid.CreateNewChildElement_AW(store.p_etFile, "Files", -999)
        eiid.CreateNewChildElement_AW(store.p_etFile, "Files", -999)
        eiid.CreateNewChildElement_AW(store.p_etFile, "Files", -999)
        eiid.CreateNewChildElement_AW(store.p_etFile, "Files", -999)
        eiid.CreateNewChildElement_AW(etiAAA_type, "AAAs", -999)
        eiid.CreateNewChildElement_AW(etiAAA_type, "AAAs", -999)
        eiid.CreateNewChildElement_AW(etiAAA_type, "AAAs", -999)
        eiid.CreateNewChildElement_AW(etiAAA_type, "AAAs", -999)
        eiid.CreateNewChildElement_AW(etiAAA_type, "AAAs", -999)
        eiid.CreateNewChildElement_AW(etiAAA_type, "AAAs", -999)
        eiid.CreateNewChildElement_AW(etiAAA_type, "AAAs", -999)
        eiid.CreateNewChildElement_AW(etiAAA_type, "AAAs", -999)
        eiid.CreateNewChildElement_AW(etiAAA_type, "AAAs", -999)
        eiid.CreateNewChildElement_AW(etiAAA_type, "AAAs", -999)
        dbs.EndWriteSession(idSession)
    End Sub 'MakeTestTypes_File

End Module ' Module modFileTest

Module modFile
    '...type stuff
    Friend Const k_uidFile As Long = 11123563769849
    Friend Const k_sField_File_Path As String = "Path"
    ''' <summary>
    ''' File_MarkTheNonGarbage looks this field up by the literal "Body", so the two strings must
    ''' match.
    ''' </summary>
    Friend Const k_sField_File_Body As String = "Body"
    Friend Const k_sField_File_CheckedOutTo As String = "CheckedOutTo"
    Friend Const k_sField_File_CheckOutPath As String = "CheckOutPath"

    Friend Const k_sEt_FileRef As String = "File"

    Friend Const k_iFile_MaxPathLen As Int32 = 256
    Friend Const k_iFile_MaxNameLen As Int32 = 128

    '...reg key
    Friend Const k_sRegKey_ElFile_LastLoaded As String = "ElFile_LastFileLoaded"

    Friend g_iImgIndex_FileGeneric As Int32
    Friend g_iImgIndex_FileGeneric_NoneLoaded As Int32

    Friend g_cmFile As UI_Commands.CCmdManager
    Friend g_ilFile As New ImageList()
    ''' <summary>
    ''' Created by the module's field initialiser, so the SFile constructor runs once and fills the
    ''' shared g_ilFile.
    ''' </summary>
    Private g_SingletonFile As SFile = New SFile

    ''' <summary>
    ''' Must run before anything uses g_cmFile, which stays Nothing until this point. The manager is
    ''' registered without a toolbar. Its name "FileRef" is the name InitToolStrip uses to attach
    ''' the bound-ref context menu strip.
    ''' </summary>
    Friend Sub RegisterCmdManagers(ByVal store As Store.CStore, _
                                   ByVal cmr As UI_Commands.CCmdManager_Repository)
        g_cmFile = New UI_Commands.CCmdManager(Nothing, "FileRef", _
                        modFile.k_sEt_FileRef, GetType(EFileCmds))
        g_cmFile.aAddCommand("Edit", 1, -1, UI_Commands.ECmdType.Click, Keys.None, "")
        g_cmFile.aAddCommand("Read", 2, -1, UI_Commands.ECmdType.Click, Keys.None, "")
        g_cmFile.aAddCommand("Save Local Copy as...", 3, -1, UI_Commands.ECmdType.Click, Keys.None, "")
        g_cmFile.AddSeparator("")
        g_cmFile.aAddCommand("Check Out", 0, -1, UI_Commands.ECmdType.Click, Keys.None, "")
        g_cmFile.aAddCommand("Check In", 4, -1, UI_Commands.ECmdType.Click, Keys.None, "")
        g_cmFile.aAddCommand("Abandon Checkout", 5, -1, UI_Commands.ECmdType.Click, Keys.None, "")
        g_cmFile.AddSeparator("")
        g_cmFile.aAddCommand("Load", 6, -1, UI_Commands.ECmdType.Click, Keys.None, "")
        g_cmFile.aAddCommand("Clear", 7, -1, UI_Commands.ECmdType.Click, Keys.None, "")
        g_cmFile.AddSeparator("")
        g_cmFile.AddHelpMenuItem(store, UI_Help.modHelp.k_linkDescHelpLink_File_Intro, 8, "", UI_Commands.EEnableType.GlobalHelp)
        g_cmFile.AddSeparator("")
        cmr.RegisterCmdManagerWithougToolBar(g_cmFile)
        cmr.InitToolStrip(store, "FileRef", UI_General.modContextMenus.g_contextmenustripEditControl_BoundRef_File)
    End Sub 'RegisterCmdManagers

    Friend Sub MakeFileTypess(ByVal store As Store.CStore, _
                            ByVal ddi As UI_DataDesign.CDataDictionaryImg)
        ' Creates the File type under k_uidFile and tags it. Four system fields are then added
        ' with 1 to 4 as their numeric argument. Path, CheckedOutTo and CheckOutPath are hidden,
        ' and Body is not user-editable.
        Dim etiFile As UI_DataDesign.CElementTypeImg = ddi.AddNewElementType(modFile.k_sEt_FileRef, modFile.k_uidFile)
        etiFile.AddNullTag("Tag_UseFriendly")
        etiFile.AddNullTag("Tag_NonAgrRef")
        etiFile.AddNullTag("Tag_System")
        etiFile.AddNullTag("NotTargetable")
        ' Path is created with size 128, the value of k_iFile_MaxNameLen. CheckOutPath's 256
        ' equals k_iFile_MaxPathLen.
        Dim fdiFileName As UI_DataDesign.CFieldDefImg = store.AddSystemField(etiFile, 1, modFile.k_sField_File_Path, calc.EDataType.Str, 128)
        fdiFileName.AddNullTag("HiddenField")
        Dim fdiFileContent As UI_DataDesign.CFieldDefImg = store.AddSystemField(etiFile, 2, modFile.k_sField_File_Body, calc.EDataType.CompRefCol, 0)
        fdiFileContent.AddNullTag("Tag_NonUserEditable")
        Dim fdiCheckedOutTo As UI_DataDesign.CFieldDefImg = store.AddSystemField(etiFile, 3, modFile.k_sField_File_CheckedOutTo, calc.EDataType.AggReference, 9986786794322)
        fdiCheckedOutTo.AddNullTag("HiddenField")
        Dim fdiCheckOutPath As UI_DataDesign.CFieldDefImg = store.AddSystemField(etiFile, 4, modFile.k_sField_File_CheckOutPath, calc.EDataType.Str, 256)
        fdiCheckOutPath.AddNullTag("HiddenField")
    End Sub 'MakeFileTypess

    ''' <summary>
    ''' Returns Nothing when the element is unoccupied or its Path is blank. m_sName keeps only the
    ''' name.ext part from gSplitFilePath; the directory part is discarded.
    ''' </summary>
    Friend Function GetFileInfo(ByVal store As Store.CStore, _
                                ByVal eiidFile As Element.CEIID) As CFileInfo
        If bIsOccupied(eiidFile) Then
            Dim fiRet As CFileInfo = New CFileInfo
            Dim sFullPath As String = eiidFile.p_e.p_fval_str(modFile.k_sField_File_Path)
            If sFullPath = "" Then Return Nothing
            Dim sName As String = Nothing
            Dim sExtension As String = Nothing
            Dim sNameDotExt As String = Nothing
            Dim sPath As String = Nothing
            Call gSplitFilePath(sFullPath, sPath, sName, sExtension, sNameDotExt)

            fiRet.m_sName = sNameDotExt

            fiRet.m_sCheckOutPath = eiidFile.p_e.p_fval_str(modFile.k_sField_File_CheckOutPath)
            Dim eiidCheckOutTo As Element.CEIID = eiidFile.p_e.p_field(modFile.k_sField_File_CheckedOutTo).p_eiidRef
            ' The checked-out id is read only when the reference exists, is non-empty and is
            ' occupied. The value that ends up kept is the referenced element's "id" field.
            If Not (eiidCheckOutTo Is Nothing OrElse eiidCheckOutTo.p_bEmpty) AndAlso _
                                            eiidCheckOutTo.p_bIsOccupied Then
                fiRet.m_idCheckOutTo = eiidFile.p_e.p_fval_int32(modFile.k_sField_File_CheckedOutTo)
                fiRet.m_idCheckOutTo = eiidCheckOutTo.p_e.p_fval_int32("id")
            End If
            ' -1 is treated as not checked out, so the local-user flag is False. Otherwise the
            ' flag is True only when the id equals store.p_idLocalUser; for example, id 7 with
            ' local user 7 gives True.
            If fiRet.m_idCheckOutTo = -1 Then
                fiRet.m_bCheckOutToLocalUser = False
            Else
                fiRet.m_bCheckOutToLocalUser = CBool(fiRet.m_idCheckOutTo = store.p_idLocalUser)
            End If
            Return fiRet
        End If
        Return Nothing
    End Function 'GetFileInfo
    ''' <summary>
    ''' Writes the buffer out as the file, replacing any file of that name. sErrors gets the reason
    ''' when the file cannot be written.
    ''' </summary>
    Friend Sub CreateFileFromBuffer(ByVal buffer() As Byte, ByVal sFilePath As String, ByRef sErrors As String)
        ' On success sErrors is left as passed in, so callers should clear it first and test it
        ' afterwards. Every exception is caught and reported through sErrors rather than thrown.
        Try
            System.IO.File.WriteAllBytes(sFilePath, buffer)
        Catch ex As Exception
            sErrors = SafeExMsg(ex, "Unable to create " & sFilePath)
        End Try
    End Sub
End Module 'Module modFile
End Namespace
