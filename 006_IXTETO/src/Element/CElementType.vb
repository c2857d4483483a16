' Defines one table type of a data dictionary and manages the record file that stores its
' instances. Schema queries go through m_ElementTypeDef for fields and calculated properties and
' through m_zContainerPropDefs for parent properties, plus a built-in Id and ParentList property;
' lookups by id or by name fall from one source to the next. Loaded instances are tracked in
' m_zEiids, while deleted disk records form a doubly linked free chain whose ends and counts live
' in the file header fields. Deletions and recoveries are first queued, then turned into chain
' edits by PrepareDeletions_ex and written by Att_WriteDeletedRecords, and ex_GlobalizeEiid gives
' a new instance either a fresh record at the end or the oldest free one. Header fields are
' re-read lazily per session, and IOExceptions in the _ex paths disconnect the database and
' surface as CException_DbDisconnected.
Option Explicit On

Imports System.IO
Imports IXTETO.calc
Imports IXTETO.general

Namespace Element
    Partial Friend Class CElementType
        Inherits CTypeHeaderImg
        Implements IXTETO.calc.IObjDef

        '********************************************************************************************
        'Vallid if the definition is the one existing in the disk file
        Private m_bBeingCreated As Boolean = False
        ''' <summary>
        ''' Cleared only by Invallidate, which also invalidates every field definition of the
        ''' current m_ElementTypeDef. CheckDeletedRecords_Val_Ex treats a False value as a general
        ''' failure instead of walking the record file.
        ''' </summary>
        Private m_bVallid As Boolean = True
        ''' <summary>
        ''' Set by Init without trimming, after Init asserts it has no surrounding blanks. It is
        ''' what p_sName and ToString return, and MakeTypeRecordKey prefixes record keys with it, so
        ''' records of two types placed in one free-record collection get different keys.
        ''' </summary>
        Friend m_sName As String = ""
        ''' <summary>
        ''' Incremented by SetPropDefsAsDirty on each schema edit made through this class, and
        ''' overwritten with the stored count by io_InitFromFile and
        ''' SynchronizeDefenitionFromDataDictionaryFile_io.
        ''' </summary>
        Friend m_iFieldsVersionCount As Short 'The version number of this type definition stored on the disk file.
        ''' <summary>
        ''' Incremented by MakeMetaDirty, which OnTagsDirty calls, and replaced with the stored
        ''' value at the end of SynchronizeDefenitionFromDataDictionaryFile_io.
        ''' </summary>
        Friend m_iMetaVersionCount As Short    'The version number of the meta data stored on the disk file.

        ''' <summary>
        ''' Type identifier, which Init asserts is non-zero. It is returned as p_id, prefixes every
        ''' key made by MakeEiidKey, and roots the CFieldRequest and CFlatListDef objects built
        ''' here.
        ''' </summary>
        Friend m_uid As Long

        ''' <summary>
        ''' Entries are keyed by the decimal string of their id, which AddParentPropDef sets and
        ''' p_ParentPropDef relies on for its Contains check. Reading the definition from file
        ''' replaces the whole collection.
        ''' </summary>
        Private m_zContainerPropDefs As New Collection ' Of CComponentPropDef
        Friend m_colorBack As System.Drawing.Color = System.Drawing.Color.White
        Friend m_colorGrid As System.Drawing.Color = GenericUI.Global.k_colorDefaultGrid
        ''' <summary>
        ''' Instance identifiers of this type currently known in memory. Enumerating it yields CEIID
        ''' objects directly, and GetExistingEiid looks one up by its unique id.
        ''' </summary>
        Friend m_zEiids As New CHashTable_Eiids
        ''' <summary>
        ''' Session id whose header values are in memory. EnsureFileHeaderInitialized_io re-reads
        ''' the header only when this differs from the session's id and is not -2, the initial
        ''' value. The parameterless Ex_WriteInstanceFileHeader sets it to the writable session's
        ''' id.
        ''' </summary>
        Friend m_idSessionHeaderSynched As Integer = -2
        ''' <summary>
        ''' Set by MakeHederDirty after this class changes the free chain, the record count or the
        ''' next unique id. Cleared when EnsureFileHeaderInitialized_io re-reads the header from the
        ''' file.
        ''' </summary>
        Friend m_bHeaderDirty As Boolean = False
        ''' <summary>
        ''' Deleted instances waiting for PrepareDeletions_ex, keyed by local instance key.
        ''' Collection.Add throws on a repeated key, so one instance can be queued only once.
        ''' </summary>
        Friend m_ziRecDeleteds As New Collection
        ''' <summary>
        ''' Recovered instances waiting for PrepareDeletions_ex to unlink their records from the
        ''' free chain, keyed the same way as m_ziRecDeleteds.
        ''' </summary>
        Friend m_ziRecRecoverds As New Collection
        ''' <summary>
        ''' Built-in Id property created by the env constructor. p_zPropDefs and
        ''' p_zPropDefs_Data_Calc_id add it under the key Id, and both lookups fall back to it for
        ''' k_fid_ElementType_Index or the name id.
        ''' </summary>
        Friend m_propdefIndex As CPropDef
        ''' <summary>
        ''' Holds the fields, the calculated properties and the record layout, and most queries here
        ''' delegate to it. SetNewDefenition swaps in a new instance, so a reference taken earlier
        ''' then points at the replaced definition.
        ''' </summary>
        Friend m_ElementTypeDef As CElementTypeDef

        ''' <summary>
        ''' Owning data dictionary. p_db is its m_dbs, and schema or metadata edits mark it dirty.
        ''' </summary>
        Friend m_tmParent As CDataDictionary
        ''' <summary>
        ''' Previous definition, stored by SetNewDefenition only when the field version signature
        ''' changed; otherwise it keeps whatever it held before.
        ''' </summary>
        Friend m_etdOld As CElementTypeDef
        Friend m_sTmpFile As String = ""

        ''' <summary>
        ''' Set only by the env constructor and passed to the definition when it is read from file.
        ''' The parameterless constructor leaves it Nothing.
        ''' </summary>
        Private m_CalcPropertyEnv As calc.IEnv
        ''' <summary>
        ''' Re-entrancy guard for FindPathToFirstCompositeTableOf. While this type is being
        ''' searched, a nested call that reaches it again returns Nothing, which stops loops between
        ''' types that contain each other.
        ''' </summary>
        Private m_bFindingPath As Boolean = False

        '************************************************************************************************************
        '************************************************************************************************************
        Public Property p_fidSortedBy() As Integer
            Get
                Return m_ElementTypeDef.p_fidSortedBy
            End Get
            Set(ByVal Value As Integer)
                m_ElementTypeDef.p_fidSortedBy = Value
            End Set
        End Property

        ''' <summary>
        ''' Field stored under the reserved id k_fidKey, such as the one AddKeyProperty creates.
        ''' </summary>
        Public ReadOnly Property p_fdKey() As CFieldDef
            Get
                Return Me.p_FieldDef(k_fidKey)
            End Get
        End Property

        '----------------------------------------------------------------------------------------
        ' A dangerous function...
        Public Function Get1stCompFieldOf(ByVal uidAgrRefList As Long) As CFieldDef
            ' Scans fields in definition order and returns the first composition list (CompRefCol)
            ' whose referenced type uid equals the argument, or Nothing when no field matches.
            ' Other data types, including solo compositions, are ignored.
            For Each fd As CFieldDef In Me.p_zFieldDefs
                If fd.m_edt = EDataType.CompRefCol Then
                    If fd.m_uidRefElementType = uidAgrRefList Then
                        Return fd
                    End If
                End If
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Depth-first search for a chain of composition list fields leading from this type to a
        ''' list of the given type. A direct field gives a one-item path. Otherwise each composition
        ''' list with a known referenced type is searched, and the first child path found gets the
        ''' current field inserted at its front. Example: A.f1 lists B and B.f2 lists C; A asks B, B
        ''' returns [f2], and A inserts f1 to give [f1, f2]. Returns Nothing when no path exists.
        ''' </summary>
        Public Function FindPathToFirstCompositeTableOf(ByVal uidAgrRefList As Long) As Collection
            If m_bFindingPath Then Return Nothing
            Dim fd As CFieldDef = Get1stCompFieldOf(uidAgrRefList)
            If fd IsNot Nothing Then
                FindPathToFirstCompositeTableOf = New Collection
                FindPathToFirstCompositeTableOf.Add(fd)
            Else
                ' Set before descending and cleared in Finally even if a nested call throws, so
                ' later searches on this type are not blocked.
                m_bFindingPath = True
                Try
                    For Each fd In Me.p_zFieldDefs
                        If fd.m_edt = EDataType.CompRefCol AndAlso fd.p_etRefType IsNot Nothing Then
                            FindPathToFirstCompositeTableOf = fd.p_etRefType.FindPathToFirstCompositeTableOf(uidAgrRefList)
                            If FindPathToFirstCompositeTableOf IsNot Nothing Then
                                ' Inserting before position 1 puts the parent field ahead of the
                                ' child's path, so the collection reads from this type downward.
                                FindPathToFirstCompositeTableOf.Add(fd, , 1)
                                Exit Function
                            End If
                        End If
                    Next
                Finally
                    m_bFindingPath = False
                End Try
            End If
        End Function

        ''' <summary>
        ''' Turns the field path into a CFlatListDef rooted at this type's uid, adding field ids in
        ''' the same top-down order. With no path the function returns Nothing.
        ''' </summary>
        Public Function FindPathToFirstCompositeTableOf(ByVal env As calc.IEnv, ByVal uidAgrRefList As Long) As CFlatListDef
            Dim zfdField As Collection = FindPathToFirstCompositeTableOf(uidAgrRefList)
            If zfdField IsNot Nothing Then
                FindPathToFirstCompositeTableOf = New CFlatListDef(env, m_uid)
                For Each fieldDef As CFieldDef In zfdField
                    FindPathToFirstCompositeTableOf.AddField(fieldDef.p_id)
                Next
            End If
        End Function

        ''' <summary>
        ''' Collects the names of all fields and then of all calculated properties, except the one
        ''' that matches sNameIgnore without regard to case. Each name is also its own key, and
        ''' Collection keys compare without case, so two names differing only in case make Add
        ''' throw.
        ''' </summary>
        Function MakeListOfUsedMarkers(ByVal sNameIgnore As String) As Collection
            MakeListOfUsedMarkers = New Collection
            For Each pd As calc.IPropDef In p_zFieldDefs
                If pd.p_sName.ToLower <> sNameIgnore.ToLower Then
                    MakeListOfUsedMarkers.Add(pd.p_sName, pd.p_sName)
                End If
            Next
            For Each pd As calc.IPropDef In p_zCalcPropDefs
                If pd.p_sName.ToLower <> sNameIgnore.ToLower Then
                    MakeListOfUsedMarkers.Add(pd.p_sName, pd.p_sName)
                End If
            Next
        End Function
        '----------------------------------------------------------------------------------------------------
        '
        Public ReadOnly Property p_bHasCaption() As Boolean
            Get
                Return Me.p_FieldDef(k_fidCaption) IsNot Nothing
            End Get
        End Property


        '----------------------------------------------------------------------------------------------------
        '
        Public Property p_bCommitable() As Boolean
            Get
                Return m_ElementTypeDef.p_bIsCommitable
            End Get
            Set(ByVal Value As Boolean)
                m_ElementTypeDef.p_bIsCommitable = Value
            End Set
        End Property

        Public Function IsElementTypeFlagsSet(ByVal ElementTypeFlags As EElementTypeFlags) As Boolean
            Return m_ElementTypeDef.IsElementTypeFlagsSet(ElementTypeFlags)
        End Function

        Public Property p_ElementTypeFlags() As EElementTypeFlags
            Get
                Return m_ElementTypeDef.p_ElementTypeFlags
            End Get
            Set(ByVal Value As EElementTypeFlags)
                m_ElementTypeDef.p_ElementTypeFlags = Value
            End Set
        End Property

        ''' <summary>
        ''' Total record size is the fixed 120-byte header plus the body length from the definition,
        ''' e.g. 120 + 200 = 320 for a 200-byte body.
        ''' </summary>
        Public ReadOnly Property p_iRecTotLen() As Integer
            Get
                Return p_iRecBodyLen + 120
            End Get
        End Property


        ''' <summary>
        ''' Offset and length inside one record for the requested parts, using the same 120-byte
        ''' header as p_iRecTotLen. With a 200-byte body, Header and Body give start 0 and length
        ''' 320; Body alone gives start 120 and length 200; Header alone gives start 0 and length
        ''' 120. GetBlockValues does the same from the record's absolute file position.
        ''' </summary>
        Public Sub GetRecbitsOffesetStartAndLen(ByVal RecBits As ERecBits, _
            ByRef iStart As Integer, _
            ByRef iLen As Integer)

            iStart = 0
            iLen = 0

            If (RecBits And ERecBits.Header) Then
                iLen += 120
            Else
                iStart += 120
            End If
            If (RecBits And ERecBits.Body) Then
                iLen += p_iRecBodyLen
            End If


        End Sub

        ''' <summary>
        ''' Refreshes the in-memory header values for the given session by reading them through the
        ''' header accessor, then records the session id and clears the dirty flag. When the stored
        ''' id already matches, or is still -2, nothing is read. A Nothing session goes to gStop.
        ''' </summary>
        Public Sub EnsureFileHeaderInitialized_io(ByVal s As CSession)
            If s IsNot Nothing Then
                If m_idSessionHeaderSynched <> s.p_iSessionID And m_idSessionHeaderSynched <> -2 Then
                    Dim ad As CAccessor = s.GetElementFileHeaderAccessor_io(Me)
                    io_ReadInstanceFileHeader(ad)
                    m_idSessionHeaderSynched = s.p_iSessionID
                    m_bHeaderDirty = False
                End If
            Else
                gStop()
                'Something went wrong !
            End If
        End Sub
        '---------------------------------------------------------
        ' Returns False on failure in accessing the header.
        Public Function EnsureFileHeaderInitialized_att(ByVal db As CDataBase) As Boolean
            ' Wraps EnsureFileHeaderInitialized_ex and turns any exception, including
            ' CException_DbDisconnected, into False, which is what MakeNewLocalEIID_Att tests.
            Try
                EnsureFileHeaderInitialized_ex(db)
                Return True
            Catch ioe As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Uses the database's readable session. A Nothing database throws IOException here instead
        ''' of reaching the session overload.
        ''' </summary>
        Public Sub EnsureFileHeaderInitialized_io(ByVal db As CDataBase)
            If db IsNot Nothing Then
                EnsureFileHeaderInitialized_io(db.p_ReadbleSession)
            Else
                Throw New IOException
            End If
        End Sub

        ''' <summary>
        ''' Exception-translating form: an IOException from the read disconnects the database and is
        ''' rethrown as CException_DbDisconnected. A Nothing database goes to gStop, and no
        ''' exception is thrown here.
        ''' </summary>
        Public Sub EnsureFileHeaderInitialized_ex(ByVal db As CDataBase)
            If db IsNot Nothing Then
                Try
                    EnsureFileHeaderInitialized_io(db.p_ReadbleSession)
                Catch ex As IOException
                    db.DisconnectFromDiskError()
                    Throw New CException_DbDisconnected
                End Try
            Else
                gStop()
            End If
        End Sub

        Public Overrides Function ToString() As String
            Return p_sName 'Useful for debugging
        End Function

        ''' <summary>
        ''' Leaves m_propdefIndex and m_CalcPropertyEnv unset; only the env constructors create the
        ''' Id property definition.
        ''' </summary>
        Public Sub New()
            MyBase.New()
            m_ElementTypeDef = New CElementTypeDef(Me)
        End Sub

        ''' <summary>
        ''' Adds the marker of each field and calculated property to zMarkers, keyed by the
        ''' lowercased marker. The exclusion compares names, not markers, and a marker already
        ''' present in zMarkers makes Add throw.
        ''' </summary>
        Public Sub AddCalcAndDataFieldMarkersToList(ByVal zMarkers As Collection, ByVal sExcl As String)
            For Each pd As calc.IPropDef In p_zPropDefs_Data_Calc
                If pd.p_sName.ToLower <> sExcl.ToLower Then
                    zMarkers.Add(pd.p_sMarker, pd.p_sMarker.ToLower)
                End If
            Next
        End Sub

        Friend ReadOnly Property p_colorBackBright() As System.Drawing.Color
            Get
                Return Brighten(m_colorBack, 0.8)
            End Get
        End Property

        ''' <summary>
        ''' Flag values that p_bContainsSublists tests with And, so Solos Or Hidden asks for both.
        ''' </summary>
        Public Enum EInclude
            None = 0
            Solos = 1
            Hidden = 2
        End Enum
        ''' <summary>
        ''' True when an eligible field is a sub list. Composition lists count whenever their field
        ''' is eligible, while solo compositions count only with Solos; fields flagged Hidden are
        ''' skipped unless Hidden is included. Example: with Solos alone, a visible CompRefSolo
        ''' field returns True, while a hidden CompRefCol field is ignored.
        ''' </summary>
        Friend ReadOnly Property p_bContainsSublists(ByVal Include As EInclude) As Boolean
            Get
                Dim bSolos As Boolean = (Include And EInclude.Solos) <> 0
                Dim bHid As Boolean = (Include And EInclude.Hidden) <> 0
                For Each fd As CFieldDef In Me.p_zFieldDefs
                    If ((fd.p_Flags And calc.EPropDefFlags.Hidden) = 0) Or bHid Then
                        If fd.p_dt = EDataType.CompRefCol Then Return True
                        If (fd.p_dt = EDataType.CompRefSolo) And bSolos Then Return True
                    End If
                Next
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Returns an error message, or an empty string when the name is acceptable. IsValidLabel
        ''' checks the form first, with spaces not allowed. Only then is the name compared without
        ''' case against every field and calculated property except pdIgnore, so renaming a property
        ''' to its own name passes.
        ''' </summary>
        Friend Overloads Function IsNewFieldNameOK(ByVal env As calc.IEnv, ByVal sName As String, ByVal pdIgnore As calc.IPropDef) As String
            IsNewFieldNameOK = ""
            IsNewFieldNameOK = IsValidLabel(env, sName, modGeneral.EAllowSpaces.No, "label")

            If IsNewFieldNameOK = "" Then
                For Each d As calc.IPropDef In Me.p_zPropDefs_Data_Calc
                    If d.p_sName.ToLower = sName.ToLower And d IsNot pdIgnore Then
                        Return "That name is already used."
                    End If
                Next
            End If
        End Function
        Friend Sub CLearBeingCreatedFlag()
            m_bBeingCreated = False
        End Sub

        Friend Sub SetBeingCreatedFlag()
            m_bBeingCreated = True
        End Sub

        ''' <summary>
        ''' Copies marker, hint, typed format, flags, term and cache from the descriptor onto the
        ''' existing calculated property with this id, bumping the fields version first. An unknown
        ''' id changes nothing and does not mark the definitions dirty.
        ''' </summary>
        Friend Sub ResetCalcPropBitsAndPieces(ByVal fidCalcProp As Integer, ByVal cpdi As CCalculationPropertyDesc)
            Dim cpd As CCalculationPropertyDef = Me.p_CalcPropDef(fidCalcProp)

            If cpd IsNot Nothing Then

                SetPropDefsAsDirty()

                cpd.m_sMarker = cpdi.m_sMarker
                cpd.m_sHint = cpdi.m_sHint
                CType(cpd, CCalculationPropertyDesc).p_sTypedFormat = cpdi.p_sTypedFormat
                cpd.m_FieldDefFlags = cpdi.m_FieldDefFlags
                cpd.SetTerm(cpdi.m_term)
                cpd.m_fdiCache = cpdi.m_fdiCache

            End If
        End Sub


        ' Partially non typed
        '---------------------------------------------------------------------------
        Friend ReadOnly Property p_CalcPropDef(ByVal idCalcPropDef As Integer) As CCalculationPropertyDef
            Get
                Return m_ElementTypeDef.p_CalculationProp(idCalcPropDef)
            End Get
        End Property

        '********************************************************************************************
        'READONLY PROPERTIES
        Friend ReadOnly Property p_zParentPropDefs() As Collection  'Of CComponentPropDef
            Get
                ' Returns the live collection itself, so additions made by a caller change this
                ' type's parent properties.
                Return m_zContainerPropDefs
            End Get
        End Property

        '********************************************************************************************
        'PUBLIC METHODS

        '--------------------------------------------------------------------------------
        'Make free slots for all but the very last deleted elements
        '--------------------------------------------------------------------------------
        Friend Sub DisposeOfGarbageDeletedElements(ByVal idMark As Integer, _
            ByVal iChangeId As Integer)

            ' Unloads, at instance depth only, each loaded-and-deleted instance whose collection
            ' cycle mark differs from idMark. Instances carrying idMark are the most recently
            ' deleted and stay loaded.
            Dim eiid As CEIID
            Dim zEnum As IDictionaryEnumerator = m_zEiids.GetEnumerator()
            While zEnum.MoveNext
                eiid = CType(zEnum.Current, CEIID)
                If Not eiid.p_bIsLoadedAndDeleted Then Continue While
                If eiid.p_iGarbageCollectionCycleMark = idMark Then Continue While 'This is the last deleted element
                eiid.Unload(EUnloadDepth.InstanceOnly, iChangeId)
            End While
        End Sub

        ''' <summary>
        ''' Appends every loaded-and-deleted instance to zDeleteds without clearing it first, so the
        ''' results of several types can be gathered in one list.
        ''' </summary>
        Friend Sub AddDeletedEiids(ByVal zDeleteds As List(Of CEIID))
            Dim eiid As CEIID
            Dim zEnum As IDictionaryEnumerator = m_zEiids.GetEnumerator()
            While zEnum.MoveNext
                eiid = CType(zEnum.Current, CEIID)
                If Not eiid.p_bIsLoadedAndDeleted Then Continue While
                zDeleteds.Add(eiid)
            End While
        End Sub

        '----------------------------------------------------------------------------------------------------
        'Attempt get Record Type
        Friend Function GetRecordType_AR(ByVal iRec As Integer, ByRef RecType As ERecType) As EOpenResult
            ' Reads only the header part of record iRec to get its type. Returns Disconnected when
            ' there is no readable session or when an IOException occurs, which also disconnects
            ' the database; otherwise returns OK with RecType set.
            Dim ad As CAccessor

            GetRecordType_AR = EOpenResult.OK

            Try
                Dim s As CSession = CType(p_db.p_ReadbleSession, CSession)
                If s IsNot Nothing Then

                    ad = s.GetElementRecAccessor_io(Me, iRec, ERecBits.Header, IXTETO.Storage.ECacheOlderSiblngs.No)
                    If ad Is Nothing Then
                        Throw New IOException
                    End If
                    CElementHeader.GetRecTypeInfoFromCurrentPosition_io(ad, RecType)
                Else
                    Return EOpenResult.Disconnected
                End If
            Catch ex As IOException
                p_db.DisconnectFromDiskError()
                Return EOpenResult.Disconnected
            End Try
        End Function

        ''' <summary>
        '''  Return a list of the component lists that 
        ''' </summary>
        Friend Function GetCollectionOfUserEditableCompositionListFields() As Collection
            ' Composition list fields without the Tag_NonUserEditable tag, in definition order, in
            ' a collection that is new on each call.
            Dim zRet As New Collection
            For Each fd As CFieldDef In Me.p_zFieldDefs
                If fd.p_dt = EDataType.CompRefCol And Not fd.IsTag("Tag_NonUserEditable") Then
                    zRet.Add(fd)
                End If
            Next
            Return zRet
        End Function

        ''' <summary>
        ''' Returns the field whose storage type is EiidCompRef only when exactly one such field
        ''' exists. No such field, or a second one, gives Nothing.
        ''' </summary>
        Friend Function GetSingleCompositionField() As CFieldDef
            Dim fd As CFieldDef = Nothing
            Dim fdRet As CFieldDef = Nothing
            For Each fd In Me.p_zFieldDefs
                If fd.p_st = EStorageType.EiidCompRef Then
                    If fdRet Is Nothing Then
                        fdRet = fd
                    Else
                        Return Nothing
                    End If
                End If
            Next
            Return fdRet
        End Function

        Friend Function IsFidVallid(ByVal fid As Integer) As Boolean
            Return m_ElementTypeDef.IsFidVallid(fid)
        End Function

        '----------------------------------------------------------------------------------------
        ' The class only exists if the record file is currently IO consistent.
        Friend Function p_bIsVallid() As Boolean
            Return m_bVallid
        End Function

        ''' <summary>
        ''' Marks this type and each field definition of the current definition invalid; nothing in
        ''' this class sets the flag back.
        ''' </summary>
        Friend Sub Invallidate()
            m_bVallid = False
            For Each fd As CFieldDef In m_ElementTypeDef.p_zFieldDefs
                fd.Invallidate()
            Next
        End Sub

        '-------------------------------------------------------------------------
        'METHODS AND PROPERTIES UTILIZED BY THE SCHEMA EDITE
        '-------------------------------------------------------------------------
        'Methods that support user interface operations, which define and manage
        'the user schema.
        '-------------------------------------------------------------------------
        Private Function GetConatinerPropDefFromContainerTypeUid(ByVal uidEt As Long) As CParentrPropDef
            For Each pd As CParentrPropDef In m_zContainerPropDefs
                If pd.m_uidEtContainer = uidEt Then Return pd
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Searches by name without regard to case. Entries without a name are skipped before
        ''' ToLower is called on them.
        ''' </summary>
        Friend Function GetConatinerPropDefFromPropDefName(ByVal sPropDef As String) As CParentrPropDef
            For Each pd As CParentrPropDef In m_zContainerPropDefs
                If pd.p_sName IsNot Nothing AndAlso pd.p_sName.ToLower = sPropDef.ToLower Then Return pd
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' Looks up by the decimal string of the id, the key AddParentPropDef uses. A missing id
        ''' returns Nothing rather than letting Item throw.
        ''' </summary>
        Friend Function p_ParentPropDef(ByVal idPropDef As Integer) As CParentrPropDef
            If m_zContainerPropDefs.Contains(idPropDef.ToString) Then
                Return CType(m_zContainerPropDefs.Item(idPropDef.ToString), CParentrPropDef)
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Only parent properties whose m_bActive is set are exposed through p_zPropDefs.
        ''' </summary>
        Private Sub AddActiveContainerPropDefsToList(ByVal zPropDefs As Collection)
            For Each cpd As CParentrPropDef In m_zContainerPropDefs
                If cpd.m_bActive Then
                    zPropDefs.Add(cpd)
                End If
            Next
        End Sub

        ''' <summary>
        ''' The fields, then the calculated properties.
        ''' </summary>
        Private Sub AddPropDefs_Data_Calc(ByVal zPropDefs As Collection)
            ' Fields come first, then calculated properties; the property collections below keep
            ' this order.
            For Each pd As calc.IPropDef In p_zFieldDefs
                zPropDefs.Add(pd)
            Next
            For Each pd As calc.IPropDef In p_zCalcPropDefs
                zPropDefs.Add(pd)
            Next
        End Sub

        Friend ReadOnly Property p_zCalcPropDefs() As Collection
            Get
                Return m_ElementTypeDef.P_zCalcPropertyDefs
            End Get
        End Property

        ''' <summary>
        ''' Builds a new collection on each read, so callers can change it without affecting the
        ''' type.
        ''' </summary>
        Public ReadOnly Property p_zPropDefs_Data_Calc() As Collection
            Get
                p_zPropDefs_Data_Calc = New Collection
                Me.AddPropDefs_Data_Calc(p_zPropDefs_Data_Calc)
            End Get
        End Property

        ''' <summary>
        ''' Same list with the built-in Id property appended under the key Id, so callers can fetch
        ''' it by that key.
        ''' </summary>
        Public ReadOnly Property p_zPropDefs_Data_Calc_id() As Collection
            Get
                p_zPropDefs_Data_Calc_id = New Collection
                Me.AddPropDefs_Data_Calc(p_zPropDefs_Data_Calc_id)
                p_zPropDefs_Data_Calc_id.Add(Me.m_propdefIndex, "Id")
            End Get
        End Property

        Friend ReadOnly Property p_pdParentList() As calc.IPropDef
            Get
                ' Creates a new object on each read, so two reads are never the same reference and
                ' comparing them with Is fails.
                Return New IXTETO.Store.CPropDef_ParnetList(Me)
            End Get
        End Property
        Private Sub AddParentListPropDefToList(ByVal zPropDefs As Collection)
            zPropDefs.Add(Me.p_pdParentList)
        End Sub

        ''' <summary>
        ''' The IObjDef property list, in this order: fields, calculated properties, Id, active
        ''' parent properties, ParentList. Only Id carries a key, and the collection is rebuilt on
        ''' each read.
        ''' </summary>
        Public ReadOnly Property p_zPropDefs() As Collection Implements calc.IObjDef.p_zPropDefs
            Get
                p_zPropDefs = New Collection
                AddPropDefs_Data_Calc(p_zPropDefs)
                p_zPropDefs.Add(Me.m_propdefIndex, "Id")
                AddActiveContainerPropDefsToList(p_zPropDefs)
                AddParentListPropDefToList(p_zPropDefs)
            End Get
        End Property

        '-------------------------------------------------------------------------
        'Methods that support user interface operations, which define and manage
        'the user schema.
        '-------------------------------------------------------------------------
        Friend ReadOnly Property p_pdIndex() As calc.IPropDef
            Get
                Return Me.m_propdefIndex
            End Get
        End Property

        '-------------------------------------------------------------------------
        'METHODS & PROPERTIES THAT IMPLEMENT THE IObjDef
        '-------------------------------------------------------------------------
        Friend ReadOnly Property p_Prop(ByVal fid As Integer) As IPropDef
            Get
                Return IObjDef_PropDefFromId(fid)
            End Get
        End Property

        Friend ReadOnly Property p_Prop(ByVal sName As String) As IPropDef
            Get
                Return IObjDef_PropDefFromName(sName)
            End Get
        End Property

        Friend ReadOnly Property p_propdefpath_Identity() As IPropDef
            Get
                Return m_propdefIndex
            End Get
        End Property

        ''' <summary>
        ''' Resolves an id by trying, in turn, the fields, the Id and ParentList special ids, the
        ''' calculated properties and the parent properties. The first match wins, so a field using
        ''' a special id hides the built-in property.
        ''' </summary>
        Private ReadOnly Property IObjDef_PropDefFromId(ByVal fid As Integer) As IPropDef Implements calc.IObjDef.p_Prop
            Get
                Dim pd As IPropDef = Me.p_FieldDef(fid)
                If pd Is Nothing And fid = k_fid_ElementType_Index Then pd = m_propdefIndex
                If pd Is Nothing And fid = k_fid_ElementType_ParentList Then pd = p_pdParentList

                If pd Is Nothing Then pd = Me.p_CalcPropDef(fid)
                If pd Is Nothing Then pd = Me.p_ParentPropDef(fid)
                Return pd
            End Get
        End Property

        '----------------------------------------------------------------------------------------------------
        Public ReadOnly Property p_termCalculationProperty(ByVal idPropDef As Integer) As CTerm
            Get
                Return m_ElementTypeDef.p_termCalculationProperty(idPropDef)
            End Get
        End Property


        ''' <summary>
        ''' Resolves a name without regard to case; an empty name gives Nothing. The order is
        ''' fields, then the names id and parentlist, then parent properties, then calculated
        ''' properties. This differs from the id lookup, where calculated properties come before
        ''' parent properties.
        ''' </summary>
        Private ReadOnly Property IObjDef_PropDefFromName(ByVal sName As String) As IPropDef Implements calc.IObjDef.p_Prop
            Get
                sName = sName.ToLower
                IObjDef_PropDefFromName = Nothing
                If sName <> "" Then
                    IObjDef_PropDefFromName = p_FieldDef(sName)
                    If IObjDef_PropDefFromName Is Nothing And sName = "Id".ToLower Then IObjDef_PropDefFromName = m_propdefIndex
                    If IObjDef_PropDefFromName Is Nothing And sName = "ParentList".ToLower Then IObjDef_PropDefFromName = p_pdParentList

                    If IObjDef_PropDefFromName Is Nothing Then IObjDef_PropDefFromName = Me.GetConatinerPropDefFromPropDefName(sName)
                    If IObjDef_PropDefFromName Is Nothing Then IObjDef_PropDefFromName = m_ElementTypeDef.p_CalculationProp(sName)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Returns the field's id, or 0 when the name is empty or names no field.
        ''' </summary>
        Friend ReadOnly Property GetFieldGIDFromFieldName(ByVal sField As String) As Integer
            Get
                Dim iRet As Integer
                If sField <> "" Then
                    Dim f As CFieldDef = m_ElementTypeDef.p_FieldDef(sField)
                    If f IsNot Nothing Then
                        Return f.m_fid
                    End If
                    Return 0
                End If
                Return iRet
            End Get
        End Property

        '********************************************************************************************
        'Return true if ... and of ...
        '     Sequence on diskened up match what is in the record set
        ' Can only be called from the write thread
        Friend Function CheckDeletedRecords_Val_Ex() As Boolean

            ' Checks the free chain against the record file. Every record header is read, and the
            ' empty records are collected by record number; their count must equal
            ' m_iNumFreeRecords. The chain is then walked from m_irecYoungestFree along older
            ' links. Each visited record's younger link has to equal the previous record, or -1
            ' for the first, and the walk must end at -1. The return value reflects only the
            ' session, validity and IO outcomes, not the asserts.
            Dim result As ETryOpenResult = ETryOpenResult.OK
            Dim iFileId As Integer = p_db.StartReadSession_att()

            If iFileId > 0 Then
                Me.EnsureFileHeaderInitialized_ex(p_db)

                If p_bIsVallid() Then

                    Dim rectype As ERecType
                    Dim zFreeRecs As New Collection

                    Dim frThis As New SFreeRec
                    Dim iRec As Integer
                    For iRec = 0 To m_iNumberOfRecords - 1
                        frThis.m_iRec = iRec
                        Try
                            ' An IOException marks the result Disconnected, and the loop goes on
                            ' with the next record.
                            rectype = DoReadElementRecHeader_io(iRec, frThis.m_iYounger, frThis.m_iOlder, Nothing, 0)

                        Catch ioexc As IOException
                            result = ETryOpenResult.Disconnected
                        End Try

                        If rectype = ERecType.Empty Then
                            ' SFreeRec is a class, so the stored object is replaced by a new one
                            ' before the next header read can overwrite its links.
                            zFreeRecs.Add(frThis, iRec.ToString)
                            frThis = New SFreeRec
                        End If
                    Next

                    gAssert(m_iNumFreeRecords = zFreeRecs.Count, "")

                    If m_iNumberOfRecords > 0 Then
                        'Check the chain
                        Dim iNumFreeRec As Integer = m_iNumFreeRecords
                        Dim iRecYounger As Integer = -1
                        iRec = m_irecYoungestFree
                        ' Example: a free chain 5 then 2. The first pass takes record 5, expects
                        ' its younger link to be -1 and moves to 2. The second pass expects 2's
                        ' younger link to be 5 and moves to its older link, -1, which the final
                        ' assert checks.
                        Do While (iNumFreeRec > 0)
                            frThis = Nothing

                            Try
                                ' A record number missing from zFreeRecs makes Item throw. The
                                ' exception is swallowed, and the assert on Nothing below reports
                                ' the gap.
                                frThis = CType(zFreeRecs.Item(iRec.ToString), SFreeRec)
                            Catch ex As Exception
                            End Try

                            gAssert(frThis IsNot Nothing, "")
                            If frThis IsNot Nothing Then
                                gAssert(frThis.m_iYounger = iRecYounger, "")
                                iRecYounger = iRec
                                iRec = frThis.m_iOlder
                            End If
                            iNumFreeRec -= 1
                        Loop
                    End If
                    gAssert(iRec = -1, "")
                Else
                    result = ETryOpenResult.GeneralFailure
                End If
                If p_db.EndReadSession_att(iFileId) = False Then
                    'Close the file
                    result = ETryOpenResult.GeneralFailure
                End If
            Else
                'File Open operation failed !
                result = ETryOpenResult.GeneralFailure
            End If
            Return result = ETryOpenResult.OK
        End Function

        ''' <summary>
        ''' Mutable holder for one empty record number and its chain neighbours, used by
        ''' CheckDeletedRecords_Val_Ex.
        ''' </summary>
        Public Class SFreeRec
            Friend m_iRec As Integer
            Friend m_iOlder As Integer
            Friend m_iYounger As Integer
        End Class

        ''' <summary>
        ''' Negative ids return Nothing; other ids are read through the definition's field lookup.
        ''' </summary>
        Friend ReadOnly Property GetFieldNameFromFieldGID(ByVal fid As Integer) As String
            Get
                If fid >= 0 Then
                    Return m_ElementTypeDef.p_FieldDef(fid).m_sName
                End If
                Return Nothing
            End Get
        End Property

        ' All methods make only non typed calls.
        'The equivalent Strongly Typed Method Must Make Calls to Generate Marker DB calls !!!!
        '------------------------------------------------------------------------------------------------------------------------
        Friend ReadOnly Property p_FieldDef(ByVal sField As String) As CFieldDef
            Get
                Return m_ElementTypeDef.p_FieldDef(sField)
            End Get
        End Property

        Friend ReadOnly Property p_FieldDef(ByVal idField As Integer) As CFieldDef
            Get
                Return m_ElementTypeDef.p_FieldDef(idField)
            End Get
        End Property

        '---------------------------------------------------------------------------
        Public ReadOnly Property p_zFieldDefs() As Collection 'Of IBaseMark
            Get
                Return m_ElementTypeDef.p_zFieldDefs
            End Get
        End Property

        Public ReadOnly Property p_iRecBodyLen() As Integer
            Get
                Return m_ElementTypeDef.m_iRecBodyLen
            End Get
        End Property

        Friend ReadOnly Property p_bIsKeyed() As Boolean
            Get
                Return m_ElementTypeDef.p_bIsKeyed
            End Get
        End Property

        ''' <summary>
        ''' Composition list fields in definition order, in a new collection.
        ''' </summary>
        Friend Function MakeListOfCompListFieldDefs() As Collection 'Of CComContainerFieldDef
            Dim fd As CFieldDef
            MakeListOfCompListFieldDefs = New Collection
            For Each fd In p_zFieldDefs
                If fd.m_edt = EDataType.CompRefCol Then
                    MakeListOfCompListFieldDefs.Add(fd)
                End If
            Next
        End Function

        ''' <summary>
        ''' Make a list of all component lists...
        ''' </summary>
        ''' <param name="zflds">the list of components with:
        ''' The first entry is the root list. The other entries are the list of component lists.
        ''' If there is not cirle the last entry is an element type with no entries
        ''' </param>
        ''' <remarks>
        ''' </remarks>
        Friend Sub MakeListOfRecursiveCompLists(ByVal zflds As Collection, ByVal SubListTypes As FSubListTypes, Optional ByVal etRoot As CElementType = Nothing, Optional ByVal zfidPath As Collection = Nothing)

            ' Walks the composition graph below this type and appends a CRecursiveCompListDef to
            ' zflds for each path. The top call (zfidPath Nothing) looks only at composition lists
            ' and adds them when Real is requested. Nested calls also follow plain reference
            ' fields and add paths when Compound is requested. Reaching the path's first or last
            ' field again counts as recursion: the path is added with its length when Recursive is
            ' requested and is not followed further. NonTyped also admits fields that have no
            ' referenced type.
            Dim bReqReal As Boolean = (SubListTypes And FSubListTypes.Real) <> 0
            Dim bReqCompound As Boolean = (SubListTypes And FSubListTypes.Compound) <> 0
            Dim bReqRecursive As Boolean = (SubListTypes And FSubListTypes.Recursive) <> 0
            Dim bReqNonTyped As Boolean = (SubListTypes And FSubListTypes.NonTyped) <> 0

            ' A Nothing path marks the top-level call; nested calls receive the path built so far.
            Dim bAddNonRecursive As Boolean = zfidPath Is Nothing
            Dim bAddRecursive As Boolean = Not bAddNonRecursive

            If etRoot Is Nothing Then etRoot = Me

            Dim ffdOnRoot As CFieldDef = Nothing
            Dim ffdLast As CFieldDef = Nothing
            If zfidPath Is Nothing Then
                zfidPath = New Collection
            Else
                ffdOnRoot = CType(zfidPath.Item(1), CFieldDef)
                ffdLast = CType(zfidPath.Item(zfidPath.Count), CFieldDef)
            End If

            Dim zfidList As New Collection 'Of CComponentListDef
            Dim c As Integer = 0
            For Each fd As CFieldDef In p_zFieldDefs
                If fd.IsTag("HiddenField") Then Continue For 'Skip
                If fd.p_dt = EDataType.CompRefCol Or (bAddRecursive And fd.p_bIsRef) Then
                    Dim et As CElementType = fd.p_etRefType
                    If bReqNonTyped Or et IsNot Nothing Then
                        zfidList = New Collection
                        For Each fidComp As CFieldDef In zfidPath
                            zfidList.Add(fidComp)
                        Next
                        ' A field is recursive when it is the same object as the first or the last field
                        ' of the path, meaning the path has come back to the root or to it. A field that
                        ' already appears elsewhere in the path is dropped, which stops the descent from looping.
                        Dim bIsRecursive As Boolean = (ffdOnRoot Is fd Or ffdLast Is fd) And bAddRecursive
                        If bIsRecursive Then
                        Else
                            For Each fidComp As CFieldDef In zfidPath
                                If fidComp Is fd Then
                                    zfidList = Nothing
                                End If
                            Next
                            If zfidList IsNot Nothing Then
                                zfidList.Add(fd)
                            End If
                        End If

                        If zfidList IsNot Nothing Then
                            ' And binds tighter than Or, so this reads: Real at top level, or
                            ' Compound when nested, or any recursion when nested.
                            If bReqReal And bAddNonRecursive Or bReqCompound And bAddRecursive Or bAddRecursive And bIsRecursive Then
                                If bIsRecursive Then
                                    If bReqRecursive Then
                                        ' Example: R.fA lists A and A.fR refers to R. The top call
                                        ' adds [fA] with -1. In A, [fA, fR] is added with -1 for
                                        ' Compound. Back in R, fA is the path's first field, so
                                        ' [fA, fR] is added again with 2, its length, and the walk
                                        ' stops there.
                                        zflds.Add(New IXTETO.Store.CRecursiveCompListDef(p_db, zfidList, zfidList.Count))
                                    End If
                                Else
                                    zflds.Add(New IXTETO.Store.CRecursiveCompListDef(p_db, zfidList, -1))
                                End If
                            End If
                            ' Descent happens only for typed fields, only when nested paths are
                            ' wanted, and never past a recursion; together with the
                            ' path-membership check above, this bounds the walk.
                            If et IsNot Nothing And (bReqCompound Or bReqRecursive) And Not bIsRecursive Then
                                et.MakeListOfRecursiveCompLists(zflds, SubListTypes, etRoot, zfidList)
                            End If
                        End If
                    End If
                End If
            Next
        End Sub


        '----------------------------------------------------------------
        Public Sub SetFieldsOfAllLoadedInstancesAsDirty()
            ' Marks the fields of each occupied loaded instance dirty as a simple-field change.
            Dim eiid As CEIID
            Dim zEnum As IDictionaryEnumerator = m_zEiids.GetEnumerator()
            While zEnum.MoveNext
                eiid = CType(zEnum.Current, CEIID)
                If eiid.p_bIsOccupied Then
                    eiid.p_e.SetFieldsAsDirty(CField.EFieldDirtyType.ChangeInSimpleField)
                End If
            End While
        End Sub
        '--------------------------------------------------------------------------------------------
        'Ensure all elements are stored with the current set of fields
        Public Sub EnsureAllElementProperites()
            ' Rebuilds the fields of each occupied loaded instance against the current definition,
            ' giving each instance its own change id and no preloaded values. SetNewDefenition
            ' calls this right after swapping definitions.
            Dim eiid As CEIID
            Dim zEnum As IDictionaryEnumerator = m_zEiids.GetEnumerator()
            While zEnum.MoveNext
                eiid = CType(zEnum.Current, CEIID)
                If eiid.p_bIsOccupied Then
                    eiid.p_e.RedoAllFields(p_db.GetNextChangeId(), Nothing)
                End If
            End While
        End Sub

        ''' <summary>
        ''' Batch variant of EnsureAllElementProperites. Fields added in the current readable
        ''' session are read for all occupied records in one GetRecValues_io request, and then every
        ''' occupied instance rebuilds its fields with those values. When no field was added in this
        ''' session or no record is occupied, rvs stays Nothing and the rebuild proceeds without
        ''' stored values.
        ''' </summary>
        Public Sub RedoAllElementProperites_AR_io()
            Dim eiid As CEIID

            Dim frr As New CFieldRequest(Me.m_uid)
            For Each fd As CFieldDef In p_zFieldDefs
                If fd.m_idSessionAdded = p_db.p_ReadbleSession.p_iSessionID Then
                    frr.m_zFieldIndexes.Add(New CFieldIndex(fd.p_st, fd.m_fid), fd.m_fid.ToString)
                End If
            Next

            Dim rvs As CRecValues
            If frr.m_zFieldIndexes.Count > 0 Then
                Dim zEnum As IDictionaryEnumerator = m_zEiids.GetEnumerator()
                While zEnum.MoveNext
                    eiid = CType(zEnum.Current, CEIID)
                    If eiid.p_bIsOccupied Then
                        frr.m_zRecs.Add(New CRec(eiid.p_iRec, eiid.p_iUniqueID))
                    End If
                End While
            End If
            If frr.m_zRecs.Count > 0 Then rvs = p_db.p_ReadbleSession.GetRecValues_io(frr)

            Dim zEnum1 As IDictionaryEnumerator = m_zEiids.GetEnumerator()
            While zEnum1.MoveNext
                eiid = CType(zEnum1.Current, CEIID)
                If eiid.p_bIsOccupied Then
                    eiid.p_e.RedoAllFields(p_db.GetNextChangeId(), rvs)
                End If
            End While
        End Sub


        Friend Function IsFidUsed(ByVal fid As Integer) As Boolean
            Return m_ElementTypeDef.IsFidUsed(fid)
        End Function

        Friend Function MakeFieldId() As Integer
            Return m_ElementTypeDef.MakeFieldId()
        End Function

        '----------------------------------------------------------------------------------------------------
        '
        Private Sub SetPropDefsAsDirty()


            'Must be independent of the file. The type definitions needs to be up to date.
            'in case of a sortby a write does not occur. This assumption is too verbose.
            m_tmParent.MakeDirty()
            ' The parent dictionary is made dirty before the fields version is bumped, so
            ' SetNewDefenition and the field setters below get both effects from this one call.
            m_iFieldsVersionCount += 1
        End Sub

        ''' <summary>
        ''' Installs a new definition without reading or writing the record file. The field
        ''' signature is compared before the swap, so m_etdOld receives the old definition only when
        ''' the fields changed. After the dictionary is marked dirty and the fields version and the
        ''' dictionary file version are bumped, loaded instances are rebuilt against the new
        ''' definition, which has to follow the swap. Parent properties are merged by id: existing
        ''' ones take the new active flag, unknown ones are copied in, and ones absent from
        ''' zParentPropDefs stay untouched.
        ''' </summary>
        Public Sub SetNewDefenition(ByVal etdNew As CElementTypeDef, ByVal zParentPropDefs As Collection)
            '------------------------------------------------------------------------------------------
            'This updates the type definition from the instance. No reads or writes are needed.
            Dim bChangedFields As Boolean = etdNew.MakeFieldsVersionSigniature <> Me.m_ElementTypeDef.MakeFieldsVersionSigniature()

            'Set the new definition into this object
            etdNew.m_etParent = Me

            'Increment the set of fields` version counter
            m_tmParent.MakeDirty()
            SetPropDefsAsDirty()

            'Increment the data dictionary version counter
            m_tmParent.IncFileVersionSyntId()

            If bChangedFields Then m_etdOld = m_ElementTypeDef
            m_ElementTypeDef = etdNew

            Me.EnsureAllElementProperites()

            Dim ppdExisting As CParentrPropDef
            For Each ppd As CParentrPropDef In zParentPropDefs
                ppdExisting = p_ParentPropDef(ppd.p_id)
                If ppdExisting Is Nothing Then
                    ppdExisting = AddParentPropDef(ppd)
                End If
                ppdExisting.m_bActive = ppd.m_bActive
            Next
        End Sub

        ''' <summary>
        ''' Stores a copy of ppd under its id string and returns that copy, so callers such as
        ''' SetNewDefenition modify the stored object. A repeated id makes Collection.Add throw.
        ''' </summary>
        Friend Function AddParentPropDef(ByVal ppd As CParentrPropDef) As CParentrPropDef
            AddParentPropDef = New CParentrPropDef(ppd)
            m_zContainerPropDefs.Add(AddParentPropDef, ppd.p_id.ToString)
        End Function

        '********************************************************************************************
        'PROTECTED METHODS & PROPERTIES

        '----------------------------------------------------------------------------------------------------
        '
        Friend Overloads Sub MakeMetaDirty()
            ' Metadata changes mark the dictionary dirty and bump only the meta version, leaving
            ' the fields version alone.
            m_tmParent.p_bDirty = True
            m_iMetaVersionCount += 1
        End Sub

        Friend ReadOnly Property p_db() As CDataBase
            Get
                Return m_tmParent.m_dbs
            End Get
        End Property

        ''' <summary>
        ''' Tag edits are treated as metadata changes.
        ''' </summary>
        Friend Overrides Sub OnTagsDirty()
            Me.MakeMetaDirty()
        End Sub

        ''' <summary>
        ''' Asserts that the name has no leading or trailing blanks and that the uid is non-zero,
        ''' then stores both with the colours and the parent dictionary. It does not create or touch
        ''' m_ElementTypeDef.
        ''' </summary>
        Public Sub Init(ByVal sName As String, _
                ByVal uid As Long, _
                ByVal colorBack As System.Drawing.Color, _
                ByVal colorGrid As System.Drawing.Color, _
                ByVal tm As CDataDictionary)

            Dim s As String = sName.Trim
            gAssert(sName.Length = s.Length, "")

            Me.m_sName = sName
            Me.m_colorBack = colorBack
            Me.m_colorGrid = colorGrid
            Me.m_tmParent = tm

            gAssert(uid <> 0, "")
            Me.m_uid = uid
        End Sub

        '----------------------------------------------------------------------------------------------------
        '
        Friend Sub New(ByVal env As calc.IEnv)
            ' Creates the built-in Id property, integer-typed and hard, flagged HardExpression,
            ' Hidden and SpecialAlium, under k_fid_ElementType_Index. Lookups by id or name fall
            ' back to it.
            MyBase.New()
            m_CalcPropertyEnv = env
            Me.m_propdefIndex = New CPropDef(env, _
                k_fid_ElementType_Index, _
                "Id", _
                New CDataType(EDataType.Int), _
                "The unique numeric ID of the row.", _
                modCalc.EPropertyHardness.Hard, _
                EPropDefFlags.HardExpression Or EPropDefFlags.Hidden Or EPropDefFlags.SpecialAlium)

        End Sub

        '----------------------------------------------------------------------------------------------------
        '
        Friend Sub New(ByVal env As calc.IEnv, _
                    ByVal sName As String, _
                    ByVal uid As Long, _
                    ByVal colorBack As System.Drawing.Color, _
                    ByVal colorGrid As System.Drawing.Color, _
                    ByVal tm As CDataDictionary)

            ' Creates a fresh definition after Init. io_InitFromFile is the path that fills one
            ' from the dictionary file instead.
            Me.New(env)
            Me.Init(sName, uid, colorBack, colorGrid, tm)
            m_ElementTypeDef = New CElementTypeDef(Me)

        End Sub

        ''' <summary>
        ''' Loading path: after Init runs and the version counters are set, the definition, tags and
        ''' parent properties are read from file, which must not be Nothing.
        ''' </summary>
        Public Sub io_InitFromFile(ByVal sName As String, _
                ByVal uid As Long, _
                ByVal colorBack As System.Drawing.Color, _
                ByVal colorGrid As System.Drawing.Color, _
                ByVal tm As CDataDictionary, _
                ByVal iFieldsTypeVersion As Short, _
                ByVal iMetaTypeVersion As Short, _
                ByVal file As CAccessor)

            Me.Init(sName, uid, colorBack, colorGrid, tm)
            m_iFieldsVersionCount = iFieldsTypeVersion
            m_iMetaVersionCount = iMetaTypeVersion

            gAssert(file IsNot Nothing, "")
            Me.SynchronizeDefenitionFromDataDictionaryFile_io(iFieldsTypeVersion, iMetaTypeVersion, file)
        End Sub

        '********************************************************************************************
        'PUBLIC METHODS

        Friend Function GetEiidFromLocalInstKey(ByVal sLocalInstKey As String) As CEIID
            ' Linear scan over loaded instances comparing local instance keys; returns Nothing
            ' when none matches.
            Dim eiid As CEIID
            Dim zEnum As IDictionaryEnumerator = m_zEiids.GetEnumerator()
            While zEnum.MoveNext
                eiid = CType(zEnum.Current, CEIID)
                If eiid.p_sLocalInstKey = sLocalInstKey Then
                    Return eiid
                End If
            End While
            Return Nothing
        End Function
        '***************************************************************************
        'Definition Meta Data Management.
        'The Meta Storage (Tables 2 & 3) define the dictionary.
        'The Instance Storage , Tables Types where Type=1..Type=Max, holds the data pbjects for all tables
        '***************************************************************************
        Friend Sub SynchronizeDefenitionToTypeDefenitionFile_io(ByVal file As IXTETO.general.CChangor)

            ' Writes the definition, then the type's tags, each field's tags in field order, the
            ' parent property count and each parent property.
            ' SynchronizeDefenitionFromDataDictionaryFile_io reads the same items in the same
            ' order, so the two must change together.
            m_ElementTypeDef.WriteToChangor_io(file)

            file.SetShouldBeAt()

            Me.WriteTagsToBw_io(file)

            Dim fd As CFieldDef

            For Each fd In Me.p_zFieldDefs
                fd.WriteTagsToBw_io(file)
            Next

            Dim icontainedcount As Integer = m_zContainerPropDefs.Count
            file.Write_io(icontainedcount)
            Dim ppd As CParentrPropDef
            For Each ppd In m_zContainerPropDefs
                ppd.ioWriteToFile(file)
            Next

        End Sub

        ''' <summary>
        ''' Reads the items that SynchronizeDefenitionToTypeDefenitionFile_io writes, in the same
        ''' order. A definition is created only when none exists. Parent properties are read into a
        ''' new collection that replaces the old one, and the fields and meta versions are set from
        ''' the arguments.
        ''' </summary>
        Friend Sub SynchronizeDefenitionFromDataDictionaryFile_io(ByVal iFieldsVersionCounter As Short, _
                ByVal iMetaVersionCounter As Short, _
                ByVal File As CAccessor)

            If m_ElementTypeDef Is Nothing Then
                m_ElementTypeDef = New CElementTypeDef(Me)
            End If

            m_ElementTypeDef.io_SynchronizeFromFile(m_CalcPropertyEnv, p_db.p_ReadbleSession.p_iSessionID, Me, File)
            m_iFieldsVersionCount = iFieldsVersionCounter
            ReadTagsFromBr_io(File.m_BinaryReader)

            Dim fd As CFieldDef
            For Each fd In Me.p_zFieldDefs
                fd.ReadTagsFromBr_io(File.m_BinaryReader)
            Next


            'Read the component list
            Dim iParentPropCount As Integer = 0
            ' Read_io fills the count through its argument. The loop then reads that many parent
            ' properties, and a count of 0 leaves the collection empty.
            File.Read_io(iParentPropCount)
            m_zContainerPropDefs = New Collection
            Dim pdi As CParentrPropDef
            For i As Integer = 1 To iParentPropCount
                pdi = New CParentrPropDef(Me)
                pdi.ioInitFromFile(File)
                Me.AddParentPropDef(pdi)
            Next

            m_iMetaVersionCount = iMetaVersionCounter

        End Sub

        ''' <summary>
        ''' The field setters below share one pattern: look up the field by its current name, assert
        ''' it exists, bump the fields version, then apply the change. An unknown name changes
        ''' nothing.
        ''' </summary>
        Friend Sub SetNewFieldDefMarker(ByVal sOldName As String, ByVal sNewMarker As String)
            Dim fd As CFieldDef = CType(Me.p_FieldDef(sOldName), CFieldDef)
            gAssert(fd IsNot Nothing, "")
            If fd IsNot Nothing Then
                Me.SetPropDefsAsDirty()
                fd.m_sMarker = sNewMarker
            End If
        End Sub

        Friend Sub SetNewFieldDefFlags(ByVal sOldFieldName As String, ByVal FieldDefFlags As FFieldDefFlags)
            Dim fd As CFieldDef = CType(Me.p_FieldDef(sOldFieldName), CFieldDef)
            gAssert(fd IsNot Nothing, "")
            If fd IsNot Nothing Then
                Me.SetPropDefsAsDirty()
                fd.p_FieldDefFlags = FieldDefFlags
            End If
        End Sub

        ''' <summary>
        ''' Stores the copy made by CloneTerm, not the caller's term object.
        ''' </summary>
        Friend Sub SetNewHelperTerm(ByVal sOldFieldName As String, ByVal termHelper As CTerm)
            Dim fd As CFieldDef = CType(Me.p_FieldDef(sOldFieldName), CFieldDef)
            gAssert(fd IsNot Nothing, "")
            If fd IsNot Nothing Then
                Me.SetPropDefsAsDirty()
                fd.m_fielddesc.m_termHelper = CloneTerm(termHelper)
            End If
        End Sub

        Friend Sub SetNewFieldDefManagementInfo(ByVal sOldFieldName As String, ByVal fdesc As CFieldDesc)
            Dim fd As CFieldDef = CType(Me.p_FieldDef(sOldFieldName), CFieldDef)
            gAssert(fd IsNot Nothing, "")
            If fd IsNot Nothing Then
                Me.SetPropDefsAsDirty()
                fd.m_fielddesc.InitManagementInfo(fdesc)
            End If
        End Sub

        Friend Sub SetNewFieldDefHint(ByVal sOldFieldName As String, ByVal sNewHint As String)
            Dim fd As CFieldDef = CType(Me.p_FieldDef(sOldFieldName), CFieldDef)
            gAssert(fd IsNot Nothing, "")
            If fd IsNot Nothing Then
                Me.SetPropDefsAsDirty()
                fd.p_sHint() = sNewHint
            End If
        End Sub

        Friend Sub SetNewFieldDefFormat(ByVal sOldFieldName As String, ByVal sNewTypedFormat As String)
            Dim fd As CFieldDef = CType(Me.p_FieldDef(sOldFieldName), CFieldDef)
            gAssert(fd IsNot Nothing, "")
            If fd IsNot Nothing Then
                ' Unlike the other setters, this one applies the format before marking the
                ' definitions dirty.
                fd.SetTypedFormat(sNewTypedFormat)
                Me.SetPropDefsAsDirty()
            End If
        End Sub


        '**************************************************************************************************
        '**************************************************************************************************
        'Instance Data Management


        '----------------------------------------------------------------------------------------------------------------------
        '
        Friend Sub AddEiidToListOfRecoveredEiids(ByVal eiid As CEIID)
            ' Queues a recovered instance for PrepareDeletions_ex; a second add with the same
            ' local key throws.
            m_ziRecRecoverds.Add(eiid, eiid.p_sLocalInstKey)
        End Sub

        '------------------------------------------------------------------------------------------
        'Called as a part of the delete primative
        Public Sub AddDeletedElement(ByVal eiidDeleted As CEIID)
            ' Queues the deleted instance for PrepareDeletions_ex, keyed by its local key.
            m_ziRecDeleteds.Add(eiidDeleted, eiidDeleted.p_sLocalInstKey)
        End Sub

        ''' <summary>
        ''' Key made from the type uid and a unique id, e.g. uid 7 and id 42 give 7:.42.
        ''' </summary>
        Public Function MakeEiidKey(ByVal iUniqueID As Integer) As String
            Return m_uid.ToString + ":." + iUniqueID.ToString.Trim
        End Function

        ''' <summary>
        ''' Gives a local instance a disk record. With fewer than k_iMaxNumUnusedDeletedRecords free
        ''' records, a new record is appended at the end of the file. Otherwise the oldest free
        ''' record is reused, and its younger neighbour becomes the oldest. Pending free-record
        ''' edits are kept in zdeDirty under MakeTypeRecordKey keys, so records already touched in
        ''' this batch are taken from there rather than reread. The instance is then reloaded at the
        ''' chosen record, and the header is marked dirty.
        ''' </summary>
        Public Sub ex_GlobalizeEiid(ByVal eiid As CEIID, ByVal zdeDirty As Collection)
            'zEiid is locally known and will be remove upon buffer free.
            Try

                EnsureFileHeaderInitialized_ex(p_db)
                Dim iRec As Integer = -1

                ' Example: a type with 3 records and fewer free records than the limit gives the
                ' instance record 3, and the record count becomes 4.
                If Me.m_iNumFreeRecords < k_iMaxNumUnusedDeletedRecords Then
                    iRec = Me.m_iNumberOfRecords
                    Me.m_iNumberOfRecords += 1
                Else
                    '--------------------------------------------------------
                    'Use the oldest deleted record as location for the eiid
                    'Make the record the youngest. i.e. detach it from the bottum and
                    'attach it to the top (Younger to the current youngest)
                    Dim frOldest As CFreeRec
                    iRec = m_irecOldestFree ' Use the oldest as the record to use.
                    Dim s As String = Me.MakeTypeRecordKey(Me.m_irecOldestFree)
                    If zdeDirty.Contains(s) Then
                        frOldest = CType(zdeDirty.Item(s), CFreeRec)
                        ' The reused record leaves the free chain, so its pending edit is dropped
                        ' rather than written back.
                        zdeDirty.Remove(s)

                    Else
                        Dim iRecYoungerOfOldest As Integer
                        Dim iRecOlderOfOldest As Integer
                        ' A record on the free chain has to read back as Empty. Anything else is
                        ' raised as an IOException and ends in a disconnect.
                        Dim rectype As ERecType = Me.DoReadElementRecHeader_io(m_irecOldestFree, iRecYoungerOfOldest, iRecOlderOfOldest, Nothing, 0)
                        If rectype <> ERecType.Empty Then
                            Throw New IOException("Unexpected loaded record.")
                        Else
                            frOldest = New CFreeRec(Me, Me.m_irecOldestFree, iRecYoungerOfOldest, iRecOlderOfOldest)
                        End If
                    End If
                    Dim iRecYoungerToOldest As Integer = frOldest.m_irecYounger
                    ' Example: chain 9, 4, 1 with 1 as the oldest. Record 1 is reused, record 4's
                    ' older link becomes -1, 4 becomes the oldest, and the free count drops by
                    ' one.
                    If iRecYoungerToOldest <> -1 Then

                        Dim frYoungerToOldest As CFreeRec
                        Dim iRecYoungerToYoungerToOldest As Integer
                        Dim iRecOlderToSYoungerToOldest As Integer
                        Dim ss As String = Me.MakeTypeRecordKey(iRecYoungerToOldest)
                        If zdeDirty.Contains(ss) Then
                            frYoungerToOldest = CType(zdeDirty.Item(ss), CFreeRec)
                        Else
                            Dim rectype As ERecType = Me.DoReadElementRecHeader_io(iRecYoungerToOldest, iRecYoungerToYoungerToOldest, iRecOlderToSYoungerToOldest, Nothing, 0)
                            If rectype <> ERecType.Empty Then
                                Throw New IOException("Unexpected loaded record.")
                            Else
                                frYoungerToOldest = New CFreeRec(Me, iRecYoungerToOldest, iRecYoungerToYoungerToOldest, iRecOlderToSYoungerToOldest)
                            End If

                            ' Added to zdeDirty so that its changed older link is written with the
                            ' other pending free records.
                            zdeDirty.Add(frYoungerToOldest, Me.MakeTypeRecordKey(iRecYoungerToOldest))
                        End If
                        frYoungerToOldest.m_irecOlder = -1
                        Me.m_irecOldestFree = iRecYoungerToOldest

                        m_iNumFreeRecords -= 1

                    Else

                        ' The reused record was the only free one, so the chain becomes empty.
                        Me.m_irecYoungestFree = -1
                        Me.m_irecOldestFree = -1
                        Me.m_iNumFreeRecords = 0
                    End If
                End If
                eiid.Reload(iRec)
                Me.MakeHederDirty()

            Catch ex As IOException 'Called from transaction
                p_db.DisconnectFromDiskError()
                Throw New CException_DbDisconnected
            End Try
        End Sub
        '--------------------------------------------------------------------------------------------
        ' Make sure a valid UniqueId_Eiid is specified.
        Public Function GetExistingEiid(ByVal UniqueId_Eiid As Integer) As CEIID
            ' Lookup by unique id; GetEIID treats a Nothing result as an absent instance.
            Return m_zEiids.Item(UniqueId_Eiid)
        End Function

        '--------------------------------------------------------------------------------------------
        'Will create the eiid if iDisk ststus if the rec is >=0
        '
        Public Overloads Function GetEIID(ByVal iRec As Integer, _
                                ByVal iUniqueID As Integer, _
                                Optional ByVal IfNone As EIfNone = EIfNone.Create) As CEIID

            ' Returns the known instance for this unique id. One is created and registered at iRec
            ' only when none exists and IfNone is Create, so iRec is ignored for an existing
            ' instance.
            GetEIID = GetExistingEiid(iUniqueID)

            If GetEIID Is Nothing And IfNone = EIfNone.Create Then
                GetEIID = New CEIID(Me, iRec, iUniqueID, m_tmParent.m_dbs)
                m_zEiids.Add(GetEIID)
            End If
        End Function

        '--------------------------------------------------------------------------------------------
        'Called From Primative.
        Public Sub MakeHederDirty()
            m_bHeaderDirty = True
        End Sub

        ''' <summary>
        ''' Creates an instance that is not yet on disk. The header must load, because the next
        ''' unique id is taken from it and advanced. The record number comes from the database-wide
        ''' m_iNextLocaElementID, which is then decremented, so local instances of all types draw
        ''' from one descending sequence. When the header cannot be read, the result is Nothing.
        ''' </summary>
        Public Function MakeNewLocalEIID_Att() As CEIID
            If EnsureFileHeaderInitialized_att(p_db) Then
                Dim uidNext As Integer = Me.m_iNextFreeUniqueID
                Me.m_iNextFreeUniqueID += 1
                'ok to re
                Me.MakeHederDirty()

                Dim iRec As Integer = m_tmParent.m_dbs.m_iNextLocaElementID
                p_db.m_iNextLocaElementID -= 1

                MakeNewLocalEIID_Att = New CEIID(Me, iRec, uidNext, Me.p_db)
                m_zEiids.Add(MakeNewLocalEIID_Att)
            End If
        End Function

        '----------------------------------------------------------------------
        ' Used By Primative
        Public Sub Ex_WriteInstanceFileHeader(ByVal file As CChangor)

            ' Writes the header fields in this order: youngest free, oldest free, record count,
            ' next unique id, free count, then zero bytes up to 22 bytes from the FileHeader base.
            ' An IOException restores the log indent, disconnects the database and is rethrown as
            ' CException_DbDisconnected.
            Try
                g_Log.IncIndent()

                file.SetRelativePositionBase("FileHeader")

                file.Write_io(Me.m_irecYoungestFree)
                file.Write_io(Me.m_irecOldestFree)
                file.Write_io(Me.m_iNumberOfRecords)
                file.Write_io(Me.m_iNextFreeUniqueID)
                file.Write_io(Me.m_iNumFreeRecords)

                ' Pads to the fixed header size whatever width the fields above took; if they
                ' already reach 22 bytes, nothing is added.
                While file.GetBaseRelativePosition("FileHeader") < 22
                    file.Write_io(Byte.MinValue)
                End While

                g_Log.Log("Write", _
                    gnLogLevelRecFile, _
                    "Write Element Type File Header '" & Me.m_sName & "' " & _
                       "OldestFreeRec =" & Me.m_irecOldestFree.ToString & "' " & _
                       "YoungestFreeRec =" & Me.m_irecYoungestFree.ToString & ", " & _
                       "Next UniqueID =" & Me.m_iNextFreeUniqueID.ToString & " " & _
                       "number of records = " & Me.m_iNumberOfRecords.ToString.Trim)

                g_Log.DecIndent()

            Catch e As IOException
                'Change to read only
                g_Log.DecIndent()
                p_db.DisconnectFromDiskError()

                Throw New CException_DbDisconnected

            End Try

        End Sub

        ''' <summary>
        ''' File-level counterpart of GetRecbitsOffesetStartAndLen. The start is the record's
        ''' absolute position from the definition, moved past the 120-byte header when Header is not
        ''' requested. Example: a record at 1000 with a 200-byte body gives start 1120 and length
        ''' 200 for Body alone.
        ''' </summary>
        Public Sub GetBlockValues(ByVal iRec As Integer, ByVal RecBits As ERecBits, ByRef iBlockStart As Long, ByRef iBlockLen As Integer)
            'We are accessing the element type file
            Dim ilenRecHeader As Integer = 120
            Dim ilenRecBody As Integer = p_iRecBodyLen
            'Set the starting positions and lengths
            iBlockLen = 0
            iBlockStart = p_StartOfRecordd(iRec)

            If (RecBits And ERecBits.Header) Then
                iBlockLen += ilenRecHeader
            Else
                iBlockStart += ilenRecHeader
            End If

            If (RecBits And ERecBits.Body) Then
                iBlockLen += ilenRecBody
            Else
                'Do nothing
            End If
        End Sub

        Public ReadOnly Property p_StartOfRecordd(ByVal iRec As Integer) As Long
            Get
                Return m_ElementTypeDef.p_StartOfRecordd(iRec)
            End Get
        End Property

        '----------------------------------------------------------------------
        'Validation routine used for test.
        Public Sub Ex_WriteInstanceFileHeader()
            ' Writes the header through the writable session, then records that session's id, so
            ' EnsureFileHeaderInitialized_io with the same session id does not reread it.
            Dim zfile As CChangor
            Dim iface As IWritableSession

            'Make the written header synched with the current sessionId
            Dim writeses As CSession = m_tmParent.m_dbs.p_WriteableSession
            iface = m_tmParent.m_dbs.p_WriteableSessionIterface
            zfile = iface.GetElmentFileHeaderChangor_ex(Me)

            Ex_WriteInstanceFileHeader(zfile)
            m_idSessionHeaderSynched = writeses.p_iSessionID

        End Sub

        ''' <summary>
        ''' Key of a record in the free-record collections, e.g. type Orders and record 12 give
        ''' Orders-12.
        ''' </summary>
        Friend Function MakeTypeRecordKey(ByVal iRec As Integer) As String
            Return Me.m_sName + "-" + iRec.ToString.Trim
        End Function


        ''' <summary>
        ''' Tells Ex_GetFreeRec whether the returned free record must end up in the collection, out
        ''' of it, or be left as it is.
        ''' </summary>
        Public Enum EListAction
            EnusureRecOn
            EnsureRecOff
            None
        End Enum

        '********************************************************************************************
        'PROTECTED METHODS & PROPERTIES :only utilized within the VB project code

        Friend Function Att_GetFreeRec(ByVal la As EListAction, _
                                ByVal zFreeRecs As Collection, _
                                ByVal iRec As Integer, _
                                ByVal ifile As Integer, _
                                ByRef frRet As CFreeRec) As Boolean

        End Function

        ''' <summary>
        ''' Returns the free-record entry for iRec. A negative number, such as the -1 that ends a
        ''' chain, gives Nothing, and an entry already in zFreeRecs is reused. Otherwise the header
        ''' is read and must be Empty, or an IOException is thrown. The action then adds a newly
        ''' built entry, removes an existing one, or leaves the collection alone.
        ''' </summary>
        Friend Function Ex_GetFreeRec(ByVal la As EListAction,
                                ByVal zFreeRecs As Collection,
                                ByVal iRec As Integer,
                                ByVal file As CAccessor) As CFreeRec

            Ex_GetFreeRec = Nothing

            If iRec >= 0 Then

                Dim bRecPresent As Boolean = False


                Dim sKey As String = MakeTypeRecordKey(iRec)
                If zFreeRecs.Contains(sKey) Then
                    Ex_GetFreeRec = CType(zFreeRecs(sKey), CFreeRec)
                    bRecPresent = True
                Else
                    Dim iRecYounger As Integer
                    Dim iRecOlder As Integer

                    'ELEMTYPE_NEW:In the new format file. The header is returned.
                    'The header structure is the same
                    Dim rectype As ERecType = Me.DoReadElementRecHeader_io(iRec, iRecYounger, iRecOlder, Nothing, 0)
                    If rectype <> ERecType.Empty Then
                        Throw New IOException("Unexpected loaded record.")
                    Else
                        Ex_GetFreeRec = New CFreeRec(Me, iRec, iRecYounger, iRecOlder)
                    End If
                End If

                Select Case la
                    Case EListAction.EnusureRecOn
                        If Not bRecPresent Then
                            zFreeRecs.Add(Ex_GetFreeRec, Me.MakeTypeRecordKey(Ex_GetFreeRec.m_irec))
                        End If
                    Case EListAction.EnsureRecOff
                        If bRecPresent Then
                            zFreeRecs.Remove(MakeTypeRecordKey(Ex_GetFreeRec.m_irec))
                        End If
                    Case Else ' Do nothing
                End Select
            End If
        End Function

        '--------------------------------------------------------------------------------------
        ' Utilized by Writable Sessions...
        ' Called to for the elements' records(s) reclamation at write session start
        ' Responsible for Preventing race condition: Failure to write a record due to being out of disk space at session start.
        '-------------------------------------------------------------------------------------
        Friend Function Att_PrepareDeletions(ByVal zFreeRecs As Collection) As Boolean
            ' True on success. Only CException_DbDisconnected is caught and turned into False;
            ' other exceptions propagate.
            Att_PrepareDeletions = True 'On success
            Try
                Me.PrepareDeletions_ex(zFreeRecs)
            Catch ex As CException_DbDisconnected
                Att_PrepareDeletions = False
            End Try
        End Function

        ''' <summary>
        ''' Turns the queued deletions and recoveries into free-chain edits held in zFreeRecs and
        ''' into header changes. Deleted records go to the young end of the chain, while recovered
        ''' records are unlinked from wherever they sit. When both queues are empty, nothing happens
        ''' and the header is not read.
        ''' </summary>
        Friend Sub PrepareDeletions_ex(ByVal zFreeRecs As Collection)

            'ELEMTYPE_NEW:Change code
            Dim None As Boolean = False
            ' None is True when at least one queue has entries, and it gates all of the work
            ' below.
            If m_ziRecDeleteds.Count > 0 Or m_ziRecRecoverds.Count > 0 Then
                None = True
            End If
            Dim ad As CAccessor
            If None Then


                Me.EnsureFileHeaderInitialized_ex(p_db)
                Dim eiid As CEIID
                Dim fr As CFreeRec
                Dim frOlder As CFreeRec
                Dim frYounger As CFreeRec
                Dim frRecovered As CFreeRec

                For Each eiid In Me.m_ziRecDeleteds
                    ' Only pre-deleted instances that are not local get a free record.
                    If (eiid.p_bIsPreDeleted And Not eiid.p_bIsLocalElementInstance) Then

                        MakeHederDirty()  ' The number of free deleted records is changed.
                        m_iNumFreeRecords += 1
                        ' Example: the youngest free record is 5 and record 8 is deleted. Record 8
                        ' enters with younger -1 and older 5, record 5's younger link becomes 8,
                        ' and 8 becomes the youngest. If the chain was empty, 8 also becomes the
                        ' oldest.
                        fr = New CFreeRec(Me, eiid.p_iRec, -1, Me.m_irecYoungestFree)
                        'Add frO to the free record list
                        zFreeRecs.Add(fr, Me.MakeTypeRecordKey(fr.m_irec))

                        If Me.m_irecYoungestFree >= 0 Then
                            'Move the younger record to the free record list and modify its link to the later record added.
                            frYounger = Me.Ex_GetFreeRec(EListAction.EnusureRecOn, zFreeRecs, m_irecYoungestFree, ad)
                            frYounger.m_irecYounger = eiid.p_iRec
                        End If
                        m_irecYoungestFree = eiid.p_iRec
                        If m_irecOldestFree = -1 Then m_irecOldestFree = eiid.p_iRec

                        eiid.SetStateToLoadedDeleted()
                    End If
                Next

                For Each eiid In m_ziRecRecoverds
                    ' Unlinks a recovered record from the doubly linked chain. Its own entry is
                    ' taken out of zFreeRecs, its neighbours are put in so their changed links get
                    ' written, and the neighbours are joined. Example: in chain 8, 5, 2 with 5
                    ' recovered, 8's older link becomes 2 and 2's younger link becomes 8. A
                    ' missing neighbour instead moves the youngest or oldest end of the chain.
                    If eiid.p_bIsOccupied Then
                        'Remove from the chain of free elements
                        gAssert(Not eiid.p_bIsPreDeleted, "")
                        gAssert(m_iNumFreeRecords > 0, "")

                        ' The number of free deleted records is changed.
                        MakeHederDirty()
                        m_iNumFreeRecords -= 1

                        frRecovered = Me.Ex_GetFreeRec(EListAction.EnsureRecOff, zFreeRecs, eiid.p_iRec, ad)
                        frYounger = Ex_GetFreeRec(EListAction.EnusureRecOn, zFreeRecs, frRecovered.m_irecYounger, ad)
                        frOlder = Ex_GetFreeRec(EListAction.EnusureRecOn, zFreeRecs, frRecovered.m_irecOlder, ad)
                        If frYounger IsNot Nothing Then
                            frYounger.m_irecOlder = frRecovered.m_irecOlder
                        Else
                            m_irecYoungestFree = frRecovered.m_irecOlder
                        End If

                        If frOlder IsNot Nothing Then
                            frOlder.m_irecYounger = frRecovered.m_irecYounger
                        Else
                            m_irecOldestFree = frRecovered.m_irecYounger
                        End If
                    End If
                Next
            End If

        End Sub

        '-----------------------------------------------------------------------------------------------
        ' Can throw an IOException
        ' So must be called in a Try/catch statement
        Friend Function DoReadElementRecHeader_io(ByVal iRec As Integer, _
            ByRef irecYounger As Integer, _
            ByRef irecOlder As Integer, _
            ByVal eh As CElementHeader, _
            ByRef iUniquId As Integer, _
            Optional ByVal CacheOlderSiblngs As Storage.ECacheOlderSiblngs = Storage.ECacheOlderSiblngs.No _
            ) As ERecType
            '------------------------------------------------------------------------------

            Dim ad As CAccessor

            ' A missing database and a missing readable session are both reported as IOException,
            ' so callers' IOException handlers also cover disconnection.
            If p_db Is Nothing Then Throw New IOException("Not Connected")
            Dim s As CSession = p_db.p_ReadbleSession
            If s Is Nothing Then Throw New IOException("Not Connected")

            ad = s.GetElementRecAccessor_io(Me, iRec, ERecBits.Header, CacheOlderSiblngs)
            If ad Is Nothing Then
                'this is to trap the release situation where an exception occurs while accessing file.
                Throw New IOException("Connection unavailable.")
            End If
            ' For an Empty record the chain links are filled; for a Loaded record eh is loaded
            ' when given. The unique id comes from the record header.
            DoReadElementRecHeader_io = ReadRec__io(Me.m_tmParent.m_dbs, ad, iUniquId, eh, irecYounger, irecOlder)
        End Function

        '-----------------------------------------------------------------------------------------------
        ' Can throw an IOException
        ' So must be called in a Try/catch statement
        Friend Function DoReadElementRecHeaderData_io(ByVal iRec As Integer, _
            ByRef irecYounger As Integer, _
            ByRef irecOlder As Integer, _
            ByVal hd As CHeaderData, _
            ByRef iUniquId As Integer, _
            Optional ByVal CacheOlderSiblngs As Storage.ECacheOlderSiblngs = Storage.ECacheOlderSiblngs.No _
            ) As ERecType

            Dim ad As CAccessor

            If p_db Is Nothing Then Throw New IOException("Not Connected")
            Dim s As CSession = p_db.p_ReadbleSession
            If s Is Nothing Then Throw New IOException("Not Connected")

            ad = s.GetElementRecAccessor_io(Me, iRec, ERecBits.Header, CacheOlderSiblngs)
            If ad Is Nothing Then
                Throw New IOException("Connection unavailable.")
            End If
            ' Same as DoReadElementRecHeader_io, but fills a CHeaderData directly instead of an
            ' element header.
            DoReadElementRecHeaderData_io = ReadRec_io(ad, iUniquId, hd, irecYounger, irecOlder)
        End Function

        '-----------------------------------------------------------------------------------------------

        Friend Shared Function ReadRec_io(ByVal file As CAccessor, ByRef iUniqueId As Integer, ByVal HeaderData As CHeaderData, _
                        ByRef irecYounger As Integer, _
                        ByRef irecOlder As Integer) As ERecType

            '------------------------------------------------------------------------------------------------
            ' ad is required to be positioned at the beginning of the record data before the call.
            ' EH.Lods can generate an error if the record is being re-used while we are loading the eh.
            '  To avoid having the program crash we set the EH.IsThere to false.
            ' Careful not to set our return value before we know that we will be succesfull in getting out the
            ' needed information form the record without error.
            ' I.E. Only set EH.IsThere when we are successful.
            CElementHeader.GetLoadedRecInfoFromCurrentPosition__io(file, ReadRec_io, iUniqueId)

            ' The record type and unique id are read first and decide what follows: chain links
            ' for Empty, header data for Loaded when a holder is passed, and nothing for other
            ' types, whose outputs keep their incoming values.
            Select Case ReadRec_io
                Case ERecType.Empty
                    CElementHeader.GetRecInfoBodyFromCurrentPosition__io(file, irecYounger, irecOlder)
                Case ERecType.Loaded
                    If HeaderData IsNot Nothing Then HeaderData.Load__io(file)
                Case Else
            End Select
        End Function

        Friend Shared Function ReadRec__io(ByVal db As CDataBase, ByVal file As CAccessor, ByRef iUniqueId As Integer, ByVal eh As CElementHeader, _
            ByRef irecYounger As Integer, _
            ByRef irecOlder As Integer) As ERecType

            ' A temporary CHeaderData is always passed, so a Loaded record's header data is read
            ' even when eh is Nothing; eh is filled from it afterwards.
            Dim hd As New CHeaderData
            ReadRec__io = ReadRec_io(file, iUniqueId, hd, irecYounger, irecOlder)

            If ReadRec__io = ERecType.Loaded And eh IsNot Nothing Then
                eh.LoadFromHeaderData(db, hd)
            End If
        End Function

        ''' <summary>
        ''' Disconnects with a message on IOException and rethrows as CException_DbDisconnected,
        ''' unlike the _io readers, which let the IOException through.
        ''' </summary>
        Friend Function ReadElementRecord_ex(ByVal iRec As Integer, ByRef irecYounger As Integer, ByRef irecOlder As Integer, ByVal eh As CElementHeader, ByRef iUniquId As Integer) As ERecType
            Try
                Return Me.DoReadElementRecHeader_io(iRec, irecYounger, irecOlder, eh, iUniquId)
            Catch ex As IOException
                p_db.Disconnect("Disk access error")
                Throw New CException_DbDisconnected
            End Try
        End Function

        '----------------------------------------------------------------------------------------------------
        '
        Friend Function io_GetRecType_AssumeRead(ByVal file As CAccessor) As ERecType
            ' Maps the Short marker read at the current position to Empty or Loaded. Any other
            ' value goes to gStop, and the function returns its default value.
            Dim ud As Short
            file.Read_io(ud)

            Select Case ud
                Case k_i16RecordTypeCheck_Free
                    Return ERecType.Empty
                Case k_i16RecordTypeCheck_Occupied
                    Return ERecType.Loaded
                Case Else
                    gStop()
            End Select
        End Function

        '---------------------------------------------------------------------------
        '
        Friend Shared Sub io_WriteDeletedElementRecordd(ByVal file As CChangor, _
                        ByVal irecYounger As Integer, _
                        ByVal irecOlder As Integer)
            ' Free-record layout is the free marker followed by the younger and then the older
            ' link, the pair ReadRec_io returns for Empty records in that order.
            file.Write_io(k_i16RecordTypeCheck_Free)
            file.Write_io(irecYounger)
            file.Write_io(irecOlder)
        End Sub

        ''' <summary>
        ''' Writes the header of each pending free record. A failure on one record sets the result
        ''' to False, but the loop goes on with the rest; an IOException also disconnects the
        ''' database. Without a writable session, nothing is written and False is returned.
        ''' </summary>
        Friend Function Att_WriteDeletedRecords(ByVal zedDeleteds As Collection) As Boolean
            'The (delete) entry slot has been retained.
            Att_WriteDeletedRecords = True
            Dim cd As CChangor
            Dim iface As IWritableSession = p_db.p_WriteableSessionIterface
            If iface IsNot Nothing Then

                For Each fr As CFreeRec In zedDeleteds
                    Try
                        cd = iface.GetElementRecChangor_ex(Me, fr.m_irec, ERecBits.Header)
                        io_WriteDeletedElementRecordd(cd, fr.m_irecYounger, fr.m_irecOlder)

                    Catch ex As IOException
                        p_db.DisconnectFromDiskError()
                        Att_WriteDeletedRecords = False
                    Catch cdb As CException_DbDisconnected
                        Att_WriteDeletedRecords = False
                    End Try
                Next
            Else
                Att_WriteDeletedRecords = False
            End If

        End Function

        Public Function sGetPropertyNameFromID(ByVal idPropertyName As Integer) As String
            Return m_ElementTypeDef.sGetPropertyNameFromID(idPropertyName)
        End Function

        Public Function idGetPropertyIDFromName(ByVal sPropertyName As String) As Integer
            Return m_ElementTypeDef.idGetPropertyIDFromName(sPropertyName)
        End Function

        Friend Function AddKeyProperty(Optional ByVal sMarker As String = "") As CFieldDef
            ' Adds the key field under the reserved id k_fidKey as a string field with 32 as its
            ' size argument, named Title when no marker is given.
            If sMarker = "" Then sMarker = "Title"
            Return Me.AddProperty(New CFieldDesc(sMarker, EDataType.Str, 32), k_fidKey)
        End Function

        Friend Function AddProperty(ByVal fd As CFieldDef) As CFieldDef
            Return Me.m_ElementTypeDef.AddProperty(fd)
        End Function

        Friend Function AddProperty(ByVal fdesc As CFieldDesc, Optional ByVal fid As Integer = 0) As CFieldDef 'Of CFieldDef 'Aggregation Event Initiator
            Return Me.m_ElementTypeDef.AddProperty(m_tmParent, fdesc, fid)
        End Function


        '---------------------------------------------------------------------------------------------------
        ' Properties to interface the Masters`s Calcualtion...
        '
        '********************************************************************************************
        'PUBLIC PROPERTIES (that readonly, and have no side effects)
        '---------------------------------------------------------------------------
        ' Name of the field.
        Public ReadOnly Property p_sName() As String Implements calc.IObjDef.p_sName
            Get
                Return m_sName
            End Get
        End Property


        '-------------------------------------------------------------------------------
        ' This is the equivallent of the BO in the Lotus Notes
        ' This is the only globally defined object.
        ' All others are universally local, purely defined in the context of the element.
        Public ReadOnly Property p_id() As Long Implements calc.IObjDef.p_id
            Get
                Return m_uid
            End Get
        End Property

        Friend ReadOnly Property p_Flags() As EObjDefFlags Implements IObjDef.p_Flags
            Get
                ' Flags are derived from tags on each read; for example, the tags Tag_System and
                ' Enumeration give Hidden Or Enumeration.
                p_Flags = EObjDefFlags.None
                If IsTag("tag_NotInColumn") Then
                    p_Flags = p_Flags Or EObjDefFlags.NotBindableToGridColumn
                End If
                If IsTag("Tag_System") Or IsTag("Tag_HiddenElementType") Then
                    p_Flags = p_Flags Or EObjDefFlags.Hidden
                End If
                If IsTag("ParentOverrideHidden") Then
                    p_Flags = p_Flags Or EObjDefFlags.OverrideHiddenForParent
                End If
                If IsTag("NotTargetable") Then
                    p_Flags = p_Flags Or EObjDefFlags.NotBindabletoPage
                End If
                If IsTag("Enumeration") Then
                    p_Flags = p_Flags Or EObjDefFlags.Enumeration
                End If
            End Get
        End Property

        Friend ReadOnly Property p_odGhost() As calc.IObjDef Implements calc.IObjDef.p_odGhost
            Get
                ' The type serves as its own ghost definition.
                Return Me
            End Get
        End Property

        ''' <summary>
        ''' Chooses whether GetEIID creates a missing instance or returns Nothing.
        ''' </summary>
        Public Enum EIfNone
            ReturnNothing
            Create
        End Enum
    End Class
End Namespace
