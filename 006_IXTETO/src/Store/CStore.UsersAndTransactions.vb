' Extends the store with row export and import through binary files and the clipboard, helpers
' that tag element types and fields, user account upkeep, and the undo/redo list of committed
' transactions. A row file holds a marker string, the current database ID and an element image.
' When it is read back, that ID decides whether the image is forced to remote locality. User
' changes run inside a database write session and then resync the user enumeration type in the
' data dictionary. Committed transactions go to the front of m_ztUndoRedoList, and m_indexUndo
' marks the next one to undo.
Imports System.IO
Imports IXTETO.general
Imports IXTETO.calc
Imports IXTETO.Element
Imports IXTETO.Reports
Imports IXTETO.Storage
Imports IXTETO.UI_User
Imports IXTETO.UI_General
Imports IXTETO.UI_DataDesign
Imports IXTETO.tags
Imports IXTETO.UI_Commands
Imports IXTETO.GenericUI


Namespace Store
    Partial Friend Class CStore
        Implements ICmdHandler
        Implements IGarbageControl
        Implements IWinName
        Implements IPermissions
        Implements IMsgQueRentryManagement
        Implements IDbCustomer
        Implements IEnv

        ''' <summary>
        ''' Exports one row and all its subtables to a user-chosen .ele file. The steps are: pick
        ''' the file, load the row tree, check the row still exists, build a deep image, then write
        ''' it. The file stream is closed on every path that opened one, and a failed close
        ''' overrides an earlier success.
        ''' </summary>
        Friend Function Att_DumpElementToFile_Validator(ByVal eiid As CEIID, ByVal LocalityPolicy As ELocalityPolicy, ByVal formParent As Form, ByVal Volume As EVolume) As EOpenResult
            Att_DumpElementToFile_Validator = EOpenResult.OK
            ' Recorded before the file dialog, so the feature counts as used even if the user
            ' cancels.
            SetFeedBackFlag(FBrabeVikFeatureFlags.CopyRowToDisk)
            Dim fileStream As FileStream
            Dim sErrorMsg As String = ""
            ' fileStream stays Nothing unless this returns OK, which is why the close at the end
            ' checks for Nothing first.
            Att_DumpElementToFile_Validator = Att_GetFileStreamFromUser("Row(*.ele)|*.ele", EFileStreamType.Write, formParent, fileStream, eiid.p_sReference)
            If Att_DumpElementToFile_Validator = EOpenResult.OK Then
                ' The whole subtree must be in memory before a deep image is built, or the written
                ' image would lack child rows.
                Att_DumpElementToFile_Validator = eiid.EnsureLoadedAndAllChildren_Val()
                If Att_DumpElementToFile_Validator = EOpenResult.OK Then
                    ' Even after a successful load the row may be gone, for example if another
                    ' user deleted it, so an unoccupied EIID is treated as a failure.
                    If eiid.p_bIsOccupied Then
                        Dim bw As BinaryWriter = New BinaryWriter(fileStream)
                        ' A deep, strong image captures the row with all its descendants; the
                        ' Select below only overrides its locality, and any other policy keeps the
                        ' strong default.
                        Dim Img As New CElementImg(eiid.p_e, EImgDepth.Deep, EImgStength.Stronge, Nothing)
                        Select Case LocalityPolicy
                            Case ELocalityPolicy.ForceToRemote
                                Img.SetLocatlity(EImgStength.Remote)
                            Case ELocalityPolicy.ForceToWeek
                                Img.SetLocatlity(EImgStength.Week)
                        End Select

                        ' Only IOException is caught here; other exceptions from writing propagate
                        ' and skip the close below.
                        Try
                            WriteElementImgToBwFile(Img, bw)
                        Catch ex As IOException
                            Att_DumpElementToFile_Validator = EOpenResult.GeneralFailure
                            sErrorMsg = SafeExMsg(ex, "Internal Error.")
                        End Try
                    Else
                        sErrorMsg = "The data base may have been changed by another user"
                        Att_DumpElementToFile_Validator = EOpenResult.GeneralFailure
                    End If
                Else
                    ' The result keeps whatever non-OK value the load returned, so this message is
                    ' only shown if that value is GeneralFailure.
                    sErrorMsg = "Unable to fetch the target row (and its subtables) from the database."
                End If
            End If
            If Not (fileStream Is Nothing) AndAlso Not SafeCloseFileStream(fileStream) Then
                Att_DumpElementToFile_Validator = EOpenResult.GeneralFailure
                sErrorMsg = "Disk access error."
            End If
            ' A message box appears only when the caller asked for user feedback (Volume = Load)
            ' and the outcome is GeneralFailure. For example, a Disconnected load result sets
            ' sErrorMsg but shows nothing.
            If Not sErrorMsg = "" And Volume = EVolume.Load And Att_DumpElementToFile_Validator = EOpenResult.GeneralFailure Then
                MyMsgBox(sErrorMsg, MsgBoxStyle.OkOnly, "Unable to write row to disk", Nothing)
            End If
        End Function

        ''' <summary>
        ''' Defines the row file layout read back by ReadElementImgFromBrFile. It is a
        ''' length-prefixed marker string, the source database ID as a string, then the image's own
        ''' serialization. The two methods must stay in the same order.
        ''' </summary>
        Friend Sub WriteElementImgToBwFile(ByVal ei As CElementImg, ByVal bw As BinaryWriter)
            bw.Write("IxtetoElementFile")
            bw.Write(m_sDataBaseID) 'tell the system which database the rows belong to
            ei.WriteToBinaryWriter(bw) 'write the row data
        End Sub
        ''' <summary>
        ''' Reads a file written by WriteElementImgToBwFile and returns the image, or Nothing after
        ''' showing a message box. When the marker does not match, nothing further is read and the
        ''' result stays Nothing.
        ''' </summary>
        Friend Function ReadElementImgFromBrFile(ByVal brFile As BinaryReader, ByVal LocalityPolicy As ELocalityPolicy) As CElementImg
            Dim sError As String = ""
            Try
                Dim sFileType As String = brFile.ReadString
                If Not sFileType = "IxtetoElementFile" Then
                    sError = "The file was not a row image file."
                End If
                Dim sOriginDbId As String
                sOriginDbId = ""
                If sError = "" Then sOriginDbId = brFile.ReadString
                If sError = "" Then
                    Dim force As EForce = EForce.None
                    ' An image that came from a different database cannot keep local references,
                    ' so it is forced to remote. An image from this same database is read
                    ' unforced.
                    If Not sOriginDbId = m_sDataBaseID Then force = EForce.ToRemote

                    ' Element types are not validated here, so a file may carry row types this
                    ' database does not know.
                    ReadElementImgFromBrFile = ReadElementImgFromBr(brFile, force, sError, EValidateTypes.No)
                End If
            Catch ex As IOException
                sError = "Unable to read row image."
                ReadElementImgFromBrFile = Nothing
            End Try

            If Not sError = "" Then
                MyMsgBox(sError, MsgBoxStyle.OkOnly, "Unable to create row immage.", Nothing)
                ReadElementImgFromBrFile = Nothing
            End If
        End Function

        ''' <summary>
        ''' Packs a list of element images into a data object under a custom format named after the
        ''' CBufer_ElementImgList type. The layout is the database ID, the image count as an Int32,
        ''' then each image in collection order. There is no marker string, unlike the file layout.
        ''' </summary>
        Public Sub WriteElementImgListIntoDataobject(ByVal db As CDataBase, ByVal zElemmentImgs As Collection, ByVal dObj As System.Windows.Forms.IDataObject)
            Dim ff As System.Windows.Forms.DataFormats.Format = DataFormats.GetFormat(GetType(CBufer_ElementImgList).ToString)
            Dim memStream As New MemoryStream
            Dim br As New BinaryWriter(memStream)
            br.Write(m_sDataBaseID)
            br.Write(zElemmentImgs.Count)
            ' Every collection item must be a CElementImg, or the For Each cast throws.
            For Each img As CElementImg In zElemmentImgs
                img.WriteToBinaryWriter(br)
            Next
            ' The stream is rewound and copied into a byte array, so the buffer object holds plain
            ' bytes rather than a live stream.
            Dim abBuf(CInt(memStream.Length)) As Byte
            memStream.Seek(0, SeekOrigin.Begin)
            memStream.Read(abBuf, 0, CInt(memStream.Length))
            Dim BuferElemntImgList As New CBufer_ElementImgList(abBuf)
            ' autoConvert False keeps the data available only under this exact format name.
            dObj.SetData(ff.Name, False, BuferElemntImgList)
        End Sub
        ''' <summary>
        ''' Replaces the system clipboard content with a new data object built by
        ''' WriteElementImgListIntoDataobject.
        ''' </summary>
        Public Sub WriteElementImgListToClipboard(ByVal db As CDataBase, ByVal zElemmentImgs As Collection)
            Dim dObj As New DataObject
            WriteElementImgListIntoDataobject(db, zElemmentImgs, dObj)
            System.Windows.Forms.Clipboard.SetDataObject(dObj)
        End Sub

        ''' <summary>
        ''' Deserializes one element image from the reader's current position. It returns Nothing
        ''' and sets sError on an IOException, or when type validation is requested and fails.
        ''' </summary>
        Friend Function ReadElementImgFromBr(ByVal br As BinaryReader, ByVal Force As EForce, ByRef sError As String, ByVal ValidateTypes As EValidateTypes) As CElementImg
            Try
                ReadElementImgFromBr = New CElementImg(Force, br)
            Catch ex As IOException
                ReadElementImgFromBr = Nothing
                sError = "Error reading element image."
            End Try
            ' A non-empty sError coming in from the caller also skips validation. Both And
            ' operands are evaluated, but ValidateElementTypes is only called inside, once the
            ' image is known to be non-Nothing.
            If Not ReadElementImgFromBr Is Nothing And sError = "" And ValidateTypes = EValidateTypes.Yes Then
                If Not ReadElementImgFromBr.ValidateElementTypes(m_dbs) Then
                    sError = "There are one or more unrecognized row types in the data tree."
                    ReadElementImgFromBr = Nothing
                End If
            End If
        End Function

        ''' <summary>
        ''' Looks up an existing display manager without creating one (ensurance None). An unknown
        ''' globality trips the assert and yields Nothing.
        ''' </summary>
        Friend Function GetDisplayManager(ByVal etHost As CElementType, ByVal vg As EGlobality) As CDisplayManager
            Dim dmf As CDisplayManagerFolder
            dmf = GetDisplayManagerFolder(vg)
            gAssert(Not dmf Is Nothing, "")
            If Not dmf Is Nothing Then
                GetDisplayManager = dmf.GetDisplayManager(etHost, ETypeMagangerEnsurance.None)
            Else
                Return Nothing
            End If
        End Function
        ''' <summary>
        ''' Unlike GetDisplayManager, this asks the folder to create the manager if it is missing.
        ''' dmRes is set to Nothing when the globality maps to no folder.
        ''' </summary>
        Friend Sub EnsureDisplayManager_AW(ByVal etHost As CElementType, ByVal vg As EGlobality, ByRef dmRes As CDisplayManager)
            Dim dm As CDisplayManager
            Dim dmf As CDisplayManagerFolder
            dmf = GetDisplayManagerFolder(vg)
            If Not dmf Is Nothing Then
                dmf.EnsureDisplayManager_AssumeWrite(etHost, ETypeMagangerEnsurance.Create, dm)
            End If
            dmRes = dm
        End Sub

        ''' <summary>
        ''' The tag helpers below silently do nothing when the element type name is not in the data
        ''' dictionary.
        ''' </summary>
        Public Sub AddNullTagToElementType(ByVal sElementType As String, ByVal sNullTag As String)
            Dim et As CElementType
            et = m_dbs.m_DataDictionary.GetElementType(sElementType)
            If Not et Is Nothing Then
                et.AddTag(New CTagNull(sNullTag))
            End If
        End Sub
        Public Sub AddTagToElementType(ByVal sElementType As String, ByVal tag As CTag)
            Dim et As CElementType
            et = m_dbs.m_DataDictionary.GetElementType(sElementType)
            If Not et Is Nothing Then
                et.AddTag(tag)
            End If
        End Sub
        Public Sub AddNullTagToElementTypeField(ByVal sType As String, ByVal sField As String, ByVal sNullTag As String)
            Dim et As CElementType
            et = m_dbs.m_DataDictionary.GetElementType(sType)
            If Not et Is Nothing Then
                ' The field lookup result is used directly, so an unknown field name on a known
                ' type ends in a call on Nothing.
                Dim fd As CFieldDef = et.p_FieldDef(sField)
                fd.AddTag(New CTagNull(sNullTag))
            End If
        End Sub

        Public Sub AddTagToElementTypeField(ByVal sType As String, ByVal sField As String, ByVal tag As CTag)
            Dim et As CElementType
            et = m_dbs.m_DataDictionary.GetElementType(sType)
            If Not et Is Nothing Then
                Dim fd As CFieldDef = et.p_FieldDef(sField)
                fd.AddTag(tag)
            End If
        End Sub

        ''' <summary>
        ''' The key field defaults to the marker "Title" and is a string field with meta 100. The
        ''' CElementType overload changes the live type, and the CElementTypeImg overload changes an
        ''' editable image.
        ''' </summary>
        Friend Function AddSystemKeyField(ByVal et As CElementType, Optional ByVal sMarker As String = "") As CFieldDef
            If sMarker = "" Then sMarker = "Title"
            Return AddSystemField(et, k_fidKey, sMarker, EDataType.Str, 100)
        End Function
        Friend Function AddSystemKeyField(ByVal eti As CElementTypeImg, Optional ByVal sMarker As String = "") As CFieldDefImg
            If sMarker = "" Then sMarker = "Title"
            Return AddSystemField(eti, k_fidKey, sMarker, EDataType.Str, 100)
        End Function
        ''' <summary>
        ''' Each AddSystemField overload adds the field under the fixed id fid and tags it with the
        ''' null tag "Tag_System". That tag is what marks it as a system field elsewhere.
        ''' </summary>
        Friend Function AddSystemField(ByVal et As CElementType, ByVal fid As Integer, ByVal sField As String, ByVal dt As EDataType, ByVal iMeta As Long) As CFieldDef
            AddSystemField = et.AddProperty(New CFieldDesc(sField, dt, iMeta), fid)
            AddSystemField.AddNullTag("Tag_System")
        End Function
        Friend Function AddSystemField(ByVal eti As CElementTypeImg, ByVal fid As Integer, ByVal sField As String, ByVal dt As EDataType, ByVal iMeta As Long) As CFieldDefImg
            AddSystemField = eti.AddFieldDefImg(New CFieldDefImg(New CFieldDescImg(sField, dt, iMeta), fid))
            AddSystemField.AddNullTag("Tag_System")
        End Function
        Friend Function AddSystemField(ByVal et As CElementType, ByVal fid As Integer, ByVal sField As String, ByVal dt As EDataType) As CFieldDef
            AddSystemField = et.AddProperty(New CFieldDesc(sField, dt), fid)
            AddSystemField.AddNullTag("Tag_System")
        End Function
        Friend Function AddSystemField(ByVal eti As CElementTypeImg, ByVal fid As Integer, ByVal sField As String, ByVal dt As EDataType) As CFieldDefImg
            AddSystemField = eti.AddFieldDefImg(New CFieldDefImg(New CFieldDescImg(sField, dt), fid))
            AddSystemField.AddNullTag("Tag_System")
        End Function

        ''' <summary>
        ''' The Location type must exist and have a "Name" field, or this throws.
        ''' </summary>
        Friend ReadOnly Property p_fidLocation_Name() As Integer
            Get
                Return p_etLocation.p_FieldDef("Name").m_fid
            End Get
        End Property
        Friend ReadOnly Property p_etLocation() As CElementType
            Get
                Return m_dbs.m_DataDictionary.GetElementType("Location")
            End Get
        End Property
        Friend ReadOnly Property p_etUser() As CElementType
            Get
                Return m_dbs.m_DataDictionary.GetElementType("User")
            End Get
        End Property
        Friend ReadOnly Property p_etUserManager() As CElementType
            Get
                Return m_dbs.m_DataDictionary.GetElementType("UserManager")
            End Get
        End Property


        ''' <summary>
        ''' Makes the stored user list match zUserImgs inside one write session. Missing users are
        ''' added, inactive ones are reactivated, and every listed user gets its password and
        ''' permissions. Active users that are not listed are deactivated. After a successful
        ''' session it resyncs the user enum.
        ''' </summary>
        Friend Function EnsureUsers_val(ByVal zUserImgs As Collection, ByVal UserWritePermissions_Default As EUserPermissions, ByVal bAllowNewUserAtLogon As Boolean) As Boolean
            EnsureUsers_val = True
            Dim sError As String = ""

            Dim idSession As Integer
            idSession = m_dbs.StartWriteSession(True)
            If idSession > 0 Then
                ' The manager settings are written before the loop, so users added below pick up
                ' the new default permissions.
                m_UserManager.SetAllowNewUserAtLogon_aw(bAllowNewUserAtLogon)
                m_UserManager.SetDefualtUserWritePermissions_Aw(UserWritePermissions_Default)
                Dim u As CUser
                For Each uImg As CUserImg In zUserImgs
                    ' EActivationRequirements.Either finds deactivated users too, so a returning
                    ' user is reactivated instead of duplicated.
                    u = p_User(uImg.p_sName, EActivationRequirements.Either)
                    If u Is Nothing Then
                        'the next will update user permission.
                        u = AddNewUser_AssWr(uImg.p_sName, uImg.p_sPassword, sError)
                    Else
                        If Not u.p_bActive Then
                            u.SetActivityState_AW(True) 'make sure the old user is now active.
                        End If
                    End If
                    'now update password and permissions.
                    If Not u Is Nothing Then
                        ' This runs for new users as well, so the password and permissions always
                        ' come from the image, even when the add call already set them.
                        u.SetUserWritePermissionsAndPassword_AW(uImg.p_UserWritePermissions, uImg.p_sPassword)
                    End If
                Next
                'now deactivate those who must be deactivated.
                For Each u In p_User(EActivationRequirements.Active)
                    ' Contains checks collection keys, so zUserImgs must be keyed by each user's
                    ' lowercase name. Otherwise every active user would be deactivated.
                    If Not zUserImgs.Contains(u.p_sName.ToLower) Then
                        u.SetActivityState_AW(False)
                    End If
                Next
                If Not m_dbs.EndWriteSession(idSession) Then
                    EnsureUsers_val = False
                End If
                If EnsureUsers_val Then
                    ' Only a Disconnected enum refresh turns the result False; EnsureUserEnums_val
                    ' reports other failures as OK.
                    If EnsureUserEnums_val() = EOpenResult.Disconnected Then EnsureUsers_val = False
                End If
            Else
                sError = "Connection to data base interrupted."
                EnsureUsers_val = False
            End If
        End Function
        Friend Function AddNewUser_val(ByVal sUser As String, ByVal sPassword As String, ByRef sError As String, ByRef userRet As CUser) As EOpenResult
            Return AddNewUser_val(sUser, sPassword, p_UserWritePermissions_Default, sError, userRet)
        End Function
        ''' <summary>
        ''' Adds one user in its own write session, then refreshes the user enum. userRet is Nothing
        ''' whenever the final result is not OK.
        ''' </summary>
        Friend Function AddNewUser_val(ByVal sUser As String, ByVal sPassword As String, ByVal UserWritePermissions As EUserPermissions, ByRef sError As String, ByRef userRet As CUser) As EOpenResult
            Dim idSession As Integer
            idSession = m_dbs.StartWriteSession(True)
            AddNewUser_val = idSessionToEor(idSession)
            If AddNewUser_val = EOpenResult.OK Then
                userRet = AddNewUser_AssWr(sUser, sPassword, UserWritePermissions, sError)
                ' A failed session end sets sError but leaves the result as OK.
                If Not m_dbs.EndWriteSession(idSession) Then
                    sError = "Connection to data base dropped"
                End If
            ElseIf AddNewUser_val = EOpenResult.GeneralFailure Then
                sError = "Connection to data base interrupted."
            End If
            If AddNewUser_val = EOpenResult.OK Then
                AddNewUser_val = EnsureUserEnums_val()
                If AddNewUser_val = EOpenResult.GeneralFailure Then
                    sError = "Connection to data base interrupted."
                End If
                If Not AddNewUser_val = EOpenResult.OK Then userRet = Nothing
            Else
                userRet = Nothing
            End If
        End Function
        ''' <summary>
        ''' Syncs the values of the user enum type (k_uidUserEnum) with the names of all users,
        ''' active or not, through an editable copy of the data dictionary. The copy is applied only
        ''' when a value was added or removed.
        ''' </summary>
        Friend Function EnsureUserEnums_val() As EOpenResult
            EnsureUserEnums_val = EOpenResult.OK
            If p_bFullyConnected Then
                Dim ddImg As New CDataDictionaryImg(p_dd, m_dbs)
                Dim bModified As Boolean = False
                Dim fdImg As CEnumTypeId_Img
                fdImg = ddImg.p_EnumTypeDefImg(k_uidUserEnum)

                Dim s As String
                Dim ev As CEnumVal
                Dim zvAllUsers As New Collection 'contains a collection of cenum_val
                If Not fdImg Is Nothing Then 'just in case someone erased this field, which is tagged as system field
                    Dim collName As New Collection
                    'create a collection of the user names
                    For Each u As CUser In p_User(EActivationRequirements.Either)
                        s = u.p_sName
                        ' Collection keys compare case-insensitively, so two names that differ
                        ' only in case count as a duplicate and hit gStop.
                        If Not collName.Contains(s) Then
                            collName.Add(s, s)
                        Else
                            gStop()
                        End If
                    Next
                    'add the new users to the enum type.
                    For Each s In collName
                        If fdImg.EnsureValue(s) Then bModified = True
                    Next
                    'record those users who exist in the enuy type but not in the database as to be deleted.
                    For Each ev In fdImg.p_zVals
                        If Not collName.Contains(ev.m_sName) Then zvAllUsers.Add(ev)
                    Next
                    'Remove the values that no longer exist.
                    For Each ev In zvAllUsers
                        fdImg.RemoveVal(ev.m_sName)
                        bModified = True
                    Next
                End If
                If bModified Then
                    ' The change is applied without validation. A GeneralFailure is turned into
                    ' OK, so callers only see Disconnected as an error from this method.
                    EnsureUserEnums_val = p_db.ChangeDataDesign_val(ddImg, CDataBase.EWithValidation.No, "")
                    If EnsureUserEnums_val = EOpenResult.GeneralFailure Then
                        EnsureUserEnums_val = EOpenResult.OK
                    End If
                End If
            Else
                ' Without a full connection (store attached, database and user manager present),
                ' nothing is touched and Disconnected is returned.
                EnsureUserEnums_val = EOpenResult.Disconnected
            End If

        End Function

        ''' <summary>
        ''' These overloads only delegate to the user manager and return Nothing when no manager
        ''' exists. The short form uses the current default write permissions.
        ''' </summary>
        Friend Function AddNewUser_AssWr(ByVal sUser As String, ByVal sPassword As String, ByRef sError As String) As CUser
            Return AddNewUser_AssWr(sUser, sPassword, p_UserWritePermissions_Default, sError)
        End Function
        Friend Function AddNewUser_AssWr(ByVal sUser As String, ByVal sPassword As String, ByVal UserWritePermissions As EUserPermissions, ByRef sError As String) As CUser
            If Not m_UserManager Is Nothing Then
                Return m_UserManager.AddNewUser_AssWr(sUser, sPassword, UserWritePermissions, sError)
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' These three type lookups use fixed numeric ids in the data dictionary and return
        ''' whatever GetElementType returns for that id.
        ''' </summary>
        Friend ReadOnly Property p_etSubListSetting() As CElementType
            Get
                Return p_dd.GetElementType(12992929281743614L)
            End Get
        End Property
        Friend ReadOnly Property p_etDisplayManager() As CElementType
            Get
                Return p_dd.GetElementType(363343523557L)
            End Get
        End Property
        Friend ReadOnly Property p_etChildElementFolder() As CElementType
            Get
                Return p_dd.GetElementType(8999899796478L)
            End Get
        End Property
        ''' <summary>
        ''' Both local user properties dereference p_LocalUser without a check, so they need a local
        ''' user to be set.
        ''' </summary>
        Friend ReadOnly Property p_eLocalUser() As CElement
            Get
                Return p_LocalUser.p_eUser
            End Get
        End Property
        Friend ReadOnly Property p_eiidLocalUser() As CEIID
            Get
                Return p_LocalUser.p_eUser.p_Eiid
            End Get
        End Property
        Friend ReadOnly Property p_LocalUser() As CUser
            Get
                Return m_LocalUser
            End Get
        End Property
        ''' <summary>
        ''' Name lookup filtered by activation state; it returns Nothing when there is no user
        ''' manager.
        ''' </summary>
        Default Friend ReadOnly Property p_User(ByVal sUser As String, ByVal ActivationRequirements As EActivationRequirements) As CUser
            Get
                If Not m_UserManager Is Nothing Then
                    Return m_UserManager.p_User(sUser, ActivationRequirements)
                Else
                    Return Nothing
                End If
            End Get
        End Property
        Public ReadOnly Property p_AllowNewUsersAtLogon() As Boolean
            Get
                Return Not m_UserManager Is Nothing AndAlso m_UserManager.p_AllowNewUsersAtLogon
            End Get
        End Property
        ''' <summary>
        ''' With no user manager, the default write permission is All.
        ''' </summary>
        Friend ReadOnly Property p_UserWritePermissions_Default() As EUserPermissions
            Get
                If Not m_UserManager Is Nothing Then
                    Return m_UserManager.p_UserWritePermissions_Default
                Else : Return EUserPermissions.All
                End If
            End Get
        End Property
        ''' <summary>
        ''' Unlike the name overload, this one has no check for a missing user manager.
        ''' </summary>
        Default Friend ReadOnly Property p_User(ByVal idUser As Integer) As CUser
            Get
                Return m_UserManager.p_User(idUser)
            End Get
        End Property


        ''' <summary>
        ''' Global and Local are the only globalities with a folder; any other value returns
        ''' Nothing.
        ''' </summary>
        Friend Function GetDisplayManagerFolder(ByVal globality As EGlobality) As CDisplayManagerFolder
            Select Case globality
                Case EGlobality.Global : Return m_DisplayManagerFolder_Global
                Case EGlobality.Local : Return m_DisplayManagerFolder_LocalUser
                Case Else : Return Nothing
            End Select
        End Function

        ''' <summary>
        ''' The property is added with fid 0, and an unknown type name is ignored.
        ''' </summary>
        Friend Sub AddPropertyToNodEDataType(ByVal sNodEDataType As String, ByVal pdesc As CFieldDesc)
            Dim et As CElementType
            et = m_dbs.m_DataDictionary.GetElementType(sNodEDataType)
            If Not et Is Nothing Then et.AddProperty(pdesc, 0)
        End Sub


        Friend ReadOnly Property p_etView() As CElementType
            Get
                Return m_dbs.m_DataDictionary.GetElementType("ElementType_Report")
            End Get
        End Property
        ''' <summary>
        ''' A present database object means full attachment unless it is disconnecting. Attached
        ''' storage alone gives the reduced state without infrastructure.
        ''' </summary>
        Friend ReadOnly Property p_AttachState() As EAttachState
            Get
                If Not m_dbs Is Nothing Then
                    If m_dbs.p_bIsDisconnecting Then
                        Return EAttachState.NotAttached
                    Else
                        Return EAttachState.Attatched_Full
                    End If
                ElseIf Not m_storageAttached Is Nothing Then
                    Return EAttachState.Attatched_NoInfrastructure
                Else
                    Return EAttachState.NotAttached
                End If
            End Get
        End Property
        Friend ReadOnly Property p_sConnectionPath() As String
            Get
                If Not m_dbs Is Nothing Then
                    Return m_dbs.m_sPathSystem
                Else
                    Return ""
                End If
            End Get
        End Property

        Friend ReadOnly Property p_sConnectionName() As String
            Get
                If Not m_dbs Is Nothing Then
                    Return m_dbs.m_sName
                Else
                    Return ""
                End If
            End Get
        End Property

        ''' <summary>
        ''' Only one transaction may be open at a time. The new one stays in m_transcationOpen until
        ''' it is committed or abandoned.
        ''' </summary>
        Friend Function Transaction_Open() As CTransaction
            gAssert(m_transcationOpen Is Nothing, "")
            m_transcationOpen = New CTransaction(Me)
            Return m_transcationOpen
        End Function
        ''' <summary>
        ''' m_ztUndoRedoList holds the newest transaction at position 1, and m_indexUndo is the
        ''' position of the next one to undo. For example, with three entries and m_indexUndo = 1,
        ''' undo is available; after three undos the index is 4 and it is not.
        ''' </summary>
        Friend Function Transaction_IsUndoAvailable() As Boolean
            Return m_indexUndo <= m_ztUndoRedoList.Count
        End Function
        ''' <summary>
        ''' Entries before m_indexUndo have been undone and can be redone.
        ''' </summary>
        Friend Function Transaction_IsRedoAvailable() As Boolean
            Return m_indexUndo > 1
        End Function
        ''' <summary>
        ''' Drops the undone entries at the front. The loop runs m_indexUndo - 1 times, each time
        ''' removing position 1; for example, index 3 removes two entries. The index then resets to
        ''' 1.
        ''' </summary>
        Friend Sub Transaction_ClearAvailableRedos()
            If m_indexUndo > 1 Then
                Dim index As Integer
                For index = 2 To m_indexUndo
                    m_ztUndoRedoList.Remove(1)
                Next
                m_indexUndo = 1
            End If
            ReviewCmdEnabling()
        End Sub
        Friend Function GetGenericSettingRegistryKey() As Microsoft.Win32.RegistryKey
            ' CreateSubKey opens the key under HKEY_CURRENT_USER, or creates it if missing. This
            ' key is shared by all databases.
            GetGenericSettingRegistryKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("IXTETOGenericSettings")
        End Function
        Friend Function GetCurrentDbSettingRegistryKey() As Microsoft.Win32.RegistryKey
            ' There is one key per database, named "IXTETO" followed by the database ID.
            GetCurrentDbSettingRegistryKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("IXTETO" & m_sDataBaseID)
        End Function
        ''' <summary>
        ''' Empties the whole history, so neither undo nor redo is available afterward.
        ''' </summary>
        Friend Sub Transaction_ClearUndoRedoList()
            m_indexUndo = 1
            m_ztUndoRedoList = New Collection
            ReviewCmdEnabling()
        End Sub
        ''' <summary>
        ''' Drops the open transaction without committing it.
        ''' </summary>
        Friend Function Transaction_Abandon() As CResult
            m_transcationOpen = Nothing
            ReviewCmdEnabling()
            Return New CResult
        End Function
        Public ReadOnly Property p_bFullyConnected() As Boolean
            Get
                Return p_AttachState = EAttachState.Attatched_Full And Not m_dbs Is Nothing AndAlso Not m_eUserManager Is Nothing
            End Get
        End Property
        ''' <summary>
        ''' Commits the open transaction in a write session and, on success, pushes t onto the front
        ''' of the undo list. Redo entries are cleared whatever the outcome, and the open
        ''' transaction is always released.
        ''' </summary>
        Friend Function Transaction_Commit_Att_Vali(ByVal t As CTransaction, ByVal Volume As EVolume, ByRef sError As String, Optional ByVal cfr As ECommitFailureResponse = ECommitFailureResponse.AbandonTransaction) As CResult
            Transaction_Commit_Att_Vali = New CResult
            ' This is paired with the resume at the end of the method; both run on every path that
            ' returns normally.
            OnViewUpdateSupensionManagement_Suspend() 'we must stop club branches from receiving events, when we undo the changes the database is no longer in the state the user left it. 
            Dim bError As Boolean = False
            Dim idSession As Integer
            idSession = m_dbs.StartWriteSession(True)
            ' If the session could not start, the NRC carries that result and the commit is
            ' skipped.
            Transaction_Commit_Att_Vali.p_NRC = CResult.idSessionToNrc(idSession)
            If Transaction_Commit_Att_Vali.p_NRC = eNRC.OK Then
                Transaction_Commit_Att_Vali = m_transcationOpen.Commit_AW_ex()
                If Not m_dbs.EndWriteSession(-1) Then Transaction_Commit_Att_Vali.p_NRC = eNRC.DataBaseDisconnected
            End If

            ' Cancellation and disconnection are not reported, and the message box appears only
            ' when Volume is Load.
            If Not Transaction_Commit_Att_Vali.p_NRC = eNRC.OK And Not Transaction_Commit_Att_Vali.p_NRC = eNRC.CancelledByUser And Not Transaction_Commit_Att_Vali.p_NRC = eNRC.DataBaseDisconnected Then
                sError = Transaction_Commit_Att_Vali.p_sMessage
                If Volume = EVolume.Load Then
                    gReportNodeErrorToUser(Transaction_Commit_Att_Vali, "Unable to change row.")
                End If
            End If
            'end transaction regardless of the result of the trasaction.
            Transaction_ClearAvailableRedos()
            If Transaction_Commit_Att_Vali.p_NRC = eNRC.OK Then
                If m_ztUndoRedoList.Count = 0 Then
                    m_ztUndoRedoList.Add(t)
                Else
                    ' The entry is inserted before position 1, so the newest transaction stays at
                    ' the front, matching the index scheme of undo and redo.
                    m_ztUndoRedoList.Add(t, , 1)
                End If
                ' The history is capped at 100 by dropping the oldest entries from the end.
                Do While m_ztUndoRedoList.Count > 100
                    m_ztUndoRedoList.Remove(m_ztUndoRedoList.Count)
                Loop
            Else
                If cfr = ECommitFailureResponse.AbandonTransaction Then
                    'do nothing.
                End If
            End If

            ' The handlers are cleared so the transaction kept in the history does not hold
            ' references through its handlers.
            t.ClearHandlersToAvoidLeakage()
            m_transcationOpen = Nothing
            ReviewCmdEnabling()
            OnViewUpdateSupensionManagement_Resume()

        End Function
        ''' <summary>
        ''' Undoes the transaction at m_indexUndo and moves the index one step older on success.
        ''' Cancellation leaves everything as it was. Any other failure shows a message, unless
        ''' disconnected, and empties the history.
        ''' </summary>
        Friend Function Transaction_Undo_Val_Att() As CResult
            If Transaction_IsUndoAvailable() Then
                Dim t As CTransaction
                t = m_ztUndoRedoList(m_indexUndo)
                Transaction_Undo_Val_Att = New CResult
                Dim idSession As Integer
                idSession = m_dbs.StartWriteSession(True)
                Transaction_Undo_Val_Att = idSessionToNRC(idSession)
                If Transaction_Undo_Val_Att.p_NRC = eNRC.OK Then
                    Try
                        Transaction_Undo_Val_Att = t.Undo_AW_ex()
                    Catch ex As CException_DbDisconnected
                        Transaction_Undo_Val_Att.p_NRC = eNRC.DataBaseDisconnected
                    End Try
                    If Not m_dbs.EndWriteSession(-1) Then
                        Transaction_Undo_Val_Att.p_NRC = eNRC.DataBaseDisconnected
                    End If
                End If

                If Transaction_Undo_Val_Att.p_NRC = eNRC.OK Then
                    m_indexUndo += 1
                ElseIf Transaction_Undo_Val_Att.p_NRC = eNRC.CancelledByUser Then
                    'on failure,
                Else
                    If Not Transaction_Undo_Val_Att.p_NRC = eNRC.DataBaseDisconnected Then
                        MyMsgBox(Transaction_Undo_Val_Att.p_sMessage, MsgBoxStyle.OkOnly, "Unable to undo last transaction.", Nothing)
                    End If
                    Transaction_ClearUndoRedoList()
                End If
            Else
                ReviewCmdEnabling()
                Transaction_Undo_Val_Att = New CResult
            End If
        End Function
        ''' <summary>
        ''' Redoes the transaction just before m_indexUndo and moves the index one step newer on
        ''' success. Cancellation leaves everything unchanged. Any other failure shows a message,
        ''' unless disconnected, and drops the remaining redo entries.
        ''' </summary>
        Friend Function Transaction_Redo_Val_Att() As CResult
            Transaction_Redo_Val_Att = New CResult
            If Transaction_IsRedoAvailable() Then
                Dim t As CTransaction
                t = m_ztUndoRedoList(m_indexUndo - 1)

                Dim idSession As Integer
                idSession = m_dbs.StartWriteSession(True)
                Transaction_Redo_Val_Att = idSessionToNRC(idSession)
                If Transaction_Redo_Val_Att.p_NRC = eNRC.OK Then
                    Try
                        Transaction_Redo_Val_Att = t.Redo_AW_ex()
                    Catch ex As CException_DbDisconnected
                        Transaction_Redo_Val_Att.p_NRC = eNRC.DataBaseDisconnected
                    End Try
                    If Not m_dbs.EndWriteSession(-1) Then
                        Transaction_Redo_Val_Att.p_NRC = eNRC.DataBaseDisconnected
                    End If
                End If

                If Transaction_Redo_Val_Att.p_NRC = eNRC.OK Then
                    m_indexUndo -= 1
                ElseIf Transaction_Redo_Val_Att.p_NRC = eNRC.CancelledByUser Then
                    'on failure
                Else
                    If Not Transaction_Redo_Val_Att.p_NRC = eNRC.DataBaseDisconnected Then
                        MyMsgBox(Transaction_Redo_Val_Att.p_sMessage, MsgBoxStyle.OkOnly, "Unable to redo last transaction.", Nothing)
                    End If
                    Transaction_ClearAvailableRedos()
                End If
            End If
            ReviewCmdEnabling()
        End Function
        ''' <summary>
        ''' The stored transactions refer to the old data dictionary, so the whole history is
        ''' dropped when it changes.
        ''' </summary>
        Private Sub m_dbs_Event_DataDictionaryChanged_AR(ByVal sender As Object, ByVal e As System.EventArgs) Handles m_dbs.Event_DataDictionaryChanged_AR
            'undo redo is not valid after the change of the data dictionary. (since it is not valid).
            Transaction_ClearUndoRedoList()
        End Sub
        ''' <summary>
        ''' Brings the display manager folders and the user manager up to date after a sync. It then
        ''' records the data dictionary version of this update. Subscribers are notified only when
        ''' the sync reported no disconnectable error.
        ''' </summary>
        Private Sub m_db_Event_EndOfSynchronization_AssumeRead(ByVal sender As Object, ByVal eos As CEventArgs_EndOfSynchronization) Handles m_dbs.Event_EndOfSynchronization_AssumeRead
            If Not m_DisplayManagerFolder_Global Is Nothing Then m_DisplayManagerFolder_Global.EnsureUptoDate_AssumeRead()
            If Not m_DisplayManagerFolder_LocalUser Is Nothing Then m_DisplayManagerFolder_LocalUser.EnsureUptoDate_AssumeRead()
            If Not m_UserManager Is Nothing Then m_UserManager.EnsureUptoDate_AR()
            m_iDataDictionaryVersionAtLastUpdate = p_iDataDictionaryVersion
            If eos.m_sDisconnectableError = "" Then OnEndOfSynchronization_AR(eos)

        End Sub
        ''' <summary>
        ''' Undo and redo need write permission for data, checked with the user, before anything is
        ''' reverted or reapplied.
        ''' </summary>
        Private Sub Cmd_Undo()
            If Me.AffirmWritePermissions(EUserPermissions.Data, EReviewWithUser.Yes) Then
                Transaction_Undo_Val_Att()
                ReviewCmdEnabling()
            End If
        End Sub
        Private Sub Cmd_Redo_Validator()
            If Me.AffirmWritePermissions(EUserPermissions.Data, EReviewWithUser.Yes) Then
                Transaction_Redo_Val_Att()
                ReviewCmdEnabling()
            End If
        End Sub

    End Class
End Namespace
