' Handles several jobs for the store. It adds new elements through transactions, whether they come
' from clipboard element images, dragged shortcuts or a single reference dropped into a
' reference-list field. It splits byte buffers into chains of fixed-size Blob elements and joins
' them back together. It logs a user on, and it defines the system element types for blobs, users
' and evaluation machines. Callers build a CNewContent and pass it to
' AddNewElementViaTransaction_Val, which opens a transaction, adds actions, commits and maps the
' commit code to an EOpenResult. The blob writer picks chunk sizes only from the power-of-two Blob
' types that CreateBlobSreamSystemTypes defines, and the reader relies on each chunk's "len"
' field. Logging on depends on m_dbs being connected and on m_eDbInfo and m_ActivationInfo, and it
' sets the m_LocalUser field that p_bIsLoggedOn reports.
Option Strict Off
Option Explicit On

Imports CmdMessaging
Imports System.IO
Imports IXTETO.general

Namespace Store
Partial Friend Class CStore
    Implements IXTETO.UI_Commands.ICmdHandler
    Implements IXTETO.Element.IPermissions
    Implements IXTETO.calc.IEnv
    Implements Storage.IMsgQueRentryManagement
    Implements Element.IDbCustomer
    Implements UI_General.IWinName
    Implements IXTETO.general.IGarbageControl

#Region "Management"
    ''' <summary>
    ''' Runs the add only when there is content and the incoming Ret is still OK, so a caller can
    ''' pass an earlier failure straight through to the notification step. Any GeneralFailure,
    ''' whether incoming or from the add, produces one message box. Disconnected and CancelledByUser
    ''' are returned without a message.
    ''' </summary>
    Public Function ConcludeNewElementAddtionViaTransaction_val(
            ByVal NewContent As CNewContent,
            ByVal fHost As Element.CField,
            ByVal iSiblingPos As Integer,
            ByRef sError As String,
            ByVal PostCreationHandler As Action_PostInitialElementCreation_PreSessionClosureHandler,
            ByVal Ret As general.EOpenResult) As general.EOpenResult
        'ACTION CONTENT
        If (Not NewContent Is Nothing) And Ret = general.EOpenResult.OK Then
            ' sError is passed ByRef, so any text the add or commit leaves in it reaches the
            ' message below.
            Ret = AddNewElementViaTransaction_Val(NewContent, fHost, iSiblingPos, sError, PostCreationHandler)
        End If
        'NOTIFY
        If Ret = general.EOpenResult.GeneralFailure Then
            ' Keeps the message box from showing an empty body when the failure left no
            ' explanation.
            If sError = "" Then
                sError = "Reason unknown."
            End If
            UI_General.modUI_General.MyMsgBox(
                                                   sError, , _
                                                    "Error trying to add element(s).")
        End If
        'RETURN
        ConcludeNewElementAddtionViaTransaction_val = Ret
    End Function
    ''' <summary>
    ''' Decodes the clipboard payload written as an element image list. The payload holds a
    ''' length-prefixed database id string, then an Int32 count, then that many element images read
    ''' by ReadElementImgFromBr. It returns an empty Collection when there is no such payload or
    ''' when reading fails with an IOException.
    ''' </summary>
    Friend Function ReadElementImgListFromClipboard(db As Element.CDataBase) As Collection
        ' The clipboard format is named after the full type name of CBufer_ElementImgList, so a
        ' writer must register data under exactly that name for it to be found here.
        Dim dfmt_ElementImgList As DataFormats.Format = DataFormats.GetFormat(GetType(Element.CBufer_ElementImgList).ToString())
        Dim zEiiis As New Collection
        Dim dobj As IDataObject = Clipboard.GetDataObject
        If Not dobj Is Nothing Then
            If dobj.GetDataPresent(dfmt_ElementImgList.Name) Then
                Dim obj As Object
                obj = dobj.GetData(dfmt_ElementImgList.Name)
                Dim lbf As IXTETO.Element.CBufer_ElementImgList = CType(obj, Element.CBufer_ElementImgList)
                If Not lbf Is Nothing Then
                    Try
                        Dim msNewContent As New MemoryStream(lbf.m_buffer)
                        Dim brRead As New BinaryReader(msNewContent)

                        ' The images carry ids local to the database that wrote them. When that
                        ' database differs from this one, ToRemote is passed so each image is read
                        ' as coming from elsewhere.
                        Dim sSpawningDatabasePseudoGid As String = brRead.ReadString
                        Dim eForce As Element.EForce = Element.EForce.None
                        If sSpawningDatabasePseudoGid <> m_sDataBaseID Then
                            eForce = Element.EForce.ToRemote
                        End If
                        Dim iCount As Integer = brRead.ReadInt32

                        For iImg As Integer = 1 To iCount
                            Dim eiImg As Element.CElementImg = ReadElementImgFromBr(brRead, eForce, "", EValidateTypes.Yes)
                            ' A Nothing image ends the loop early, and the images read before it
                            ' are still returned. For example, a count of 5 with the third image
                            ' failing yields 2 items.
                            If eiImg Is Nothing Then Exit For
                            zEiiis.Add(eiImg)
                        Next
                    Catch ex As IOException
                        ' On a truncated or corrupt buffer, the partial list is discarded so
                        ' callers never receive half a payload. Exceptions other than IOException
                        ' are not caught here.
                        zEiiis = New Collection
                    End Try
                Else
                    ' The data was present under the right format but did not cast to the buffer
                    ' type, which is treated as an internal stop condition rather than an empty
                    ' result.
                    gStop()
                End If
            End If
        End If
        Return zEiiis
    End Function
    ''' <summary>
    ''' Turns NewContent into actions on one transaction and commits it quietly, abandoning it on
    ''' commit failure. It returns OK without touching the database when there is nothing to do, for
    ''' example when NewContent is Nothing or the image collection is empty. sError is filled only
    ''' on a type mismatch or by the commit.
    ''' </summary>
    Friend Function AddNewElementViaTransaction_Val(
            ByVal NewContent As CNewContent,
            ByVal fHost As Element.CField,
            ByVal iSiblingPos As Integer,
            ByRef sError As String,
            ByVal PostCreationHandler As Action_PostInitialElementCreation_PreSessionClosureHandler) As general.EOpenResult
        '******************************************************************************************************************************
        'DESCRIPTION:
        'Creates a new elements with the same content as NewContent
        '******************************************************************************************************************************
        'RET DEC
        Dim Ret As general.EOpenResult = EOpenResult.OK
        'RET DEC
        'LOCAL
        Dim t As CTransaction = Nothing
        Dim bActionsPresent As Boolean = False
        'LOCAL

        If Not NewContent Is Nothing Then
            ' Each branch opens the transaction only once it knows it will add at least one
            ' action, so t stays Nothing on the no-op paths and nothing is committed or abandoned.
            Select Case NewContent.m_NewContentType
                Case ENewContentType.SparseChange
                    t = Transaction_Open()
                    t.AddAction(New CActionElement_SparseEdit(fHost, t, NewContent))
                    bActionsPresent = True
                Case ENewContentType.Images
                    Dim zEiiImgs As Collection = NewContent.m_zImgs
                    ' An empty image list leaves bActionsPresent False and t Nothing, so the
                    ' method returns OK with no elements created.
                    If zEiiImgs.Count > 0 Then
                        bActionsPresent = True
                        'VALIDATE IMGS
                        If Not fHost.p_FieldDef.p_etRefType Is Nothing Then
                            Dim EImg As Element.CElementImg
                            For Each EImg In zEiiImgs
                                ' When the host field declares a referenced element type, every
                                ' image must be of exactly that type. One mismatch rejects the
                                ' whole batch before any transaction is opened, so no image is
                                ' partly added.
                                If EImg.m_uidElementType <> fHost.p_FieldDef.p_etRefType.m_uid Then
                                    Ret = EOpenResult.GeneralFailure
                                    sError = "The type of one or more rows being created does not match that of the destination table " _
                                            & " - '" & fHost.p_FieldDef.p_etRefType.p_sName & "'"
                                    Exit For
                                End If
                            Next
                        End If
                        'CREATE A NEW TRANSACTION
                        If Ret = EOpenResult.OK Then
                            'CREATE TRANSACTION
                            t = Transaction_Open()
                            'FILL THE TRANSACTION About new elements
                            Dim EiiImgItr As Element.CElementImg
                            ' Images are inserted in collection order. A non-negative start
                            ' position advances by one per image, so a start of 3 with three
                            ' images targets positions 3, 4 and 5, keeping their order. A negative
                            ' position is passed unchanged to every image.
                            For Each EiiImgItr In zEiiImgs
                                t.AddAction_New(fHost.p_eiidParent, fHost.p_sName, EiiImgItr, iSiblingPos, PostCreationHandler)
                                If iSiblingPos >= 0 Then
                                    iSiblingPos = iSiblingPos + 1
                                End If
                            Next
                        End If
                    End If
                ' FieldTerms content adds its back fields as a single new-element action rather
                ' than one action per image.
                Case ENewContentType.FieldTerms
                    If Not NewContent.m_BackFields Is Nothing Then
                        bActionsPresent = True
                        t = Transaction_Open()
                        t.AddAction_New(fHost.p_eiidParent, fHost.p_sName, NewContent.m_BackFields, iSiblingPos, PostCreationHandler)
                    End If
            End Select
        End If
        'COMMIT
        If Not t Is Nothing Then
            If bActionsPresent And Ret = EOpenResult.OK Then
                ' The commit runs quietly, and on failure the transaction is abandoned by the
                ' commit itself. Its NRC code is then mapped onto EOpenResult, and any code not
                ' listed, including unexpected ones, becomes GeneralFailure.
                Dim NrcRet As eNRC = Me.Transaction_Commit_Att_Vali(t, Element.EVolume.Quiet, sError, ECommitFailureResponse.AbandonTransaction).p_NRC
                Select Case NrcRet
                    Case eNRC.DataBaseDisconnected
                        Ret = EOpenResult.Disconnected
                    Case eNRC.OK
                        Ret = EOpenResult.OK
                    Case eNRC.CancelledByUser
                        Ret = EOpenResult.CancelledByUser
                    Case Else
                        Ret = EOpenResult.GeneralFailure
                End Select
            Else
                ' A transaction that was opened but should not be committed is abandoned here so
                ' it does not stay open on the store.
                Transaction_Abandon()
            End If
        End If

        'RETURN
        AddNewElementViaTransaction_Val = Ret
    End Function
    ''' <summary>
    ''' Managers are keyed by the string form of their uid. The Visual Basic Collection raises an
    ''' ArgumentException if a manager with the same uid is registered twice.
    ''' </summary>
    Friend Sub RegisterABespokeTypeManager(btm As CBespokeTypeManager)
        m_zBespokeTypeManagers.Add(btm, btm.p_uid.ToString)
    End Sub
    ''' <summary>
    ''' The lookup uses the same string key as RegisterABespokeTypeManager, so the element type uid
    ''' must equal the manager's p_uid. An unregistered type returns Nothing rather than raising.
    ''' </summary>
    Friend Function GetRegisteredBespokeTypeManager(ByVal uidElementType As Long) As CBespokeTypeManager
        If (m_zBespokeTypeManagers.Contains(uidElementType.ToString)) Then
            Dim Ret As CBespokeTypeManager = CType(m_zBespokeTypeManagers.Item(uidElementType.ToString), CBespokeTypeManager)
            Return Ret
        Else
            Return Nothing
        End If
    End Function
#End Region '*** MANGAGE NEW

#Region "End of Hibernation"
    Friend Event EndOfSynchronization_AR As IXTETO.Element.EventType_EndOfSynchronization
    ''' <summary>
    ''' Raises EndOfSynchronization_AR synchronously with this store as the sender, so handlers run
    ''' before this call returns.
    ''' </summary>
    Friend Sub OnEndOfSynchronization_AR(eos As IXTETO.general.CEventArgs_EndOfSynchronization)
        RaiseEvent EndOfSynchronization_AR(Me, eos)
    End Sub
#End Region
#Region "Types"
#Region "Enum Types"

#End Region
#Region "Element Types"
    ''' <summary>
    ''' Returns Nothing while no database is attached. Members below that call p_dd.GetElementType
    ''' directly assume a database is present.
    ''' </summary>
    Public ReadOnly Property p_dd() As IXTETO.Element.CDataDictionary
        Get
            If Not m_dbs Is Nothing Then
                p_dd = m_dbs.m_DataDictionary
            Else
                p_dd = Nothing
            End If
        End Get
    End Property

#End Region
#Region "Blob System Types"
    ''' <summary>
    ''' Adds a hidden system type named "Blob" plus the length, with a "data" blob field of iLen
    ''' bytes and an int "len" field. The "len" field records how many of those bytes are in use. No
    ''' value is assigned to the Short result.
    ''' </summary>
    Friend Function CreateBlobElementType_AssumeWrite(
            ByVal ddi As UI_DataDesign.CDataDictionaryImg,
            ByVal iLen As Integer) As Short
        ' The type uid is a fixed constant plus iLen, so each size gets its own uid. For example,
        ' Blob64 and Blob128 are 64 apart. The name "Blob" plus the length is what
        ' PutToBlob_AssumeWrite looks the type up by.
        Dim EtBlobi As UI_DataDesign.CElementTypeImg = ddi.AddElementTypeDefImg(New IXTETO.UI_DataDesign.CElementTypeImg("Blob" & iLen.ToString.Trim, 556444000000000L + iLen))
        AddSystemField(EtBlobi, 1, "data", IXTETO.calc.EDataType.Blob, iLen)
        AddSystemField(EtBlobi, 2, "len", IXTETO.calc.EDataType.Int)
        EtBlobi.AddNullTag("Tag_HiddenElementType")
        EtBlobi.AddNullTag("Tag_System")
    End Function
    ''' <summary>
    ''' Resolves the user-object root type by its name constant in the data dictionary, and returns
    ''' Nothing while no database is attached.
    ''' </summary>
    Friend ReadOnly Property p_etUserObjectRoot() As IXTETO.Element.CElementType
        Get
            If Not (m_dbs) Is Nothing Then
                p_etUserObjectRoot = m_dbs.m_DataDictionary.p_et(modNodes.k_sEtUserObjectRoot)
            Else
                p_etUserObjectRoot = Nothing
            End If
        End Get
    End Property


    Public ReadOnly Property p_db As IXTETO.Element.CDataBase
        Get
            p_db = m_dbs
        End Get
    End Property
    ''' <summary>
    ''' Like the other root accessors here, this returns Nothing instead of failing when no database
    ''' is attached.
    ''' </summary>
    Friend ReadOnly Property p_eiidUserObjectRoot() As IXTETO.Element.CEIID
        Get
            If Not m_dbs Is Nothing Then
                p_eiidUserObjectRoot = m_dbs.p_eiidUserObjectRoot
            Else
                p_eiidUserObjectRoot = Nothing
            End If
        End Get
    End Property
    Friend ReadOnly Property p_eUserObjectRoot() As IXTETO.Element.CElement
        Get
            If Not m_dbs Is Nothing Then
                Return m_dbs.p_eUserObjectRoot
            Else
                Return Nothing
            End If
        End Get
    End Property
#End Region
#End Region
#Region "Search"
    ''' <summary>
    ''' Delegates to OnAddSearchResults, which the existing comments describe as replacing the
    ''' current displayed structure, so callers should expect the view to be rebuilt.
    ''' </summary>
    Friend Sub AddSearchResults(
            ByVal sName As String,
            ByVal zEiids As Collection)
        'ATTACH EIIDS TO A FIELD
        'TELL THE GUI TO RECOGNIZE THE FIELD AS SEARCH RESULTS. THIS DESTROYS THE EXISTING STRUCTURE
        OnAddSearchResults(sName, zEiids)
    End Sub
#End Region

#Region "Drag Drop"
    ''' <summary>
    ''' Handles a drop of element shortcuts onto a reference-list field. Every failed precondition
    ''' returns OK without changing e.Effect, so the drag shows no link. That covers a field that
    ''' will not open, one that is not a ref list, one with no meta ref type, write permission
    ''' refused, a missing "EiidDescriptor" data format, or descriptors from another database. Only
    ''' a successful add sets the Link effect.
    ''' </summary>
    Friend Function DropShortcutsIntoMetRefField_val(ByVal iAt As Integer, ByVal e As System.Windows.Forms.DragEventArgs, ByVal fTarget As Element.CField, ByVal PostCreationHandler As Action_PostInitialElementCreation_PreSessionClosureHandler) As IXTETO.general.EOpenResult
        Dim Ret As IXTETO.general.EOpenResult = EOpenResult.OK
        '*** DROPE A LIST OF SHORCUTS (EIIDS) INTO A METREF FIELD
        If fTarget.EnsureOpen_Val(False) = EOpenResult.OK Then
            If fTarget.p_FieldDef.p_bIsRefList Then
                Dim etMetaType As Element.CElementType = fTarget.p_FieldDef.p_etMetaRefType
                If Not etMetaType Is Nothing Then
                    If AffirmWritePermissions(UI_User.EUserPermissions.Data, EReviewWithUser.Yes) Then
                        ' The payload is looked up under the literal format name "EiidDescriptor"
                        ' without conversion, so the dragging side must use that exact name.
                        If e.Data.GetDataPresent("EiidDescriptor", False) Then
                            Dim EiidDescriptorsObject As Object = e.Data.GetData("EiidDescriptor", False)
                            Dim EiidDescriptors As UI_NodeTree.CEiidDescriptorList = _
                                CType(EiidDescriptorsObject, UI_NodeTree.CEiidDescriptorList)
                            If Not EiidDescriptors Is Nothing Then
                                Dim bProceed As Boolean = True
                                ' Shortcuts from another database are rejected, because their
                                ' unique ids would not resolve here. During macro playback the
                                ' database check is skipped, and recorded descriptors are accepted
                                ' as they are.
                                If Macro.Macro.g_MacroManager.p_mode <> Macro.CMacroManager.EMode.Playback Then
                                    bProceed = EiidDescriptors.m_sDatabasePsudoGid = Me.m_sDataBaseID
                                End If
                                If bProceed Then
                                    Dim zEiidList As New Collection
                                    For Each EiidDescriptor As UI_NodeTree.CEiidDescriptor In EiidDescriptors.m_aEiidDescriptors
                                        ' The element type comes from the descriptor list, not
                                        ' from each descriptor, so every dropped item is checked
                                        ' against one type. If that type is not the field's meta
                                        ' ref type, nothing is added and the add below runs with
                                        ' an empty list.
                                        Dim et As Element.CElementType = p_dd.GetElementType(EiidDescriptors.m_sElementType)
                                        If et Is etMetaType Then
                                            Dim eiid As Element.CEIID = et.GetExistingEiid(EiidDescriptor.m_iUniqueId)
                                            If Not Element.modElement.IsEiidEmptyOrNothing(eiid) Then
                                                ' Descriptors already present in the field are
                                                ' skipped, so dropping the same shortcut twice does
                                                ' not create a duplicate reference.
                                                If Not fTarget.IsEiidInRefList(eiid) Then
                                                    Dim eimg As Element.CElementImg
                                                    Dim ftMetRef As Element.CElementType = p_db.p_etMetRef
                                                    If Not (ftMetRef Is Nothing) Then
                                                        eimg = New Element.CElementImg(ftMetRef)
                                                        ' Each shortcut becomes a new MetRef element image
                                                        ' whose reference field points at the dropped
                                                        ' element. Both the image and that field are marked
                                                        ' as strong before the reference is set.
                                                        Dim fimg As Element.CFieldImg = eimg(Element.modElement.k_fidRef_Ref)
                                                        eimg.m_ImgStength = Element.EImgStength.Stronge
                                                        fimg.m_ImgStength = Element.EImgStength.Stronge
                                                        fimg.SetAgrRef(eiid)
                                                        zEiidList.Add(eimg)
                                                    End If
                                                End If
                                            End If
                                        End If
                                    Next
                                    '*** ADD THEM'
                                    Dim sError As String = ""
                                    ' All accepted shortcuts are added in one transaction starting
                                    ' at iAt, so a drop of three items at position 2 lands at 2, 3
                                    ' and 4. An empty list makes no database change.
                                    Ret = AddNewElementViaTransaction_Val(New CNewContent(zEiidList), fTarget, iAt, sError, PostCreationHandler)
                                    If Ret = IXTETO.general.EOpenResult.OK Then
                                        ' Setting the effect to Link tells the drag source the
                                        ' drop succeeded as a link rather than a copy or move.
                                        e.Effect = DragDropEffects.Link
                                    ElseIf Ret = IXTETO.general.EOpenResult.GeneralFailure And sError <> "" Then
                                        UI_General.modUI_General.MyMsgBox(sError, , "Unable to create shortcut.")
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If
        Return Ret
    End Function
#End Region

#Region "AddRefToMetRefField_val"
    ''****************************************************************
    ''DESCRIPTION:
    ''Inserts a shortcut into a mentref field
    ''****************************************************************
    ''RET DEC
    Friend Function AddRefToMetRefField_val(
            ByVal iAt As Integer,
            ByVal eiidTarget As Element.CEIID,
            ByVal fTarget As Element.CField,
            ByVal PostCreationHandler As Action_PostInitialElementCreation_PreSessionClosureHandler) As general.EOpenResult

        ' Inserts one shortcut to eiidTarget at iAt, using the same MetRef image construction as
        ' the drop handler. A Nothing field yields GeneralFailure. Every other unmet precondition,
        ' such as a wrong type, a duplicate or refused permission, returns OK with nothing added.
        Dim Ret As EOpenResult = EOpenResult.OK
        'RET DEC

        '*** APPEND EIID TO A REFERENCE LIST WITHOUT DUPLICATES'
        'PREE CONDITIONS
        If fTarget Is Nothing = False Then
            '*** ENSURE THAT THE FILED IS LOADED '
            If fTarget.EnsureOpen_Val(False) = EOpenResult.OK Then
                ' Only reference-list fields with a meta ref type can hold shortcuts, and the
                ' target's type must be that exact type object.
                If fTarget.p_FieldDef.p_bIsRefList Then
                    Dim etMetaType As Element.CElementType = fTarget.p_FieldDef.p_etMetaRefType
                    If Not etMetaType Is Nothing Then
                        '*** PREPARE COLLECTION WITH EIIDS LIST WITHOUT REFLISTS'
                        If AffirmWritePermissions(UI_User.EUserPermissions.Data, EReviewWithUser.Yes) Then
                            Dim zEiidList As New Collection
                            If eiidTarget.p_et Is etMetaType Then
                                'VAILDE TARGET
                                '*** VALIDATE RELEVANCE OF EILL '
                                If Not Element.modElement.IsEiidEmptyOrNothing(eiidTarget) Then '*** if EIIDDescriptor.ID=0 then EiidEmpty
                                    ' The duplicate check keeps the reference list free of
                                    ' repeated targets.
                                    If Not fTarget.IsEiidInRefList(eiidTarget) Then
                                        Dim eimg As Element.CElementImg
                                        Dim ftMetRef As Element.CElementType = p_db.p_etMetRef
                                        If Not (ftMetRef Is Nothing) Then
                                            eimg = New Element.CElementImg(ftMetRef)
                                            Dim fimg As Element.CFieldImg = eimg(Element.modElement.k_fidRef_Ref)
                                            eimg.m_ImgStength = Element.EImgStength.Stronge
                                            fimg.m_ImgStength = Element.EImgStength.Stronge
                                            fimg.SetAgrRef(eiidTarget)
                                            zEiidList.Add(eimg)
                                        End If
                                    End If
                                End If
                            End If
                            '*** ADD THEM'
                            Dim sError As String = ""
                            ' A rejected target leaves zEiidList empty, and the add then returns
                            ' OK without changing the database.
                            Ret = AddNewElementViaTransaction_Val(New CNewContent(zEiidList), fTarget, iAt, sError, PostCreationHandler)
                            If Ret = EOpenResult.OK Then
                            ElseIf Ret = IXTETO.general.EOpenResult.GeneralFailure And sError <> "" Then
                                UI_General.modUI_General.MyMsgBox(sError, , "Unable to create shortcut.")
                            End If

                        End If
                    End If
                End If
            End If
        Else
            ' A missing target field is the only precondition reported as a failure here.
            Ret = IXTETO.general.EOpenResult.GeneralFailure
        End If
        '*** Return
        Return Ret
    End Function

#End Region
#Region "Blob stream"
    ''' <summary>
    ''' Defines fifteen Blob types, sized as every power of two from 64 to 1048576 bytes.
    ''' PutBufferToListOfBlobs_AR_Att only ever requests one of these sizes, so removing a size here
    ''' breaks the type lookup for buffers that need it.
    ''' </summary>
    Friend Sub CreateBlobSreamSystemTypes(ByVal ddi As IXTETO.UI_DataDesign.CDataDictionaryImg)
        CreateBlobElementType_AssumeWrite(ddi, 64)
        CreateBlobElementType_AssumeWrite(ddi, 128)
        CreateBlobElementType_AssumeWrite(ddi, 256)
        CreateBlobElementType_AssumeWrite(ddi, 512)
        CreateBlobElementType_AssumeWrite(ddi, 1024)
        CreateBlobElementType_AssumeWrite(ddi, 2048)
        CreateBlobElementType_AssumeWrite(ddi, 4096)
        CreateBlobElementType_AssumeWrite(ddi, 8192)
        CreateBlobElementType_AssumeWrite(ddi, 16384)
        CreateBlobElementType_AssumeWrite(ddi, 32768)
        CreateBlobElementType_AssumeWrite(ddi, 65536)
        CreateBlobElementType_AssumeWrite(ddi, 131072)
        CreateBlobElementType_AssumeWrite(ddi, 262144)
        CreateBlobElementType_AssumeWrite(ddi, 524288)
        CreateBlobElementType_AssumeWrite(ddi, 1048576)
    End Sub
#End Region
#Region "DbInfo"
    ''' <summary>
    ''' Looks the type up by a fixed uid through p_dd, so it assumes a database and dictionary are
    ''' attached.
    ''' </summary>
    Public ReadOnly Property p_etDbInfo() As IXTETO.Element.CElementType
        Get
            p_etDbInfo = p_dd.GetElementType(190800706950005674L)
        End Get
    End Property
    ''' <summary>
    ''' Also resolves by fixed uid through p_dd, with the same requirement that a database be
    ''' attached.
    ''' </summary>
    Public ReadOnly Property p_etDocText() As IXTETO.Element.CElementType
        Get
            p_etDocText = p_dd.GetElementType(2200438839020L)
        End Get
    End Property

#End Region
#Region "Blob<->bin"
    ''' <summary>
    ''' Writes one chunk of at most iSize bytes from the stream's current position into a new Blob
    ''' element. The element is appended as a child of f's parent under f's name, and the method
    ''' returns how many bytes remain unread. For example, with length 1000, position 900 and iSize
    ''' 256, it reads 100 bytes into a Blob256, stores len 100 and returns 0.
    ''' </summary>
    Friend Function PutToBlob_AssumeWrite(ByVal f As Element.CField, ByVal msFrom As Stream, ByVal iSize As Integer) As Integer '*** Returns read bytes
        Const NotSet As Integer = -999

        ' The type name must match one created by CreateBlobElementType_AssumeWrite, which means
        ' iSize has to be one of the defined power-of-two sizes.
        Dim sBlobEle As String = "Blob" & iSize.ToString.Trim

        Dim iToRead As Integer = iSize

        ' On the last chunk, fewer bytes than the block size may remain, so only those are read.
        ' The unused tail of the data field is excluded from reads by the "len" value.
        If msFrom.Length - msFrom.Position < iSize Then
            iToRead = CInt(msFrom.Length - msFrom.Position)
        End If
        Dim ePartent As Element.CElement = f.p_eParent
        ' NotSet is passed as the position argument for the new child.
        Dim eNewOfBlobLenSpacing As Element.CElement = ePartent.CreateNewChildElement_AW(p_dd.GetElementType(sBlobEle), f.m_pd.m_sName, NotSet)
        Dim fDatai As Element.CField = eNewOfBlobLenSpacing.p_field("data")
        ' The field indexer with GoingToDirty returns the field's byte array, and the stream
        ' copies straight into it. Any earlier access that flags the element as modified must stay
        ' before the write.
        msFrom.Read(fDatai(Element.CField.EIntention.GoingToDirty), 0, iToRead)
        eNewOfBlobLenSpacing.p_field("len").p_int64 = iToRead
        ' The remaining count drives the caller's loop and is converted to Integer, so buffers are
        ' limited to the Integer range.
        Return CType(msFrom.Length - msFrom.Position, Integer)

    End Function
    ''' <summary>
    ''' Currently this only ensures that every element type has a global display manager.
    ''' </summary>
    Friend Sub EnsureTypesAreBededIn_AW()
        EnsureAllTypesHaveGlobalDisplayManagers_AW()
    End Sub
    Private Sub EnsureAllTypesHaveGlobalDisplayManagers_AW()
        ' The global folder must exist and is refreshed first, so the Create requests below work
        ' against its current contents.
        Dim dfm As IXTETO.Reports.CDisplayManagerFolder = GetDisplayManagerFolder(IXTETO.Reports.EGlobality.Global)
        gAssert(dfm Is Nothing = False, "")
        dfm.EnsureUptoDate_AssumeRead()
        Dim et As Element.CElementType
        Dim DiMa As Reports.CDisplayManager = Nothing
        ' Walks every entry in the dictionary's type table and requests a display manager for each
        ' one in Create mode. DiMa is passed in on each call but is not read here.
        Dim zTypeIterator As IDictionaryEnumerator = p_dd.m_zTypes.GetEnumerator
        While (zTypeIterator.MoveNext)
            et = CType(zTypeIterator.Current, Element.CElementType)
            dfm.EnsureDisplayManager_AssumeWrite(et, Reports.ETypeMagangerEnsurance.Create, DiMa)
        End While

    End Sub
#End Region
#Region "Buffer -> Blob list"
    ''' <summary>
    ''' Replaces the contents of f with a chain of Blob children holding buffer. It deletes the
    ''' existing children first and writes directly, not as an undoable action. If the delete fails,
    ''' the method returns its result and writes nothing.
    ''' </summary>
    Friend Function PutBufferToListOfBlobs_AR_Att(ByVal buffer() As Byte, ByVal f As Element.CField) As EOpenResult
        'PREMISE
        '*** NO ACTION TRANSACTION (BECCAUSE IMPMENTATION IS NOT AN ACTION.)
        '*** f is a set of blob elements.
        'ACTION
        'LET BUFFER SPAN THE SET OF BLOBS
        Dim Ret As EOpenResult = EOpenResult.OK
        ' f must be a composite reference collection with no fixed referenced type, since the
        ' chunks it receives are of several different Blob types.
        gAssert(f.p_dt = calc.EDataType.CompRefCol, "")
        gAssert(f.m_pd.m_uidRefElementType = 0, "")
        'DELETE ALL EXISTING CHILDREN OF F
        Ret = f.DeleteAllChildren_AR_Att
        Dim iLen As Integer
        If Ret = EOpenResult.OK Then
            ' An empty buffer skips the loop, leaving f with no children. The reader then returns
            ' a zero-length buffer.
            Dim msFrom As New MemoryStream(buffer)
            iLen = buffer.Length
            'PUT IT IN BLOB ELEMENTS
            Const k_iRequestedBlobLengthMin As Integer = 64
            ' The request size starts at 1 MiB and only shrinks across the loop. Each pass halves
            ' it until the remaining length exceeds it or it reaches 64. For 3000 bytes this gives
            ' chunks of 2048, 512, 256 and 128, then a Blob64 holding the last 56 bytes.
            Dim iRequestLen As Integer = 1024 * 1024
            While iLen > 0
                While iRequestLen > k_iRequestedBlobLengthMin
                    If iLen > iRequestLen Then
                        Exit While
                    End If
                    iRequestLen = iRequestLen >> 1
                End While
                ' The returned remaining length becomes the new iLen, which ends the loop once the
                ' stream is exhausted.
                iLen = PutToBlob_AssumeWrite(f, msFrom, iRequestLen)
            End While
        End If

        Return Ret
    End Function
#End Region

#Region "SetCmdMangerRepository"
    ''' <summary>
    ''' Links this store to the "ActionQue" command manager and enables it with this store as
    ''' handler. A Nothing repository disables the previously linked manager instead, which requires
    ''' one to have been linked before.
    ''' </summary>
    Friend Sub SetCmdMangerRepository(cmr As IXTETO.UI_Commands.CCmdManager_Repository)
        'SET FEEDBACK FROM CMR TO SELF
        If cmr Is Nothing = False Then
            m_cmActionQue = cmr.GetCmdManager("ActionQue")
            m_cmActionQue.Enable(Me)
        Else
            m_cmActionQue.Dissable(Me)
        End If
    End Sub
    ''' <summary>
    ''' Updates the undo and redo commands only while this store is the active handler, so a
    ''' different handler's menu state is left alone.
    ''' </summary>
    Private Sub ReviewCmdEnabling()
        If Not (m_cmActionQue Is Nothing) Then
            If m_cmActionQue.p_bEnabled Then
                If Not m_cmActionQue.p_CmdHandler Is Me Then Exit Sub
                m_cmActionQue.SetCmdMenuItemVisibility(0, True)
                m_cmActionQue.SetCmdEnableState(1, True)
                ' Command 0 follows undo availability and command 1 follows redo availability. The
                ' final state of command 1 is therefore set by the redo check below.
                m_cmActionQue.SetCmdEnableState(0, Transaction_IsUndoAvailable())
                m_cmActionQue.SetCmdEnableState(1, Transaction_IsRedoAvailable())
            End If
        End If
    End Sub
#End Region
#Region "Load Blob List"
    ''' <summary>
    ''' Delegates directly to PutBufferToListOfBlobs_AR_Att and opens no transaction itself.
    ''' </summary>
    Friend Function PutBufferToListOfBlobsUsingATransaction_AR_Att(ByVal buffer() As Byte, ByVal f As Element.CField) As EOpenResult
        Return PutBufferToListOfBlobs_AR_Att(buffer, f)
    End Function
#End Region
#Region "GetTextFromListOfBlobs_try"

    ''' <summary>
    ''' Reads a string from the stream field sFieldText of eiid. The joined blob bytes are expected
    ''' to begin with a BinaryReader length-prefixed string.
    ''' </summary>
    Friend Function GetTextFromListOfBlobs_try(
            eiid As Element.CEIID,
            sFieldText As String,
            ByRef sTextRet As String) As IXTETO.general.ETryOpenResult

        Dim Ret As IXTETO.general.ETryOpenResult = ETryOpenResult.OK
        ' sTextRet is cleared before any work, so it is empty on every failure path and for a
        ' Nothing or empty eiid. The return value stays OK in the eiid case.
        sTextRet = ""
        Dim aBufferHold() As Byte = Nothing
        If Element.modElement.bIsNothingOrEmpty(eiid) = False Then
            Ret = GetBufferFromStreamField_Try(eiid, sFieldText, aBufferHold)
            If Ret = IXTETO.general.ETryOpenResult.OK Then
                If aBufferHold IsNot Nothing Then
                    If aBufferHold.Length > 0 Then
                        Dim msFrom As New MemoryStream(aBufferHold)
                        msFrom.Seek(0, SeekOrigin.Begin)
                        Dim brDocTextByedList As New BinaryReader(msFrom)
                        ' Only the first length-prefixed string is read, and any bytes after it
                        ' are ignored.
                        sTextRet = brDocTextByedList.ReadString
                    Else
                        sTextRet = ""
                    End If
                End If
            End If
        End If
        Return Ret
    End Function
    '****ASSUMES DB IS OPEN
    Friend Function GetBufferFromStreamField_Try(eiidHost As Element.CEIID, sfieldStream As String, ByRef bufferRet() As Byte) As general.ETryOpenResult
        ' Rebuilds a buffer from the Blob children of a stream field. It sums every child's "len"
        ' and allocates exactly that many bytes, then copies each child's used prefix in list
        ' order. A field with no children yields a zero-length array. bufferRet is assigned only
        ' on success.
        Dim Ret As general.ETryOpenResult = ETryOpenResult.OK
        ' The host element must be loaded before its field can be looked up. A NoReadableSession
        ' result here is what GetBufferFromStreamField_Validator retries on.
        Ret = eiidHost.EnsureOccupied_try(Nothing, Nothing)
        If Ret = IXTETO.general.ETryOpenResult.OK Then
            Dim FieldStream As Element.CField = eiidHost.p_e.p_field(sfieldStream)
            ' A missing stream field name is reported as GeneralFailure rather than raising.
            If FieldStream Is Nothing Then
                Ret = general.ETryOpenResult.GeneralFailure
            Else
                '*** READ EIIDS'
                Ret = FieldStream.EnsureOpen_try(False)
                If Ret = IXTETO.general.ETryOpenResult.OK Then
                    Dim EiidItr As Element.CEIID
                    Dim BufferPartent As Byte()
                    Dim iLenBufferCummulative As Integer = 0
                    ' The first pass only totals the lengths, so the output array is allocated
                    ' once at its final size. For example, chunks with len 2048 and 56 give a
                    ' 2104-byte buffer.
                    For Each EiidItr In FieldStream.m_zeiidList
                        iLenBufferCummulative += EiidItr.p_e.p_fval_int32("len")
                    Next
                    Dim bufferCollector() As Byte = New Byte(iLenBufferCummulative - 1) {}
                    Dim ImgageStream As System.IO.MemoryStream = New MemoryStream(bufferCollector, True)
                    Dim iLenBufferPartent As Integer
                    For Each EiidItr In FieldStream.m_zeiidList
                        ' Only len bytes of each data field are copied, so the unused tail of the
                        ' last, partly filled chunk is skipped.
                        BufferPartent = EiidItr.p_e.p_field("data")(Element.CField.EIntention.JustRead)
                        iLenBufferPartent = EiidItr.p_e.p_fval_int32("len")
                        ImgageStream.Write(BufferPartent, 0, iLenBufferPartent)
                    Next
                    ' The stream writes into bufferCollector itself, so returning that array
                    ' returns the written bytes.
                    bufferRet = bufferCollector
                End If
            End If
        End If
        Return Ret
    End Function
    ''' <summary>
    ''' Wraps the Try variant. If no read session is open, it starts one, retries while the host is
    ''' occupied and ends the session, then converts the result to EOpenResult.
    ''' </summary>
    Friend Function GetBufferFromStreamField_Validator(eiidHost As Element.CEIID, sfieldStream As String, ByRef bufferRet() As Byte) As general.EOpenResult
        Dim toreturn As general.EOpenResult
        Dim Ret As general.ETryOpenResult
        Ret = GetBufferFromStreamField_Try(eiidHost, sfieldStream, bufferRet)
        If Ret = general.ETryOpenResult.NoReadableSession Then
            ' The session id is converted to a try result, so a failed session start skips the
            ' retry and is returned as is.
            Dim iSession As Integer = m_dbs.StartReadSession_att()
            Ret = IXTETO.general.modSession.idSessionToTor(iSession)
            If Ret = general.ETryOpenResult.OK Then
                ' If the host is not occupied inside the new session, the result is GeneralFailure
                ' without a retry.
                If eiidHost.p_bIsOccupied Then
                    Ret = GetBufferFromStreamField_Try(eiidHost, sfieldStream, bufferRet)
                Else
                    Ret = IXTETO.general.ETryOpenResult.GeneralFailure
                End If
                ' Failing to end the session overrides any earlier result with Disconnected.
                If Not m_dbs.EndReadSession_att(iSession) Then
                    Ret = IXTETO.general.ETryOpenResult.Disconnected
                End If
            End If
        End If
        ' Callers get Nothing on any failure, never a partial or stale buffer.
        If Ret <> IXTETO.general.ETryOpenResult.OK Then
            bufferRet = Nothing
        End If
        toreturn = IXTETO.general.modGeneral.TorToEor(Ret)
        Return toreturn
    End Function

#End Region

#Region "Log On"
#Region "Properties"
    ''' <summary>
    ''' True exactly while m_LocalUser is set. LogOnUser_Val sets it and clears it again when logon
    ''' fails.
    ''' </summary>
    Friend ReadOnly Property p_bIsLoggedOn() As Boolean
        Get
            p_bIsLoggedOn = (Not m_LocalUser Is Nothing)
        End Get
    End Property
    Public ReadOnly Property p_DbInfo() As CDbInfo
        Get
            p_DbInfo = m_DbInfo
        End Get
    End Property
#End Region

#Region "LogOnUser_Val"
    ''' <summary>
    ''' Returns True unless a user is logged on and both the local user and m_ActivationInfo are
    ''' present. In that case, the result is True only when the user's home installation id differs
    ''' from this machine's installation id.
    ''' </summary>
    Public Function IsCurrentUserIsStillLoggedOnFromThisMachine() As Boolean
        Dim Ret As Boolean = True
        If p_bIsLoggedOn = True AndAlso (Not p_LocalUser Is Nothing And Not m_ActivationInfo Is Nothing) Then
            Ret = p_LocalUser.p_iHomeInstalationId <> m_ActivationInfo.m_idInstalationId
        End If
        Return Ret
    End Function
    ''' <summary>
    ''' The database's acceptability check reuses the installation comparison above.
    ''' </summary>
    Public Function AreConditionsStillAcceptable() As Boolean Implements IXTETO.Element.IDbCustomer.AreConditionsStillAcceptable
        Return IsCurrentUserIsStillLoggedOnFromThisMachine()
    End Function
    Public Function LogOnUser_Val(ByVal sUser As String) As EDiskAccessResult
        'RET
        Dim Ret As EDiskAccessResult = EDiskAccessResult.RecoverableError
        ' Logon requires an already connected database. The user lookup, the write session and the
        ' DbInfo updates all assume it.
        gAssert(m_dbs.p_bIsConnected, "")
        Dim Tor As IXTETO.general.ETryOpenResult = ETryOpenResult.OK
        ' *** LOAD USER ELEMENT AND VALIDATE PASSWORD
        Dim eUser1 As UI_User.CUser = p_User(sUser, EActivationRequirements.Either)
        If Not eUser1 Is Nothing Then
            Dim bFromOtherInstalation As Boolean = False

            ' *** LOG ON AND LOAD GLOBALS
            Dim iSession As Integer = m_dbs.StartWriteSession(True)
            ' A negative session id means the write session could not start, and the logon fails
            ' without changing state.
            If iSession >= 0 Then
                If eUser1.p_bIsValid Then
                    '*** REGISTER USER ON LOCAL GLOBALS'
                    Element.[global].g_iLocalUser = eUser1.p_id
                    m_LocalUser = eUser1
                    ' A user with a positive session id whose home installation differs from this
                    ' machine is flagged, so the user can be asked after the session closes.
                    If eUser1.p_iSessionId > 0 Then
                        If eUser1.p_iHomeInstalationId <> m_ActivationInfo.m_idInstalationId Then
                            bFromOtherInstalation = True
                        End If
                    End If
                    '****LOAD DATA OBJECT
                    m_iDataBaseSessionId = m_eDbInfo.p_fval_int32("NextSessionId")
                    m_eDbInfo.p_fval_int32("NextSessionId") = m_iDataBaseSessionId + 1
                    m_datetimeLoggedOnNow = Now.ToUniversalTime
                    If p_etDbInfo.p_FieldDef("LatestSessionDate") IsNot Nothing Then
                        Dim dtLatestSession As Date = m_eDbInfo.p_fval_date("LatestSessionDate")
                        ' If the clock is earlier than the last recorded session, the logon time
                        ' is moved forward to that date and running rights are reviewed against
                        ' it. Otherwise the current UTC time is stored as the latest session. The
                        ' check only runs when the DbInfo type has a LatestSessionDate field.
                        If m_datetimeLoggedOnNow.CompareTo(dtLatestSession) < 0 Then
                            '*** DETECTED A BACKWARDS SESSION.
                            m_datetimeLoggedOnNow = dtLatestSession
                            Me.ReviewRunningRights(m_datetimeLoggedOnNow)
                        Else
                            m_eDbInfo.p_fval_date("LatestSessionDate") = Now.ToUniversalTime
                        End If
                    End If
                    Dim eDisMans As Element.CElement = Nothing
                    ' The user's local display manager folder is bound only when the child is
                    ' found. Any other result is left in Tor and makes the logon fail.
                    Tor = eUser1.p_eUser.TryGetChildElement("ETDisplayManagersFolder", 0, eDisMans)
                    If Tor = general.ETryOpenResult.OK Then
                        gAssert(eDisMans Is Nothing = False, "")
                        If eDisMans Is Nothing = False Then
                            m_DisplayManagerFolder_LocalUser = New IXTETO.Reports.CDisplayManagerFolder(Me, eDisMans.p_Eiid, Reports.EGlobality.Local)
                        End If
                    End If
                    ' Runs inside the write session, as does the logon property update that
                    ' follows, so both take effect in one session.
                    ReviewRunningRights_AW()
                    'Store user login
                    m_LocalUser.SetLogonProperties_AssumeWrite(m_iDataBaseSessionId, m_ActivationInfo.m_idInstalationId)
                    ' Remembers the user name as the default in the application's registry
                    ' settings under the general section.
                    SaveSetting(GenericUI.[Global].g_sAppName, GenericUI.[Global].g_sRegSecGeneral, "DefaultUser", m_LocalUser.p_sName)
                Else
                    Tor = ETryOpenResult.GeneralFailure
                End If
                ' Failing to close the write session fails the logon, even if every earlier step
                ' succeeded.
                If Not m_dbs.EndWriteSession(iSession) Then
                    Tor = general.ETryOpenResult.GeneralFailure
                End If
            Else
                Tor = general.ETryOpenResult.GeneralFailure
            End If
            ' The question is asked only after a successful logon. Answering Yes logs off,
            ' disconnects and reports failure. Answering No keeps the logon.
            If Tor = general.ETryOpenResult.OK And bFromOtherInstalation Then
                If UI_General.modUI_General.MyMsgBox(
                        "Somebody else may be logged on as that user from a different computer. " & _
                        "Do you want to log off?", _
                        MsgBoxStyle.YesNo, _
                        "User already logged on.") = MsgBoxResult.Yes Then
                    LogOffAndDisconect_val(Element.EVolume.Load)
                    Tor = general.ETryOpenResult.GeneralFailure
                End If
            End If
            ' Every failure, including the user choosing to log off, returns RecoverableError and
            ' clears m_LocalUser, so p_bIsLoggedOn reads False.
            If Tor = general.ETryOpenResult.OK Then
                Ret = EDiskAccessResult.OK
            Else
                Ret = EDiskAccessResult.RecoverableError
                m_LocalUser = Nothing
            End If
        End If
        'Return value
        Return Ret

    End Function
#End Region

#End Region
    ''' <summary>
    ''' Returns the database's system element, or Nothing while no database is attached.
    ''' </summary>
    Friend ReadOnly Property p_eSystem() As IXTETO.Element.CElement
        Get
            If Not m_dbs Is Nothing Then
                Return m_dbs.m_eSystem
            Else
                Return Nothing
            End If
        End Get
    End Property
#Region "CreateUserAndPermissionsTypes"
    ''' <summary>
    ''' Adds the system types for users, evaluation machines and the user manager to the data
    ''' dictionary image. The field numbers and uids given here become part of the stored schema.
    ''' </summary>
    Friend Sub CreateUserAndPermissionsTypes(ByVal ddi As IXTETO.UI_DataDesign.CDataDictionaryImg)
        ' *** USER AND PERMISSIONS SYSTEM TYPES
        Dim etDi As UI_DataDesign.CElementTypeImg = ddi.AddNewElementType("User", 9986786794322L)
        etDi.AddNullTag("Tag_System")
        etDi.AddNullTag("Tag_NonUserEditable")
        AddSystemKeyField(etDi, "")
        AddSystemField(etDi, 2, "id", IXTETO.calc.EDataType.Int)
        Dim fHomeLicenceSerialNumber As UI_DataDesign.CFieldDefImg = AddSystemField(etDi, 4, "HomeLicenceSerialNumber", IXTETO.calc.EDataType.Int)
        fHomeLicenceSerialNumber.AddNullTag("HiddenField")
        Dim fHomeLicenceType As UI_DataDesign.CFieldDefImg = AddSystemField(etDi, 5, "HomeLicenceType", IXTETO.calc.EDataType.Int)
        fHomeLicenceType.AddNullTag("HiddenField")

        Dim fSessionId As UI_DataDesign.CFieldDefImg = AddSystemField(etDi, 6, "SessionId", IXTETO.calc.EDataType.Int)
        fSessionId.AddNullTag("HiddenField")
        Dim fSessionMachineInstallationId As UI_DataDesign.CFieldDefImg = AddSystemField(etDi, 7, "SessionMachineInstallationId", IXTETO.calc.EDataType.Int)
        fSessionMachineInstallationId.AddNullTag("HiddenField")
        ' Password is stored as a string field limited to 32 characters.
        Dim fPassword As UI_DataDesign.CFieldDefImg = AddSystemField(etDi, 8, "Password", IXTETO.calc.EDataType.Str, 32)
        Dim fuiPermissions As UI_DataDesign.CFieldDefImg = AddSystemField(etDi, 9, "EditPermissions", IXTETO.calc.EDataType.Int)
        fuiPermissions.AddNullTag("HiddenField")
        Dim fActive As UI_DataDesign.CFieldDefImg = AddSystemField(etDi, 10, "Active", IXTETO.calc.EDataType.Bool)
        fActive.AddNullTag("HiddenField")


        ' EvalMac's uid must equal the literal referenced by UserManager's EvalMachines field
        ' below, because that field refers to the uid by number rather than through etEvalMac.
        Dim etEvalMac As UI_DataDesign.CElementTypeImg = ddi.AddNewElementType("EvalMac", 211181881L)
        etEvalMac.AddNullTag("Tag_System")
        AddSystemField(etEvalMac, 2, "InstalationDate", IXTETO.calc.EDataType.D8)
        AddSystemField(etEvalMac, 3, "Slot0", IXTETO.calc.EDataType.Str, 16)
        AddSystemField(etEvalMac, 4, "Slot1", IXTETO.calc.EDataType.Str, 16)
        AddSystemField(etEvalMac, 5, "Slot2", IXTETO.calc.EDataType.Str, 16)
        AddSystemField(etEvalMac, 6, "Slot3", IXTETO.calc.EDataType.Str, 16)
        AddSystemField(etEvalMac, 7, "InstallationId", IXTETO.calc.EDataType.Int)

        Dim etUserManager As UI_DataDesign.CElementTypeImg = ddi.AddNewElementType("UserManager", 293222629965L)
        etUserManager.AddNullTag("Tag_System")
        AddSystemKeyField(etUserManager, "")
        AddSystemField(etUserManager, 2, "NextUserId", IXTETO.calc.EDataType.Int)
        ' Users is a composite collection of User elements, linked through the new type's uid.
        AddSystemField(etUserManager, 3, "Users", IXTETO.calc.EDataType.CompRefCol, etDi.m_uid)
        AddSystemField(etUserManager, 4, "uwpDefault", IXTETO.calc.EDataType.Int)
        AddSystemField(etUserManager, 5, "EvalMachines", IXTETO.calc.EDataType.CompRefCol, 211181881L)
        AddSystemField(etUserManager, 6, "AllowNewUsersAtLogon", IXTETO.calc.EDataType.Bool)
        ' Also registers an enum type named Users, tagged so it can neither be deleted nor edited
        ' by the user.
        Dim etUsers As UI_DataDesign.CEnumTypeId_Img = ddi.AddEnumTypeImg("Users", 443322344979929494L)
        etUsers.AddNullTag("NotDeletable")
        etUsers.AddNullTag("Tag_NonUserEditable")
        etUsers.AddNullTag("Tag_UseFriendly")
    End Sub
#End Region

End Class
End Namespace
