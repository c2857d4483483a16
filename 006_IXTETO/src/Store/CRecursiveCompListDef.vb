' Describes a recursive component list as a root element type plus an ordered path of field
' definitions. The last field determines the referenced type and whether the path ends in a
' reference list. Types are held only as uids and looked up in the database on every access, so a
' deleted type shows up as Nothing and p_IsVallid turns false. Constructors and Add build the
' path, and IsSameAs compares two paths. The path is also turned into ids and display strings, and
' is written by WriteToBw and read back, in the same field order, by the BinaryReader constructor.
Imports IXTETO.general

Namespace Store
''' <summary>
''' definition of a recursive component list in terms of the root ET and path of Fields
''' </summary>
Friend Class CRecursiveCompListDef
    Private m_dbs As Element.CDataBase
    Private m_etuidRootType As Int64

    ''' <summary>
    ''' Field definitions in path order; the Collection is 1-based, so index 1 is the field
    ''' belonging to the root type.
    ''' </summary>
    Private m_zfdPath As New Collection

    ''' <summary>
    ''' Refreshed by SetFdRef from the last field added; -1 marks a last field that references no
    ''' type.
    ''' </summary>
    Private m_etuidRefType As Int64 = 0
    Private m_etuidMetaRefType As Int64 = 0
    Private m_bRefList As Boolean = False


    Public ReadOnly Property p_bRefList() As Boolean
        Get
            Return m_bRefList
        End Get
    End Property

    Friend ReadOnly Property m_etAparantRefType() As Element.CElementType
        'get the type referenced by a field, but if it is a meta reference do return the meta type, not the content type of this type
        Get
            If Me.p_bRefList Then
                Return Me.m_etMetaRefType
            Else
                Return Me.m_etRefType
            End If
        End Get
    End Property
    Friend ReadOnly Property m_etMetaRefType() As Element.CElementType
        Get
            If m_etuidMetaRefType >= 0 Then
                Return Me.m_dbs.GetElememtType(Me.m_etuidMetaRefType)
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Takes the reference info from the given field, normally the last in the path. A Nothing
    ''' field leaves every value untouched, and the meta reference uid is only updated when the
    ''' field is a reference list.
    ''' </summary>
    Private Sub SetFdRef(ByVal fd As Element.CFieldDef)
        If Not fd Is Nothing Then
            Me.m_bRefList = False
            If Not fd.p_etRefType Is Nothing Then
                Me.m_etuidRefType = fd.p_etRefType.m_uid
                If fd.p_bIsRefList Then
                    Me.m_bRefList = True
                    Me.m_etuidMetaRefType = fd.p_uidMetaRef
                End If
            Else
                Me.m_etuidRefType = -1
            End If
        End If

    End Sub

    ''' <summary>
    ''' Starts a one-field path whose root type is that field's parent type.
    ''' </summary>
    Public Sub New(ByVal db As Element.CDataBase, ByVal fdOnly As Element.CFieldDef)
        Me.m_dbs = db
        Me.m_zfdPath.Add(fdOnly)
        Me.m_etuidRootType = fdOnly.p_etParent.m_uid


        SetFdRef(fdOnly)
    End Sub
    ''' <summary>
    ''' Copies another definition into a new collection holding the same field objects; fd ends on
    ''' the last one, which feeds SetFdRef.
    ''' </summary>
    Public Sub New(ByVal rcld As CRecursiveCompListDef)
        Me.m_dbs = rcld.m_dbs
        Me.m_etuidRootType = rcld.m_etuidRootType
        Dim fd As Element.CFieldDef
        For Each fd In rcld.m_zfdPath
            Me.m_zfdPath.Add(fd)
        Next
        gAssert(Not fd Is Nothing, "")
        SetFdRef(fd)
    End Sub

    Friend Sub Add(ByVal fd As Element.CFieldDef)
        'adds a bit
        Me.m_zfdPath.Add(fd)
        ' Appending always moves the reference info to the new last field.
        SetFdRef(fd)
    End Sub
    ''' <summary>
    ''' Indices are 1-based, so with three fields IsTargetBit(3) is true and IsTargetBit(2) is
    ''' false.
    ''' </summary>
    Friend Function IsTargetBit(ByVal indexBit As Integer) As Boolean
        'returns true if passed bit is the last bit 
        Return indexBit = Me.m_zfdPath.Count
    End Function


    '---------------------------------------------------- Properties of this object
    Public ReadOnly Property p_uidRefType() As Int64
        Get
            Return Me.m_etuidRefType
        End Get
    End Property

    ''' <summary>
    ''' returns a field def in the path from Root Type to ref type which gives Parent Type, Ref Type
    ''' </summary>
    ''' <param name="indexBit">1 would give the first field def.</param>
    Default Public ReadOnly Property p_fdPathBit(ByVal indexBit As Integer) As Element.CFieldDef
        Get
            Return CType(Me.m_zfdPath(indexBit), Element.CFieldDef)
        End Get
    End Property

    Public ReadOnly Property p_iNumPathBits() As Integer
        Get
            Return Me.m_zfdPath.Count
        End Get
    End Property

    ''' <summary>
    ''' For a single field the node id is just its field id, the same as p_sNodeId gives for a
    ''' one-field path.
    ''' </summary>
    Friend Shared Function MakeRealNodeIdFromFieldDef(ByVal fd As Element.CFieldDef) As String
        Return fd.m_fid.ToString
    End Function


    ''' <summary>
    ''' Joins the field ids with dots, so fields 12 then 7 give "12.7"; an empty path gives "".
    ''' </summary>
    Friend ReadOnly Property p_sNodeId() As String
        Get
            Dim fd As Element.CFieldDef
            Dim sNode As String = ""
            For Each fd In m_zfdPath
                If sNode <> "" Then
                    sNode &= "."
                End If
                sNode &= fd.m_fid.ToString
            Next
            Return sNode
        End Get
    End Property

    ''' <summary>
    ''' Equal when the database object, root uid and ref uid match and both paths list the same
    ''' field ids in the same order. The MoveNext inside the loop rejects a shorter other path, and
    ''' the one after it a longer one.
    ''' </summary>
    Friend Function IsSameAs(ByVal rcld As CRecursiveCompListDef) As Boolean
        If rcld.m_dbs IsNot Me.m_dbs Then Return False
        If rcld.m_etuidRootType <> Me.m_etuidRootType Then Return False
        If rcld.m_etuidRefType <> Me.m_etuidRefType Then Return False
        Dim fd As Element.CFieldDef
        Dim en As IEnumerator = rcld.m_zfdPath.GetEnumerator
        For Each fd In Me.m_zfdPath
            If Not en.MoveNext Then Return False
            If fd.m_fid <> CType(en.Current, Element.CFieldDef).m_fid Then Return False
        Next
        If en.MoveNext Then Return False
        Return True
    End Function

    Friend ReadOnly Property p_IsVallid() As Boolean
        Get
            'returns false if I become invalid.
            'I may become invalid when one of my connected types is deleted.
            If Me.m_dbs.GetElememtType(Me.m_etuidRootType) Is Nothing Then Return False
            ' A negative ref uid means the last field references nothing, so there is no type to
            ' look up.
            If Me.m_etuidRefType >= 0 Then
                If Me.m_dbs.GetElememtType(Me.m_etuidRefType) Is Nothing Then Return False
            End If
            'also return false if the fields in my path change
            Dim fd As Element.CFieldDef
            Dim et As Element.CElementType = Me.m_etRootType
            ' Walks from the root, checking that each field id still exists on the current type
            ' and then stepping to the type that field references.
            For Each fd In Me.m_zfdPath
                If fd Is Nothing Then Return False
                If et.p_FieldDef(fd.m_fid) Is Nothing Then Return False
                et = et.p_FieldDef(fd.m_fid).p_etRefType
            Next
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Joins field names with the separator, so fields named Parts and Sub give "Parts\Sub"; an
    ''' invalid definition gives Nothing.
    ''' </summary>
    Friend ReadOnly Property p_sDisplayPath(Optional ByVal sSeparator As String = "\", Optional ByVal sRecursvieSuffix As String = "_R") As String
        Get
            If p_IsVallid Then
                Dim etL As Element.CElementType
                Dim fdL As Element.CFieldDef
                Dim sPath As String = ""
                etL = Me.m_etRootType
                For Each fdL In Me.m_zfdPath
                    If sPath <> "" Then
                        sPath &= sSeparator
                    End If
                    sPath &= fdL.m_sName
                Next
                Return sPath
            Else
                Return Nothing
            End If
        End Get
    End Property


    Friend ReadOnly Property p_bIsReal() As Boolean
        Get
            Return Me.m_zfdPath.Count = 1
        End Get
    End Property

    Friend ReadOnly Property p_fdReal() As Element.CFieldDef
        'returns the field def for this item if it is real or !isghost, otherwise nothing
        Get
            If Me.p_bIsReal And Me.p_IsVallid Then Return CType(Me.m_zfdPath(1), Element.CFieldDef) Else Return Nothing
        End Get
    End Property

    '-------------------------------------------------- save/restore/persistance
    Public Sub WriteToBw(ByVal bw As IO.BinaryWriter)
        ' Layout: True, Int32 0, root uid and ref uid as Int64, field count as Int32, then each
        ' field id in order; an invalid definition writes only False.
        If p_IsVallid Then
            bw.Write(True)

            'version for future improvements
            bw.Write(0)

            'RootType id
            Dim uidRootType As Int64
            Dim uidRefType As Int64

            uidRootType = Me.m_etRootType.m_uid
            bw.Write(uidRootType)

            'ref type id
            uidRefType = Me.m_etuidRefType
            bw.Write(uidRefType)


            'num steps
            Dim iNumSteps As Integer = Me.m_zfdPath.Count
            bw.Write(iNumSteps)

            'bits
            Dim fd As Element.CFieldDef
            For Each fd In Me.m_zfdPath
                bw.Write(fd.m_fid)
            Next

        Else
            bw.Write(False)
        End If
    End Sub

    ''' <summary>
    ''' Reads the WriteToBw layout; a False flag leaves only the database set and the path empty.
    ''' </summary>
    Public Sub New(ByVal db As Element.CDataBase, ByVal br As IO.BinaryReader)
        Me.m_dbs = db
        Dim IsOK As Boolean = br.ReadBoolean
        If IsOK Then

            Dim iVersion As Integer = br.ReadInt32

            Dim uidRT As Int64 'root type
            uidRT = br.ReadInt64
            Me.m_etuidRootType = uidRT
            Dim uidRef As Int64
            ' The stored ref uid is read to advance the stream; the ref info is recomputed from
            ' the last entry by SetFdRef.
            uidRef = br.ReadInt64

            Dim iNumBits As Integer
            iNumBits = br.ReadInt32
            Dim i As Integer
            Dim iFieldId As Integer
            Dim fd As Element.CFieldDef
            Dim et As Element.CElementType
            Me.m_zfdPath = New Collection
            et = Me.m_etRootType 'might be nothing because the bits are invallid.  
            ' Each id is looked up on the current type. An id not found adds Nothing and leaves
            ' the current type unchanged, and once the current type is Nothing every later entry
            ' is Nothing too.
            For i = 1 To iNumBits
                iFieldId = br.ReadInt32
                fd = Nothing
                If Not et Is Nothing Then fd = et.p_FieldDef(iFieldId)
                Me.m_zfdPath.Add(fd)
                If Not fd Is Nothing Then et = fd.p_etRefType
            Next i
            ' fd is the last entry read, or Nothing when there were none, in which case the ref
            ' info keeps its defaults.
            SetFdRef(fd)
        End If

    End Sub

    ''' <summary>
    ''' The root type comes from the first field's parent and the ref info from the last field, and
    ''' then the entries are copied into a new collection.
    ''' </summary>
    Public Sub New(ByVal db As Element.CDataBase, ByVal zfdPath As Collection, Optional ByVal iRecursionStart As Integer = -1)
        Me.m_dbs = db
        gAssert(zfdPath.Count > 0, "")
        Dim fd As Element.CFieldDef = CType(zfdPath(1), IXTETO.Element.CFieldDef)
        gAssert(Not fd Is Nothing, "")
        Me.m_etRootType = fd.p_etParent
        gAssert(Not Me.m_etRootType Is Nothing, "")

        fd = CType(zfdPath(zfdPath.Count), IXTETO.Element.CFieldDef)
        gAssert(Not fd Is Nothing, "")

        SetFdRef(fd)
        Me.m_zfdPath = New Collection
        For Each fd In zfdPath
            Me.m_zfdPath.Add(fd)
        Next

    End Sub

    '---------------------------------------------------- other
    Friend Property m_etRootType() As Element.CElementType
        'set returns to the start of the primary path
        Get
            ' Looked up on each access, so this becomes Nothing once the root type leaves the
            ' database; the setter keeps only the uid.
            Return Me.m_dbs.GetElememtType(Me.m_etuidRootType)
        End Get
        Set(ByVal ET As Element.CElementType)
            Me.m_etuidRootType = ET.m_uid
        End Set
    End Property

    Friend ReadOnly Property m_etRefType() As Element.CElementType
        Get
            If Me.m_etuidRefType >= 0 Then
                Return Me.m_dbs.GetElememtType(Me.m_etuidRefType)
            Else
                Return Nothing
            End If

        End Get
    End Property

    Public ReadOnly Property p_fieldRoot() As Element.CFieldDef
        Get
            Return CType(Me.m_zfdPath(1), Element.CFieldDef)
        End Get
    End Property

    Public ReadOnly Property m_sRefType() As String
        Get
            Return Me.m_etRefType.m_sName
        End Get
    End Property
End Class
End Namespace
