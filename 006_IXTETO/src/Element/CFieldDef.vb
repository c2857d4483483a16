' Describes one field of an element type. Most settings live in a CFieldDesc and are reached
' through thin properties, while the parent CElementTypeDef supplies the data dictionary used to
' resolve referenced element types and enumerations. The class exposes the field to the calc layer
' through IPropDef and derives display flags, icon and table kind from its data type, tags and
' flags. It also maps the data type to a storage type and a per-record byte size. io_WriteToFile
' and io_ReadFromFile serialise the definition in a fixed field order that both sides must keep in
' step.
Namespace Element
Friend Class CFieldDef
    Inherits IXTETO.tags.CTagContainer
    Implements IXTETO.calc.IPropDef

    ''' <summary>
    ''' Holds the field's actual settings; most properties below read or write it directly, and
    ''' MakeCopyFieldDesc and LoadChangableProperties copy from it or into it.
    ''' </summary>
    Friend m_fielddesc As New CFieldDesc

    ''' <summary>
    ''' Tag container that forwards its dirty notification to the owning field's parent type
    ''' definition, so edits to these tags also mark the type metadata dirty.
    ''' </summary>
    Class CMyTags : Inherits IXTETO.tags.CTagContainer
        Private m_fdParent As CFieldDef
        Sub New(ByVal fdParent As CFieldDef)
            m_fdParent = fdParent
        End Sub
        Friend Overrides Sub OnTagsDirty()
            m_fdParent.m_etdParent.MakeMetaDirty()
        End Sub
    End Class
    ''' <summary>
    ''' Created with Me during field initialisation, before any constructor has assigned
    ''' m_etdParent; CMyTags reads the parent only inside OnTagsDirty, so the parent has to be
    ''' assigned before that runs.
    ''' </summary>
    Private m_tags As New CMyTags(Me)
    Private m_etdParent As CElementTypeDef

    Public m_fid As Integer

    ''' <summary>
    ''' Starts True and only Invallidate clears it; p_bIsVallid reports it.
    ''' </summary>
    Private m_bVallid As Boolean = True
    Friend m_idSessionAdded As Integer = -1
    Friend m_rnd As Integer = 0

    Public Function GetNullValue() As Object
        Return modElement.GetDefaultFieldValue(p_db, Me)
    End Function
    ''' <summary>
    ''' Decides from the runtime type's name whether a value fits the field's data type. Any numeric
    ''' value fits an Int or Float field, strings fit Str, dates fit D8, TimeSpan fits Duration and
    ''' Boolean fits Bool. A CEIID fits only an AggReference field whose referenced element type is
    ''' the same instance as the value's. For example, an Integer 5 against a Float field gives
    ''' True; Nothing or any other type gives False.
    ''' </summary>
    Public Function IsValueAppropriate(ByVal value As Object) As Boolean
        If Not value Is Nothing Then
            Select Case value.GetType.Name
                Case GetType(Short).Name, GetType(Integer).Name, GetType(Long).Name, GetType(Single).Name, GetType(Double).Name
                    Return (p_dt = IXTETO.calc.EDataType.Int) Or (p_dt = IXTETO.calc.EDataType.Float)
                Case GetType(Short).Name, GetType(Integer).Name, GetType(Long).Name
                    Return p_dt = IXTETO.calc.EDataType.Int
                Case GetType(String).Name
                    Return p_dt = IXTETO.calc.EDataType.Str
                Case GetType(Date).Name, GetType(Date).Name
                    Return p_dt = IXTETO.calc.EDataType.D8
                Case GetType(TimeSpan).Name
                    Return p_dt = IXTETO.calc.EDataType.Duration
                Case GetType(Boolean).Name
                    Return p_dt = IXTETO.calc.EDataType.Bool
                Case GetType(CEIID).Name
                    Return (p_dt = IXTETO.calc.EDataType.AggReference) AndAlso (p_etRefType Is CType(value, CEIID).p_et)
            End Select
        End If
        Return False
    End Function

    Public ReadOnly Property p_bRestrictedEdit() As Boolean
        Get
            Return m_fielddesc.p_bRestrictedEdit
        End Get
    End Property

    Public Function GetTableType() As EKindOfTable
        ' Not applies to the comparison, so a field that is not CompRefCol, or whose reference
        ' type does not resolve, has no table. Otherwise the checks run in order: an
        ' Enumeration-tagged referenced type wins over a managed field, and a managed field wins
        ' over a ref-list.
        If Not m_edt = IXTETO.calc.EDataType.CompRefCol Or p_etRefType Is Nothing Then Return EKindOfTable.None
        If p_etRefType.IsTag("Enumeration") Then Return EKindOfTable.Enumeration
        If p_bIsManaged Then Return EKindOfTable.Managed
        If p_bIsRefList Then Return EKindOfTable.RefList
        Return EKindOfTable.Normal
    End Function

    Public ReadOnly Property p_ManProp() As CManDef
        Get
            Return m_fielddesc.m_ManProp
        End Get
    End Property
    Public ReadOnly Property p_bIsManaged() As Boolean
        Get
            Return m_fielddesc.p_bIsManaged
        End Get
    End Property
    Public Overrides Function ToString() As String
        Return p_sMarker
    End Function

    ''' <summary>
    ''' Only AggReference fields convert text. The store's enum field named by p_uidAparantRef is
    ''' scanned in order, and the first CEIID whose element key equals sText is returned. A null
    ''' store, an unknown field, no match or any other data type yields Nothing.
    ''' </summary>
    Public Function GetObjectFromTextValue(ByVal store As IXTETO.Store.CStore, ByVal sText As String) As Object
        Select Case m_edt
            Case IXTETO.calc.EDataType.AggReference
                If Not store Is Nothing Then
                    Dim etParent As CField = store.GetEnumField(p_uidAparantRef)
                    If Not etParent Is Nothing Then
                        For Each eiid As CEIID In etParent.m_zeiidAparantList
                            If eiid.p_e.p_sKey = sText Then
                                Return (eiid)
                            End If
                        Next
                    End If
                End If
        End Select
        Return Nothing
    End Function

    Public ReadOnly Property p_bIsKey() As Boolean
        Get
            Return m_fid = k_fidKey
        End Get
    End Property
    Public ReadOnly Property p_bIsCaption() As Boolean
        Get
            Return m_fid = k_fidCaption
        End Get
    End Property

    ''' <summary>
    ''' Shares its backing value with p_sMarker; both read and write m_fielddesc.m_sMarker.
    ''' </summary>
    Public Property m_sMarker() As String
        Get
            Return m_fielddesc.m_sMarker
        End Get
        Set(ByVal Value As String)
            m_fielddesc.m_sMarker = Value
        End Set
    End Property
    Public Function GetDataType() As IXTETO.calc.CDataType
        Return m_fielddesc.GetDataType
    End Function

    Public Property p_bFreezable() As Boolean
        Get
            Return m_fielddesc.p_bFreezable
        End Get
        Set(ByVal Value As Boolean)
            m_fielddesc.p_bFreezable = Value
        End Set
    End Property
    Public Function IsFieldDefFlagsSet(ByVal FieldDefFlags As FFieldDefFlags) As Boolean
        Return m_fielddesc.IsFieldDefFlagsSet(FieldDefFlags)
    End Function
    Friend ReadOnly Property p_eViewability() As EViewability
        Get
            Return m_fielddesc.p_eViewability
        End Get
    End Property

    Public ReadOnly Property m_sName() As String
        Get
            Return m_fielddesc.m_sName
        End Get
    End Property

    ''' <summary>
    ''' Plain fields carry no calc term, so IPropDef sees Nothing here.
    ''' </summary>
    Public ReadOnly Property p_term() As IXTETO.calc.CTerm Implements IXTETO.calc.IPropDef.p_term
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' A zero m_uidRefElementType means no element type is referenced, and p_etRefType then returns
    ''' Nothing.
    ''' </summary>
    Public ReadOnly Property p_bNoExplictRefType() As Boolean
        Get
            Return m_uidRefElementType = 0
        End Get
    End Property
    Public ReadOnly Property p_uidAparantRef() As Long
        Get
            Return m_fielddesc.p_uidAparantRef
        End Get
    End Property
    Public Property p_termHelper() As IXTETO.calc.CTerm
        Get
            Return m_fielddesc.m_termHelper
        End Get
        Set(ByVal Value As IXTETO.calc.CTerm)
            m_fielddesc.m_termHelper = Value
        End Set
    End Property
    Public Property p_uidMetaRef() As Long
        Get
            Return m_fielddesc.m_uidMetaRef
        End Get
        Set(ByVal Value As Long)
            m_fielddesc.m_uidMetaRef = Value
        End Set
    End Property
    Public ReadOnly Property p_bIsRefList() As Boolean
        Get
            Return m_fielddesc.p_bIsRefList
        End Get
    End Property
    Public ReadOnly Property p_sNodeId() As String
        Get
            Return m_fid.ToString
        End Get
    End Property

    Friend Sub LoadChangableProperties(ByVal fd As CFieldDef)
        m_fielddesc.LoadChangableProperties(fd.m_fielddesc)
    End Sub
    Friend Sub SetTypedFormat(ByVal sTypedFormat As String)
        m_fielddesc.m_sTypedFormat = sTypedFormat
    End Sub
    Friend Sub SetFieldDefFlags(ByVal FieldDefFlags As FFieldDefFlags)
        m_fielddesc.m_FieldDefFlags = FieldDefFlags
    End Sub
    Public ReadOnly Property p_sTypedFormat() As String Implements IXTETO.calc.IPropDef.p_sTypedFormat
        Get
            Return m_fielddesc.m_sTypedFormat
        End Get
    End Property


    Public Property p_sHint() As String
        Get
            Return m_fielddesc.m_sHint
        End Get
        Set(ByVal Value As String)
            m_fielddesc.m_sHint = value
        End Set
    End Property
    Friend ReadOnly Property p_bIsRef() As Boolean
        Get
            Select Case m_fielddesc.m_edt
                Case IXTETO.calc.EDataType.AggReference, IXTETO.calc.EDataType.CompRefCol, IXTETO.calc.EDataType.CompRefSolo, _
                    IXTETO.calc.EDataType.Obj, IXTETO.calc.EDataType.ObjCollection
                    Return True
                Case Else
                    Return False
            End Select
        End Get
    End Property

    Friend ReadOnly Property p_Flags() As IXTETO.calc.EPropDefFlags Implements IXTETO.calc.IPropDef.p_Flags
        Get

            Dim eFlags As IXTETO.calc.EPropDefFlags = IXTETO.calc.EPropDefFlags.None
            ' Builds the calc-facing flags by OR-ing independent conditions, so several can apply
            ' at once. Tag_NonUserEditable sets both OnlyRead and Hidden, and a Cache field also
            ' becomes non-deletable, unbindable to grid columns and hidden in the calc drop-down.
            ' For example, a Cache field with HiddenInViews gets Hidden, NonDeletable,
            ' NotBindableToGridColumn, InherentlyHiddenInCalcDropDown and UserHiddenFromview.
            If IsTag("Tag_System") Or IsTag("Tag_NonUserEditable") Or ((p_FieldDefFlags And FFieldDefFlags.ManagedAxialRef) <> 0) Then eFlags = eFlags Or IXTETO.calc.EPropDefFlags.OnlyRead
            If IsTag("HiddenField") Or IsTag("Tag_NonUserEditable") Then eFlags = eFlags Or IXTETO.calc.EPropDefFlags.Hidden
            If IsFieldDefFlagsSet(FFieldDefFlags.Cache) Then eFlags = eFlags Or IXTETO.calc.EPropDefFlags.Hidden Or _
                IXTETO.calc.EPropDefFlags.NonDeletable Or IXTETO.calc.EPropDefFlags.NotBindableToGridColumn Or _
                IXTETO.calc.EPropDefFlags.InherentlyHiddenInCalcDropDown
            If ((p_FieldDefFlags And FFieldDefFlags.HiddenInViews) <> 0) Then eFlags = eFlags Or IXTETO.calc.EPropDefFlags.UserHiddenFromview
            If ((p_FieldDefFlags And FFieldDefFlags.HiddenInCalcs) <> 0) Then eFlags = eFlags Or IXTETO.calc.EPropDefFlags.UserHiddenFromCalcs
            If m_fielddesc.p_bIsRefList Then eFlags = eFlags Or IXTETO.calc.EPropDefFlags.MetaRef
            ' A field stored as EiidCompRef counts as a composite container only when it is not a
            ' ref-list; ref-lists get MetaRef instead.
            If p_st = EStorageType.EiidCompRef And Not m_fielddesc.p_bIsRefList Then eFlags = eFlags Or IXTETO.calc.EPropDefFlags.CompositeContainer
            If m_edt = IXTETO.calc.EDataType.CompRefSolo Then eFlags = eFlags Or IXTETO.calc.EPropDefFlags.InherentlyHiddenInCalcDropDown
            ' AndAlso keeps IsTag from being called when the referenced type does not resolve.
            If p_dt = IXTETO.calc.EDataType.CompRefSolo AndAlso (Not p_etRefType Is Nothing) AndAlso _
                p_etRefType.IsTag("tag_NotInColumn") Then eFlags = eFlags Or IXTETO.calc.EPropDefFlags.NotBindableToGridColumn
            Return eFlags
        End Get
    End Property

    Public Function p_bIsVallid() As Boolean Implements IXTETO.calc.IPropDef.p_bIsVallid
        Return m_bVallid
    End Function
    ''' <summary>
    ''' Builds a new CFieldDesc from the current description instead of handing out m_fielddesc
    ''' itself.
    ''' </summary>
    Public Function MakeCopyFieldDesc() As CFieldDesc
        Return New CFieldDesc(m_fielddesc)
    End Function

    Public Sub TestValidate(ByVal fdesc As CFieldDesc)
        m_fielddesc.TestValidate(fdesc)
    End Sub
    Friend Sub SetEtdContainer(ByVal etdContainer As CElementTypeDef)
        m_etdParent = etdContainer
    End Sub
    Public ReadOnly Property p_imgindIcon() As Integer Implements IXTETO.calc.IPropDef.p_imgindIcon
        Get
            ' Single references use icon 4, reference collections use icon 2, and every other data
            ' type uses icon 17.
            Select Case m_fielddesc.m_edt
                Case IXTETO.calc.EDataType.AggReference, IXTETO.calc.EDataType.Obj, IXTETO.calc.EDataType.CompRefSolo
                    Return 4
                Case IXTETO.calc.EDataType.ObjCollection, IXTETO.calc.EDataType.CompRefCol
                    Return 2
                Case Else
                    Return 17
            End Select
        End Get
    End Property

    Friend Sub Invallidate()
        m_bVallid = False
    End Sub
    Friend ReadOnly Property p_etParent() As CElementType
        Get
            Return m_etdParent.m_etParent
        End Get
    End Property
    Friend Property p_etdParent() As CElementTypeDef
        Get
            Return m_etdParent
        End Get
        Set(ByVal Value As CElementTypeDef)
            m_etdParent = Value
        End Set
    End Property
    Friend ReadOnly Property p_ent() As CEnumType
        Get
            If p_dt = IXTETO.calc.EDataType.Enumeration Then
                ' Only Enumeration fields have an enum type; it is looked up in the parent's data
                ' dictionary by m_uidEnum, so the parent must be set.
                Return m_etdParent.p_db.m_DataDictionary.p_EnumType(m_fielddesc.m_uidEnum)
            End If
            Return Nothing
        End Get
    End Property
    Friend ReadOnly Property p_uidRefType() As Long
        Get
            Dim et As CElementType = p_etRefType
            ' -1 stands for a reference type that is absent or does not resolve.
            If et Is Nothing Then Return -1 'error
            Return et.m_uid
        End Get
    End Property
    Friend Overrides Sub OnTagsDirty()
        ' Any tag change on the field marks the parent type definition's metadata dirty, so
        ' m_etdParent must already be set.
        m_etdParent.MakeMetaDirty()
    End Sub
    Public ReadOnly Property p_iFixedDataLen() As Integer
        Get
            Return m_fielddesc.m_iFixedDataLen
        End Get
    End Property
    Public Property p_uidEnum() As Long
        Get
            Return m_fielddesc.m_uidEnum
        End Get
        Set(ByVal Value As Long)
            m_fielddesc.m_uidEnum = Value
        End Set
    End Property
    Public Property m_iFixedDataLen() As Integer
        Get
            Return m_fielddesc.m_iFixedDataLen
        End Get
        Set(ByVal Value As Integer)
            m_fielddesc.m_iFixedDataLen = Value
        End Set
    End Property
    Friend Property m_edt() As IXTETO.calc.EDataType
        Get
            Return m_fielddesc.m_edt
        End Get
        Set(ByVal Value As IXTETO.calc.EDataType)
            m_fielddesc.m_edt = Value
        End Set
    End Property
    Public Property p_FieldDefFlags() As FFieldDefFlags
        Get
            Return m_fielddesc.m_FieldDefFlags
        End Get
        Set(ByVal Value As FFieldDefFlags)
            m_fielddesc.m_FieldDefFlags = Value
        End Set
    End Property
    Public Property m_uidRefElementType() As Long
        Get
            Return m_fielddesc.m_uidRefElementType
        End Get
        Set(ByVal Value As Long)
            m_fielddesc.m_uidRefElementType = Value
        End Set
    End Property
    ''' <summary>
    ''' Short view of m_edt used when the definition is read and written; the setter casts the short
    ''' straight back to EDataType.
    ''' </summary>
    Public Property m_pt() As Short
        Get
            Return CShort(m_edt)
        End Get
        Set(ByVal Value As Short)
            m_edt = CType(Value, calc.EDataType)
        End Set
    End Property

    Friend ReadOnly Property p_etAparantRefType() As CElementType
        Get
            ' Ref-list fields reach their target through the meta reference, so the apparent type
            ' is the meta-ref type; other fields use the direct reference type.
            If p_bIsRefList Then Return p_etMetaRefType
            Return p_etRefType
        End Get
    End Property
    Friend ReadOnly Property p_etMetaRefType() As CElementType
        Get
            ' A zero uid means no meta reference; otherwise the uid is resolved through the
            ' parent's data dictionary.
            If p_uidMetaRef <> 0 Then
                Return m_etdParent.m_tmParent.GetElementType(p_uidMetaRef)
            Else
                Return Nothing
            End If
        End Get
    End Property
    Public ReadOnly Property p_etRefType() As CElementType
        Get
            If m_uidRefElementType <> 0 Then
                Return m_etdParent.m_tmParent.GetElementType(m_uidRefElementType)
            Else
                Return Nothing
            End If
        End Get
    End Property
    Friend ReadOnly Property p_db() As CDataBase
        Get
            Return m_etdParent.p_db
        End Get
    End Property

    ''' <summary>
    ''' Reads always give 0 and the setter stores nothing, so io_WriteToFile writes 0 and any value
    ''' read back is dropped.
    ''' </summary>
    Public Property p_iIsValueSecure() As Short
        Get
            Return 0
        End Get
        Set(ByVal bSecure As Short)
        End Set
    End Property

    ''' <summary>
    ''' Loads every setting from pdesc and attaches the parent. An fid of 0 asks the parent for a
    ''' new id through MakeFieldId; any other value is kept as given, except -1, which is asserted
    ''' against.
    ''' </summary>
    Private Sub Init(ByVal etdParent As CElementTypeDef, ByVal tm As CDataDictionary, ByVal pdesc As CFieldDesc, Optional ByVal fid As Integer = 0)
        IXTETO.general.modGeneral.gAssert(Not etdParent Is Nothing, "")
        m_fielddesc.LoadAllFromDesc(pdesc)
        p_etdParent = etdParent
        IXTETO.general.modGeneral.gAssert(fid <> -1, "")
        If fid = 0 Then
            m_fid = etdParent.MakeFieldId
        Else
            m_fid = fid
        End If
    End Sub

    Public Sub New()
        ' Rnd returns a value below 1 and CInt rounds it, so m_rnd lands between 0 and 10000;
        ' every other constructor chains here first.
        m_rnd = CInt(Rnd() * 10000)
    End Sub
    Public Sub New(ByVal etParent As CElementType, ByVal tm As CDataDictionary, ByVal pdesc As CFieldDesc, Optional ByVal fid As Integer = 0)
        Me.New()
        Dim etdParent As CElementTypeDef = Nothing
        ' Takes the type definition from the element type; a null element type leaves it Nothing
        ' and trips the assertion.
        If Not etParent Is Nothing Then etdParent = etParent.m_ElementTypeDef
        IXTETO.general.modGeneral.gAssert(Not etdParent Is Nothing, "")
        Init(etdParent, tm, pdesc, fid)
    End Sub
    Public Sub New(ByVal etDefParent As CElementTypeDef, ByVal tm As CDataDictionary, ByVal pdesc As CFieldDesc, Optional ByVal fid As Integer = 0)
        Me.New()
        Init(etDefParent, tm, pdesc, fid)
    End Sub
    ''' <summary>
    ''' Attaches only the parent and keeps a default description, ready for io_InitFromFile to fill
    ''' in.
    ''' </summary>
    Public Sub New(ByVal etdParent As CElementTypeDef)
        Me.New()
        m_etdParent = etdParent
        IXTETO.general.modGeneral.gAssert(Not m_etdParent Is Nothing, "")
    End Sub
    Public Sub io_InitFromFile(ByVal env As IXTETO.calc.IEnv, ByVal File As IXTETO.general.CAccessor)
        IXTETO.general.modGeneral.gAssert(Not m_etdParent Is Nothing, "")
        io_ReadFromFile(env, File)
    End Sub
    ''' <summary>
    ''' Reads one of two layouts. The first string is either a marker, meaning the older layout
    ''' without term or management data, or "@". After "@" the short 22001 must follow, then the
    ''' layout that io_WriteToFile produces; any other short throws an IOException.
    ''' </summary>
    Friend Sub io_ReadFromFile(ByVal env As IXTETO.calc.IEnv, ByVal File As IXTETO.general.CAccessor)
        Dim sMarker As String = ""
        File.Read_io(sMarker)
        If sMarker <> "@" Then
            m_sMarker = sMarker
            File.Read_io(p_sHint)
            Dim sTypedFormat As String = ""
            File.Read_io(sTypedFormat)
            SetTypedFormat(sTypedFormat)
            Dim iFlags As Integer = 0
            File.Read_io(iFlags)
            p_FieldDefFlags = CType(iFlags, FFieldDefFlags)
            ' The data type must be read before the Select below, because it decides which extra
            ' fields follow in the stream.
            File.Read_io(m_pt)
            File.Read_io(p_iIsValueSecure)

            File.Read_io(m_fid)
            ' Reference types carry the referenced and meta-reference uids, Str and Blob carry a
            ' fixed length, and Enumeration carries its enum uid. Float, Int, D8, Bool and
            ' Duration carry nothing more, and any other type is treated as corrupt data.
            Select Case m_edt
                Case IXTETO.calc.EDataType.AggReference, IXTETO.calc.EDataType.CompRefCol, IXTETO.calc.EDataType.CompRefSolo
                    File.Read_io(m_uidRefElementType)
                    File.Read_io(p_uidMetaRef)
                Case IXTETO.calc.EDataType.Str

                    File.Read_io(m_iFixedDataLen)
                Case IXTETO.calc.EDataType.Blob
                    File.Read_io(m_iFixedDataLen)
                Case IXTETO.calc.EDataType.Enumeration
                    File.Read_io(p_uidEnum)
                Case IXTETO.calc.EDataType.Float, IXTETO.calc.EDataType.Int, IXTETO.calc.EDataType.D8, IXTETO.calc.EDataType.Bool, IXTETO.calc.EDataType.Duration
                Case Else
                    Throw New IO.IOException("Data corruption on disk.")
            End Select
        Else
            Dim s2 As Short
            File.Read_io(s2)
            Select Case s2
                Case 22001
                    File.Read_io(m_sMarker)
                    File.Read_io(p_sHint)
                    Dim sTypedFormat As String = ""
                    File.Read_io(sTypedFormat)
                    SetTypedFormat(sTypedFormat)
                    Dim iFlags As Integer = 0
                    File.Read_io(iFlags)
                    p_FieldDefFlags = CType(iFlags, FFieldDefFlags)
                    File.Read_io(m_pt)
                    File.Read_io(p_iIsValueSecure)

                    File.Read_io(m_fid)
                    Select Case m_edt
                        Case IXTETO.calc.EDataType.AggReference, IXTETO.calc.EDataType.CompRefCol, IXTETO.calc.EDataType.CompRefSolo
                            File.Read_io(m_uidRefElementType)
                            File.Read_io(p_uidMetaRef)
                        Case IXTETO.calc.EDataType.Str

                            File.Read_io(m_iFixedDataLen)
                        Case IXTETO.calc.EDataType.Blob
                            File.Read_io(m_iFixedDataLen)
                        Case IXTETO.calc.EDataType.Enumeration
                            File.Read_io(p_uidEnum)
                        Case IXTETO.calc.EDataType.Float, IXTETO.calc.EDataType.Int, IXTETO.calc.EDataType.D8, IXTETO.calc.EDataType.Bool, IXTETO.calc.EDataType.Duration
                        Case Else
                            Throw New IO.IOException("Data corruption on disk.")
                    End Select

                    ' A boolean says whether a helper term follows; only when it is set is the
                    ' term parsed from the underlying BinaryReader.
                    Dim bHasTerm As Boolean = False
                    File.Read_io(bHasTerm)
                    If (bHasTerm) Then
                        p_termHelper = IXTETO.calc.modCalc.gBrGetTerm(env, File.m_BinaryReader)
                    End If

                    ' The management properties come last, matching the end of io_WriteToFile.
                    m_fielddesc.ReadManagementProperitesFromBr_io(File.m_BinaryReader)
                Case Else
                    Throw New IO.IOException("Data corruption.")
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Always writes the "@" layout with the 22001 short, in exactly the order that the second
    ''' branch of io_ReadFromFile reads it; reordering or adding a field means changing the reader
    ''' in step.
    ''' </summary>
    Friend Sub io_WriteToFile(ByVal File As IXTETO.general.CChangor)
        File.Write_io("@")
        File.Write_io(CType(22001, Short))
        File.Write_io(m_sMarker)
        File.Write_io(p_sHint)
        File.Write_io(p_sTypedFormat)
        File.Write_io(CType(p_FieldDefFlags, Integer))
        File.Write_io(m_pt)
        File.Write_io(p_iIsValueSecure)
        File.Write_io(m_fid)


        ' An unlisted data type raises an assertion and writes no type-specific data.
        Select Case m_edt
            Case IXTETO.calc.EDataType.AggReference, IXTETO.calc.EDataType.CompRefCol, IXTETO.calc.EDataType.CompRefSolo
                File.Write_io(m_uidRefElementType)
                File.Write_io(p_uidMetaRef)
            Case IXTETO.calc.EDataType.Str

                File.Write_io(m_iFixedDataLen)
            Case IXTETO.calc.EDataType.Blob
                File.Write_io(m_iFixedDataLen)
            Case IXTETO.calc.EDataType.Float, IXTETO.calc.EDataType.Int, IXTETO.calc.EDataType.Bool, IXTETO.calc.EDataType.D8, IXTETO.calc.EDataType.Duration
            Case IXTETO.calc.EDataType.Enumeration
                File.Write_io(p_uidEnum)
            Case Else
                IXTETO.general.modGeneral.gAssert(False, "Meta data not known for this type")
        End Select

        ' The presence flag comes before the term so that the reader knows whether to parse one.
        If Not p_termHelper Is Nothing Then
            File.Write_io(True)
            p_termHelper.WriteToBw(File)
        Else
            File.Write_io(False)
        End If

        m_fielddesc.WriteManagementProperitesToBw_io(File)
    End Sub

    Friend ReadOnly Property p_st() As EStorageType
        Get
            Return gDataTypeToStorageType(m_edt)
        End Get
    End Property
    ''' <summary>
    ''' Bytes per record follow the storage type: 16 for an aggregate reference, 20 for a composite
    ''' reference, 8 for float, int and D8, the fixed length for a blob, and the fixed length plus 2
    ''' for a string. So a string field with fixed length 50 takes 52 bytes. Any other storage type
    ''' asserts and throws.
    ''' </summary>
    Public ReadOnly Property p_RecSize() As Integer
        Get
            Dim dt As IXTETO.calc.EDataType = CType(m_pt, calc.EDataType)
            Dim iRecSize As Integer
            'fixed data type fields
            Select Case p_st
                Case EStorageType.EiidAgrRef
                    iRecSize = 16
                Case EStorageType.EiidCompRef
                    iRecSize = 8 + 12
                Case EStorageType.FixedLengthString
                    iRecSize = m_iFixedDataLen + 2 'the 2 is for index to length of text
                Case EStorageType.Float
                    iRecSize = 8
                Case EStorageType.Int
                    iRecSize = 8
                Case EStorageType.Blob
                    iRecSize = m_iFixedDataLen
                Case EStorageType.D8
                    iRecSize = 8
                Case Else
                    IXTETO.general.modGeneral.gAssert(False, "")
                    Throw New Exception("CFieldDef:p_RecSize unrecognized field type")
            End Select
            Return iRecSize
        End Get
    End Property
    Friend ReadOnly Property p_type() As calc.EPropType Implements IXTETO.calc.IPropDef.p_type
        Get
            Return m_fielddesc.p_PropType
        End Get
    End Property
    Friend ReadOnly Property p_dt() As IXTETO.calc.EDataType Implements IXTETO.calc.IPropDef.p_dt
        Get
            Return m_fielddesc.m_edt
        End Get
    End Property

    Friend ReadOnly Property p_RefObjDef() As IXTETO.calc.IObjDef Implements IXTETO.calc.IPropDef.p_RefObjDef
        Get
            ' Checks the direct reference uid but returns the apparent type, so a ref-list field
            ' yields its meta-ref type, or Nothing when the meta uid is 0.
            If m_uidRefElementType <> 0 Then
                Return p_etAparantRefType
            Else
                Return Nothing
            End If
        End Get
    End Property

    Public Property p_sMarker() As String
        Get
            Return m_fielddesc.m_sMarker
        End Get
        Set(ByVal Value As String)
            m_fielddesc.m_sMarker = value
        End Set
    End Property

    Public ReadOnly Property p_sName() As String Implements IXTETO.calc.IPropDef.p_sName
        Get
            Return m_sName
        End Get
    End Property
    Public ReadOnly Property p_id() As Integer Implements IXTETO.calc.IPropDef.p_id
        Get
            Return m_fid
        End Get
    End Property
    ''' <summary>
    ''' Reference data types get a CDataType that carries the referenced element type's uid; all
    ''' other types use the description's own data type.
    ''' </summary>
    Friend Function MakeNonCalcDataType() As IXTETO.calc.CDataType
        Select Case p_dt
            Case IXTETO.calc.EDataType.AggReference
                Return New IXTETO.calc.CDataType(calc.EDataType.AggReference, m_uidRefElementType)
            Case IXTETO.calc.EDataType.CompRefSolo
                Return New IXTETO.calc.CDataType(calc.EDataType.CompRefSolo, m_uidRefElementType)
            Case IXTETO.calc.EDataType.CompRefCol
                Return New IXTETO.calc.CDataType(calc.EDataType.CompRefCol, m_uidRefElementType)
            Case Else
                Return PropDef_MakeDataType()
        End Select
    End Function
    Friend Function PropDef_MakeDataType() As IXTETO.calc.CDataType
        Return m_fielddesc.PropDef_MakeDataType
    End Function
    ''' <summary>
    ''' These private IPropDef members forward to the public ones, so the interface and direct
    ''' callers see the same values.
    ''' </summary>
    Private Function IPropDef_MakeDataType() As IXTETO.calc.CDataType Implements IXTETO.calc.IPropDef.MakeDataType
        Return PropDef_MakeDataType()
    End Function
    Private ReadOnly Property IPropDef_p_sHint() As String Implements IXTETO.calc.IPropDef.p_sHint
        Get
            Return p_sHint
        End Get
    End Property
    Private ReadOnly Property IPropDef_p_sMarker() As String Implements IXTETO.calc.IPropDef.p_sMarker
        Get
            Return p_sMarker
        End Get
    End Property
End Class
End Namespace
