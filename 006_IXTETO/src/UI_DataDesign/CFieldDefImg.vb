Imports System.IO
Imports IXTETO.general
Imports IXTETO.calc
Imports IXTETO.Element

Namespace UI_DataDesign
''' <summary>
''' Column image that forwards nearly every property to its CFieldDescImg; every constructor sets
''' m_FieldDesc or throws, so the forwarding members can rely on it.
''' </summary>
Friend Class CFieldDefImg
    Inherits IXTETO.tags.CTagContainer
    Implements IFieldImg
    Implements IPropDef

    Friend m_FieldDesc As CFieldDescImg
    ''' <summary>
    ''' Column id; p_id and p_fid both return it.
    ''' </summary>
    Public m_fid As Integer = 0
    ''' <summary>
    ''' Dictionary image that EnsureFieldReferences looks uids up in. The first constructor leaves
    ''' it Nothing until SetEtiParent is given a parent that has one.
    ''' </summary>
    Friend m_ddi As CDataDictionaryImg
    ''' <summary>
    ''' Parent element type, set only by the stream constructor and by SetEtiParent.
    ''' </summary>
    Friend m_etiParent As CElementTypeImg
    ''' <summary>
    ''' Name of the source column at load time, kept apart from the descriptor's name that m_sName
    ''' and p_sName return; stays empty for the first two constructors.
    ''' </summary>
    Friend m_sOriginalName As String = ""

    ''' <summary>
    ''' Uses the given descriptor image itself rather than building a new one.
    ''' </summary>
    Public Sub New(ByVal fdesci As CFieldDescImg, ByVal fid As Integer)
        m_FieldDesc = fdesci
        m_fid = fid
    End Sub
    Public Sub New(ByVal fdesc As CFieldDesc, ByVal ddi As CDataDictionaryImg, ByVal fid As Integer)
        m_FieldDesc = New CFieldDescImg(fdesc, ddi)
        m_ddi = ddi
        m_fid = fid
    End Sub
    ''' <summary>
    ''' Copies the id, name and tags from a stored column and builds the descriptor image against
    ''' ddi.
    ''' </summary>
    Public Sub New(ByVal fd As CFieldDef, ByVal ddi As CDataDictionaryImg)
        m_FieldDesc = New CFieldDescImg(fd.m_fielddesc, ddi)
        m_ddi = ddi
        m_fid = fd.m_fid
        m_sOriginalName = fd.m_sName
        SetTags(fd)
    End Sub
    ''' <summary>
    ''' Reads what WriteToBw_io writes: the base tags, marker 4401, id, original name, then the
    ''' descriptor. Any other marker throws IOException, and references stay unresolved until
    ''' EnsureFieldReferences runs.
    ''' </summary>
    Public Sub New(ByVal env As IEnv, ByVal ddi As CDataDictionaryImg, ByVal etiParent As CElementTypeImg, ByVal br As BinaryReader)
        MyBase.New(br)
        m_ddi = ddi
        m_etiParent = etiParent
        Select Case br.ReadInt32
            Case 4401
                m_fid = br.ReadInt32
                m_sOriginalName = br.ReadString
                m_FieldDesc = New CFieldDescImg(env, br)
            Case Else
                Throw New IOException("Could not load column.  Corruption")
        End Select
    End Sub

    ''' <summary>
    ''' The write order must match the reading constructor step for step; a change to one needs the
    ''' same change to the other.
    ''' </summary>
    Friend Overloads Overrides Sub WriteToBw_io(ByVal bw As BinaryWriter)
        MyBase.WriteToBw_io(bw)
        bw.Write(4401)
        bw.Write(m_fid)
        bw.Write(m_sOriginalName)
        m_FieldDesc.WriteToBw_io(bw)
    End Sub

    ''' <summary>
    ''' Tag changes need no work here.
    ''' </summary>
    Friend Overrides Sub OnTagsDirty()
    End Sub

    Friend Sub SetEtiParent(ByVal etiParent As CElementTypeImg)
        m_etiParent = etiParent
        ' When the parent has no dictionary, the one already held is kept.
        If etiParent.m_ddiParent IsNot Nothing Then m_ddi = etiParent.m_ddiParent
    End Sub

    ''' <summary>
    ''' Stored uids are looked up again in the dictionary image, once every type has been read. A
    ''' zero uid keeps the image reference already set.
    ''' </summary>
    Friend Sub EnsureFieldReferences()
        ' Only reference and enumeration columns hold uids to resolve; any other data type leaves
        ' the descriptor as it is.
        Select Case m_FieldDesc.m_edt
            Case EDataType.AggReference, EDataType.CompRefCol, EDataType.CompRefSolo
                If m_FieldDesc.m_uidRefElementType <> 0 Then
                    m_FieldDesc.m_etiRef = m_ddi.p_ElementTypeDefImg(m_FieldDesc.m_uidRefElementType)
                End If
                If m_FieldDesc.m_uidMetaRef <> 0 Then
                    m_FieldDesc.m_etiMetaRef = m_ddi.p_ElementTypeDefImg(m_FieldDesc.m_uidMetaRef)
                End If
            Case EDataType.Enumeration
                If m_FieldDesc.m_uidEnum <> 0 Then
                    m_FieldDesc.m_entiRef = m_ddi.p_EnumTypeDefImg(m_FieldDesc.m_uidEnum)
                End If
        End Select
    End Sub

    Public ReadOnly Property p_etiRef() As CElementTypeImg
        Get
            Return m_FieldDesc.m_etiRef
        End Get
    End Property
    ''' <summary>
    ''' Ref lists show their meta reference type, other fields their direct reference type.
    ''' </summary>
    Public ReadOnly Property p_etiAparantRef() As CElementTypeImg
        Get
            If m_FieldDesc.p_bIsRefList Then Return m_FieldDesc.m_etiMetaRef
            Return m_FieldDesc.m_etiRef
        End Get
    End Property
    Public ReadOnly Property p_bIsReferenceMetaType() As Boolean
        Get
            Select Case m_FieldDesc.m_edt
                ' The same three reference types that EnsureFieldReferences resolves.
                Case EDataType.AggReference, EDataType.CompRefCol, EDataType.CompRefSolo
                    Return True
            End Select
            Return False
        End Get
    End Property
    Public ReadOnly Property p_bIsManaged() As Boolean
        Get
            Return m_FieldDesc.p_bIsManaged
        End Get
    End Property
    Public ReadOnly Property p_dt() As EDataType Implements IPropDef.p_dt
        Get
            Return m_FieldDesc.m_edt
        End Get
    End Property
    Public ReadOnly Property p_id() As Integer Implements IPropDef.p_id
        Get
            Return m_fid
        End Get
    End Property
    Public ReadOnly Property p_fid() As Integer Implements IFieldImg.p_fid
        Get
            Return m_fid
        End Get
    End Property
    ''' <summary>
    ''' A read-only property despite its field-style name; it gives the same name as p_sName.
    ''' </summary>
    Public ReadOnly Property m_sName() As String
        Get
            Return m_FieldDesc.m_sName
        End Get
    End Property
    Public ReadOnly Property p_sName() As String Implements IPropDef.p_sName
        Get
            Return m_FieldDesc.m_sName
        End Get
    End Property
    Public Property m_sMarker() As String
        Get
            Return m_FieldDesc.m_sMarker
        End Get
        Set(ByVal value As String)
            ' Writes into the descriptor, so the new marker is what p_sMarker returns and what
            ' WriteToBw_io saves next.
            m_FieldDesc.m_sMarker = value
        End Set
    End Property
    Public ReadOnly Property p_sMarker() As String Implements IPropDef.p_sMarker, IFieldImg.p_sMarker
        Get
            Return m_FieldDesc.m_sMarker
        End Get
    End Property
    Public ReadOnly Property p_sHint() As String Implements IPropDef.p_sHint
        Get
            Return m_FieldDesc.m_sHint
        End Get
    End Property
    Public Property p_termHelper() As CTerm
        Get
            Return m_FieldDesc.m_termHelper
        End Get
        Set(ByVal value As CTerm)
            m_FieldDesc.m_termHelper = value
        End Set
    End Property
    Public Property p_FieldDefFlags() As FFieldDefFlags
        Get
            Return m_FieldDesc.m_FieldDefFlags
        End Get
        Set(ByVal value As FFieldDefFlags)
            m_FieldDesc.m_FieldDefFlags = value
        End Set
    End Property
    ''' <summary>
    ''' Asks the descriptor, so it sees flags set through p_FieldDefFlags.
    ''' </summary>
    Public Function IsFieldDefFlagsSet(ByVal FieldDefFlags As FFieldDefFlags) As Boolean
        Return m_FieldDesc.IsFieldDefFlagsSet(FieldDefFlags)
    End Function
    Friend Function IsType(ByVal dt As EDataType, ByVal meta As Long) As Boolean
        Return m_FieldDesc.IsType(dt, meta)
    End Function
    ''' <summary>
    ''' fdi must not be Nothing; only its descriptor is passed on.
    ''' </summary>
    Public Function IsDataCompatibleWith(ByVal fdi As CFieldDefImg) As Boolean
        Return m_FieldDesc.IsDataCompatibleWith(fdi.m_FieldDesc)
    End Function
    Public Sub CopyNonDataFeatures(ByVal fdi As CFieldDefImg)
        m_FieldDesc.CopyNonDataFeatures(fdi.m_FieldDesc)
    End Sub
    Public Sub ClearManagement()
        m_FieldDesc.ClearManagement()
    End Sub
    ''' <summary>
    ''' The ids must agree before the stored column compares itself with the descriptor image.
    ''' </summary>
    Friend Sub TestValidate(ByVal fd As CFieldDef)
        gAssert(fd.m_fid = m_fid)
        fd.TestValidate(m_FieldDesc)
    End Sub

    Public Property p_sTypedFormat() As String Implements IPropDef.p_sTypedFormat
        Get
            Return m_FieldDesc.m_sTypedFormat
        End Get
        Set(ByVal value As String)
            m_FieldDesc.m_sTypedFormat = value
        End Set
    End Property
    Public ReadOnly Property p_term() As CTerm Implements IPropDef.p_term
        Get
            ' A column image carries no term, so IPropDef callers always get Nothing.
            Return Nothing
        End Get
    End Property
    Public ReadOnly Property p_type() As EPropType Implements IPropDef.p_type
        Get
            Return m_FieldDesc.p_PropType
        End Get
    End Property
    Public ReadOnly Property p_RefObjDef() As IObjDef Implements IPropDef.p_RefObjDef
        Get
            Return p_etiAparantRef
        End Get
    End Property
    Public ReadOnly Property p_imgindIcon() As Integer Implements IPropDef.p_imgindIcon
        Get
            ' Gives 4 for single object references, 2 for collections (the collection icon in
            ' EImageList) and 17 otherwise, the Field index in EImageIndex.
            Select Case m_FieldDesc.m_edt
                Case EDataType.AggReference, EDataType.Obj, EDataType.CompRefSolo
                    Return 4
                Case EDataType.ObjCollection, EDataType.CompRefCol
                    Return 2
                Case Else
                    Return 17
            End Select
        End Get
    End Property
    ''' <summary>
    ''' The same flags a stored column gives, worked out from the image's tags and flags.
    ''' </summary>
    Public ReadOnly Property p_Flags() As EPropDefFlags Implements IPropDef.p_Flags
        Get
            ' Built up by OR. For example, a Cache column tagged Tag_System gives OnlyRead,
            ' Hidden, NonDeletable, NotBindableToGridColumn and InherentlyHiddenInCalcDropDown.
            Dim eFlags As EPropDefFlags = EPropDefFlags.None
            ' Tag_NonUserEditable counts twice, making the column both read-only here and hidden
            ' on the next line.
            If IsTag("Tag_System") Or IsTag("Tag_NonUserEditable") Or IsFieldDefFlagsSet(FFieldDefFlags.ManagedAxialRef) Then eFlags = eFlags Or EPropDefFlags.OnlyRead
            If IsTag("HiddenField") Or IsTag("Tag_NonUserEditable") Then eFlags = eFlags Or EPropDefFlags.Hidden
            If IsFieldDefFlagsSet(FFieldDefFlags.Cache) Then eFlags = eFlags Or EPropDefFlags.Hidden Or _
                EPropDefFlags.NonDeletable Or EPropDefFlags.NotBindableToGridColumn Or EPropDefFlags.InherentlyHiddenInCalcDropDown
            If IsFieldDefFlagsSet(FFieldDefFlags.HiddenInViews) Then eFlags = eFlags Or EPropDefFlags.UserHiddenFromview
            If IsFieldDefFlagsSet(FFieldDefFlags.HiddenInCalcs) Then eFlags = eFlags Or EPropDefFlags.UserHiddenFromCalcs
            ' A ref list gets MetaRef and, by the test below, never CompositeContainer, even when
            ' its storage type is EiidCompRef.
            If m_FieldDesc.p_bIsRefList Then eFlags = eFlags Or EPropDefFlags.MetaRef
            ' gDataTypeToStorageType maps the data type to its storage type; only EiidCompRef
            ' storage can make a composite container.
            If gDataTypeToStorageType(m_FieldDesc.m_edt) = EStorageType.EiidCompRef And Not m_FieldDesc.p_bIsRefList Then eFlags = eFlags Or EPropDefFlags.CompositeContainer
            ' CompRefSolo columns are kept out of the calculation drop-down, as Cache columns are
            ' above.
            If m_FieldDesc.m_edt = EDataType.CompRefSolo Then eFlags = eFlags Or EPropDefFlags.InherentlyHiddenInCalcDropDown
            Return eFlags
        End Get
    End Property

    Public Function MakeDataType() As CDataType Implements IPropDef.MakeDataType
        Return m_FieldDesc.PropDef_MakeDataType
    End Function
    Public Function p_bIsVallid() As Boolean Implements IPropDef.p_bIsVallid
        Return True
    End Function
    ''' <summary>
    ''' Only the data type and the meta that matters for it are compared; calculations are never
    ''' identical to a column.
    ''' </summary>
    Public Function IsFunctionallyIdenticalTo(ByVal fi As IFieldImg) As Boolean Implements IFieldImg.IsFunctionallyIdenticalTo
        ' Anything but a CFieldDefImg, Nothing included, is not identical, since TypeOf is False
        ' for Nothing.
        If Not TypeOf fi Is CFieldDefImg Then Return False
        Dim fdi As CFieldDefImg = fi
        Return m_FieldDesc.IsValidMatch(fdi.m_FieldDesc)
    End Function
End Class
End Namespace
