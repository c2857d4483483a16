' Defines the element layer's supporting types. These are an exception that carries a result code,
' event payloads, keyed change descriptions that can be copied and merged, an IEnv adapter over a
' database, the data dictionary and an eiid helper. The data dictionary owns element types and
' enum types. It mints uids and keeps a dirty flag guarded by p_bChangesAllowed. It writes its
' design to a seekable file with WriteDataDesignToChangor_io and reloads it through Synchronize_ex
' and ReadFromFile_ex, updating existing type objects in place. CDb_Env and CEiidManager both
' reach element types through the database's m_DataDictionary, and eiids are obtained from an
' element type by record and unique id.
Imports IXTETO.general
Imports IXTETO.GenericUI

Namespace Element
    ''' <summary>
    ''' Exception that carries an eRC result code alongside its message; m_r defaults to
    ''' eRC.GeneralError, but the only constructor always overwrites it with the supplied code.
    ''' </summary>
    Public Class RuleEx
        Inherits Exception
        Public m_r As eRC = eRC.GeneralError

        Public Sub New(ByVal r As eRC, ByVal sComment As String)
            MyBase.New(sComment)
            m_r = r
        End Sub
    End Class
    Friend Class CEventArgs_ViewUpdateSupensionManagement
        Inherits EventArgs
        Friend m_ViewUpdateSupensionAction As EViewUpdateSupensionAction
        Public Sub New(ByVal ViewUpdateSupensionAction As EViewUpdateSupensionAction)
            m_ViewUpdateSupensionAction = ViewUpdateSupensionAction
        End Sub
    End Class
    Friend Class CEventArgs_SessionAction
        Inherits EventArgs
        Friend m_session As CSession
        Friend m_SessionEventDesc As CSessionEventDesc

        Public Sub New(ByVal Session As CSession, ByVal SessionEventDesc As CSessionEventDesc)
            m_session = Session
            m_SessionEventDesc = SessionEventDesc
        End Sub
    End Class
    ''' <summary>
    ''' Change description for a list field, recording the field and which eiids arrived in or
    ''' departed from it. Its key is built from the field's owning element, so every field of the
    ''' same element yields the same key.
    ''' </summary>
    Friend Class CChangeEventDescription_CompField
        Inherits IXTETO.Watching.CChangeEventDescription

        Friend m_fChanged As CField

        ''' <summary>
        ''' Both collections hold CEIID items; the main constructor keys entries by local instance
        ''' key, while the copy constructor and Merge add them without keys.
        ''' </summary>
        Friend m_zElementsAdded As New Collection
        Friend m_zElementsRemoved As New Collection

        Friend Overrides ReadOnly Property p_sType() As String
            Get
                Return "Field"
            End Get
        End Property
        Friend Overrides Function Copy() As Watching.CChangeEventDescription
            Return New CChangeEventDescription_CompField(Me)
        End Function

        Friend ReadOnly Property p_eChange() As Watching.EChageType
            Get
                Return m_eChange
            End Get
        End Property

        ''' <summary>
        ''' Copy constructor used by Copy: the field reference is shared, but the added and removed
        ''' collections are rebuilt, so later merges into the copy leave the source's collections
        ''' untouched.
        ''' </summary>
        Friend Sub New(ByVal ced As CChangeEventDescription_CompField)
            MyBase.New(ced.m_eChange)
            m_fChanged = ced.m_fChanged
            For Each eiid As CEIID In ced.m_zElementsAdded
                m_zElementsAdded.Add(eiid)
            Next
            For Each eiid As CEIID In ced.m_zElementsRemoved
                m_zElementsRemoved.Add(eiid)
            Next
        End Sub

        ''' <summary>
        ''' Only ElementArrivedInList and ElementDepartedFromList are accepted; any other change
        ''' type reaches gStop. Any exception from the keyed add, for instance from a Nothing eiid,
        ''' is swallowed by the empty Catch, leaving the list empty.
        ''' </summary>
        Public Sub New(ByVal eChange As Watching.EChageType, ByVal fSubject As CField, ByVal eiidMoved As CEIID)
            MyBase.New(eChange)
            m_fChanged = fSubject
            Select Case eChange
                Case Watching.EChageType.ElementArrivedInList
                    Try
                        m_zElementsAdded.Add(eiidMoved, eiidMoved.p_sLocalInstKey)
                    Catch ex As Exception
                    End Try
                Case Watching.EChageType.ElementDepartedFromList
                    Try
                        m_zElementsRemoved.Add(eiidMoved, eiidMoved.p_sLocalInstKey)
                    Catch ex As Exception
                    End Try
                Case Else
                    gStop()
            End Select
        End Sub

        ''' <summary>
        ''' Uses the parent element rather than the field: descriptions for two different fields of
        ''' one element both give 'cf-' followed by that element's local instance key. Needs
        ''' m_fChanged and its parent to be set.
        ''' </summary>
        Friend Overrides ReadOnly Property p_sKey() As String
            Get
                Return "cf-" & m_fChanged.p_eParent.p_Eiid.p_sLocalInstKey
            End Get
        End Property



        ''' <summary>
        ''' Runs the base merge, then appends the other description's added and removed eiids. ced
        ''' must convert to CChangeEventDescription_CompField or the assignment throws. Entries are
        ''' added without keys, so an eiid present in both descriptions ends up listed twice.
        ''' </summary>
        Friend Overrides Sub Merge(ByVal ced As IXTETO.Watching.CChangeEventDescription)
            MyBase.Merge(ced)
            Dim cedcf As CChangeEventDescription_CompField = ced
            For Each eiid As CEIID In cedcf.m_zElementsAdded
                m_zElementsAdded.Add(eiid)
            Next
            For Each eiid As CEIID In cedcf.m_zElementsRemoved
                m_zElementsRemoved.Add(eiid)
            Next
        End Sub
    End Class


    ''' <summary>
    ''' Change description for a whole element, identified by its eiid and keyed 'el-' followed by
    ''' that eiid's local instance key.
    ''' </summary>
    Friend Class CChangeEventDescription_Element
        Inherits IXTETO.Watching.CChangeEventDescription

        Friend m_eiidSubject As CEIID
        Friend ReadOnly Property p_eChange() As Watching.EChageType
            Get
                Return m_eChange
            End Get
        End Property
        Friend Overrides ReadOnly Property p_sType() As String
            Get
                Return "Element"
            End Get
        End Property

        Public Sub New(ByVal eChange As Watching.EChageType, ByVal eiidSubject As CEIID)
            MyBase.New(eChange)
            m_eiidSubject = eiidSubject
        End Sub

        Friend Overrides ReadOnly Property p_sKey() As String
            Get
                Return "el-" & m_eiidSubject.p_sLocalInstKey
            End Get
        End Property

        ''' <summary>
        ''' The copy refers to the same CEIID object as the original; only the description object is
        ''' new.
        ''' </summary>
        Friend Overrides Function Copy() As Watching.CChangeEventDescription
            Return New CChangeEventDescription_Element(m_eChange, m_eiidSubject)
        End Function
    End Class

    ''' <summary>
    ''' Implements calc.IEnv on top of one CDataBase. Value serialization goes to CDataBase's shared
    ''' helpers, and element and enum type lookups go to the database's data dictionary; the
    ''' remaining members return Nothing, OK or their type's default.
    ''' </summary>
    Friend Class CDb_Env
        Implements calc.IEnv

        Private m_db As CDataBase
        Public Sub New(ByVal db As CDataBase)
            m_db = db
        End Sub

        ''' <summary>
        ''' Reading passes m_db to the shared reader, while the writer takes only the stream and the
        ''' value.
        ''' </summary>
        Public Function BrGetValue(ByVal br As IO.BinaryReader) As Object Implements IXTETO.calc.IEnv.BrGetValue
            Return CDataBase.BrGetValue(m_db, br)
        End Function

        Public Sub BwPutValue(ByVal bw As IO.BinaryWriter, ByVal value As Object) Implements IXTETO.calc.IEnv.BwPutValue
            CDataBase.BwPutValue(bw, value)
        End Sub

        Public Function GetEnvProp(ByVal pidEnvProp As Integer) As IXTETO.calc.IPropDef Implements IXTETO.calc.IEnv.GetEnvProp
            Return Nothing
        End Function

        Public Function GetEnvProp(ByVal sEnvProp As String) As IXTETO.calc.IPropDef Implements IXTETO.calc.IEnv.GetEnvProp
            Return Nothing
        End Function

        Public Function GetGetEnvValue_try(ByVal ua As IXTETO.calc.CUpdateArgs, ByVal pid As Integer, ByRef result As Object) As IXTETO.general.ETryOpenResult Implements IXTETO.calc.IEnv.GetGetEnvValue_try
        End Function

        Public Function GetInstance_try_tr(ByVal uidObjDef As Long, ByVal idInstance As Long, ByRef objRet As IXTETO.calc.IObj) As IXTETO.general.ETryOpenResult Implements IXTETO.calc.IEnv.GetInstance_try_tr
            Return IXTETO.general.ETryOpenResult.OK
        End Function

        Public Function GetRefAddressFromEnumKey_try_tr(ByVal sObjDef As String, ByVal sKey As String, ByRef sRefAddress As String) As IXTETO.general.ETryOpenResult Implements IXTETO.calc.IEnv.GetRefAddressFromEnumKey_try_tr
            Return IXTETO.general.ETryOpenResult.OK
        End Function

        Public Function GetEnumRefFromEnumKey_try_tr(ByVal sObjDef As String, ByVal sKey As String, ByRef idOriginal As Integer, ByRef sidDbOriginal As String) As IXTETO.general.ETryOpenResult Implements IXTETO.calc.IEnv.GetEnumRefFromEnumKey_try_tr
            Return IXTETO.general.ETryOpenResult.OK
        End Function

        Public Function GetNextFreeDinamicObjDefIdGroup(Optional ByVal iGroupSize As Integer = 1) As Long Implements IXTETO.calc.IEnv.GetNextFreeDinamicObjDefIdGroup
        End Function

        ''' <summary>
        ''' Each dictionary-backed lookup returns Nothing when this environment was built without a
        ''' database. The Ghost argument is not consulted.
        ''' </summary>
        Public Function GetObjDef(ByVal id As Long, Optional ByVal Ghost As IXTETO.calc.EGhost = IXTETO.calc.EGhost.No) As IXTETO.calc.IObjDef Implements IXTETO.calc.IEnv.GetObjDef
            If m_db Is Nothing Then Return Nothing
            Return m_db.m_DataDictionary.GetElementType(id)
        End Function

        Public Function GetObjDef(ByVal sName As String) As IXTETO.calc.IObjDef Implements IXTETO.calc.IEnv.GetObjDef
            If m_db Is Nothing Then Return Nothing
            Return m_db.m_DataDictionary.GetElementType(sName)
        End Function

        Public Function IsReservedWord(ByVal sLabel As String) As Boolean Implements IXTETO.calc.IEnv.IsReservedWord
        End Function

        ''' <summary>
        ''' Goes through CDataDictionary's default property, so the uid overload resolves by
        ''' collection key and the name overload by a case-insensitive scan.
        ''' </summary>
        Public Function p_EnumType(ByVal uid As Long) As IXTETO.calc.CEnumTypeDefId Implements IXTETO.calc.IEnv.p_EnumType
            If m_db Is Nothing Then Return Nothing
            Return m_db.m_DataDictionary(uid)
        End Function

        Public Function p_EnumType(ByVal sName As String) As IXTETO.calc.CEnumTypeDefId Implements IXTETO.calc.IEnv.p_EnumType
            If m_db Is Nothing Then Return Nothing
            Return m_db.m_DataDictionary(sName)
        End Function

        Public Function p_EnumTypes() As Collection Implements IXTETO.calc.IEnv.p_EnumTypes
            If m_db Is Nothing Then Return Nothing
            Return m_db.m_DataDictionary.p_zEnumTypes
        End Function

        Public Function p_zEnvProps() As Collection Implements IXTETO.calc.IEnv.p_zEnvProps
            Return Nothing
        End Function

        Public Function QueryUserForObjectRefAddress(ByVal formModalParent As System.Windows.Forms.Form) As String Implements IXTETO.calc.IEnv.QueryUserForObjectRefAddress
            Return Nothing
        End Function

        Public Function GetEnumRef(ByVal uidObjDef As Long, ByVal idOriginal As Integer, ByVal sidOriginalDb As String) As IXTETO.calc.IObj Implements IXTETO.calc.IEnv.GetEnumRef
            If m_db Is Nothing Then Return Nothing
            Return m_db.GetEnumRef(uidObjDef, idOriginal, sidOriginalDb)
        End Function
    End Class

    Friend Class CEventArgs_UnloadingDeleted
        Inherits EventArgs
        Friend m_bCancelUnload As Boolean = False
    End Class

    Friend Class CEventArgs_Change
        Inherits EventArgs
        Friend m_iChangeId As Integer = -1
        Public Sub New(ByVal iChangeId As Integer)
            m_iChangeId = iChangeId
        End Sub
    End Class

    Friend Class CEiidData
        Protected m_et As CElementType = Nothing
        Protected m_iRec As Integer = 0
        Protected m_iUniqueID As Integer = 0
    End Class

    ''' <summary>
    ''' Hashtable of element types keyed by each type's m_uid, so Add and Remove need only the type
    ''' itself.
    ''' </summary>
    Friend Class CHashtable_Ets
        Inherits CHashtable

        Public Sub Add(ByVal et As CElementType)
            MyBase.Add(et.m_uid, et)
        End Sub
        Public Sub Remove(ByVal et As CElementType)
            MyBase.Remove(et.m_uid)
        End Sub
        ''' <summary>
        ''' Checks Contains first, so an unknown uid gives Nothing rather than depending on the base
        ''' indexer.
        ''' </summary>
        Public Function Item(ByVal uid As Long) As CElementType
            If Contains(uid) Then
                Item = CType(MyBase.Item(uid), CElementType)
            Else
                Item = Nothing
            End If
        End Function
    End Class

    ''' <summary>
    ''' Owns a database's element types (hashed by uid) and enum types (a Collection keyed by the
    ''' uid's string form). It also holds a dirty flag and the file version sync id that
    ''' ReadFromFile_ex compares with the file to decide whether to reload.
    ''' </summary>
    Friend Class CDataDictionary
        Friend m_env As calc.IEnv
        Public m_dbs As CDataBase
        Private m_bDirty As Boolean = False
        Public m_zTypes As New CHashtable_Ets

        ''' <summary>
        ''' -1 until a file is read or the counter is incremented; WriteDataDesignToChangor_io
        ''' stores it just after the format version.
        ''' </summary>
        Public m_iFileVersionSyncID As Integer = -1

        Private m_zEnumTypesById As New Collection
        ''' <summary>
        ''' Starts True; within this class only the p_bDirty setter consults it.
        ''' </summary>
        Private m_bChangesAllowed As Boolean = True
        ''' <summary>
        ''' Same effect as IncFileVersionSync; both bump the id that ReadFromFile_ex compares
        ''' against.
        ''' </summary>
        Public Sub IncFileVersionSyntId()
            m_iFileVersionSyncID += 1
        End Sub

        ''' <summary>
        ''' Drops the environment and database references and replaces both type collections with
        ''' empty ones; the old type objects are not invalidated here.
        ''' </summary>
        Public Sub TearDown()
            m_env = Nothing
            m_dbs = Nothing
            m_zTypes = New CHashtable_Ets
            m_zEnumTypesById = New Collection
        End Sub

        Public Property p_bDirty() As Boolean
            ' Can only be set when changes are allowed
            Get
                Return m_bDirty
            End Get
            Set(ByVal Value As Boolean)
                ' The value is stored before the check, so the flag is already set when the
                ' assertion runs; setting False is never checked.
                m_bDirty = Value
                If Value Then
                    gAssert(p_bChangesAllowed, "")
                End If
            End Set
        End Property

        Public Property p_bChangesAllowed() As Boolean
            Get
                Return m_bChangesAllowed
            End Get
            Set(ByVal value As Boolean)
                m_bChangesAllowed = value
            End Set
        End Property

        ''' <summary>
        ''' Invalidates every element type but keeps each one in m_zTypes.
        ''' </summary>
        Public Sub Invallidate()

            Dim et As CElementType
            For Each et In m_zTypes
                et.Invallidate()
            Next
        End Sub

        ''' <summary>
        ''' Diagnostic pass that logs each type's eiids and asserts that no two distinct eiids of
        ''' one type point to the same element with the same description. Each eiid is compared with
        ''' every eiid of its type, so the work grows with the square of that count.
        ''' </summary>
        Friend Sub AssertEachElementIsReferedToByOnlyOneEiid()
            g_Log.Log("General", ell.Verbose, "Checking that each element is referred to by only one eiid.")

            Dim eiid As CEIID
            Dim eiid2 As CEIID
            Dim et As CElementType

            For Each et In m_zTypes
                g_Log.Log("General", ell.Verbose, "   Element type - " & et.p_sName)

                For Each eiid In et.m_zEiids
                    g_Log.Log("General", ell.Verbose, "       " & eiid.p_sDescription)

                    For Each eiid2 In et.m_zEiids
                        ' A pair passes if it is the same eiid object, refers to different
                        ' elements, or has different descriptions.
                        gAssert(eiid Is eiid2 _
                            Or eiid.p_e IsNot eiid2.p_e _
                            Or eiid.p_sDescription <> eiid2.p_sDescription _
                            , "")
                    Next
                Next
            Next
            g_Log.Log("General", ell.Verbose, "Checked that each element is referred to by only one eiid - OK")
        End Sub

        Friend ReadOnly Property p_iVersion() As Integer
            Get
                Return m_iFileVersionSyncID
            End Get
        End Property

        ''' <summary>
        ''' Returns Nothing for an unknown type uid; otherwise the type returns its eiid for that
        ''' record and unique id, creating one when none exists.
        ''' </summary>
        Friend Function GetEiid(ByVal uidElementType As Long, ByVal iRec As Integer, ByVal iUniqueID As Integer) As CEIID
            Dim et As CElementType

            et = GetElementType(uidElementType)
            If Not et Is Nothing Then
                GetEiid = et.GetEIID(iRec, iUniqueID, CElementType.EIfNone.Create)
            End If
        End Function

        Public ReadOnly Property p_zEnumTypes() As Collection
            Get
                Return m_zEnumTypesById
            End Get
        End Property

        ''' <summary>
        ''' Lets each type add its pending deletions to zdeDirty. The first type that reports
        ''' failure stops the loop with CException_DbDisconnected, so later types are not prepared.
        ''' </summary>
        Friend Sub Ex_PrepareForCommitToDisk(ByVal zdeDirty As Collection)
            Dim Et As CElementType
            For Each Et In m_zTypes
                If Not Et.Att_PrepareDeletions(zdeDirty) Then
                    Throw New CException_DbDisconnected
                End If
            Next

        End Sub

        ''' <summary>
        ''' Case-insensitive linear search by name over all enum types; the first match wins and an
        ''' unknown name gives Nothing.
        ''' </summary>
        Default Public ReadOnly Property p_EnumType(ByVal sEnumType As String) As CEnumType
            Get
                Dim ET As CEnumType
                For Each ET In m_zEnumTypesById
                    If ET.m_sName.ToLower = sEnumType.ToLower Then
                        Return ET
                    End If
                Next
                Return Nothing
            End Get
        End Property
        ''' <summary>
        ''' Keyed lookup by the uid's decimal string, the same key used by InitNewEnumType and
        ''' ReadFromFile_ex; for example uid 42 is stored under "42".
        ''' </summary>
        Default Public ReadOnly Property p_EnumType(ByVal uidEnumType As Long) As CEnumType
            Get
                If m_zEnumTypesById.Contains(uidEnumType.ToString) Then
                    Return m_zEnumTypesById(uidEnumType.ToString)
                Else
                    Return Nothing
                End If
            End Get
        End Property
        ''' <summary>
        ''' Creates and registers the enum type first, then fills its members from the given .NET
        ''' enum Type.
        ''' </summary>
        Public Function AddEnumType(ByVal sName As String, ByVal tMembers As Type, Optional ByVal uid As Long = 0) As CEnumType
            AddEnumType = InitNewEnumType(sName, uid)
            AddEnumType.SetValuesFromEnumType(tMembers)
        End Function

        Private Function IsEnumUidInUse(ByVal uid As Long) As Boolean
            Return Not Me.p_EnumType(uid) Is Nothing
        End Function

        ''' <summary>
        ''' Marks the dictionary dirty first, which asserts that changes are allowed. With uid 0,
        ''' uids are drawn until no enum type uses one; since MakeUid already skips element-type
        ''' uids, the result is free in both sets. A supplied uid that is already an enum key makes
        ''' Collection.Add throw after the dirty flag was set.
        ''' </summary>
        Private Function InitNewEnumType(ByVal sName As String, Optional ByVal uid As Long = 0) As CEnumType
            p_bDirty = True
            If uid = 0 Then
                Do
                    uid = MakeUid()
                Loop While IsEnumUidInUse(uid)
            End If
            InitNewEnumType = New CEnumType(Me, sName, uid)
            m_zEnumTypesById.Add(InitNewEnumType, InitNewEnumType.m_uid.ToString)
        End Function
        Public Function AddEnumType(ByVal sName As String, Optional ByVal uid As Long = 0) As CEnumType
            Return InitNewEnumType(sName, uid)
        End Function

        Friend Sub New(ByVal env As calc.IEnv, ByVal db As CDataBase)
            m_dbs = db
            m_env = env
        End Sub

        Friend Sub IncFileVersionSync()
            m_iFileVersionSyncID += 1
        End Sub

        ''' <summary>
        ''' Writes the whole design from offset 0 in this order: format version, sync id, enum type
        ''' count and records, element type count, one record per type, then a closing marker. Being
        ''' Shared, it writes whatever collections it is handed, and IO errors propagate to the
        ''' caller.
        ''' </summary>
        Public Shared Sub WriteDataDesignToChangor_io( _
                       ByVal File As CChangor_Seekable, _
                       ByVal iFileVersionSyncID As Integer, _
                       ByVal zTypes As CHashtable_Ets, _
                       ByVal zEnumTypesById As Collection)

            Dim et As CElementType
            Dim ret As CEnumType
            Dim iTypesCount As Integer
            File.SeekTo_io(0)
            File.Write_io(g_i32FileManagerFileFormatVersion)

            '-----------------------------------------------
            '   write some general information
            File.Write_io(iFileVersionSyncID) '  Version ID (so we know to dump instance files if needed)


            Dim i64AddressOfItemsCount As Long
            Dim iEnumTypesCount As Integer
            i64AddressOfItemsCount = File.Position
            iEnumTypesCount = zEnumTypesById.Count
            File.Write_io(iEnumTypesCount)
            For Each ret In zEnumTypesById
                ret.io_WriteToFile(File)
            Next

            iTypesCount = zTypes.Count
            File.Write_io(iTypesCount)

            For Each et In zTypes
                Dim i64AddressOfBufferBegin, i64AddressOfBufferEnd, i64AddressOfBufferSize As Long

                i64AddressOfBufferBegin = File.Position

                ' Reserves eight bytes that are later overwritten with the absolute file position
                ' where this type's record ends, not a length; ReadFromFile_ex seeks to that value
                ' to reach the next record.
                File.Write_io(CLng(0)) 'placeholder for buffer size

                i64AddressOfBufferSize = File.Position

                File.Write_io(et.m_sName)
                File.Write_io(et.m_uid)
                ' Colors are stored as 64-bit integers through ColorToI64 and read back with
                ' ColorFromI64.
                File.Write_io(ColorToI64(et.m_colorBack))
                File.Write_io(ColorToI64(et.m_colorGrid))

                File.Write_io(et.m_iFieldsVersionCount)
                File.Write_io(et.m_iMetaVersionCount)

                ' The type appends its own definition, whose length is not known beforehand; this
                ' is why the reserved slot is patched afterwards.
                et.SynchronizeDefenitionToTypeDefenitionFile_io(File)

                ' Example: if the slot starts at 100, the name begins at 108 and the definition
                ' ends at 260. The writer then seeks to 100, writes 260, and returns to 260 so the
                ' next type starts there.
                i64AddressOfBufferEnd = File.Position
                File.SeekTo_io(i64AddressOfBufferBegin)
                File.Write_io(i64AddressOfBufferEnd)
                File.SeekTo_io(i64AddressOfBufferEnd)
            Next
            'we write this EOF mark to be sure that we can detect the EOF
            File.Write_io(CLng(12345678))
        End Sub

        ''' <summary>
        ''' IO exceptions reach the caller here and the database stays connected.
        ''' </summary>
        Public Sub SynchronizeToDisk_io(ByVal File As CChangor_Seekable)
            WriteDataDesignToChangor_io(File, m_iFileVersionSyncID, m_zTypes, m_zEnumTypesById)
        End Sub

        ''' <summary>
        ''' An IOException disconnects the database and is replaced by CException_DbDisconnected;
        ''' other exceptions propagate unchanged.
        ''' </summary>
        Public Sub SynchronizeToDisk_ex(ByVal File As CChangor_Seekable)
            Try
                WriteDataDesignToChangor_io(File, m_iFileVersionSyncID, m_zTypes, m_zEnumTypesById)
            Catch ex As IO.IOException
                m_dbs.Disconnect("Disk access error")
                GoTo DbDisconnected
            End Try
            Exit Sub
DbDisconnected:
            Throw New CException_DbDisconnected
        End Sub

        ''' <summary>
        ''' Reads the two leading integers written by WriteDataDesignToChangor_io: it asserts that
        ''' the first equals the current format version and returns the second, the sync id.
        ''' </summary>
        Public Shared Function ReadDataDictionaryVersion_io(ByVal accseek As CAccessor_Seekable) As Integer
            Dim iVersionSyncID As Integer
            Dim i As Integer

            accseek.SeekTo_io(0)
            accseek.Read_io(i)
            gAssert(i = g_i32FileManagerFileFormatVersion, _
                "Can not load Element Type Manager File because  is from a different version.")
            accseek.Read_io(iVersionSyncID)
            Return iVersionSyncID
        End Function

        ''' <summary>
        ''' Returns True only when the sync id on disk differs from m_iFileVersionSyncID; on a match
        ''' nothing after the header is read and the result is False. On a reload it rebuilds the
        ''' enum collection, then updates or creates each element type from its record, then
        ''' invalidates and removes types absent from the file. Existing enum and element type
        ''' objects are updated in place rather than replaced.
        ''' </summary>
        Friend Function ReadFromFile_ex( _
                       ByVal env As calc.IEnv, _
                       ByVal File As CAccessor_Seekable _
                       ) As Boolean
            Dim zNewTyeps As New Collection
            Dim iVersion As Integer
            Dim et As CElementType
            Try
                Dim iTypeCount As Integer
                Dim iETypeCount As Integer
                Dim i As Integer
                Dim iBufferSize As Long

                Dim ret As CEnumType
                Dim retExisting As CEnumType

                iVersion = ReadDataDictionaryVersion_io(File)
                'if we have a changed version of the data dictionary
                If iVersion <> Me.m_iFileVersionSyncID Then
                    ReadFromFile_ex = True

                    m_iFileVersionSyncID = iVersion

                    ' Old enum types are set aside so an object whose uid is still in the file can
                    ' be reloaded and reused; whatever remains afterwards is invalidated.
                    Dim zOldEnumTypes As Collection
                    zOldEnumTypes = m_zEnumTypesById
                    m_zEnumTypesById = New Collection

                    '   enum types count
                    File.Read_io(iETypeCount)

                    Dim k As String = ""
                    For i = 1 To iETypeCount
                        ret = New CEnumType(Me)
                        ret.io_InitFromFile(File)
                        k = ret.m_uid.ToString
                        ' For a uid seen before, the freshly read copy only feeds Reload, and the
                        ' existing object is what goes into the new collection.
                        If zOldEnumTypes.Contains(k) Then
                            retExisting = zOldEnumTypes(k)
                            retExisting.Reload(ret)
                            ret = retExisting
                            zOldEnumTypes.Remove(k)
                        End If
                        m_zEnumTypesById.Add(ret, ret.m_uid.ToString)
                    Next
                    'invallidate all remaining old enum types because they not exist in the new dictionary
                    For Each retExisting In zOldEnumTypes
                        retExisting.Invallidate()
                    Next

                    File.Read_io(iTypeCount)

                    Dim zNewTypeBuffers As New ArrayList
                    For i = 1 To iTypeCount
                        Dim sName As String
                        Dim colorBack As Color
                        Dim colorGrid As Color

                        Dim i64AddressOfBufferSize As Long


                        Dim iFieldsVersionCount As Short
                        Dim iMetaVersionCount As Short


                        Dim bFieldsChanged As Boolean
                        Dim bMetaChanged As Boolean

                        Dim uidElTyp As Long

                        Dim u64BackColoreValue, u64GridColoreValue As Long

                        ' Despite its name, this holds the record's absolute end position, which
                        ' the seek at the end of the iteration uses.
                        File.Read_io(iBufferSize)


                        i64AddressOfBufferSize = File.Position

                        File.Read_io(sName)

                        gAssert(Not sName Is Nothing, _
                            "Unable to load type definition because there is no name on disk.")

                        File.Read_io(uidElTyp)

                        u64BackColoreValue = 0
                        File.Read_io(u64BackColoreValue)
                        colorBack = ColorFromI64(u64BackColoreValue)

                        u64GridColoreValue = 0
                        File.Read_io(u64GridColoreValue)
                        colorGrid = ColorFromI64(u64GridColoreValue)

                        File.Read_io(iFieldsVersionCount)
                        File.Read_io(iMetaVersionCount)


                        et = Nothing
                        et = GetElementType(uidElTyp)

                        ' For a known type the definition is re-read only when the fields or meta
                        ' version count differs. When neither differs, the definition bytes stay
                        ' unread and the seek below skips them.
                        If Not et Is Nothing Then
                            'If name or colors are changed in the file we need to assigne the right ones
                            et.m_sName = sName
                            et.m_colorBack = colorBack
                            et.m_colorGrid = colorGrid
                            'but now we need to know if instances should be dumped out
                            bFieldsChanged = (et.m_iFieldsVersionCount <> iFieldsVersionCount)
                            bMetaChanged = (et.m_iMetaVersionCount <> iMetaVersionCount)
                            If bFieldsChanged Or bMetaChanged Then
                                et.SynchronizeDefenitionFromDataDictionaryFile_io( _
                                    iFieldsVersionCount, _
                                    iMetaVersionCount, _
                                    File _
                        )
                            End If
                            ' Only a fields change queues the type for
                            ' RedoAllElementProperites_AR_io; a meta-only change does not.
                            If bFieldsChanged Then

                                zNewTyeps.Add(et)
                            End If

                        Else
                            ' A new type gets -1 as its session header id before it loads its
                            ' definition from the file and joins m_zTypes.
                            et = New CElementType(env)
                            et.m_idSessionHeaderSynched = -1

                            et.io_InitFromFile( _
                                sName, _
                                uidElTyp, _
                                colorBack, _
                                colorGrid, _
                                Me, _
                                iFieldsVersionCount, _
                                iMetaVersionCount, _
                                File _
                                )


                            AddTypeToCollections(et)

                        End If

                        zNewTypeBuffers.Add(et)

                        ' Jumps to the record's end address, so the next record is read from the
                        ' right place whether or not the definition was consumed.
                        File.SeekTo_io(iBufferSize)

                    Next

                    'Fix arrows
                    For Each et In zNewTyeps
                        ' Runs only after the whole loop, so every type from the file is already
                        ' in m_zTypes when a queued type is redone.
                        et.RedoAllElementProperites_AR_io()
                    Next


                    ' Types are collected first and removed in a second loop because m_zTypes is
                    ' being enumerated in the first. A type counts as present if it is in the list
                    ' of types handled for this file.
                    Dim zTypesToRemove As New Collection
                    For Each et In m_zTypes
                        If Not zNewTypeBuffers.Contains(et) Then
                            zTypesToRemove.Add(et)
                        End If
                    Next

                    For Each et In zTypesToRemove
                        et.Invallidate()
                        m_zTypes.Remove(et)
                    Next

                End If
            Catch ex As IO.IOException
                ' A disk error disconnects the database; both this case and a disconnect raised
                ' inside surface to the caller as a new CException_DbDisconnected.
                m_dbs.DisconnectFromDiskError()
                GoTo DbDisconnected
            Catch ex As CException_DbDisconnected
                GoTo DbDisconnected
            End Try
            Exit Function
DbDisconnected:
            Throw New CException_DbDisconnected
        End Function

        ''' <summary>
        ''' A True result means the design was reloaded, so CleanAll discards each type's pending
        ''' header, deletion and recovery state and clears the dirty flag.
        ''' </summary>
        Public Sub Synchronize_ex(ByVal accessorDataDesign As CAccessor_Seekable)
            Dim bNeedsToRedoAllInstanceFiles As Boolean
            bNeedsToRedoAllInstanceFiles = ReadFromFile_ex(m_env, accessorDataDesign)
            If bNeedsToRedoAllInstanceFiles Then
                CleanAll()
            End If
        End Sub

        ''' <summary>
        ''' Hashed lookup; an unknown uid gives Nothing.
        ''' </summary>
        Public Function GetElementType(ByVal uidElementType As Long) As CElementType
            GetElementType = m_zTypes.Item(uidElementType)
        End Function

        ''' <summary>
        ''' Case-insensitive linear scan by name; Nothing when no type matches.
        ''' </summary>
        Public Function GetElementType(ByVal sElementType As String) As CElementType
            Dim et As CElementType

            For Each et In m_zTypes
                If et.m_sName.ToLower = sElementType.ToLower Then Return et
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Resets pending per-type state: the header-dirty flag, the deleted and recovered record
        ''' collections, the being-created flag and the saved old definition. Setting p_bDirty to
        ''' False never reaches its assertion.
        ''' </summary>
        Public Sub CleanAll()
            Dim et As CElementType
            For Each et In m_zTypes
                et.m_bHeaderDirty = False
                et.m_ziRecDeleteds = New Collection
                et.m_ziRecRecoverds = New Collection
                et.CLearBeingCreatedFlag()
                et.m_etdOld = Nothing
            Next
            p_bDirty = False
        End Sub
        ''' <summary>
        ''' Each item of zdeDirty is treated as a CFreeRec that writes itself through m_dbs; the
        ''' first failure raises CException_DbDisconnected and leaves the rest unwritten.
        ''' </summary>
        Friend Sub Ex_WriteDeletedRecHeaders(ByVal zdeDirty As Collection)
            Dim FRec As CFreeRec
            For Each FRec In zdeDirty
                If Not FRec.Att_WriteRecordToFile(m_dbs) Then
                    Throw New CException_DbDisconnected
                End If
            Next
        End Sub

        Friend Sub MakeDirty()
            p_bDirty = True
        End Sub

        ''' <summary>
        ''' Writes instance file headers only for types whose m_bHeaderDirty is set, such as types
        ''' just created by AddNewElementType.
        ''' </summary>
        Friend Sub Ex_WriteInstanceFileHeaders()
            Dim et As CElementType
            For Each et In m_zTypes
                If et.m_bHeaderDirty Then et.Ex_WriteInstanceFileHeader()
            Next
        End Sub
        ''' <summary>
        ''' When not dirty it falls through to the Boolean default, False.
        ''' </summary>
        Public ReadOnly Property p_bIsDirty() As Boolean
            Get
                If p_bDirty Then Return True

            End Get
        End Property

        ''' <summary>
        ''' Count plus one, converted to Short: with three types it gives 4. It is independent of
        ''' uids, and from 32767 types on the conversion overflows.
        ''' </summary>
        Public ReadOnly Property p_iNextTypeID() As Short
            Get
                Return m_zTypes.Count + 1
            End Get
        End Property

        Friend ReadOnly Property p_et(ByVal sElementType As String) As CElementType
            Get
                Return GetElementType(sElementType)
            End Get
        End Property

        Friend Function GetEiidFromLocalInstKey(ByVal uidElementType As Long, ByVal sLocalInstKey As String) As CEIID
            Dim et As CElementType

            et = GetElementType(uidElementType)
            If Not et Is Nothing Then
                Return et.GetEiidFromLocalInstKey(sLocalInstKey)
            Else
                Return Nothing
            End If
        End Function

        Friend Function GetEiidFromLocalInstKey(ByVal sElementType As String, ByVal sLocalInstKey As String) As CEIID
            Dim et As CElementType

            et = p_et(sElementType)
            If Not et Is Nothing Then
                Return et.GetEiidFromLocalInstKey(sLocalInstKey)
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Marks the dictionary dirty before the lookup, so an unknown uid still sets the flag
        ''' besides tripping the assertion. A type that is found is removed by its string key and
        ''' then invalidated.
        ''' </summary>
        Friend Sub DeleteEnumType(ByVal uidEnumType As Long)
            MakeDirty()
            Dim retr As CEnumType
            retr = Me.p_EnumType(uidEnumType)
            gAssert(retr IsNot Nothing, "")
            If retr IsNot Nothing Then
                m_zEnumTypesById.Remove(uidEnumType.ToString())
                retr.Invallidate()
            End If
        End Sub

        ''' <summary>
        ''' Marks the dictionary dirty so that the next write to disk records the new name.
        ''' </summary>
        Friend Sub ChangeElementTypeName(ByVal et As CElementType, ByVal sName As String)
            MakeDirty()
            et.m_sName = sName
        End Sub

        Friend Sub ChangeElementTypeColors( _
                        ByVal et As CElementType, _
                        ByVal colorBack As Color, _
                        ByVal colorGrid As Color _
)
            MakeDirty()
            et.m_colorBack = colorBack
            et.m_colorGrid = colorGrid
        End Sub

        ''' <summary>
        ''' An unknown uid trips the assertion and changes nothing; a type that is found is
        ''' invalidated before it leaves m_zTypes.
        ''' </summary>
        Friend Sub DeleteElementType(ByVal uid As Long)
            Dim et As CElementType
            et = GetElementType(uid)
            gAssert(Not et Is Nothing, "")
            If Not et Is Nothing Then
                MakeDirty()
                et.Invallidate()
                m_zTypes.Remove(et)
            End If
        End Sub

        Private Sub AddTypeToCollections(ByVal et As CElementType)
            m_zTypes.Add(et)
        End Sub

        ''' <summary>
        ''' Draws positive uids from MakePositiveUid until one is not used by any element type; enum
        ''' type uids are not checked here.
        ''' </summary>
        Private Function MakeUid() As Long
            Do While True
                Dim uid As Long = MakePositiveUid()
                If GetElementType(uid) Is Nothing Then
                    Return uid
                End If
            Loop
        End Function

        ''' <summary>
        ''' The name must not belong to any type (compared case-insensitively), or gStop is reached
        ''' and Nothing is returned. With uid 0 a free uid is generated; if a supplied uid is taken,
        ''' the assertion fires and the existing type with that uid is returned. A new type starts
        ''' with a white background and the default grid color, is flagged as being created and
        ''' header-dirty, and marks the dictionary dirty.
        ''' </summary>
        Friend Function AddNewElementType( _
                        ByVal sName As String, _
                        Optional ByVal uid As Long = 0 _
) As CElementType
            Dim et As CElementType = Nothing
            If GetElementType(sName) Is Nothing Then

                If uid = 0 Then
                    uid = MakeUid()
                End If

                et = GetElementType(uid)
                gAssert(et Is Nothing, _
                    "Could not add new type '" & sName & _
                    "' because that type already exists." _
                )
                If et Is Nothing Then
                    et = New CElementType(m_env, _
                                          sName, _
                                          uid, _
                                          System.Drawing.Color.White, _
                                          k_colorDefaultGrid, _
                                          Me)
                    et.SetBeingCreatedFlag()
                    et.m_bHeaderDirty = True
                    AddTypeToCollections(et)
                    p_bDirty = True
                End If
            Else
                gStop()
            End If
            Return et
        End Function
    End Class

    ''' <summary>
    ''' Creates and resolves eiids for a database by finding the element type through its data
    ''' dictionary and delegating to that type.
    ''' </summary>
    Friend Class CEiidManager

        Public m_dbs As CDataBase

        Public Sub TearDown()
            m_dbs = Nothing
        End Sub

        Public Sub New(ByVal db As CDataBase)
            NullInit()
            m_dbs = db
        End Sub

        Public Sub NullInit()
        End Sub

        ''' <summary>
        ''' An unknown uid returns Nothing without reaching the assertion in the other overload.
        ''' </summary>
        Public Function MakeNewLocalEIID_att(ByVal uidElementType As Long) As CEIID
            Dim et As CElementType
            et = m_dbs.m_DataDictionary.GetElementType(uidElementType)
            If Not et Is Nothing Then
                Return MakeNewLocalEIID_att(et)
            End If
        End Function

        Public Function MakeNewLocalEIID_att(ByVal et As CElementType) As CEIID
            gAssert(Not et Is Nothing, "Failed to make new local eiid because no element type was supplied.")
            MakeNewLocalEIID_att = et.MakeNewLocalEIID_Att()
        End Function

        ''' <summary>
        ''' The type creates the eiid when it has none for that record and unique id; an unknown
        ''' type gives Nothing.
        ''' </summary>
        Friend Function GetEIID(ByVal uidElementType As Long, ByVal iRecord As Integer, ByVal iUniqueId As Integer) As CEIID
            Dim et As CElementType

            et = m_dbs.m_DataDictionary.GetElementType(uidElementType)
            If Not et Is Nothing Then
                GetEIID = et.GetEIID(iRecord, iUniqueId, CElementType.EIfNone.Create)
            End If
        End Function

        ''' <summary>
        ''' Unpacks the reference's type uid, record and unique id into the overload above.
        ''' </summary>
        Public Function GetEIID(ByVal ERef As CERef) As CEIID
            Return GetEIID(ERef.m_uid, ERef.m_iRec, ERef.m_idUnique)
        End Function
    End Class

End Namespace
