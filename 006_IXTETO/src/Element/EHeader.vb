' Keeps the stored link and version state of a database element and moves it between memory and
' disk records. A header is filled from stored header data or from an element image, or copied
' from a scratch header. Before it is written, each reference is made global, and then a record is
' written: an occupied marker, a unique id and the header data. Att_ methods report a lost disk
' connection by returning False, and Ex_ methods turn that False into a CException_DbDisconnected.
' Smaller classes hold free records, value/string pairs, raw buffers and the original ids of
' element and field images.
Option Strict Off
Option Explicit On

Imports IXTETO.general
Imports IXTETO.general.modGeneral
Namespace Element
''' <summary>
''' Nothing in this class sets a dirty flag to True; the code here only reads the flags or clears
''' them.
''' </summary>
Friend Class CElementHeader
    Inherits IXTETO.Watching.CWatchable


    ''' <summary>
    ''' Used here only to call DisconnectFromDiskError when a header write fails with an
    ''' IOException.
    ''' </summary>
    Friend m_dbs As CDataBase
    ''' <summary>
    ''' The side versions are copied by ApplyScratchHeader and LoadFromHeaderData, and advanced
    ''' through ModularlyIncShort in LoadVersionsFromElementImg.
    ''' </summary>
    Public m_iSideVersion_Left As Short
    Public m_iSideVersion_Right As Short
    Public m_iFieldsVersion As Integer
    'ref container
    Public m_fidContainerProp As Integer
    ''' <summary>
    ''' Together with m_fidContainerProp, this selects the field of the container element that
    ''' p_fContainer returns.
    ''' </summary>
    Friend m_eiidContainer As New CEIID(Nothing)

    ''' <summary>
    ''' All five links, like the container, start as CEIID(Nothing) and are replaced as whole
    ''' objects by LoadFromHeaderData or ApplyScratchHeader.
    ''' </summary>
    Friend m_eiidBack As New CEIID(Nothing)
    Friend m_eiidOrderDown As New CEIID(Nothing)
    Friend m_eiidLeft As New CEIID(Nothing)
    Friend m_eiidRight As New CEIID(Nothing)
    Friend m_eiidOrderUp As New CEIID(Nothing)

    ''' <summary>
    ''' p_bIsRecordDirty combines these three flags, and SetHeaderAsClean clears all of them.
    ''' </summary>
    Protected m_bHeaderDirty As Boolean
    Protected m_bSidesDirty As ESide
    Protected m_bFieldsDirty As Boolean = False


    Friend p_iNumInListSegment As Integer = 1
    Protected m_iLocalUpdateVersion As Integer = 1

    ''' <summary>
    ''' The counter starts at 1 and only grows here; it is never written to the header record.
    ''' </summary>
    Friend Sub IncrementLocalUpdateVersion()
        m_iLocalUpdateVersion = m_iLocalUpdateVersion + 1
    End Sub

    ''' <summary>
    ''' The image's versions are advanced instead of copied. For example, left side 5 and fields 10
    ''' in the image become 6 (through ModularlyIncShort) and 11 here.
    ''' </summary>
    Friend Sub LoadVersionsFromElementImg(ByVal eiSource As CElementImg)
        m_iSideVersion_Left = ModularlyIncShort(eiSource.m_iSidesVersion_left)
        m_iSideVersion_Right = ModularlyIncShort(eiSource.m_iSidesVersion_right)

        m_iFieldsVersion = eiSource.m_iFieldsVersion + 1

    End Sub

    Friend ReadOnly Property p_iLocalUpdateVersion() As Integer
        Get
            Return m_iLocalUpdateVersion
        End Get
    End Property


    Friend ReadOnly Property p_bIsRecordDirty() As Boolean
        Get
            ' Any one flag makes the record dirty. A side counts only when it differs from
            ' ESide.None.
            p_bIsRecordDirty = m_bHeaderDirty Or (m_bSidesDirty <> ESide.None) Or m_bFieldsDirty
        End Get
    End Property

    ''' <summary>
    ''' This clears only the header flag; the sides and fields flags are kept.
    ''' </summary>
    Friend Sub Event_HeaderReloaded()
        'is reset to false when loading from disk.
        m_bHeaderDirty = False
    End Sub

    ''' <summary>
    ''' This is the throwing form of Att_CommitSidesToDisk.
    ''' </summary>
    Friend Sub Ex_CommitSidesToDisk(ByVal zeRecordsWritten As Collection, ByVal zdeDirty As Collection)
        If Not Att_CommitSidesToDisk(zeRecordsWritten, zdeDirty) Then _
             Throw (New CException_DbDisconnected())
    End Sub

    ''' <summary>
    ''' The left side is committed before the right side, and each only if occupied and dirty. A
    ''' CException_DbDisconnected during the left commit jumps to the Catch, so the right side is
    ''' not tried. Any other exception is passed on to the caller.
    ''' </summary>
    Friend Function Att_CommitSidesToDisk(ByVal zeRecordsWritten As Collection, ByVal zdeDirty As Collection) As Boolean
        Att_CommitSidesToDisk = True
        Try
            If m_eiidLeft.p_bIsOccupied Then
                If m_eiidLeft.p_e.p_bIsRecordDirty Then
                    m_eiidLeft.p_e.Ex_CommitToDisk(zeRecordsWritten, zdeDirty)
                End If
            End If
            If m_eiidRight.p_bIsOccupied And Att_CommitSidesToDisk Then
                If m_eiidRight.p_e.p_bIsRecordDirty Then
                    m_eiidRight.p_e.Ex_CommitToDisk(zeRecordsWritten, zdeDirty)
                End If
            End If
            Exit Function
        Catch e As CException_DbDisconnected
            Att_CommitSidesToDisk = False
        End Try
    End Function

    ''' <summary>
    ''' This clears all three flags in one call, so p_bIsRecordDirty becomes False.
    ''' </summary>
    Friend Sub SetHeaderAsClean()
        m_bHeaderDirty = False
        m_bSidesDirty = ESide.None
        m_bFieldsDirty = False
    End Sub


    Friend ReadOnly Property p_bSidesDirty() As ESide
        Get
            Return m_bSidesDirty
        End Get
    End Property
    Friend ReadOnly Property p_bHeaderDirty() As Boolean
        Get
            Return m_bHeaderDirty
        End Get
    End Property

    Friend ReadOnly Property p_bFieldsDirty() As Boolean
        Get
            Return m_bFieldsDirty
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing when there is no container reference or it is not occupied.
    ''' </summary>
    Public ReadOnly Property p_fContainer() As CField
     Get
        If Not m_eiidContainer Is Nothing Then
            If m_eiidContainer.p_bIsOccupied Then
                Return m_eiidContainer.p_e.p_field(m_fidContainerProp)
            End If
        End If
        Return Nothing
     End Get
    End Property

    ''' <summary>
    ''' Unlike p_fContainer, there is no occupancy check; the result is whatever p_e gives.
    ''' </summary>
    Friend ReadOnly Property p_eParent() As CElement
     Get
      Return m_eiidContainer.p_e
     End Get
    End Property

    ''' <summary>
    ''' The ids are compared by object identity, not by value. A current left or right id that is
    ''' not empty and is not the same object as the scratch one is added to zeCompromized before it
    ''' is replaced. After the copy, both headers share the same CEIID objects. Dirty flags are not
    ''' changed.
    ''' </summary>
    Public Sub ApplyScratchHeader(ByVal esh As CElementHeader, ByVal zeCompromized As Collection)
        If Not zeCompromized Is Nothing Then
            'sides

            If Not m_eiidLeft Is esh.m_eiidLeft And Not m_eiidLeft Is Nothing AndAlso Not m_eiidLeft.p_bEmpty Then _
                 zeCompromized.Add(m_eiidLeft)

            If Not m_eiidRight Is esh.m_eiidRight And Not m_eiidRight Is Nothing AndAlso Not m_eiidRight.p_bEmpty Then _
             zeCompromized.Add(m_eiidRight)
        End If

        m_iSideVersion_Left = esh.m_iSideVersion_Left
        m_iSideVersion_Right = esh.m_iSideVersion_Right
        m_iFieldsVersion = esh.m_iFieldsVersion
        'parent
        m_eiidContainer = esh.m_eiidContainer
        m_fidContainerProp = esh.m_fidContainerProp
        'SimpleContainer list..
        m_eiidBack = esh.m_eiidBack
        'sides
        m_eiidRight = esh.m_eiidRight
        m_eiidLeft = esh.m_eiidLeft

        m_eiidOrderUp = esh.m_eiidOrderUp
        m_eiidOrderDown = esh.m_eiidOrderDown
    End Sub

    ''' <summary>
    ''' Turns a CException_DbDisconnected from the write into False; other exceptions are passed on.
    ''' </summary>
    Protected Function WriteHeaderToFile_WithoutGlobalization_Att(ByVal File As CChangor, ByVal zdeDirty As Collection, ByVal iUniqueId As Integer) As Boolean
        Try
            WriteHeaderToFile_WithoutGlobalization_exx(File, zdeDirty, iUniqueId)
            WriteHeaderToFile_WithoutGlobalization_Att = True
        Catch e As CException_DbDisconnected
            WriteHeaderToFile_WithoutGlobalization_Att = False
        End Try

    End Function


    ''' <summary>
    ''' The six references are made global in turn, each logged. Then the Header part of record iRec
    ''' of type et is opened and written, so the header data built during the write sees the global
    ''' references.
    ''' </summary>
    Protected Sub WriteHeaderToFile_WithGlobalization_exx(ByVal iws As IWritableSession, _
                  ByVal et As CElementType, ByVal iRec As Integer, ByVal zdeDirty As Collection, ByVal iUniqueId As Integer)

        'before we write to disk, we should update all instance references.
        m_eiidContainer.ex_EnsureGlobal(zdeDirty)
        modGenerlPublic.g_Log.Log("Write", ell.Info, "fidContainer " & m_fidContainerProp.ToString)
        m_eiidBack.ex_EnsureGlobal(zdeDirty)
        modGenerlPublic.g_Log.Log("Write", ell.Info, "Back " & m_eiidBack.p_sDescription)
        m_eiidLeft.ex_EnsureGlobal(zdeDirty)
        modGenerlPublic.g_Log.Log("Write", ell.Info, "Left " & m_eiidLeft.p_sDescription)
        m_eiidRight.ex_EnsureGlobal(zdeDirty)
        modGenerlPublic.g_Log.Log("Write", ell.Info, "Right " & m_eiidRight.p_sDescription)
        m_eiidOrderUp.ex_EnsureGlobal(zdeDirty)
        modGenerlPublic.g_Log.Log("Write", ell.Info, "Up " & m_eiidOrderUp.p_sDescription)
        m_eiidOrderDown.ex_EnsureGlobal(zdeDirty)
        modGenerlPublic.g_Log.Log("Write", ell.Info, "Down " & m_eiidOrderDown.p_sDescription)

        Dim File As CChangor = iws.GetElementRecChangor_ex(et, iRec, ERecBits.Header)
        WriteHeaderToFile_WithoutGlobalization_exx(File, zdeDirty, iUniqueId)

    End Sub

    ''' <summary>
    ''' Record layout: the occupied marker as a Short, then the unique id, then the header data.
    ''' GetLoadedRecInfoFromCurrentPosition__io reads the first two back in this same order.
    ''' </summary>
    Public Shared Sub WriteLoadedRecHeader_io(ByVal file As CChangor, ByVal hd As CHeaderData, ByVal iUniqueid As Integer)
        file.Write_io(k_i16RecordTypeCheck_Occupied)
        file.Write_io(iUniqueid)
        hd.WriteToFile_io(file)
    End Sub
    ''' <summary>
    ''' Created on first write and then reused for each later write of this header.
    ''' </summary>
    Dim bg As CHeaderData
    ''' <summary>
    ''' A negative unique id stands for a local id, which the assertion refuses. An IOException
    ''' disconnects the database and is raised again as CException_DbDisconnected.
    ''' </summary>
    Friend Sub WriteHeaderToFile_WithoutGlobalization_exx(ByVal File As CChangor, _
                                        ByVal zdeDirty As Collection, ByVal iUniqueId As Integer)
        If bg Is Nothing Then bg = New CHeaderData
        gAssert(iUniqueId >= 0, "Can not write a local eiid to disk.")
        bg.LaodFromElementHeader(Me)
        'save the record.
        Try
            WriteLoadedRecHeader_io(File, bg, iUniqueId)
        Catch e As System.IO.IOException
            m_dbs.DisconnectFromDiskError()
            Throw New CException_DbDisconnected
        End Try

    End Sub


    ''' <summary>
    ''' Reads one Short marker: the free marker gives Empty, the occupied marker gives Loaded, and
    ''' any other value is treated as disk corruption.
    ''' </summary>
    Public Shared Sub GetRecTypeInfoFromCurrentPosition_io(ByVal file As CAccessor, ByRef RecType As ERecType)
        Dim id As Short
        file.Read_io(id)
        Select Case id
            Case k_i16RecordTypeCheck_Free
                RecType = ERecType.Empty
            Case k_i16RecordTypeCheck_Occupied
                RecType = ERecType.Loaded
            Case Else
                Throw New System.IO.IOException("corruption on disk")
        End Select
    End Sub

    ''' <summary>
    ''' Reads two integers, younger first, in the same order CFreeRec passes them to
    ''' io_WriteDeletedElementRecordd.
    ''' </summary>
    Friend Shared Sub GetRecInfoBodyFromCurrentPosition__io(ByVal file As CAccessor, ByRef irecYounger As Integer, ByRef irecOlder As Integer)
        file.Read_io(irecYounger)
        file.Read_io(irecOlder)
    End Sub

    ''' <summary>
    ''' For an Empty record nothing more is read, and iUniqueId keeps the value the caller passed
    ''' in.
    ''' </summary>
    Public Shared Sub GetLoadedRecInfoFromCurrentPosition__io(ByVal file As CAccessor, ByRef RecType As ERecType, ByRef iUniqueId As Integer)
        GetRecTypeInfoFromCurrentPosition_io(file, RecType)
        Select Case RecType
            Case ERecType.Empty
                'that's all there is..
            Case ERecType.Loaded
                file.Read_io(iUniqueId)
            Case Else : Throw New System.Exception("corruption on disk")
        End Select
    End Sub

    ''' <summary>
    ''' Versions are copied as stored, with no increment, unlike LoadVersionsFromElementImg. Each
    ''' stored ref is turned into a CEIID through db.GetEiidFromRef. Dirty flags are not changed.
    ''' </summary>
    Friend Sub LoadFromHeaderData(ByVal db As CDataBase, ByVal HeaderData As CHeaderData)
        m_iSideVersion_Left = HeaderData.m_iSidesVersion_left
        m_iSideVersion_Right = HeaderData.m_iSidesVersion_right

        m_iFieldsVersion = HeaderData.m_iFieldsVersion
        'parent 
        m_eiidContainer = db.GetEiidFromRef(HeaderData.m_refContainer)
        m_fidContainerProp = HeaderData.m_fidContainerProp
        'SimpleContainer list
        m_eiidBack = db.GetEiidFromRef(HeaderData.m_refBack)

        'SimpleContainer Tree..()
        m_eiidLeft = db.GetEiidFromRef(HeaderData.m_refLeft)
        m_eiidRight = db.GetEiidFromRef(HeaderData.m_refRight)

        'SimpleContainer tree index
        m_eiidOrderUp = db.GetEiidFromRef(HeaderData.m_refOrderUp)
        m_eiidOrderDown = db.GetEiidFromRef(HeaderData.m_refOrderDown)

    End Sub

End Class

Friend Class CEiidList
    Friend m_zEiids As Collection = New Collection()
    ''' <summary>
    ''' Keyed by p_sCalcAddress, so a second id with the same address is ignored and the first one
    ''' added is kept.
    ''' </summary>
    Friend Sub EnsureEiidOnList(ByVal eiid As CEIID)
        Dim sCalcAddress As String = eiid.p_sCalcAddress
        If Not m_zEiids.Contains(sCalcAddress) Then m_zEiids.Add(eiid, sCalcAddress)
    End Sub
End Class

'currently, this may only be only used on the main session.
Friend Class CFreeRec
    Friend m_et As CElementType
    Friend m_irec As Integer
    Friend m_irecYounger As Integer
    Friend m_irecOlder As Integer
    ''' <summary>
    ''' The key is built by the element type from this record number.
    ''' </summary>
    Friend Function MakeTypeRecordKey() As String
        Return m_et.MakeTypeRecordKey(m_irec)
    End Function

    Public Sub New(ByVal et As CElementType, ByVal iRec As Integer, _
                    ByVal irecYounger As Integer, ByVal irecOlder As Integer)
        m_et = et
        m_irec = iRec
        m_irecYounger = irecYounger
        m_irecOlder = irecOlder
    End Sub
    'the caller is responsible to tell our owner what to do with it.
    Public Function Att_WriteRecordToFile(ByVal db As CDataBase) As Boolean
        Att_WriteRecordToFile = True
        Dim wsi As IWritableSession = db.p_WriteableSessionIterface
        If Not wsi Is Nothing Then
            Dim file As CChangor
            Try
                file = wsi.GetElementRecChangor_ex(m_et, m_irec, ERecBits.Header)
                CElementType.io_WriteDeletedElementRecordd(file, m_irecYounger, m_irecOlder)
            Catch e As System.IO.IOException
                db.DisconnectFromDiskError()
                Att_WriteRecordToFile = False
            End Try
        Else
            Att_WriteRecordToFile = False
        End If
    End Function
End Class
''' <summary>
''' Binary layout: the value through BwPutValue, then the string through BinaryWriter.Write. The
''' reading constructor reads them back in the same order.
''' </summary>
<Serializable()> _
Friend Class CValueString
    Public m_value As Object
    Public m_sVal As String
    Public Sub New(ByVal db As CDataBase, ByVal br As System.IO.BinaryReader)

        m_value = CDataBase.BrGetValue(db, br)
        'read string ..


        m_sVal = br.ReadString


    End Sub
    Public Sub New(ByVal value As Object, ByVal sVal As String)

        m_value = value
        m_sVal = sVal
    End Sub
    Friend Sub WritetoBw(ByVal db As CDataBase, ByVal bw As System.IO.BinaryWriter)

        CDataBase.BwPutValue(bw, m_value)

        bw.Write(m_sVal)

    End Sub
End Class

''' <summary>
''' Keeps the given array reference as it is.
''' </summary>
<Serializable()> _
Friend Class CBufer_ElementImgList
    Public m_buffer As Byte()
    Public Sub New(ByVal buffer As Byte())
        m_buffer = buffer
    End Sub
End Class

Friend Class CRefImg
    Friend m_fRef As CField
    Friend m_uidOriginal As Long = 0
    Friend m_iRecOrignal As Integer = 0
    Friend m_iUinqueId As Integer = 0

    ''' <summary>
    ''' The original type uid, record and unique id come from the field image's Agr_ values.
    ''' </summary>
    Public Sub New(ByVal fi As CFieldImg, ByVal fRef As CField)
        m_fRef = fRef
        m_uidOriginal = fi.m_Agr_uidType
        m_iRecOrignal = fi.m_Agr_iRec
        m_iUinqueId = fi.m_Agr_iUniqueID

    End Sub
End Class

Friend Class CCreatedImg

    Friend m_uidOriginal As Long = 0
    Friend m_iRecOrignal As Integer = 0
    Friend m_iUinqueId As Integer = 0
    Friend m_eiid As CEIID = Nothing
    ''the same as eiid db addresss...
    Friend ReadOnly Property MakeInstanceRefId() As Long
        Get
            Return CEIID.MakeInstanceRefId(m_iRecOrignal, m_iUinqueId)
        End Get
    End Property
    Public Sub New(ByVal ei As CElementImg, ByVal eiid As CEIID)
        m_uidOriginal = ei.m_uidElementType
        m_iRecOrignal = ei.m_iRec
        m_iUinqueId = ei.m_iUniqueId
        m_eiid = eiid

    End Sub
End Class

End Namespace
