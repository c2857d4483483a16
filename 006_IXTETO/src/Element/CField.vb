' Holds one field value of a stored element and, for composite-reference fields, the ordered chain
' of child elements that the field heads. Scalar values (numbers, booleans kept as -1/0, dates,
' durations kept as ticks, enumerations, fixed-length strings and blobs) sit in inherited storage
' members and pass through SetValue or SetStorageValue, which convert the input and report
' dirtiness up to the parent element. A composite chain starts at m_eiidRef; EnsureOpen_try loads
' it under a readable session and sets m_bOpen, after which m_zeiidList and m_zeiidAparantList
' lazily cache the chain as lists until a reset clears them. Disk writes emit a marker and then
' the payload, and disk reads compare the composite version counter to decide whether the children
' are out of date.
Imports IXTETO.general
Imports TestScript
Imports IXTETO.calc
Imports System.Runtime.InteropServices
Imports IXTETO.locale
Imports IXTETO.Storage

Namespace Element
    ''' <summary>
    ''' Field instance bound to a field definition (m_pd) and a parent element (m_eiidParent);
    ''' composite-reference fields also track open state and cached child lists, and every value
    ''' change funnels through SetValue or SetStorageValue.
    ''' </summary>
    Friend Class CField
        Inherits CFieldData
        Implements IField

        Friend Enum ELoadDepth
            LoadChildren
            LocalOnly
        End Enum

        ''' <summary>
        ''' Kind of change passed to the parent element's SetFieldsAsDirty so the parent can tell a
        ''' plain value edit from a change to a child element or to the child list itself.
        ''' </summary>
        Friend Enum EFieldDirtyType
            None
            ChangeInSimpleField
            ChangeInChildElement
            ChangeInChildElementList
        End Enum

        ''' <summary>
        ''' Database that owns this field; it supplies the empty eiid, the readable session, the
        ''' data dictionary for enumerations and the disconnect calls used on I/O failure.
        ''' </summary>
        Friend m_dbs As CDataBase
        ''' <summary>
        ''' Set by SetAsDirty and cleared by SetFieldAsClean, by a disk read and by
        ''' Ex_CommitChildrenToDisk.
        ''' </summary>
        Private m_bDirty As Boolean
        ''' <summary>
        ''' Set when a child element reports a change; Ex_CommitChildrenToDisk bumps the composite
        ''' version counter only while this is set.
        ''' </summary>
        Private m_bCompositeChildrenDirty As Boolean 'true= dirty on disk
        Public m_bOpen As Boolean = False 'true= the field itself is open (a list members may not be opened)
        ''' <summary>
        ''' True only while EnsureOpen_try is loading the chain, so m_zeiidList, whose assertion
        ''' accepts open or opening, can be built before m_bOpen becomes true.
        ''' </summary>
        Private m_bOpening As Boolean = False
        ''' <summary>
        ''' Lazily built by m_zeiidList from the chain at m_eiidRef; Nothing means the next read
        ''' rebuilds it.
        ''' </summary>
        Private m_zeiidList_cached As ZObj  'associated members
        ''' <summary>
        ''' Parallel cache of each child's apparent eiid, used only when the definition is a
        ''' reference list or has no explicit reference type.
        ''' </summary>
        Private m_zeiidAparantList_cached As ZObj 'constructed on demand
        ''' <summary>
        ''' Bumped only by ClearEiidListCache (through RemakeEiidList), so other code holding an old
        ''' value can detect that the child list was rebuilt; ResetEiidList and ClearEiidList drop
        ''' the caches without bumping it.
        ''' </summary>
        Friend m_iLocalSubListVersion As Integer = 0

        ''' <summary>
        ''' Returns an empty string when the field may be edited in the given mode, otherwise the
        ''' reason. Checks run in order: field no longer valid for the design, composite list not
        ''' open, frozen parent, then restricted editing; for example a composite single-reference
        ''' row whose parent sits in a restricted container field is refused unless the mode is
        ''' StorageAndView.
        ''' </summary>
        Public Function CheckEditabilityUnderTheDesign(ByVal EditMode As UI_General.EEditMode) As String
            If p_bIsVallid() Then
                If p_dt = EDataType.CompRefCol AndAlso Not p_bIsOpen Then
                    Return "The database may have been changed on another machine."
                End If
                If p_bIsFrozen Then
                    Return "The target is frozen."
                End If

                Dim bEditIsRestricted As Boolean = False
                If EditMode <> UI_General.EEditMode.StorageAndView Then
                    If p_FieldDef.p_bRestrictedEdit Then
                        bEditIsRestricted = True
                    ElseIf p_dt = EDataType.CompRefSolo AndAlso Not p_eParent Is Nothing AndAlso Not p_eParent.p_fContainer Is Nothing Then
                        bEditIsRestricted = p_eParent.p_fContainer.p_FieldDef.p_bRestrictedEdit
                    End If
                End If
                If bEditIsRestricted Then
                    Return "Can only add a row to a restricted table in storage design mode."
                End If
            Else
                Return "The database may have been changed on another machine."
            End If
            Return ""
        End Function

        'Properties
        Public ReadOnly Property p_bIsMnaged() As Boolean
            Get
                Return p_FieldDef.p_bIsManaged
            End Get
        End Property

        ''' <summary>
        ''' A field is frozen only when its definition is freezable and its parent element is
        ''' committed or descends from a committed element; fields with no parent are never frozen.
        ''' </summary>
        Public ReadOnly Property p_bIsFrozen() As Boolean
            Get
                If m_pd.p_bFreezable And Not p_eParent Is Nothing Then
                    If p_eParent.IsCommittedOrDescendandOfCommitted Then
                        Return True
                    End If
                End If
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Walks the apparent list counting ichild down to zero, so index 2 returns the third
        ''' entry; a closed field, a negative index or an index past the end returns Nothing.
        ''' </summary>
        Public Function GetChildEiid(ByVal ichild As Integer) As CEIID
            If p_bIsOpen Then
                For Each eiid As CEIID In m_zeiidAparantList
                    If ichild = 0 Then
                        Return eiid
                    Else
                        ichild -= 1
                    End If
                Next eiid
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Linear scan for the smallest unique id; ties keep the first entry met, and a closed or
        ''' empty field returns Nothing.
        ''' </summary>
        Public Function GetChildWithLowestId() As CEIID
            Dim iLowest As Integer = Integer.MaxValue
            Dim eRet As CEIID = Nothing
            If p_bIsOpen Then
                For Each eiid As CEIID In m_zeiidAparantList
                    If eiid.p_iUniqueID < iLowest Then
                        iLowest = eiid.p_iUniqueID
                        eRet = eiid
                    End If
                Next eiid
            End If
            Return eRet
        End Function

        Public Function IsFieldDefFlagsSet(ByVal FieldDefFlags As FFieldDefFlags) As Boolean
            Return p_FieldDef.IsFieldDefFlagsSet(FieldDefFlags)
        End Function

        ''' <summary>
        ''' Packs the raw stored value, as GetStorageValue returns it, together with the storage
        ''' type.
        ''' </summary>
        Public ReadOnly Property p_MyStorageValue() As CStorageValue
            Get
                Return New CStorageValue(p_st, GetStorageValue())
            End Get
        End Property
        ''' <summary>
        ''' A reference is default when absent or empty, a blob when every byte is zero (an empty
        ''' buffer counts), a date when it equals the zero date literal, which is the same value
        ''' SetValue falls back to, a string when empty, and numeric kinds when the stored number is
        ''' zero.
        ''' </summary>
        Public ReadOnly Property p_bIsDefaultValue() As Boolean
            Get
                Select Case m_pd.m_edt
                    Case EDataType.CompRefSolo, EDataType.CompRefCol, EDataType.ObjCollection, EDataType.AggReference, EDataType.Obj
                        If m_eiidRef Is Nothing Then
                            Return True
                        End If
                        Return m_eiidRef.p_bEmpty()

                    Case EDataType.Blob
                        Dim iOffset As Integer
                        For iOffset = 0 To m_buffer.Length - 1
                            If m_buffer(iOffset) <> 0 Then
                                Return False
                            End If
                        Next iOffset
                        Return True

                    ' Booleans are kept as -1 or 0 in m_i64, so any non-zero value is not default.
                    Case EDataType.Bool
                        Return (m_i64 = 0)

                    Case EDataType.D8
                        Return (m_date = #0:0:0#)

                    Case EDataType.Duration, EDataType.Enumeration
                        Return (m_i64 = 0)

                    Case EDataType.Float
                        Return (m_f = 0)

                    Case EDataType.Int
                        Return (m_i64 = 0)

                    Case EDataType.Str
                        Return (m_s = "")

                    Case Else
                        gStop()
                End Select
            End Get
        End Property

        ''' <summary>
        ''' Assigns the definition's default without dirtying, which the parent-element constructor
        ''' relies on so a freshly built field does not mark its parent changed.
        ''' </summary>
        Public Sub SetWithDefault()
            SetValue(GetDefaultFieldValue(m_dbs, m_pd), ESetAsDirty.No)
        End Sub

        Public ReadOnly Property p_term() As CTerm Implements IField.p_term
            Get
                Return Nothing
            End Get
        End Property

        'see if the given eiid is in our list of references
        Friend Function IsEiidInRefList(ByVal eiidTarget As CEIID) As Boolean
            If p_FieldDef.p_bIsRefList Then
                For Each eiid As CEIID In m_zeiidAparantList
                    If eiid Is eiidTarget Then
                        Return True
                    End If
                Next eiid
            Else
                gStop()
            End If
            Return False
        End Function

        ''' <summary>
        ''' Builds a TestScript snapshot string of the form name - value, for example an Int field
        ''' Count holding 7 gives "Count - 7"; an empty reference appends "(empty)" with no
        ''' separator, and a composite field not open or opening appends " - closed".
        ''' </summary>
        Friend Function MakeSheetCheckState() As TestScript.CCheckState
            Dim s As String = p_sName()
            Select Case Me.p_dt
                Case EDataType.AggReference, EDataType.CompRefSolo
                    If IsEiidEmptyOrNothing(p_eiidRef) Then
                        s &= "(empty)"
                    Else
                        s &= " - " & p_eiidRef.p_sDescription()
                    End If
                Case EDataType.Bool
                    s &= " - " & p_bool.ToString
                Case EDataType.D8
                    s &= " - " & p_date
                Case EDataType.Duration
                    s &= " - " & p_duration.ToString
                Case EDataType.Enumeration
                    s &= " - " & MakeEnumDescription(p_enum, m_dbs)
                Case EDataType.Float
                    s &= " - " & p_float.ToString
                Case EDataType.Int
                    s &= " - " & p_int64.ToString
                Case EDataType.Str
                    s &= " - " & Me.p_flstr
                Case Else
            End Select
            If Me.p_st = EStorageType.EiidCompRef AndAlso Not p_bIsOpenOrOpening Then s &= " - closed"
            Dim cs As New CCheckState(s, Nothing)
            'if has children, then add
            If Me.p_st = EStorageType.EiidCompRef Then
                If p_bIsOpenOrOpening Then
                    Dim eiid As CEIID
                    For Each eiid In m_zeiidList
                        cs.AddSubState(eiid.p_e.MakeSheetCheckState, 0)
                    Next
                End If
            End If
            Return cs
        End Function

        '=====Friend Functions ====================================
        'add all descandant eiids to the given list (The list can have eiids added if they are already on the list
        'The function always assmets we want all the decendand lists.
        Friend Sub AddAllDescendantsToList_AR(ByVal el As CEiidList)
            ' Recurses depth first: each child eiid is offered to the list, then every
            ' composite-reference field of that child repeats the walk. Each visited field must be
            ' open or opening because m_zeiidList asserts it.
            If Not el Is Nothing Then
                For Each eiid As CEIID In m_zeiidList
                    el.EnsureEiidOnList(eiid)
                    For Each kvp As KeyValuePair(Of Integer, CField) In eiid.p_e.m_zFields
                        If (kvp.Value.p_st = EStorageType.EiidCompRef) Then
                            kvp.Value.AddAllDescendantsToList_AR(el)
                        End If
                    Next
                Next eiid
            End If
        End Sub

        Public ReadOnly Property p_fid() As Integer
            Get
                Return m_pd.m_fid
            End Get
        End Property
        Public ReadOnly Property p_FieldDef() As CFieldDef
            Get
                Return m_pd
            End Get
        End Property

        ''' <summary>
        ''' Only fields that are open or opening have a cached child list to walk; closed fields
        ''' mark nothing.
        ''' </summary>
        Public Sub MarkChildrenAsNonGarbage(ByVal idGarbageCollectionCycle As calc.CUpdateArgs, Optional ByVal AllDescendants As EAllDescendants = EAllDescendants.No)
            gAssert(p_st = EStorageType.EiidCompRef, "")
            If p_bIsOpenOrOpening Then
                For Each eiid As CEIID In Me.m_zeiidList
                    eiid.MarkAsNonGarbage(idGarbageCollectionCycle, AllDescendants)
                Next eiid
            End If
        End Sub
        Public Enum EIntention
            GoingToDirty
            JustRead
        End Enum
        '##################################################################################################
        '##################################################################################################
        Public Enum ESetAsDirty
            Yes
            No
        End Enum
        '##################################################################################################
        '##################################################################################################

        Default Public ReadOnly Property p_Buffer(ByVal msi As EIntention) As Byte()
            Get
                Select Case msi
                    Case EIntention.GoingToDirty
                        Me.SetAsDirty(EFieldDirtyType.ChangeInSimpleField)
                    Case EIntention.JustRead
                End Select
                Return m_buffer
            End Get
        End Property
        'property tells us if the field definition that is attached to the field is okay... for example, if there 
        ' ar a transaction that changes a field def to something else, then this property will be false
        Public ReadOnly Property p_bIsFieldDefValid() As Boolean
            Get
                If m_dbs Is Nothing Then
                    Return False
                End If
                If bIsOccupied(m_eiidParent) = False Then
                    Return False
                End If
                If m_eiidParent.p_et.p_FieldDef(m_pd.m_fid) Is Nothing Then
                    Return False
                End If
                Return True
            End Get
        End Property

        Friend Sub ChildEvent_ChildDirty()
            SetAsChidrenDirty()
        End Sub

        ''' <summary>
        ''' Flags the children as out of date and reports a child-element change to the parent, so
        ''' both the children flag and the field's own dirty flag end up set.
        ''' </summary>
        Friend Sub SetAsChidrenDirty()
            m_bCompositeChildrenDirty = True
            SetAsDirty(EFieldDirtyType.ChangeInChildElement)
        End Sub

        ''' <summary>
        ''' Drops both cached lists without bumping m_iLocalSubListVersion; the next m_zeiidList
        ''' read rebuilds from m_eiidRef.
        ''' </summary>
        Private Sub ResetEiidList()
            m_zeiidList_cached = Nothing
            m_zeiidAparantList_cached = Nothing
        End Sub

        Private Sub ClearEiidList()
            m_zeiidList_cached = Nothing
            m_zeiidAparantList_cached = Nothing
        End Sub

        ''' <summary>
        ''' Unlike ResetEiidList and ClearEiidList, also advances the local sub-list version so
        ''' holders of the old list can see it changed.
        ''' </summary>
        Private Sub ClearEiidListCache()
            m_iLocalSubListVersion += 1
            m_zeiidList_cached = Nothing
            m_zeiidAparantList_cached = Nothing
        End Sub

        ''' <summary>
        ''' Builds the cache by following p_Next from the head while each eiid is occupied, and as a
        ''' side effect stamps each child element with its row position 0, 1, 2 and so on; the
        ''' stamps are only refreshed when the cache is rebuilt.
        ''' </summary>
        Public ReadOnly Property m_zeiidList() As ZObj
            Get
                gAssert(p_bIsOpenOrOpening, "")
                If m_zeiidList_cached Is Nothing Then
                    m_zeiidList_cached = New ZObj(p_uidRefElementType)
                    Dim eiid As CEIID = m_eiidRef
                    Dim iRow As Integer = 0
                    Do While eiid.p_bIsOccupied
                        eiid.p_e.p_iRowPosition = iRow
                        m_zeiidList_cached.Add(eiid)
                        eiid = eiid.p_Next
                        iRow += 1
                    Loop
                End If
                Return m_zeiidList_cached
            End Get
        End Property

        ''' <summary>
        ''' For reference lists, or definitions without an explicit reference type, maps each child
        ''' to its apparent eiid in the same order; otherwise returns the plain child list itself.
        ''' </summary>
        Public ReadOnly Property m_zeiidAparantList() As ZObj
            Get
                gAssert(p_bIsOpenOrOpening, "")
                If p_FieldDef.p_bIsRefList Or p_FieldDef.p_bNoExplictRefType Then
                    If m_zeiidAparantList_cached Is Nothing Then
                        m_zeiidAparantList_cached = New ZObj(p_uidAparantRef)
                        For Each eiid As CEIID In m_zeiidList
                            m_zeiidAparantList_cached.Add(eiid.p_eiidAparant)
                        Next eiid
                    End If
                    Return m_zeiidAparantList_cached
                End If
                Return m_zeiidList
            End Get
        End Property

        ''' <summary>
        ''' Reads the raw cache without building it, so VerifyChildren_AR_Ex can compare the cached
        ''' first entry with the current head without rebuilding the list it is testing.
        ''' </summary>
        Private ReadOnly Property p_eiidCacheListBase() As CEIID
            Get
                If Not m_zeiidList_cached Is Nothing AndAlso m_zeiidList_cached.Count > 0 Then
                    Return CType(m_zeiidList_cached.item(0), CEIID)
                End If
                Return Nothing
            End Get
        End Property

        Friend Sub RemakeEiidList()
            ClearEiidListCache()
        End Sub

        Friend ReadOnly Property p_bDirty() As Boolean
            Get
                Return m_bDirty
            End Get
        End Property

        ''' <summary>
        ''' An image is accepted when its data type and field id match this field; for aggregate
        ''' references a non-zero required element type must also equal the image's referenced type.
        ''' Storage types not listed reach the assertion branch.
        ''' </summary>
        Friend Function IsImgValid(ByVal fi As CFieldImg) As Boolean
            If fi.p_eDataType <> p_dt Or fi.m_fid <> m_pd.m_fid Then
                Return False
            End If
            Select Case p_st
                Case EStorageType.EiidAgrRef
                    If m_pd.m_uidRefElementType <> 0 And fi.p_Ref_uidType(p_eParent.p_et) <> m_pd.m_uidRefElementType Then
                        Return False
                    End If
                Case EStorageType.FixedLengthString
                Case EStorageType.Float
                Case EStorageType.Int
                Case EStorageType.D8
                Case Else
                    gAssert(False, "type unrecognized")
            End Select
            Return True
        End Function

        ''' <summary>
        ''' Copies the composite version counter first, then the value by storage type. Each setter
        ''' used here goes through SetValue with ESetAsDirty.Yes, and the blob path asks for the
        ''' buffer with GoingToDirty, so reloading marks the field dirty; composite references keep
        ''' their current chain.
        ''' </summary>
        Friend Sub ReloadLocalFromImage(ByVal fi As CFieldImg)
            m_iCompVerCounter = fi.m_iCompVerCounter
            gAssert(fi.p_eDataType = p_dt, "")
            Select Case p_st
                Case EStorageType.EiidAgrRef
                    p_eiidRef = fi.p_eiidAgrRef(m_dbs)
                Case EStorageType.FixedLengthString
                    p_flstr = fi.m_s
                Case EStorageType.Float
                    p_float = fi.m_f
                Case EStorageType.Int
                    p_int64 = fi.m_i64
                Case EStorageType.D8
                    p_date = fi.m_date
                Case EStorageType.EiidCompRef
                Case EStorageType.Blob
                    fi.CopyBlob(p_Buffer(EIntention.GoingToDirty))
                Case Else
                    gAssert(False, "type unrecognized")
            End Select
        End Sub

        ''' <summary>
        ''' Case-sensitive search of the children's key values; it only searches when the referenced
        ''' element type defines a key field, and returns False otherwise.
        ''' </summary>
        Friend Function bIsKeyInUse(ByVal sKey As String) As Boolean
            gAssert(p_st = EStorageType.EiidCompRef, "")
            Dim etRef As CElementType = m_pd.p_etRefType
            If Not etRef Is Nothing AndAlso Not etRef.p_FieldDef(k_fidKey) Is Nothing Then
                For Each eiid As CEIID In m_zeiidList
                    If eiid.p_e.p_fval_Key = sKey Then
                        Return True
                    End If
                Next eiid
            End If
            Return False
        End Function

        Friend ReadOnly Property p_dt() As EDataType
            Get
                Return m_pd.m_edt
            End Get
        End Property

        Friend Sub SetFieldAsClean()
            m_bCompositeChildrenDirty = False
            m_bDirty = False
        End Sub

        ''' <summary>
        ''' Splits a run of trailing digits off s by reference and returns it, or -1 when there is
        ''' none. Traces: "row12" returns 12 and leaves "row"; "123" returns 123 and leaves "";
        ''' "abc" and "" return -1 and leave s unchanged. CInt raises an overflow exception for
        ''' digit runs beyond the Integer range.
        ''' </summary>
        Public Shared Function SplitTrailingPositiveInt(ByRef s As String) As Integer
            Dim iPos As Integer
            Dim iRet As Integer = -1
            ' Scans from the end; iPos stops on the last non-digit, or ends at -1 when every
            ' character is a digit.
            For iPos = s.Length - 1 To 0 Step -1
                If Not Char.IsDigit(s(iPos)) Then
                    Exit For
                End If
            Next iPos
            If s = "" Then
            ElseIf iPos <> s.Length - 1 Then
                If iPos < 0 Then
                    iRet = CInt(s)
                    s = ""
                Else
                    iRet = CInt(s.Substring(iPos + 1))
                    s = s.Substring(0, iPos + 1)
                End If
            End If
            Return iRet
        End Function

        ''' <summary>
        ''' Produces a key not yet used among the children by appending one more than the highest
        ''' numeric suffix found for the seed's text. Example: seed "row5" splits to "row" with a
        ''' starting maximum of 5; children "row", "row2" and "row7" give suffixes 0, 2 and 7, so
        ''' the result is "row8".
        ''' </summary>
        Friend Function MakeNextQuickKey(Optional ByVal sSeed As String = "") As String
            Dim sRet As String = ""
            gAssert(p_st = EStorageType.EiidCompRef, "")
            If p_st = EStorageType.EiidCompRef Then
                ' With no seed, the referenced element type's name is used, or "e" when there is
                ' none.
                If sSeed = "" Then
                    If Not p_FieldDef.p_etRefType Is Nothing Then
                        sSeed = p_FieldDef.p_etRefType.m_sName
                    Else
                        sSeed = "e"
                    End If
                End If
                Dim iMax As Integer = SplitTrailingPositiveInt(sSeed)
                Dim iSeedLen As Integer = sSeed.Length
                For Each eiid As CEIID In m_zeiidList
                    Dim sKey As String = eiid.p_e.p_sKey
                    ' Matching is case-sensitive; a key equal to the base counts as suffix 0, and
                    ' a suffix that does not convert to an integer also counts as 0.
                    If sKey.StartsWith(sSeed) Then
                        Dim iNum As Integer
                        If sKey = sSeed Then
                            iNum = 0
                        Else
                            sKey = sKey.Substring(iSeedLen)
                            Try
                                iNum = CInt(sKey)
                            Catch ex As Exception
                                iNum = 0
                            End Try
                        End If
                        If iNum > iMax Then
                            iMax = iNum
                        End If
                    End If
                Next eiid
                ' When the seed had no trailing number and no child key starts with it, iMax stays
                ' -1 and the seed is returned unchanged, for example "row" with no matching
                ' children gives "row".
                If iMax >= 0 Then
                    sSeed &= (iMax + 1).ToString
                End If
                If sRet = "" Then
                    sRet = sSeed
                End If
            End If
            Return sRet
        End Function

        ''' <summary>
        ''' Case-sensitive exact match over the children's keys; non-composite fields and referenced
        ''' types that are not keyed always answer False.
        ''' </summary>
        Friend Function DoesKeyExist(ByVal sKeyTrial As String) As Boolean
            If p_st = EStorageType.EiidCompRef Then
                Dim etRef As CElementType = m_pd.p_etRefType
                If Not etRef Is Nothing AndAlso etRef.p_bIsKeyed Then
                    For Each eiid As CEIID In m_zeiidList
                        Dim sKey As String = eiid.p_e.p_sKey
                        If sKey = sKeyTrial Then
                            Return True
                        End If
                    Next eiid
                End If
            End If
            Return False
        End Function

        ''' <summary>
        ''' Marks this field dirty and forwards the change kind to the parent element only when the
        ''' parent is loaded; an unloaded parent is not touched.
        ''' </summary>
        Friend Sub SetAsDirty(ByVal fdt As EFieldDirtyType)
            m_bDirty = True
            If Not m_eiidParent Is Nothing AndAlso IsEiidLoaded(m_eiidParent) Then
                m_eiidParent.p_e.SetFieldsAsDirty(fdt)
            End If
        End Sub

        ''' <summary>
        ''' Goes through the p_eiidRef setter, so clearing also dirties the field.
        ''' </summary>
        Friend Sub ClearAgrRef()
            p_eiidRef = m_dbs.m_eiidEmpty
        End Sub

        Public Property p_eiidRef() As CEIID
            Get
                Return m_eiidRef
            End Get
            Set(ByVal Value As CEIID)
                SetValue(Value)
            End Set
        End Property

        Friend ReadOnly Property p_bChildrenOutOfDate() As Boolean
            Get
                Return m_bCompositeChildrenDirty
            End Get
        End Property

        Friend ReadOnly Property p_bIsKey() As Boolean
            Get
                Return m_pd.m_fid = k_fidKey
            End Get
        End Property

        ''' <summary>
        ''' Builds a field with no parent element and leaves the value unset; this path does not
        ''' call SetWithDefault.
        ''' </summary>
        Public Sub New(ByVal db As CDataBase, ByVal fd As CFieldDef)
            m_dbs = db
            m_pd = fd
        End Sub

        ''' <summary>
        ''' Attaches the field to the parent element's eiid before applying the default, because
        ''' SetStorageValue checks the parent to choose the dirty kind and reset the list caches.
        ''' </summary>
        Public Sub New(ByVal pd As CFieldDef, ByVal eParent As CElement)
            m_dbs = eParent.m_dbs
            m_pd = pd
            m_eiidParent = eParent.p_Eiid
            SetWithDefault()
        End Sub

        ''' <summary>
        ''' Diagnostic text that tags the value with its storage kind; storage types without a case
        ''' add only the name prefix.
        ''' </summary>
        Public ReadOnly Property p_sDescription() As String
            Get
                Dim s As String = "Prop: " & m_pd.m_sName & " "
                Select Case p_st
                    Case EStorageType.EiidCompRef
                        s &= " [comp] "
                        s &= m_eiidRef.p_sDescription
                    Case EStorageType.EiidAgrRef
                        s &= " [Agg] "
                        s = s & m_eiidRef.p_sDescription & " [cvc = " & m_iCompVerCounter.ToString.Trim & "]"
                    Case EStorageType.FixedLengthString
                        s &= " [FLS] "
                        s = s & m_s & "','"
                    Case EStorageType.Float
                        s &= " [Flaot] "
                        s = s & m_f.ToString.Trim & " "
                    Case EStorageType.Int
                        s &= " [Int]"
                        s = s & m_i64.ToString.Trim & " "
                    Case EStorageType.Blob
                        s &= " [VLP]"
                End Select
                Return s
            End Get
        End Property

        ''' <summary>
        ''' Walks the chain from the head until an empty eiid and returns the element met last, or
        ''' Nothing when the list is empty.
        ''' </summary>
        Public ReadOnly Property p_LastChild() As CElement
            Get
                gAssert(m_bOpen, "Can not get last child because the field is not open")
                gAssert(p_st = EStorageType.EiidCompRef, "Can not get last child because the field is not a composite reference.")
                Dim eiid As CEIID
                Dim eRet As CElement = Nothing
                eiid = m_eiidRef
                Do While Not eiid.p_bEmpty
                    eRet = eiid.p_e
                    eiid = eiid.p_Next
                Loop
                Return eRet
            End Get
        End Property

        ''' <summary>
        ''' When the children are dirty, bumps the composite version counter so readers can spot the
        ''' change, commits the chain through its head element and clears both dirty flags; clean
        ''' children leave the counter alone.
        ''' </summary>
        Public Sub Ex_CommitChildrenToDisk(ByVal zeRecordsWritten As Collection, ByVal zdeDirty As Collection)
            If m_bCompositeChildrenDirty Then
                m_iCompVerCounter += 1
                If m_pd.p_st = EStorageType.EiidCompRef AndAlso p_eiidRef.p_bIsOccupied Then
                    p_eiidRef.p_e.Ex_CommitToDisk(zeRecordsWritten, zdeDirty)
                End If
                m_bCompositeChildrenDirty = False
                m_bDirty = False
            End If
        End Sub

        ''' <summary>
        ''' Deletes every child in chain order and stops at the first deletion that does not return
        ''' OK; a pre-deleted parent skips all work and returns OK, and any failure to open
        ''' disconnects the database and returns Disconnected whatever the cause.
        ''' </summary>
        Public Function DeleteAllChildren_AR_Att() As EOpenResult
            Dim eor As EOpenResult = EOpenResult.OK
            If Not p_eParent.p_Eiid.p_bIsPreDeleted Then
                If EnsureOpen_try(False) <> ETryOpenResult.OK Then
                    m_dbs.DisconnectFromDiskError()
                    eor = EOpenResult.Disconnected
                End If
                If eor = EOpenResult.OK Then
                    Dim e As CElement
                    Dim eiid As CEIID = p_eiidRef
                    Dim eiidNext As CEIID
                    Do While Not eiid.p_bEmpty
                        e = eiid.p_e
                        ' The next link is read before Delete_AW so the walk continues from a
                        ' value taken while the element was still intact.
                        eiidNext = e.p_eiidOrderUp
                        eor = e.Delete_AW()
                        If eor <> EOpenResult.OK Then
                            Exit Do
                        End If
                        eiid = eiidNext
                    Loop
                End If
            End If
            Return eor
        End Function

        Public ReadOnly Property p_pt() As Short
            Get
                Return m_pd.m_pt
            End Get
        End Property

        Friend ReadOnly Property p_st() As EStorageType
            Get
                Return m_pd.p_st
            End Get
        End Property

        Public Property p_int64() As Long
            Get
                Return m_i64
            End Get
            Set(ByVal Value As Long)
                SetValue(Value)
            End Set
        End Property

        ''' <summary>
        ''' Reads narrow the stored Long with CInt, which raises an overflow exception outside the
        ''' Integer range; writes go through SetValue, so an Int field stores them widened.
        ''' </summary>
        Public Property p_int32() As Integer
            Get
                Return CInt(p_int64)
            End Get
            Set(ByVal Value As Integer)
                SetValue(Value)
            End Set
        End Property

        ''' <summary>
        ''' Returns an independent copy, so changing it does not touch the field or mark it dirty,
        ''' unlike writing into p_Buffer.
        ''' </summary>
        Friend Function MakeCopyOfBlob() As Byte()
            gAssert(p_dt = EDataType.Blob, "")
            If p_dt = EDataType.Blob Then
                Dim b(p_Buffer(EIntention.JustRead).Length - 1) As Byte
                p_Buffer(EIntention.JustRead).CopyTo(b, 0)
                Return b
            End If
            Return Nothing
        End Function

        Public Property p_date() As Date
            Get
                gAssert(p_dt = EDataType.D8, "")
                Return m_date
            End Get
            Set(ByVal Value As Date)
                gAssert(p_dt = EDataType.D8, "")
                SetValue(Value)
            End Set
        End Property

        ''' <summary>
        ''' True only for the stored value -1, matching what SetValue writes for True; any other
        ''' non-zero number reads as False.
        ''' </summary>
        Public Property p_bool() As Boolean
            Get
                Return m_i64 = -1
            End Get
            Set(ByVal Value As Boolean)
                SetValue(Value)
            End Set
        End Property

        ''' <summary>
        ''' Durations are stored as ticks in m_i64, so one second is stored as 10,000,000.
        ''' </summary>
        Public Property p_duration() As TimeSpan
            Get
                Dim ts As New TimeSpan(p_int64)
                Return ts
            End Get
            Set(ByVal Value As TimeSpan)
                SetValue(Value)
            End Set
        End Property

        ''' <summary>
        ''' Builds a new CEnum each read from the definition's enumeration id and the narrowed
        ''' stored value; the setter asserts the value belongs to the same enumeration type.
        ''' </summary>
        Public Property p_enum() As CEnum
            Get
                Dim en As New CEnum(m_pd.p_uidEnum, CInt(m_i64))
                Return en
            End Get
            Set(ByVal Value As CEnum)
                gAssert(p_ent.m_uid = Value.m_uidEnum, "")
                SetValue(Value)
            End Set
        End Property

        Public Property p_float() As Double
            Get
                Return m_f
            End Get
            Set(ByVal Value As Double)
                SetValue(Value)
            End Set
        End Property

        ''' <summary>
        ''' Case-insensitive search for a child whose key field equals sKey, skipping eIgnoring so
        ''' an element can test its own key without matching itself. When the definition names a
        ''' referenced type that has no key definition, the answer is False without scanning;
        ''' children without a key field are skipped.
        ''' </summary>
        Friend Function IsKeyInList(ByVal sKey As String, Optional ByVal eIgnoring As CElement = Nothing) As Boolean
            If p_st <> EStorageType.EiidCompRef Then
                Return False
            End If
            Dim eiid As CEIID
            If m_pd.m_uidRefElementType > 0 Then
                Dim etRef As CElementType = p_FieldDef.p_etRefType
                If Not etRef Is Nothing AndAlso etRef.p_fdKey Is Nothing Then
                    Return False
                End If
            End If
            eiid = m_eiidRef
            For Each eiid In m_zeiidList
                If eIgnoring IsNot eiid.p_e Then
                    Dim fKey As CField = eiid.p_e.p_fKey
                    If Not fKey Is Nothing AndAlso String.Compare(fKey.p_flstr, sKey, True) = 0 Then
                        Return True
                    End If
                End If
            Next
            Return False
        End Function

        Public Property p_flstr() As String
            Get
                Return m_s
            End Get
            Set(ByVal Value As String)
                gAssert(m_pd.m_pt = 4, "Can not set field '" & m_pd.m_sName & "' because it is not a string type.")
                SetValue(Value)
            End Set
        End Property

        ''' <summary>
        ''' Opens the field first; a child not found by key turns an OK open into GeneralFailure,
        ''' while an open failure is returned as is and eRet is left untouched.
        ''' </summary>
        Public Function TryGetChildElement(ByVal sKey As String, ByRef eRet As CElement) As ETryOpenResult
            Dim tor As ETryOpenResult = ETryOpenResult.OK
            tor = EnsureOpen_try(False)
            If tor = ETryOpenResult.OK Then
                eRet = GetChild(sKey)
                If eRet Is Nothing Then
                    tor = ETryOpenResult.GeneralFailure
                End If
            End If
            Return tor
        End Function

        ''' <summary>
        ''' Converts a missing readable session into Exception_SessionClosed and any other failure
        ''' into Nothing.
        ''' </summary>
        Friend ReadOnly Property p_ChildElement_Unsafe(ByVal sKey As String) As CElement
            Get
                Dim eRet As CElement = Nothing
                Select Case TryGetChildElement(sKey, eRet)
                    Case ETryOpenResult.OK
                        Return eRet
                    Case ETryOpenResult.NoReadableSession
                        Throw New Exception_SessionClosed()
                    Case Else
                        Return Nothing
                End Select
            End Get
        End Property

        Friend ReadOnly Property p_ChildElement_Unsafe(ByVal index As Integer) As CElement
            Get
                Dim eRet As CElement = Nothing
                Select Case TryGetChildElement(index, eRet)
                    Case ETryOpenResult.OK
                        Return eRet
                    Case ETryOpenResult.NoReadableSession
                        Throw New Exception_SessionClosed()
                    Case Else
                        Return eRet
                End Select
            End Get
        End Property

        ''' <summary>
        ''' Follows p_Next index times from the head, so index 2 reaches head.Next.Next; a Nothing
        ''' link or an empty final eiid yields GeneralFailure and eRet is only assigned on success.
        ''' </summary>
        Public Function TryGetChildElement(ByVal index As Integer, ByRef eRet As CElement) As ETryOpenResult
            Dim tor As ETryOpenResult = ETryOpenResult.OK
            gAssert(p_st = EStorageType.EiidCompRef, "Can not get child because the field is not a composite reference.")
            tor = EnsureOpen_try(False)
            If tor = ETryOpenResult.OK Then
                Dim eiid As CEIID = m_eiidRef
                Do While index > 0
                    index -= 1
                    eiid = eiid.p_Next
                    If eiid Is Nothing Then
                        tor = ETryOpenResult.GeneralFailure
                        Exit Do
                    End If
                Loop
                If tor = ETryOpenResult.OK Then
                    If eiid.p_bEmpty Then
                        tor = ETryOpenResult.GeneralFailure
                    Else
                        eRet = eiid.p_e
                    End If
                End If
            End If
            Return tor
        End Function

        Friend ReadOnly Property p_sName() As String
            Get
                Return m_pd.m_sName
            End Get
        End Property

        ''' <summary>
        ''' Exact, case-sensitive match on the string value of the given field in each child;
        ''' assumes every child has a field with that id.
        ''' </summary>
        Friend Function GetChild(ByVal sSearch As String, ByVal fidSearch As Integer) As CElement
            gAssert(p_st = EStorageType.EiidCompRef, "Can not get child because the field is not a composite reference.")
            gAssert(m_bOpen, "")
            For Each eiid As CEIID In m_zeiidList
                Dim f As CField = eiid.p_e.p_field(fidSearch)
                If f.m_s = sSearch Then
                    Return eiid.p_e
                End If
            Next eiid
            Return Nothing
        End Function

        ''' <summary>
        ''' Case-insensitive key match by lowering both sides; the first match in chain order wins.
        ''' </summary>
        Friend Function GetChild(ByVal sKey As String) As CElement
            gAssert(p_st = EStorageType.EiidCompRef, "Can not get child because the field is not a composite reference.")
            gAssert(m_bOpen, "")
            For Each eiid As CEIID In m_zeiidList
                If eiid.p_e.p_sKey.ToLower = sKey.ToLower Then
                    Return eiid.p_e
                End If
            Next eiid
            Return Nothing
        End Function

        ''' <summary>
        ''' Takes the cached list before clearing m_bOpen, because m_zeiidList asserts the field is
        ''' open or opening; each child is then pre-deleted and the caches dropped. A closed field
        ''' does nothing.
        ''' </summary>
        Public Sub PreDelete(ByVal iChangeId As Integer)
            Dim eiid As CEIID
            Dim zeiid As ZObj
            If m_bOpen Then
                zeiid = m_zeiidList
                m_bOpen = False
                eiid = m_eiidRef
                For Each eiid In zeiid
                    eiid.PreDelete(iChangeId)
                Next
                ClearEiidList()
            End If
        End Sub

        ''' <summary>
        ''' Children are unloaded only when the field is an open composite reference, but every
        ''' field ends closed with its caches dropped, so the next access must reopen it.
        ''' </summary>
        Friend Sub Unload(ByVal UnloadDepth As EUnloadDepth, ByVal iChangeId As Integer)
            Dim eiid As CEIID = m_eiidRef
            If m_bOpen And p_st = EStorageType.EiidCompRef Then
                For Each eiid In m_zeiidList
                    eiid.Unload(UnloadDepth, iChangeId)
                Next
            End If
            m_bOpen = False
            ClearEiidList()
        End Sub

        ''' <summary>
        ''' Reads the count kept on the head element's list segment rather than walking the chain;
        ''' an empty head gives 0.
        ''' </summary>
        Public ReadOnly Property p_iNumChildren() As Integer
            Get
                gAssert(m_bOpen, "Can not get number of children because is not open")
                gAssert(m_pd.p_st = EStorageType.EiidCompRef, "Can only get number of children from a composite reference property.")
                If m_eiidRef.p_bEmpty Then
                    Return 0
                End If
                Return m_eiidRef.p_e.p_iNumInListSegment
            End Get
        End Property

        Friend ReadOnly Property p_ent() As CEnumType
            Get
                gAssert(p_dt = EDataType.Enumeration, "")
                Return m_dbs.m_DataDictionary(m_pd.p_uidEnum)
            End Get
        End Property

        Friend ReadOnly Property p_bIsOpen() As Boolean
            Get
                Return m_bOpen
            End Get
        End Property

        Friend ReadOnly Property p_bIsOpenOrOpening() As Boolean
            Get
                Return m_bOpen Or m_bOpening
            End Get
        End Property

        ''' <summary>
        ''' Throws Exception_SessionClosed when no readable session exists, maps Disconnected
        ''' through, and turns any other failure into GeneralFailure.
        ''' </summary>
        Friend Function EnsureOpen_Unsafe(ByVal bAll As Boolean) As EOpenResult
            Dim tor As ETryOpenResult = EnsureOpen_try(bAll)
            If tor = ETryOpenResult.NoReadableSession Then
                Throw New Exception_SessionClosed()
            End If
            If tor = ETryOpenResult.Disconnected Then
                Return EOpenResult.Disconnected
            End If
            If tor <> ETryOpenResult.OK Then
                Return EOpenResult.GeneralFailure
            End If
            Return EOpenResult.OK
        End Function

        Friend ReadOnly Property p_uidRefElementType() As Long
            Get
                Return m_pd.m_uidRefElementType
            End Get
        End Property

        Friend ReadOnly Property p_uidAparantRef() As Long
            Get
                Return m_pd.p_uidAparantRef
            End Get
        End Property

        ''' <summary>
        ''' Only composite references own a child chain to load; aggregate references pass
        ''' EnsureOpen_try's assertion but take its trivial branch.
        ''' </summary>
        Public ReadOnly Property p_bIsOpenable() As Boolean
            Get
                Return p_st = EStorageType.EiidCompRef
            End Get
        End Property

        ''' <summary>
        ''' Loads a composite chain and marks the field open; an empty head or a non-openable field
        ''' is simply marked open with empty caches. The parent's list is opened first, a readable
        ''' session is required, and each link is loaded with older-sibling caching and its deleted
        ''' state checked before moving on. With bAll set, each child element is then opened
        ''' recursively, even if this field was already open.
        ''' </summary>
        Friend Function EnsureOpen_try(ByVal bAll As Boolean) As ETryOpenResult
            Dim tor As ETryOpenResult = ETryOpenResult.OK
            gAssert(m_pd.p_st = EStorageType.EiidCompRef Or m_pd.p_dt = EDataType.AggReference, "Can only open composite reference lists or aggregate references.")
            If Not m_eiidRef.p_bEmpty And p_bIsOpenable Then
                If Not m_bOpen Then
                    ' Opening lets m_zeiidList be built during the load; it is cleared afterwards
                    ' whether or not the load succeeded, so a failed open leaves the field closed.
                    m_bOpening = True
                    tor = m_eiidParent.p_e.Try_EnsureParentListOpen()
                    If tor = ETryOpenResult.OK Then
                        Dim s As CSession = m_dbs.p_ReadbleSession
                        If s Is Nothing Then
                            tor = ETryOpenResult.NoReadableSession
                        Else
                            g_Log.Log("Read", ell.Info, "Opening field " & m_eiidParent.p_sDescription & " " & p_sDescription)
                            Dim iIndent As Integer = g_Log.IncIndent()
                            ResetEiidList()
                            If Not m_eiidRef.p_bEmpty And tor = ETryOpenResult.OK Then
                                Dim eiid As CEIID = m_eiidRef
                                Do While Not bIsNothingOrEmpty(eiid)
                                    tor = eiid.EnsureLoaded_try(ECacheOlderSiblngs.Yes, Nothing, Nothing)
                                    If tor = ETryOpenResult.OK Then
                                        tor = eiid.EnsureLoadedDeletedStateIsVallid_try(ECacheOlderSiblngs.Yes)
                                    End If
                                    If tor <> ETryOpenResult.OK Then
                                        Exit Do
                                    End If
                                    eiid = eiid.p_Next
                                Loop
                                If tor = ETryOpenResult.OK Then
                                    ' Reading Count forces m_zeiidList to be rebuilt from the
                                    ' freshly loaded chain, which also restamps row positions
                                    ' before child counts are created on the head.
                                    Dim iCount As Integer = m_zeiidList.Count
                                    If m_eiidRef.p_bIsOccupied Then
                                        m_eiidRef.p_e.CreateChildrenCounts()
                                    End If
                                End If
                            End If
                            If tor = ETryOpenResult.OK Then
                                m_bOpen = True
                                ' Freshly loaded children match the disk, so the out-of-date flag
                                ' is cleared together with the open.
                                m_bCompositeChildrenDirty = False
                            End If
                            g_Log.SetIndent(iIndent)
                        End If
                    End If
                    m_bOpening = False
                End If
                If bAll And tor = ETryOpenResult.OK Then
                    Dim eiidChild As CEIID = m_eiidRef
                    Do While eiidChild.p_bIsOccupied
                        tor = eiidChild.p_e.EnsureOpen_try(True)
                        If tor <> ETryOpenResult.OK Then
                            Exit Do
                        End If
                        eiidChild = eiidChild.p_Next
                    Loop
                End If
            Else
                ResetEiidList()
                m_bOpen = True
            End If
            gAssert(tor <> ETryOpenResult.OK Or m_eiidParent.p_bIsOccupied, "")
            Return tor
        End Function

        Public ReadOnly Property p_eParent() As CElement
            Get
                If Not IsEiidEmptyOrNothing(m_eiidParent) Then
                    Return m_eiidParent.p_e
                End If
                Return Nothing
            End Get
        End Property

        Friend ReadOnly Property p_bIsLocal() As Boolean
            Get
                Return m_eiidParent.p_bIsLocalElementInstance
            End Get
        End Property

        ''' <summary>
        ''' Re-checks an open field's chain against the disk and rebuilds the cached list when
        ''' anything suggests it is stale: the head had to be loaded, the head's side versions
        ''' changed during verification, an empty head still has cached children, or the cached
        ''' first entry is no longer the head object. The children flag is cleared even when the
        ''' field is closed.
        ''' </summary>
        Public Sub VerifyChildren_AR_Ex(ByVal s As CSession, ByVal zeLeftBehind As Collection)
            Dim iIndent As Integer = g_Log.IncIndent()
            gAssert(p_st = EStorageType.EiidCompRef, "Can not verify field children because field is not a composite reference.")
            If m_bOpen Then
                Dim bRemake As Boolean
                gAssert(Not p_bIsLocal, "Can not verify a local field.")
                bRemake = False
                If Not m_eiidRef.p_bEmpty Then
                    If Not m_eiidRef.p_bIsLoaded Then
                        g_Log.Log("Read", ell.Info, "Loading " & p_sDescription)
                        Dim tor As ETryOpenResult = m_eiidRef.EnsureLoaded_try(ECacheOlderSiblngs.No, zeLeftBehind, Me)
                        If tor = ETryOpenResult.Disconnected Then
                            Throw New CException_DbDisconnected()
                        End If
                        gAssert(tor = ETryOpenResult.OK, "")
                        If m_eiidRef.p_bIsOccupied Then
                            m_eiidRef.p_e.VerifySides_AR_Ex(s, ESide.Both, zeLeftBehind)
                        End If
                        bRemake = True
                    Else
                        ' -9999 stands in when the head is not occupied, so any real side version
                        ' seen after verification counts as a change.
                        Dim iSideLeft As Short = -9999
                        Dim iSideRight As Short = -9999
                        If m_eiidRef.p_bIsOccupied Then
                            iSideLeft = m_eiidRef.p_e.m_iSideVersion_Left
                            iSideRight = m_eiidRef.p_e.m_iSideVersion_Right
                        End If
                        m_eiidRef.Verify_AR_Ex(s, zeLeftBehind)
                        If iSideLeft <> m_eiidRef.p_e.m_iSideVersion_Left Or iSideRight <> m_eiidRef.p_e.m_iSideVersion_Right Then
                            bRemake = True
                        End If
                    End If
                    gAssert(m_eiidRef.p_bIsOccupied, "")
                Else
                    bRemake = m_zeiidList.Count <> 0
                End If
                If Not bRemake Then
                    ' Identity check: a head replaced by a different eiid object forces a rebuild
                    ' even when the side versions match.
                    If p_eiidCacheListBase Is Nothing Then
                        bRemake = Not IsEiidEmptyOrNothing(m_eiidRef)
                    Else
                        bRemake = p_eiidCacheListBase IsNot m_eiidRef
                    End If
                End If
                If bRemake Then
                    RemakeEiidList()
                End If
            End If
            m_bCompositeChildrenDirty = False
            g_Log.SetIndent(iIndent)
        End Sub

        ''' <summary>
        ''' Converts the candidate to this field's data type and compares it with the current value;
        ''' references compare with CEIID.IsSame, composite lists and blobs throw, and enumerations
        ''' assert that both belong to the same enumeration type before comparing numbers.
        ''' </summary>
        Friend Function IsDifferentToObject(ByVal value As Object) As Boolean
            Dim bRet As Boolean = False
            Dim enValue As CEnum
            Select Case p_dt
                Case EDataType.Float
                    bRet = p_float <> CDbl(value)
                Case EDataType.Int
                    bRet = p_int64 <> CLng(value)
                Case EDataType.Bool
                    bRet = p_bool <> CBool(value)
                Case EDataType.Str
                    bRet = p_flstr <> CStr(value)
                Case EDataType.D8
                    bRet = p_date <> CDate(value)
                Case EDataType.Duration
                    bRet = TimeSpan.Compare(p_duration, CType(value, TimeSpan)) <> 0
                Case EDataType.AggReference
                    bRet = Not CEIID.IsSame(CType(value, CEIID), p_eiidRef)
                Case EDataType.AggReference, EDataType.CompRefSolo
                    bRet = Not CEIID.IsSame(CType(value, CEIID), p_eiidRef)
                Case EDataType.CompRefCol
                    Throw New Exception("Can not compare composite lists by reference.")
                Case EDataType.Blob
                    Throw New Exception("Can not compare composite blobs by reference.")
                Case EDataType.Enumeration
                    enValue = CType(value, CEnum)
                    gAssert(p_enum.m_uidEnum = enValue.m_uidEnum, "")
                    bRet = p_enum.m_nValue <> enValue.m_nValue
                Case Else
                    gStop()
            End Select
            Return bRet
        End Function

        Friend Sub AssertListFanIntegrity()
        End Sub

        ''' <summary>
        ''' True only when the eiid is occupied and its element's container field is this very
        ''' instance.
        ''' </summary>
        Public ReadOnly Property p_bIsChild(ByVal eiid As CEIID) As Boolean
            Get
                Return eiid.p_bIsOccupied AndAlso eiid.p_e.p_fContainer Is Me
            End Get
        End Property

        ''' <summary>
        ''' Applies an image through the public setters, so each value is dirtied. A changed key for
        ''' this element is checked against its siblings: if it is empty or already used, a fresh
        ''' key is derived from it, for example incoming "row2" among siblings "row2" and "row5"
        ''' becomes "row6".
        ''' </summary>
        Friend Sub LoadFromImg(ByVal fi As CFieldImg)
            Select Case fi.p_eStorageType
                Case EStorageType.Int
                    p_int64 = fi.m_i64
                Case EStorageType.Float
                    p_float = fi.m_f
                Case EStorageType.FixedLengthString
                    Dim sKey As String = fi.m_s
                    If p_flstr <> fi.m_s And p_bIsKey Then
                        Dim fContainer As CField = p_eParent.p_fContainer
                        If Not fContainer Is Nothing AndAlso (fContainer.IsKeyInList(sKey, p_eParent) Or sKey = "") Then
                            sKey = fContainer.MakeNextQuickKey(sKey)
                        End If
                    End If
                    p_flstr = sKey
                Case EStorageType.D8
                    p_date = fi.m_date
                Case EStorageType.EiidAgrRef
                    p_eiidRef = fi.p_eiidAgrRef(m_dbs)
                Case EStorageType.Blob
                    fi.CopyBlob(p_Buffer(EIntention.GoingToDirty))
                Case Else
                    gStop()
            End Select
        End Sub

        ''' <summary>
        ''' Turns a disconnection raised while writing into False so Att_WriteToDisk can disconnect
        ''' with a message instead of letting the exception escape.
        ''' </summary>
        Private Function Att_DoWriteToDisk(ByVal file As CChangor, ByVal zdeDirty As Collection) As Boolean
            Dim bRet As Boolean = True
            Try
                ex_DoWriteToDisk(file, zdeDirty)
            Catch ex As CException_DbDisconnected
                bRet = False
            End Try
            Return bRet
        End Function

        ''' <summary>
        ''' Only reference storage types hold an eiid that may need to become global before it is
        ''' written.
        ''' </summary>
        Friend Sub GlobalizeAnyEiids_ex(ByVal zdeDirty As Collection)
            Select Case m_pd.p_st
                Case EStorageType.EiidCompRef, EStorageType.EiidAgrRef
                    m_eiidRef.ex_EnsureGlobal(zdeDirty)
            End Select
        End Sub

        ''' <summary>
        ''' Every field record starts with the corruption-check marker so a reader can detect
        ''' misalignment; composite references write the version counter before the head eiid. An
        ''' I/O exception disconnects the database and is rethrown as CException_DbDisconnected.
        ''' </summary>
        Private Sub ex_DoWriteToDisk(ByVal File As CChangor, ByVal zdeDirty As Collection)
            Try
                Dim iMarker As Short
                Dim st As EStorageType = m_pd.p_st
                iMarker = k_i16RecordFieldCorruptionCheck
                File.Write_io(iMarker)
                Select Case st
                    Case EStorageType.EiidAgrRef
                        m_eiidRef.ex_Write(File, zdeDirty)
                    Case EStorageType.EiidCompRef
                        File.Write_io(m_iCompVerCounter)
                        p_eiidRef.ex_Write(File, zdeDirty)
                    Case EStorageType.FixedLengthString
                        File.Write_io(m_s)
                    Case EStorageType.Float
                        File.Write_io(m_f)
                    Case EStorageType.Int
                        File.Write_io(m_i64)
                    Case EStorageType.Blob
                        File.Write_io(m_buffer, 0, m_buffer.Length)
                    Case EStorageType.D8
                        File.Write_io(m_date)
                    Case Else
                        gStop()
                End Select
            Catch ex As System.IO.IOException
                m_dbs.DisconnectFromDiskError()
                Throw New CException_DbDisconnected()
            End Try
        End Sub

        ''' <summary>
        ''' Returns True on success; on failure the database is disconnected with a disk error
        ''' message and False is returned.
        ''' </summary>
        Friend Function Att_WriteToDisk(ByVal file As CChangor, ByVal zdeDirty As Collection) As Boolean
            If Att_DoWriteToDisk(file, zdeDirty) Then
                Return True
            End If
            m_dbs.Disconnect("Disk access error.")
            Return False
        End Function

        ''' <summary>
        ''' Reads the stored value through the base class, then reports a replaced, non-empty
        ''' previous reference into zeCompromized and clears both dirty flags. With Verify set,
        ''' children are out of date when the version counter moved (say 4 on entry and 5 on disk),
        ''' when they were already dirty, or when the head is a different object.
        ''' </summary>
        Public Overrides Sub ReadFromDisk_io(ByVal EiidManager As IEiidManager, ByVal acc As CAccessor, ByVal zeCompromized As Collection, ByVal Verify As EVerify)
            Dim bChildrenWereDirty As Boolean = m_bCompositeChildrenDirty
            Dim eiidOld, eiidBefore As CEIID
            Dim iOldCompVer As Integer = m_iCompVerCounter
            eiidBefore = m_eiidRef
            eiidOld = m_eiidRef
            MyBase.ReadFromDisk_io(EiidManager, acc, Nothing, EVerify.No)
            If eiidOld IsNot m_eiidRef And eiidOld IsNot Nothing And zeCompromized IsNot Nothing AndAlso Not eiidOld.p_bEmpty Then
                zeCompromized.Add(eiidOld)
            End If
            m_bDirty = False
            m_bCompositeChildrenDirty = False
            If Verify = EVerify.Yes Then
                m_bCompositeChildrenDirty = iOldCompVer <> m_iCompVerCounter Or bChildrenWereDirty Or m_eiidRef IsNot eiidBefore
            End If
        End Sub

        ''' <summary>
        ''' When no readable session exists, starts one just for this call, retries the open while
        ''' the field and its parent are still valid, and always ends the session; failing to end it
        ''' turns the result into GeneralFailure.
        ''' </summary>
        Friend Function EnsureOpen_Val(Optional ByVal bAll As Boolean = False) As EOpenResult
            Dim tor As ETryOpenResult = EnsureOpen_try(bAll)
            If tor = ETryOpenResult.NoReadableSession Then
                Dim iSession As Integer = m_dbs.StartReadSessionNow()
                If iSession >= 0 Then
                    If p_bIsVallid() Then
                        tor = EnsureOpen_try(bAll)
                        If bIsOccupied(m_eiidParent) Then
                            tor = EnsureOpen_try(bAll)
                        Else
                            tor = ETryOpenResult.GeneralFailure
                        End If
                    Else
                        tor = ETryOpenResult.GeneralFailure
                    End If
                    If Not m_dbs.EndReadSession_att(iSession) Then
                        tor = ETryOpenResult.GeneralFailure
                    End If
                Else
                    tor = ETryOpenResult.GeneralFailure
                End If
            End If
            If tor = ETryOpenResult.OK Then
                Return EOpenResult.OK
            End If
            Return EOpenResult.GeneralFailure
        End Function

        ''' <summary>
        ''' For references, a non-Nothing ua makes the field open and the referenced eiid occupied
        ''' first; an occupy GeneralFailure is reported as OK with value Nothing, other failures
        ''' leave value untouched. Without ua the current eiid is returned without loading. Other
        ''' types defer to Getvalue_try.
        ''' </summary>
        Public Function GetLoadedValue_try_ornot(ByRef value As Object, ByVal ua As CUpdateArgs) As ETryOpenResult
            Dim tor As ETryOpenResult = ETryOpenResult.OK
            Select Case p_dt
                Case EDataType.AggReference, EDataType.CompRefSolo
                    If Not ua Is Nothing Then
                        tor = EnsureOpen_try(False)
                    End If
                    If tor = ETryOpenResult.OK Then
                        If Not bIsNothingOrEmpty(p_eiidRef) Then
                            If Not ua Is Nothing Then
                                tor = p_eiidRef.EnsureOccupied_try(Nothing, Nothing)
                            End If
                            If tor = ETryOpenResult.OK Then
                                value = p_eiidRef
                            ElseIf tor = ETryOpenResult.GeneralFailure Then
                                value = Nothing
                                tor = ETryOpenResult.OK
                            End If
                        Else
                            value = Nothing
                        End If
                    End If
                Case Else
                    Return Getvalue_try(value, ua)
            End Select
            Return tor
        End Function

        ''' <summary>
        ''' Only aggregate references with a parent forward a watched change, as a field-values
        ''' change on the parent element.
        ''' </summary>
        Private Sub m_eiidRef_Event_WatchableChange(ByVal sender As Object, ByVal e As CEventArgs_Change) Handles m_eiidRef.Event_WatchableChange
            If p_dt = EDataType.AggReference And Not p_eParent Is Nothing Then
                p_eParent.Event_WatchableChange(Watching.EChageType.ElementFieldValuesChanged, e.m_iChangeId)
            End If
        End Sub

        'see if this this instnace of the field is still vallid, given that the design of the database may have changed
        Public Function p_bIsVallid() As Boolean Implements IField.p_bIsVallid
            If Not modElement.bIsOccupied(m_eiidParent) Then
                Return False
            End If
            Return m_pd.p_bIsVallid()
        End Function
        Public ReadOnly Property p_pdParent() As IPropDef Implements IField.p_pdParent
            Get
                Return m_pd
            End Get
        End Property
        '*****************************************************
        '*****************************************************
        Public Property p_value() As Object
            Get
                Select Case p_dt
                    Case EDataType.Float
                        Return Me.p_float
                    Case EDataType.Int
                        Return Me.p_int64
                    Case EDataType.Bool
                        Return Me.p_bool
                    Case EDataType.Str
                        Return Me.p_flstr
                    Case EDataType.D8
                        Return Me.p_date
                    Case EDataType.Duration
                        Return Me.p_duration

                    Case EDataType.AggReference
                        Return Me.p_eiidRef
                    Case EDataType.CompRefSolo
                        Return Me.p_eiidRef
                    Case EDataType.CompRefCol
                        Return Me.p_eiidRef
                    Case EDataType.Blob
                        Dim b(Me.p_Buffer(EIntention.JustRead).Length - 1) As Byte
                        Array.Copy(Me.p_Buffer(EIntention.JustRead), b, b.Length)
                        Return b

                    Case EDataType.Enumeration
                        Return p_enum

                    Case Else
                        gStop()
                        Return Nothing
                End Select
            End Get
            Set(ByVal Value As Object)
                SetValue(Value)
            End Set
        End Property
        Public ReadOnly Property p_eiidParent() As CEIID Implements IField.p_eiidParent
            Get
                Return m_eiidParent
            End Get
        End Property
        ''' <summary>
        ''' Raw stored representation: booleans, integers, enumerations and durations all come back
        ''' as the underlying Long, references as the head eiid, and blobs as the live buffer array
        ''' rather than a copy.
        ''' </summary>
        Public Function GetStorageValue() As Object
            Dim oRet As Object = Nothing
            Select Case p_dt
                Case EDataType.CompRefSolo, EDataType.CompRefCol, EDataType.AggReference
                    oRet = m_eiidRef
                    Exit Select
                Case EDataType.Bool, EDataType.Int, EDataType.Enumeration, EDataType.Duration
                    oRet = m_i64
                    Exit Select
                Case EDataType.D8
                    oRet = m_date
                Case EDataType.Float
                    oRet = m_f
                Case EDataType.Str
                    oRet = m_s
                    Exit Select
                Case EDataType.Blob
                    oRet = m_buffer
                Case Else
                    gStop()
                    oRet = Nothing
            End Select
            Return oRet
        End Function

        ''' <summary>
        ''' Unlike p_value, enumerations are rebuilt from the narrowed Int32 value and composite
        ''' lists return the apparent list, but only once the field is open. Opening happens only
        ''' when ua is supplied, so without it a closed list leaves value untouched and still
        ''' returns OK.
        ''' </summary>
        Public Function Getvalue_try(ByRef value As Object, ByVal ua As CUpdateArgs) As ETryOpenResult Implements IField.Getvalue_try
            Dim ret As ETryOpenResult = ETryOpenResult.OK
            Select Case p_dt
                Case EDataType.AggReference
                    If Not ua Is Nothing Then
                        ret = Me.EnsureOpen_try(False)
                    End If
                    If (ret = ETryOpenResult.OK) Then
                        value = Me.p_eiidRef
                    End If
                Case EDataType.CompRefSolo
                    If Not ua Is Nothing Then
                        ret = EnsureOpen_try(False)
                    End If
                    If (ret = ETryOpenResult.OK) Then
                        value = Me.p_eiidRef
                    End If

                Case EDataType.Bool
                    value = Me.p_bool
                Case EDataType.D8
                    value = Me.p_date
                Case EDataType.Enumeration
                    value = New CEnum(m_pd.p_uidEnum, Me.p_int32)
                Case EDataType.Float
                    value = Me.p_float
                Case EDataType.Int
                    value = p_int64
                Case EDataType.Duration
                    value = Me.p_duration
                Case EDataType.Str
                    value = Me.p_flstr
                Case EDataType.CompRefCol
                    If Not ua Is Nothing Then
                        ret = EnsureOpen_try(False)
                    End If
                    If (ret = ETryOpenResult.OK) And m_bOpen Then
                        value = Me.m_zeiidAparantList
                    End If
                Case Else
                    gStop()
            End Select
            Return ret
        End Function

        ''' <summary>
        ''' Stores an already converted value by storage type. A value that is not a CEIID,
        ''' including Nothing, becomes the database's empty eiid. With an occupied parent, composite
        ''' lists report a child-list change and both composite kinds drop their list caches;
        ''' otherwise a plain value change is reported. Dirtiness is only raised when Dirty is Yes.
        ''' </summary>
        Public Sub SetStorageValue(ByVal value As Object, ByVal Dirty As ESetAsDirty)
            Dim dt As EFieldDirtyType = EFieldDirtyType.ChangeInSimpleField
            Select Case Me.p_st
                Case EStorageType.D8
                    m_date = CDate(value)
                    Exit Select
                Case EStorageType.FixedLengthString
                    m_s = EnsureFixedLengthString(CStr(value), m_pd.m_iFixedDataLen)
                Case EStorageType.Float
                    m_f = CDbl(value)
                Case EStorageType.Int
                    m_i64 = CLng(value)
                Case EStorageType.Blob
                    m_buffer = CType(value, Byte())
                Case EStorageType.EiidCompRef, EStorageType.EiidAgrRef
                    Dim eiidCurRef As CEIID = Nothing
                    If IsType(value, GetType(CEIID)) Then
                        eiidCurRef = CType(value, CEIID)
                    End If
                    If eiidCurRef Is Nothing Then
                        eiidCurRef = m_dbs.m_eiidEmpty
                    End If
                    m_eiidRef = eiidCurRef
                    If bIsOccupied(m_eiidParent) Then
                        If Me.p_st = EStorageType.EiidAgrRef Then
                            dt = EFieldDirtyType.ChangeInSimpleField
                        ElseIf Me.p_dt = EDataType.CompRefSolo Then
                            'composite single
                            dt = EFieldDirtyType.ChangeInSimpleField
                            ResetEiidList()
                        Else
                            'composite list
                            dt = EFieldDirtyType.ChangeInChildElementList
                            ResetEiidList()
                        End If
                    End If
                Case Else
                    gStop()
            End Select
            If Dirty = ESetAsDirty.Yes Then
                SetAsDirty(dt)
            End If
        End Sub
        ''' <summary>
        ''' Truncates the EnsureEndWithNothing result to the definition's fixed length, for example
        ''' a 6-character result with length 4 keeps its first 4 characters; shorter strings are
        ''' left as they are.
        ''' </summary>
        Public Shared Function EnsureFixedLengthString(ByVal sIn As String, ByVal iFixedLen As Integer) As String
            Dim sOut As String = EnsureEndWithNothing(sIn)
            If sOut.Length > iFixedLen Then
                sOut = sOut.Substring(0, iFixedLen)
            End If
            Return sOut
        End Function
        ''' <summary>
        ''' Converts any input to this field's data type with fallbacks: Nothing or a failed
        ''' conversion gives 0, False, an empty string or Date.MinValue. Booleans are stored as -1
        ''' or 0 and durations as ticks from a TimeSpan or a Long. References go to SetStorageValue,
        ''' which handles dirtiness itself, so Dirty is then cleared to avoid reporting the change
        ''' twice.
        ''' </summary>
        Public Sub SetValue(ByVal value As Object, ByVal Dirty As ESetAsDirty)
            Dim dt As EFieldDirtyType = EFieldDirtyType.ChangeInSimpleField
            Select Case p_dt
                Case EDataType.Float
                    If value Is Nothing Then
                        value = 0
                    End If
                    Try
                        m_f = CDbl(value)
                    Catch ex As Exception
                        m_f = 0
                    End Try
                Case EDataType.Int
                    If value Is Nothing Then
                        value = 0
                    End If
                    Try
                        ' CType accepts numeric strings, so "12" stores 12 while "abc" falls back
                        ' to 0.
                        m_i64 = CType(value, Long)
                    Catch ex As Exception
                        m_i64 = 0
                    End Try
                Case EDataType.Bool
                    If value Is Nothing Then
                        value = False
                    End If
                    Dim blTrue As Boolean = False
                    Try
                        blTrue = CBool(value)
                    Catch ex As Exception
                        blTrue = False
                    End Try
                    If blTrue Then
                        m_i64 = -1
                    Else
                        m_i64 = 0
                    End If
                Case EDataType.Str
                    If value Is Nothing Then
                        value = ""
                    End If
                    Dim sTemp As String = ""
                    Try
                        sTemp = CStr(value)
                    Catch ex As Exception
                        sTemp = ""
                    End Try
                    m_s = EnsureFixedLengthString(sTemp, m_pd.m_iFixedDataLen)
                Case EDataType.D8
                    If value Is Nothing Then
                        value = Date.MinValue
                    End If
                    Try
                        m_date = CDate(value)
                    Catch ex As Exception
                        m_date = Date.MinValue
                    End Try
                Case EDataType.Duration
                    If value Is Nothing Then
                        value = 0
                    End If
                    If value.GetType Is GetType(TimeSpan) Then
                        m_i64 = CType(value, TimeSpan).Ticks
                    Else
                        Try
                            m_i64 = CType(value, Long)
                        Catch ex As Exception
                            m_i64 = 0
                        End Try
                    End If
                Case EDataType.CompRefSolo, EDataType.CompRefCol, EDataType.AggReference
                    SetStorageValue(value, Dirty)
                    Dirty = ESetAsDirty.No

                Case EDataType.Blob
                    ' Nothing, or a value that is not a byte array, leaves the current buffer in
                    ' place.
                    If Not value Is Nothing Then
                        Try
                            m_buffer = CType(value, Byte())
                        Catch ex As Exception

                        End Try
                    End If
                Case EDataType.Enumeration
                    ' Nothing leaves the stored number unchanged. DirectCast from Object only
                    ' unboxes an exact Long, so a boxed Short or Byte lands in the fallback and
                    ' stores 0.
                    If Not value Is Nothing Then
                        If value.GetType Is GetType(CEnum) Then
                            Me.m_i64 = (CType(value, CEnum)).m_nValue
                        ElseIf value.GetType Is GetType(Integer) Then
                            Me.m_i64 = DirectCast(value, Integer)
                        Else
                            Try
                                Me.m_i64 = DirectCast(value, Long)
                            Catch ex As Exception
                                Me.m_i64 = 0
                            End Try
                        End If
                    End If
                Case Else
                    gStop()
            End Select
            If Dirty = ESetAsDirty.Yes Then
                SetAsDirty(dt)
            End If
        End Sub
        ''' <summary>
        ''' Interface entry point; always dirties the field and, through SetAsDirty, notifies a
        ''' loaded parent.
        ''' </summary>
        Public Sub SetValue(ByVal value As Object) Implements IField.SetValue
            SetValue(value, ESetAsDirty.Yes)
        End Sub
    End Class
End Namespace
