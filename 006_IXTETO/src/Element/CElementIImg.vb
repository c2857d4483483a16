' Captures elements as in-memory images that can be copied, printed, checked against the data
' dictionary and round-tripped through a binary stream. CEiidImg holds an element identity (type
' uid, record, unique ID, local instance key) and turns it back into a live CEIID through the
' database's element type. CElementImg holds an element's identity, version counters and a
' Collection of CFieldImg keyed by the field id as a string. Composite-reference field images
' carry child CElementImg objects, which Print and CanAllElementsBeRecovered_AR_Att walk
' recursively. Binary persistence needs the reading constructor to consume values in exactly the
' order WriteToBinaryWriter produces them.
Option Strict Off
Option Explicit On

Imports IXTETO.general

Namespace Element
    '29MAY2006

    <Serializable()> Friend Class CEiidImg
        Friend m_iRec As Integer
        Friend m_iUniqueID As Integer
        Friend m_bEmpty As Boolean = True
        Friend m_bDeleted As Boolean = False
        ''' <summary>
        ''' Stays 0 when the image is built from a CEIID whose p_et is Nothing.
        ''' </summary>
        Friend m_uidElementType As Int64
        Friend m_sLocalInstKey As String

        ''' <summary>
        ''' Writes the type uid and the empty flag first. The deleted flag, record, unique ID and
        ''' key follow only for a non-empty image, so a reader must test the flag before reading the
        ''' rest.
        ''' </summary>
        Friend Sub WriteToBinaryWriter(ByVal db As CDataBase, ByVal bw As System.IO.BinaryWriter)
            bw.Write(m_uidElementType)
            bw.Write(m_bEmpty)
            If Not m_bEmpty Then
                bw.Write(m_bDeleted)
                bw.Write(m_iRec)
                bw.Write(m_iUniqueID)
                bw.Write(m_sLocalInstKey)
            End If
        End Sub


        ''' <summary>
        ''' Resolves the element type from the data dictionary and asks it for the EIID at this
        ''' record and unique ID, passing EIfNone.Create; returns Nothing when the dictionary has no
        ''' type for the stored uid.
        ''' </summary>
        Friend Function GetHost(ByVal db As CDataBase) As CEIID
            Dim et As CElementType = db.m_DataDictionary.GetElementType(m_uidElementType)
            If et IsNot Nothing Then
                Return et.GetEIID(m_iRec, m_iUniqueID, CElementType.EIfNone.Create)
            End If
            Return Nothing
        End Function

        ''' <summary>
        ''' Field-by-field copy of another image.
        ''' </summary>
        Friend Sub New(ByVal eiidi As CEiidImg)
            m_bEmpty = eiidi.m_bEmpty
            m_bDeleted = eiidi.m_bDeleted
            m_uidElementType = eiidi.m_uidElementType
            m_iRec = eiidi.m_iRec
            m_iUniqueID = eiidi.m_iUniqueID
            m_sLocalInstKey = eiidi.m_sLocalInstKey
        End Sub

        ''' <summary>
        ''' Captures a live identity; m_bDeleted takes the EIID's pre-deleted state.
        ''' </summary>
        Friend Sub New(ByVal eiid As CEIID)
            m_bEmpty = eiid.p_bEmpty
            If Not eiid.p_et Is Nothing Then
                m_uidElementType = eiid.p_et.m_uid
            End If
            m_iRec = eiid.p_iRec
            m_iUniqueID = eiid.p_iUniqueID
            m_bDeleted = eiid.p_bIsPreDeleted
            m_sLocalInstKey = eiid.p_sLocalInstKey
        End Sub

        ''' <summary>
        ''' Delegates to the CEIID constructor using the element's p_Eiid.
        ''' </summary>
        Friend Sub New(ByVal e As CElement)
            Me.New(e.p_Eiid)
        End Sub

    End Class

    Friend Class CElementImg
        ''' <summary>
        ''' Integer.MinValue marks an image with no record; together with a zero unique ID it makes
        ''' p_bHasEiid false.
        ''' </summary>
        Const k_iRec_NoEiid = Integer.MinValue
        Const k_iUniqueID_NoEiid = 0

        Friend m_ImgStength As EImgStength
        Friend m_uidElementType As Int64
        Friend m_iRec As Integer = k_iRec_NoEiid
        Friend m_iUniqueId As Integer = 0

        Friend m_iFieldsVersion As Integer = 0
        Friend m_iSidesVersion_left As Int16 = 0
        Friend m_iSidesVersion_right As Int16 = 0
        ''' <summary>
        ''' Field images keyed by the field id's string form. p_fimg, ValidateElementTypes and every
        ''' constructor use that same key, and adding a second image under an existing key throws
        ''' ArgumentException.
        ''' </summary>
        Friend m_zFieldImgs As New Collection
        Friend m_gidGlobalIdentifier As EImgDepth = EImgDepth.Deep   'This is a per-obnject property, not per-field.
        Friend m_bImgDeleted As Boolean = False

        Friend Sub AssertImageStrength(ByVal ImgStength As EImgStength)
        End Sub


        Public ReadOnly Property p_sKey() As String
            Get
                ' Falls back to an empty string when no image exists for k_fidKey.
                p_sKey = ""
                Dim fimg As CFieldImg = Me.[p_fimg](k_fidKey)
                If Not fimg Is Nothing Then
                    p_sKey = fimg.m_s
                End If
            End Get
        End Property

        ''' <summary>
        ''' Logs the type name (or a placeholder), then the record, unique ID and version counters.
        ''' When the type resolves, it descends into composite-reference fields that have children,
        ''' logging the field name one indent in and printing each child one level deeper than that.
        ''' </summary>
        Friend Sub Print(ByVal db As CDataBase)
            Dim et As CElementType = GetElementType(db)
            If Not et Is Nothing Then
                g_Log.Log(et.p_sName)
            Else
                g_Log.Log("Type Does Not Exist")
            End If
            g_Log.Log(" iRec=" & m_iRec.ToString _
                & " id=" & Me.m_iUniqueId.ToString _
                & " sv =" & m_iSidesVersion_left.ToString _
                & "," & Me.m_iSidesVersion_right.ToString _
                & " fv= " & Me.m_iFieldsVersion.ToString)
            If Not et Is Nothing Then
                Dim fd As CFieldDef

                For Each f As CFieldImg In m_zFieldImgs
                    If f.p_st = EStorageType.EiidCompRef Then
                        Dim iCount As Integer = 0
                        ' m_zChildren may be Nothing; it counts as zero children and the field is
                        ' skipped.
                        If Not f.m_zChildren Is Nothing Then iCount = f.m_zChildren.Count
                        If iCount > 0 Then
                            g_Log.IncIndent()
                            fd = et.p_FieldDef(f.m_fid)
                            If fd Is Nothing Then
                                g_Log.Log("Field Not Defined")
                            Else
                                g_Log.Log(fd.p_sName)
                                g_Log.IncIndent()
                                Dim eic As CElementImg
                                For Each eic In f.m_zChildren
                                    eic.Print(db)
                                Next
                                g_Log.DecIndent()
                            End If
                            g_Log.DecIndent()
                        End If
                    End If
                Next

            End If
        End Sub

        ''' <summary>
        ''' Returns OK only when this image's type exists, GetRecordType_AR finds its record, that
        ''' record is not Loaded, and the same holds recursively for every child of every
        ''' composite-reference field. The first non-OK result from any child ends the walk and is
        ''' returned. Example: a root whose record is not Loaded, with a second child reporting
        ''' GeneralFailure, returns GeneralFailure without visiting later children.
        ''' </summary>
        Friend Function CanAllElementsBeRecovered_AR_Att(ByVal db As CDataBase) As EOpenResult

            'The object (and all its children) can be recovered if:
            '   An Event object exists on the given slot having records with
            '   [1] the same Record Type. (Archive or  incomplete, not big)
            '   [2] and the same UniqueID.
            'A Post object can be Updated or Deleted only if both records (StatusChanges and Posts)
            'exist, are in the same storage type (Arc/Incomplete), and have the same UniqueID on 
            'the same slots.
            Dim db_eff As EOpenResult = EOpenResult.OK

            'Must have a valid Element Type.
            'Must have A record that is either Archive or Incomplete.
            'The Record must have the Right UniqueID.

            Dim et As CElementType
            Dim rt As ERecType

            et = db.GetElememtType(m_uidElementType)
            If et Is Nothing Then
                Return EOpenResult.GeneralFailure
            End If
            db_eff = et.GetRecordType_AR(m_iRec, rt)
            If db_eff = EOpenResult.OK Then
                ' A Loaded record fails even though the lookup itself succeeded.
                If rt = ERecType.Loaded Then
                    db_eff = EOpenResult.GeneralFailure
                Else
                    For Each fi As CFieldImg In m_zFieldImgs
                        If fi.p_st = EStorageType.EiidCompRef Then
                            For Each ei As CElementImg In fi.m_zChildren
                                db_eff = ei.CanAllElementsBeRecovered_AR_Att(db)
                                If db_eff <> EOpenResult.OK Then GoTo done
                            Next
                            If db_eff <> EOpenResult.OK Then GoTo done
                        End If
                    Next
                End If
            End If
done:
            Return db_eff

        End Function


        ''' <summary>
        ''' Returns False only when this image's own type is unknown. Field images whose own
        ''' validation fails are dropped instead, and the result is still True.
        ''' </summary>
        Friend Function ValidateElementTypes(ByVal db As CDataBase) As Boolean

            If db.m_DataDictionary.GetElementType(m_uidElementType) Is Nothing Then Return False

            Dim fi As CFieldImg
            ' Snapshots the field images so the Remove calls below do not alter the collection
            ' being enumerated.
            Dim zToRemove As New List(Of CFieldImg)

            For Each fi In m_zFieldImgs
                zToRemove.Add(fi)
            Next

            For Each fi In zToRemove
                If Not fi.ValidateElementTypes(db) Then
                    ' Removes by the same fid string key used when the image was added.
                    m_zFieldImgs.Remove(fi.m_fid.ToString)
                End If
            Next

            Return True

        End Function

        ''' <summary>
        ''' Sets the strength on this image and pushes the same value to each field image.
        ''' </summary>
        Friend Sub SetLocatlity(ByVal DBLocality As EImgStength)
            Me.m_ImgStength = DBLocality
            Dim fi As CFieldImg
            For Each fi In m_zFieldImgs
                fi.SetLocatlity(DBLocality)
            Next
        End Sub


        ''' <summary>
        ''' Layout: Int32 mark 43214322, strength, Int64 type uid, Int32 record, Int32 unique ID,
        ''' Int32 fields version, two Int16 side versions, Int32 field count, then each field image.
        ''' m_gidGlobalIdentifier and m_bImgDeleted are not in the stream, so an image read back
        ''' keeps their defaults (Deep, False).
        ''' </summary>
        Friend Sub WriteToBinaryWriter(ByVal bw As IO.BinaryWriter)

            Dim fi As CFieldImg
            Dim iMark As Integer = 43214322

            bw.Write(iMark)
            bw.Write(m_ImgStength)

            bw.Write(m_uidElementType)
            bw.Write(m_iRec)
            bw.Write(Me.m_iUniqueId)
            bw.Write(m_iFieldsVersion)
            bw.Write(m_iSidesVersion_left)
            bw.Write(Me.m_iSidesVersion_right)
            Dim iCount As Integer = m_zFieldImgs.Count
            bw.Write(iCount)
            For Each fi In m_zFieldImgs
                fi.WriteToBinayrWriter(bw)
            Next

        End Sub

        ''' <summary>
        ''' Reads the layout written by WriteToBinaryWriter. Marks 43214321 and 43214322 are both
        ''' accepted and parsed identically; any other leading Int32 throws IOException. ForceToWeek
        ''' overrides the stored strength: ToWeek gives Week, ToRemote gives Remote, and any other
        ''' value keeps what was read. The same ForceToWeek goes to every CFieldImg read.
        ''' </summary>
        Friend Sub New(ByVal ForceToWeek As EForce, ByVal br As IO.BinaryReader)
            Dim iSectionType As Integer
            Dim fi As CFieldImg

            iSectionType = br.ReadInt32()
            Select Case iSectionType

                Case 43214321
                    Dim DBLocality As EImgStength = br.ReadInt32()
                    Select Case ForceToWeek
                        Case EForce.ToWeek
                            DBLocality = EImgStength.Week
                        Case EForce.ToRemote
                            DBLocality = EImgStength.Remote
                    End Select
                    m_ImgStength = DBLocality
                    Me.m_uidElementType = br.ReadInt64()
                    Me.m_iRec = br.ReadInt32()
                    Me.m_iUniqueId = br.ReadInt32()
                    Me.m_iFieldsVersion = br.ReadInt32()
                    Me.m_iSidesVersion_left = br.ReadInt16()
                    Me.m_iSidesVersion_right = br.ReadInt16()

                    Dim iCount As Integer = br.ReadInt32()
                    ' A count of zero or less skips the loop and leaves no field images.
                    For i As Integer = 1 To iCount
                        fi = New CFieldImg(ForceToWeek, br)
                        m_zFieldImgs.Add(fi, fi.m_fid.ToString)
                    Next

                Case 43214322
                    Dim DBLocality As EImgStength = br.ReadInt32()
                    Select Case ForceToWeek
                        Case EForce.ToWeek
                            DBLocality = EImgStength.Week
                        Case EForce.ToRemote
                            DBLocality = EImgStength.Remote
                    End Select
                    m_ImgStength = DBLocality
                    Me.m_uidElementType = br.ReadInt64()
                    Me.m_iRec = br.ReadInt32()
                    Me.m_iUniqueId = br.ReadInt32()
                    Me.m_iFieldsVersion = br.ReadInt32()
                    Me.m_iSidesVersion_left = br.ReadInt16()
                    Me.m_iSidesVersion_right = br.ReadInt16()

                    Dim iCount As Integer = br.ReadInt32()
                    For i As Integer = 1 To iCount
                        fi = New CFieldImg(ForceToWeek, br)
                        m_zFieldImgs.Add(fi, fi.m_fid.ToString)
                    Next

                Case Else
                    Throw New IO.IOException("Unable to load element image. Corruption.")
            End Select

        End Sub

        Friend Function GetElementType(ByVal db As CDataBase) As CElementType
            Return db.m_DataDictionary.GetElementType(Me.m_uidElementType)
        End Function


        ''' <summary>
        ''' Requires p_bHasEiid, then resolves the type and asks it for the EIID at the stored
        ''' record and unique ID with EIfNone.Create.
        ''' </summary>
        Friend Function GetEiid(ByVal db As CDataBase) As CEIID
            gAssert(p_bHasEiid, "")
            Dim et As CElementType = GetElementType(db)
            Return et.GetEIID(m_iRec, m_iUniqueId, CElementType.EIfNone.Create)
        End Function

        ''' <summary>
        ''' Copies only the identity; strength, versions and field images are left untouched.
        ''' </summary>
        Friend Sub SetEiid(ByVal eiid As CEIID)
            m_uidElementType = eiid.p_et.m_uid
            m_iRec = eiid.p_iRec
            m_iUniqueId = eiid.p_iUniqueID
        End Sub

        ''' <summary>
        ''' True only for a Stronge image that has some identity, meaning the record is not
        ''' Integer.MinValue or the unique ID is nonzero. Example: Stronge, record MinValue and
        ''' unique ID 7 gives True; the same values under Week give False.
        ''' </summary>
        Friend ReadOnly Property p_bHasEiid() As Boolean
            Get
                Return (Me.m_ImgStength = EImgStength.Stronge) _
                    AndAlso (Not Me.m_iRec = k_iRec_NoEiid _
                        Or Not Me.m_iUniqueId = 0)
            End Get
        End Property

        ''' <summary>
        ''' Restores the sentinel pair that p_bHasEiid reads as no identity.
        ''' </summary>
        Friend Sub SetToNoEiid()
            m_iRec = k_iRec_NoEiid
            m_iUniqueId = 0
        End Sub

        ''' <summary>
        ''' Builds a Week image of a type, with one fresh field image per field definition and the
        ''' default identity (record MinValue, unique ID 0).
        ''' </summary>
        Friend Sub New(ByVal etSubject As CElementType)
            m_ImgStength = EImgStength.Week

            m_uidElementType = etSubject.m_uid
            For Each fd As CFieldDef In etSubject.p_zFieldDefs
                Dim fii As New CFieldImg(fd)
                m_zFieldImgs.Add(fii, fd.m_fid.ToString)
            Next

        End Sub

        Private Sub LoadLocalData(ByVal eiid As CEIID)
            SetEiid(eiid)
        End Sub

        Private Sub LoadLocalData(ByVal eiSubject As CElementImg)
            m_iRec = eiSubject.m_iRec
            m_iUniqueId = eiSubject.m_iUniqueId
            m_uidElementType = eiSubject.m_uidElementType
        End Sub


        ''' <summary>
        ''' Snapshots a live element: its identity from p_Eiid, its field and side versions, and one
        ''' field image per field built with the given depth and strength. When zfieldnamesInclude
        ''' is given, Collection.Contains tests its keys, so a field is included only if its name is
        ''' a key of that collection; when it is absent, every field is taken.
        ''' </summary>
        Friend Sub New(ByVal eSubject As CElement, ByVal id As EImgDepth, ByVal ImgStength As EImgStength, Optional ByVal zfieldnamesInclude As Collection = Nothing)
            m_ImgStength = ImgStength
            m_gidGlobalIdentifier = id
            LoadLocalData(eSubject.p_Eiid)
            m_iFieldsVersion = eSubject.m_iFieldsVersion
            m_iSidesVersion_left = eSubject.m_iSideVersion_Left
            m_iSidesVersion_right = eSubject.m_iSideVersion_Right


            Dim bAdd As Boolean
            For Each f As KeyValuePair(Of Integer, CField) In eSubject.m_zFields
                If Not zfieldnamesInclude Is Nothing Then
                    bAdd = zfieldnamesInclude.Contains(f.Value.p_sName)
                Else
                    bAdd = True
                End If

                If bAdd Then
                    Dim fii As New CFieldImg(f.Value, id, ImgStength)
                    m_zFieldImgs.Add(fii, f.Value.m_pd.m_fid.ToString)
                End If
            Next


        End Sub

        ''' <summary>
        ''' Copies another image at the given depth and keeps its strength. SetToNoEiid is followed
        ''' by LoadLocalData, which copies the subject's record, unique ID and type over the
        ''' sentinels.
        ''' </summary>
        Friend Sub New(ByVal eiSubject As CElementImg, ByVal id As EImgDepth)
            'We are taking a snapshot of another
            m_ImgStength = eiSubject.m_ImgStength
            Me.SetToNoEiid()
            m_gidGlobalIdentifier = id

            LoadLocalData(eiSubject)

            If Not eiSubject Is Nothing Then
                m_iFieldsVersion = eiSubject.m_iFieldsVersion
                m_iSidesVersion_left = eiSubject.m_iSidesVersion_left
                m_iSidesVersion_right = eiSubject.m_iSidesVersion_right
            End If

            For Each fii As CFieldImg In eiSubject.m_zFieldImgs
                Dim fi As New CFieldImg(fii, id)
                m_zFieldImgs.Add(fi, fii.m_fid.ToString)
            Next

        End Sub

        ''' <summary>
        ''' Returns Nothing when no field image is stored under this fid.
        ''' </summary>
        Friend Default ReadOnly Property p_fimg(ByVal fid As Integer) As CFieldImg
            Get
                If m_zFieldImgs.Contains(fid.ToString) Then Return m_zFieldImgs(fid.ToString)
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Resolves the field name to its fid through the given type's field definition, then uses
        ''' the fid lookup.
        ''' </summary>
        Friend Default ReadOnly Property p_fimg(ByVal et As CElementType, ByVal sField As String) As CFieldImg
            Get
                Return Me.p_fimg(et.p_FieldDef(sField).m_fid)
            End Get
        End Property

    End Class
End Namespace
