' Holds a detached snapshot of one field's value, its field id, data type, version counter, image
' strength and, for composite references, nested element images in m_zChildren. Values arrive from
' a live CField, from another CFieldImg, from a field definition's default, from a boxed object,
' or from a BinaryReader stream; WriteToBinayrWriter and the stream constructor must keep the same
' field order. Only the members that match the storage type chosen by gDataTypeToStorageType from
' m_dt carry meaning. Children are copied to the depth given by EImgDepth, where Shallow keeps one
' level and Deep recurses.
Imports IXTETO.calc
Imports IXTETO.general
Imports IXTETO.UI_Format

Namespace Element
    Public Class CFieldImg

        ''' <summary>
        ''' Strength of this image; fields created from a CFieldDef start as Week, and the stream
        ''' constructor can force Week or Remote over the stored value.
        ''' </summary>
        Friend m_ImgStength As EImgStength = EImgStength.Stronge

        Friend m_fid As Integer

        Friend m_dt As EDataType
        Friend m_iCompVerCounter As Integer
        ''' <summary>
        ''' Aggregate reference target as a type uid, record and unique id; a zero uid marks an
        ''' empty reference, and SetAgrRef, SetWithNullValue and SetWithObject clear all three
        ''' together.
        ''' </summary>
        Friend m_Agr_uidType As Int64 = 0
        Friend m_Agr_iRec As Integer = 0
        Friend m_Agr_iUniqueID As Integer = 0
        Friend m_i64 As Int64
        Friend m_f As Double
        Friend m_date As Date
        Friend m_s As String = ""
        ''' <summary>
        ''' Nothing when no blob is held; an empty array written to a stream also reads back as
        ''' Nothing because a zero length skips the read.
        ''' </summary>
        Private m_blob() As Byte
        ''' <summary>
        ''' Images of the elements reached through a composite reference; filled only by the copy
        ''' and stream constructors, and walked recursively by the assert, validate, locality and
        ''' write methods.
        ''' </summary>
        Friend m_zChildren As New Collections.ObjectModel.Collection(Of CElementImg)
        ''' <summary>
        ''' Becomes True only once a constructor has built child images for a composite reference
        ''' with a depth other than None.
        ''' </summary>
        Friend m_bRefChildrenImagesCreated As Boolean = False

        ''' <summary>
        ''' Depth that was handed to child images; left as Deep unless a copy constructor works out
        ''' a narrower one.
        ''' </summary>
        Friend m_idChild As EImgDepth = EImgDepth.Deep

        Friend m_bImgDeleted As Boolean = False

        ''' <summary>
        ''' Asserts the expected strength on this image and recursively through every child element
        ''' image.
        ''' </summary>
        Friend Sub AssertImageStrength(ByVal ImgStength As EImgStength)
            gAssert(Me.m_ImgStength = ImgStength, "")
            If m_zChildren IsNot Nothing Then
                Dim ei As CElementImg
                For Each ei In Me.m_zChildren
                    ei.AssertImageStrength(ImgStength)
                Next ei
            End If
        End Sub

        ''' <summary>
        ''' Returns False when an aggregate reference names a type uid the data dictionary no longer
        ''' knows, or when any child image fails the same check; stops at the first failure.
        ''' </summary>
        Friend Function ValidateElementTypes(ByVal db As CDataBase) As Boolean

            If Me.m_dt = EDataType.AggReference And Me.m_Agr_uidType <> 0 Then
                If db.m_DataDictionary.GetElementType(Me.m_Agr_uidType) Is Nothing Then
                    Return False
                End If
            End If

            Dim ei As CElementImg
            For Each ei In Me.m_zChildren
                If Not ei.ValidateElementTypes(db) Then
                    Return False
                End If
            Next ei

            Return True
        End Function

        ''' <summary>
        ''' Looks up this field's definition on the parent element type by m_fid and returns the
        ''' type it references.
        ''' </summary>
        Default Friend ReadOnly Property p_etRef(ByVal etParent As CElementType) As CElementType
            Get
                Return etParent.p_FieldDef(Me.m_fid).p_etRefType
            End Get
        End Property

        ''' <summary>
        ''' Resolves the stored aggregate triple back to a CEIID through the dictionary, asking
        ''' GetEIID to create one if none exists; returns Nothing for an empty reference or an
        ''' unknown type uid.
        ''' </summary>
        Friend ReadOnly Property p_eiidAgrRef(ByVal db As CDataBase) As CEIID
            Get
                If Me.m_Agr_uidType <> 0 Then
                    Dim eiid As CEIID

                    Dim et2 As CElementType = db.m_DataDictionary.GetElementType(Me.m_Agr_uidType)
                    If et2 IsNot Nothing Then

                        eiid = et2.GetEIID(Me.m_Agr_iRec, Me.m_Agr_iUniqueID, CElementType.EIfNone.Create)
                        Return eiid
                    End If
                End If

                Return Nothing
            End Get
        End Property

        Friend Sub SetAgrRef(ByVal eiid As CEIID)

            ' An empty or Nothing identifier clears the reference to the zero triple, the same
            ' state SetWithNullValue produces.
            If Not IsEiidEmptyOrNothing(eiid) Then
                Me.m_Agr_uidType = eiid.p_et.m_uid
                Me.m_Agr_iUniqueID = eiid.p_iUniqueID
                Me.m_Agr_iRec = eiid.p_iRec
            Else
                Me.m_Agr_uidType = 0
                Me.m_Agr_iUniqueID = 0
                Me.m_Agr_iRec = 0
            End If
        End Sub

        ''' <summary>
        ''' Passes the locality down to every child image; this image's own m_ImgStength is not
        ''' changed here.
        ''' </summary>
        Friend Sub SetLocatlity(ByVal DBLocality As EImgStength)


            'Go through children
            Dim ei As CElementImg
            For Each ei In Me.m_zChildren
                ei.SetLocatlity(DBLocality)
            Next ei
        End Sub

        ''' <summary>
        ''' Writes the image in the order the stream constructor reads it: fixed-size numbers, date
        ''' as text, string, length-prefixed blob, then a child count followed by each child image.
        ''' </summary>
        Friend Sub WriteToBinayrWriter(ByVal bw As IO.BinaryWriter)


            bw.Write(Me.m_fid)
            bw.Write(CType(Me.m_dt, Int32))
            bw.Write(Me.m_iCompVerCounter)
            bw.Write(CType(Me.m_ImgStength, Int32))
            bw.Write(Me.m_Agr_iRec)
            bw.Write(Me.m_Agr_iUniqueID)
            bw.Write(Me.m_Agr_uidType)
            bw.Write(Me.m_i64)
            bw.Write(Me.m_f)


            ' The date travels as its ToString text and is parsed back with CDate on read.
            Dim str As String = Me.m_date.ToString()
            bw.Write(str)

            bw.Write(Me.m_s)

            If Me.m_blob IsNot Nothing Then
                bw.Write(Me.m_blob.Length)
                If Me.m_blob.Length > 0 Then
                    bw.Write(Me.m_blob, 0, Me.m_blob.Length)
                End If
            Else
                ' A missing blob is written as length 0 so the reader sees the same layout as an
                ' empty array.
                bw.Write(0)

            End If

            Dim Count As Int32 = Me.m_zChildren.Count
            bw.Write(Count)

            Dim ei As CElementImg
            For Each ei In Me.m_zChildren
                ei.WriteToBinaryWriter(bw)
            Next ei

        End Sub

        ''' <summary>
        ''' High rejects Nothing and, for strings, any non-String value; Low turns Nothing into the
        ''' type's null value and lets CStr convert other values.
        ''' </summary>
        Public Enum EStrictness
            Low
            High
        End Enum

        ''' <summary>
        ''' Reads an image written by WriteToBinayrWriter, in the same order; children are built by
        ''' CElementImg with the same Force, so a forced strength applies to the whole nested tree.
        ''' </summary>
        Friend Sub New(ByVal Force As EForce, ByVal br As IO.BinaryReader)

            Me.m_fid = br.ReadInt32
            Me.m_dt = CType(br.ReadInt32(), EDataType)
            Me.m_iCompVerCounter = br.ReadInt32()


            Dim ImgStength As EImgStength = CType(br.ReadInt32, EImgStength)

            ' Any Force other than ToWeek or ToRemote keeps the strength that was stored in the
            ' stream.
            Select Case Force
                Case EForce.ToWeek
                    ImgStength = EImgStength.Week
                Case EForce.ToRemote
                    ImgStength = EImgStength.Remote
            End Select

            Me.m_ImgStength = ImgStength

            Me.m_Agr_iRec = br.ReadInt32()
            Me.m_Agr_iUniqueID = br.ReadInt32()
            Me.m_Agr_uidType = br.ReadInt64()
            Me.m_i64 = br.ReadInt64()
            Me.m_f = br.ReadDouble()

            Dim str As String = br.ReadString()
            Me.m_date = CDate(str)

            Me.m_s = br.ReadString()

            Dim len As Int32 = br.ReadInt32

            ' A length of 0 leaves m_blob as Nothing; the bytes are only consumed when a positive
            ' length was written.
            If len > 0 Then
                Me.m_blob = br.ReadBytes(len)
            End If

            Dim Count As Int32 = br.ReadInt32()

            Dim i As Int32
            For i = 1 To Count
                Dim ei As New CElementImg(Force, br)
                Me.m_zChildren.Add(ei)

            Next i


        End Sub


        ''' <summary>
        ''' Returns the uid of the type this field references, or -1 when the parent's field
        ''' definition gives no referenced type.
        ''' </summary>
        Friend ReadOnly Property p_Ref_uidType(ByVal etParent As CElementType) As Int64

            Get
                Dim et As CElementType = Me.p_etRef(etParent)
                If et IsNot Nothing Then
                    Return et.m_uid
                Else
                    Return -1
                End If
            End Get
        End Property


        ''' <summary>
        ''' Resets the member used by the current data type to its null value and returns True;
        ''' composite reference types are not reset and return False.
        ''' </summary>
        Friend Function SetWithNullValue() As Boolean

            Dim Ret As Boolean = True

            Select Case Me.m_dt

                Case EDataType.AggReference
                    Me.m_Agr_uidType = 0
                    Me.m_Agr_iRec = 0
                    Me.m_Agr_iUniqueID = 0
                Case EDataType.D8
                    ' Null date is this time literal; IsDifferentToObject compares against the
                    ' same literal when given Nothing.
                    Me.m_date = CDate("#0:0:0#")
                Case EDataType.Enumeration
                    Me.m_i64 = 0
                Case EDataType.Float
                    Me.m_f = 0.0
                Case EDataType.Int, EDataType.Bool
                    Me.m_i64 = 0
                Case EDataType.Duration
                    Me.m_i64 = 0
                Case EDataType.Str
                    Me.m_s = ""
                Case EDataType.Blob
                    Me.m_blob = Nothing

                Case EDataType.CompRefCol, EDataType.CompRefSolo
                    Ret = False
                Case Else
                    gStop()
                    Ret = False
            End Select

            Return Ret

        End Function


        ''' <summary>
        ''' Stores a boxed value converted to the field's data type and returns whether it was
        ''' accepted; a failed conversion leaves the old value and returns False.
        ''' </summary>
        Friend Function SetWithObject(ByVal value As Object, ByVal Strictness As EStrictness) As Boolean

            Dim Ret As Boolean = False

            ' With Low strictness, Nothing is handled by SetWithNullValue, so the result then
            ' follows its rules.
            If value Is Nothing Then
                If Strictness = EStrictness.High Then
                    Return False
                Else
                    Return Me.SetWithNullValue
                End If

            End If

            Select Case Me.m_dt

                Case EDataType.AggReference
                    Dim old_uidType As Int64 = Me.m_Agr_uidType
                    Dim old_iRec As Int32 = Me.m_Agr_iRec
                    Dim old_iUniqueID As Int32 = Me.m_Agr_iUniqueID

                    Dim eiid As CEIID

                    If value IsNot Nothing Then

                        Try
                            eiid = CType(value, CEIID)
                        Catch ex As Exception

                        End Try

                        ' A value that is not a CEIID leaves the reference unchanged; an empty
                        ' CEIID clears it and still counts as accepted.
                        If eiid IsNot Nothing Then

                            Me.m_Agr_uidType = 0
                            Me.m_Agr_iRec = 0
                            Me.m_Agr_iUniqueID = 0

                            If eiid.p_bEmpty = False Then
                                Me.m_Agr_uidType = eiid.p_et.m_uid
                                Me.m_Agr_iRec = eiid.p_iRec
                                Me.m_Agr_iUniqueID = eiid.p_iUniqueID
                            End If
                            Ret = True
                        End If
                    Else
                        Me.m_Agr_uidType = 0
                        Me.m_Agr_iRec = 0
                        Me.m_Agr_iUniqueID = 0
                        Ret = True
                    End If
                Case EDataType.D8
                    Dim old_date As Date = Me.m_date
                    If value IsNot Nothing Then

                        Try

                            Me.m_date = CDate(value)
                            Ret = True
                        Catch ex As Exception

                        End Try
                    Else
                        Me.m_date = CDate("#0:0:0#")
                        Ret = True

                    End If

                Case EDataType.Enumeration
                    Dim old_i64 As Long = Me.m_i64

                    If value IsNot Nothing Then

                        ' Enumeration accepts either a CEnum, detected by type name, or a value
                        ' that converts to the integer 0; any other integer leaves the field
                        ' unchanged and returns False.
                        If value.GetType.Name = k_sType_Enum Then
                            Dim e As CEnum = CType(value, CEnum)
                            Me.m_i64 = e.m_nValue
                            Ret = True

                        Else
                            Dim i As Int32 = -1

                            Try
                                ' If the conversion fails, i stays -1 and so never matches the
                                ' zero case below.
                                i = CInt(value)
                            Catch ex As Exception

                            End Try

                            If i = 0 Then
                                Me.m_i64 = 0
                                Ret = True
                                GoTo HappyReturn
                            End If

                        End If

                    Else
                        Me.m_i64 = 0
                        Ret = True
                    End If

                Case EDataType.Float
                    Dim old_f As Double = Me.m_f
                    If value IsNot Nothing Then

                        Try
                            Me.m_f = CDbl(value)
                            Ret = True
                        Catch ex As Exception

                        End Try
                    Else
                        Me.m_f = 0.0
                        Ret = True
                    End If

                Case EDataType.Int, EDataType.Bool
                    Dim old_i64 As Long = Me.m_i64
                    If value IsNot Nothing Then

                        Dim WasException As Boolean = False

                        Try
                            ' Ret is set only after CLng succeeds, so a value that cannot convert
                            ' returns False with m_i64 untouched.
                            Me.m_i64 = CLng(value)
                            Ret = True
                        Catch ex As Exception
                            WasException = True
                        End Try

                        If WasException = False Then

                            ' Bool is stored as 0 or -1: any non-zero integer, for example 5,
                            ' becomes -1.
                            If Me.m_dt = EDataType.Bool Then
                                If Me.m_i64 <> 0 Then
                                    Me.m_i64 = -1
                                End If
                            End If

                        End If

                    Else
                        Me.m_i64 = 0
                        Ret = True
                    End If
                Case EDataType.Duration
                    Dim old_i64 As Long = Me.m_i64

                    If value IsNot Nothing Then

                        Dim WasException As Boolean = False

                        ' Duration is stored as ticks and is always accepted, since conversion
                        ' trouble is answered with a default by gCastToTicks_re.
                        Me.m_i64 = gCastToTicks_re(value, EErrorResponse.SupplyDefault)
                        Ret = True

                    Else
                        Me.m_i64 = 0
                        Ret = True
                    End If

                Case EDataType.Str
                    Dim old_s As String = Me.m_s
                    If value IsNot Nothing Then

                        ' Non-String values are converted only under Low strictness; under High,
                        ' for example, the integer 7 is refused and the string stays as it was.
                        If value.GetType Is GetType(String) Or Strictness = EStrictness.Low Then
                            Try
                                Me.m_s = CStr(value)
                                Ret = True
                            Catch ex As Exception

                            End Try
                        End If

                    Else
                        Me.m_s = ""
                        Ret = True
                    End If

                Case EDataType.Blob
                    If value IsNot Nothing Then

                        Try
                            Dim blob() As Byte = CType(value, Byte())
                            ' The array is cloned so later changes by the caller do not alter the
                            ' stored image.
                            Me.m_blob = CType(blob.Clone, Byte())
                            Ret = True
                        Catch ex As Exception

                        End Try

                    Else

                    End If
                ' Composite references cannot be set from a value, so Ret stays False.
                Case EDataType.CompRefCol, EDataType.CompRefSolo

                Case Else
                    gStop()

            End Select

HappyReturn:
            Return Ret

        End Function

        ''' <summary>
        ''' Tells whether a boxed value differs from what the image holds; a value that cannot be
        ''' converted leaves Ret False and so counts as not different.
        ''' </summary>
        Friend Function IsDifferentToObject(ByVal value As Object) As Boolean

            Dim Ret As Boolean = False

            Select Case Me.m_dt

                ' CompRefSolo is compared through the same aggregate triple; a non-CEIID value
                ' counts as different only while a reference is stored.
                Case EDataType.AggReference, EDataType.CompRefSolo

                    Dim eiid As CEIID
                    Try
                        eiid = CType(value, CEIID)
                    Catch ex As Exception

                    End Try

                    If eiid IsNot Nothing Then

                        Ret = False

                        If eiid.p_bEmpty = True Then
                            ' An empty identifier differs only when this image still holds a
                            ' non-zero type uid.
                            If Me.m_Agr_uidType <> 0 Then Ret = True
                        Else

                            If eiid.p_et.m_uid <> Me.m_Agr_uidType Then
                                Ret = True
                            ElseIf eiid.p_iUniqueID <> Me.m_Agr_iUniqueID Then
                                Ret = True
                            ElseIf eiid.p_iRec <> Me.m_Agr_iRec Then
                                Ret = True
                            End If
                        End If
                    Else
                        Ret = (Me.m_Agr_uidType <> 0)
                    End If

                Case EDataType.D8
                    Dim d As Date
                    If value IsNot Nothing Then
                        Try
                            d = CDate(value)
                            Ret = (Me.m_date <> d)
                        Catch ex As Exception

                        End Try

                    Else
                        Ret = (Me.m_date <> CDate("#0:0:0#"))
                    End If

                Case EDataType.Enumeration
                    If value IsNot Nothing Then

                        Dim i As Int32 = -1

                        Try
                            i = CInt(value)
                        Catch ex As Exception

                        End Try

                        ' Zero, or a value CInt cannot convert, is compared as shown; for example
                        ' a CEnum fails CInt, keeps i = -1 and is then compared by its m_nValue.
                        If i = 0 Then
                            Ret = (Me.m_i64 <> 0)
                        Else
                            Try
                                Dim e As CEnum = CType(value, CEnum)
                                Ret = (Me.m_i64 <> e.m_nValue)
                            Catch ex As Exception

                            End Try

                        End If

                    Else
                        Ret = (Me.m_i64 <> 0)
                    End If

                Case EDataType.Float
                    If value IsNot Nothing Then
                        Dim d As Double
                        Try
                            d = CDbl(value)
                            Ret = (d <> Me.m_f)
                        Catch ex As Exception

                        End Try

                    Else
                        Ret = (Me.m_f <> 0)
                    End If
                Case EDataType.Int, EDataType.Bool
                    If value IsNot Nothing Then

                        Dim i As Int64
                        Try
                            i = CLng(value)
                            Ret = (i <> Me.m_i64)
                        Catch ex As Exception

                        End Try

                    Else
                        Ret = (Me.m_i64 <> 0)
                    End If

                Case EDataType.Duration
                    If value IsNot Nothing Then
                        Dim ts As System.TimeSpan
                        Try
                            ' Only a TimeSpan is compared, by its ticks; other values fail the
                            ' cast and count as not different.
                            ts = CType(value, System.TimeSpan)
                            Dim Ticks As Int64 = ts.Ticks
                            Ret = (Ticks <> Me.m_i64)
                        Catch ex As Exception

                        End Try

                    Else
                        Ret = (Me.m_i64 <> 0)
                    End If

                Case EDataType.Str
                    If value IsNot Nothing Then

                        Try
                            Dim s As String = CStr(value)
                            Ret = (Me.m_s <> s)
                        Catch ex As Exception

                        End Try

                    Else
                        Ret = (Me.m_s <> "")
                    End If

                Case EDataType.Blob, EDataType.CompRefCol
                    ' Blobs and composite collections are always reported as different, without
                    ' looking at the value.
                    Return True
                Case Else
                    gStop()

            End Select

            Return Ret
        End Function

        ''' <summary>
        ''' Returns the stored value boxed by storage type; blobs come back as a clone or Nothing,
        ''' and any other storage type reaches gStop with Nothing returned.
        ''' </summary>
        Friend Function GetIFSDObject() As Object

            Select Case gDataTypeToStorageType(Me.p_eDataType())

                Case EStorageType.Float
                    Return Me.m_f

                Case EStorageType.Int
                    Return Me.m_i64

                Case EStorageType.FixedLengthString
                    Return Me.m_s

                Case EStorageType.D8
                    Return Me.m_date

                Case EStorageType.Blob
                    If Me.m_blob Is Nothing Then
                        Return Nothing
                    End If
                    Return Me.m_blob.Clone

                Case Else
                    gStop()

            End Select

            Return Nothing

        End Function

        Friend ReadOnly Property p_sFieldName(ByVal et As CElementType) As String
            Get
                Return et.p_FieldDef(Me.m_fid).m_sName
            End Get
        End Property

        Friend ReadOnly Property p_eStorageType() As EStorageType
            Get
                Return Me.p_st
            End Get
        End Property

        Friend ReadOnly Property p_eDataType() As EDataType
            Get
                Return Me.p_dt
            End Get
        End Property

        ''' <summary>
        ''' Builds a Week-strength image holding the field definition's default value; SetWithObject
        ''' runs with Low strictness and its result is not checked.
        ''' </summary>
        Friend Sub New(ByVal fDef As CFieldDef)
            Me.m_ImgStength = EImgStength.Week
            Me.m_dt = fDef.p_dt
            Me.m_fid = fDef.m_fid

            Me.SetWithObject(GetDefaultFieldValue(fDef.p_db, fDef), EStrictness.Low)

        End Sub

        ''' <summary>
        ''' Copies the blob into the start of the target buffer, which must be at least as long as
        ''' the blob or Array.CopyTo throws; with no blob the target is left as it was.
        ''' </summary>
        Friend Sub CopyBlob(ByVal bufferTarget() As Byte)

            If Me.m_blob IsNot Nothing Then
                Me.m_blob.CopyTo(bufferTarget, 0)
            End If

        End Sub

        ''' <summary>
        ''' Returns an independent copy of the blob, or Nothing when there is no blob or the field
        ''' is not a Blob.
        ''' </summary>
        Friend Function MakeCopyOfBlob() As Byte()

            gAssert(Me.m_dt = EDataType.Blob, "")

            If Me.m_dt = EDataType.Blob Then

                If Me.m_blob IsNot Nothing Then
                    Dim buffer(Me.m_blob.Length - 1) As Byte
                    Me.m_blob.CopyTo(buffer, 0)
                    Return buffer
                End If

            End If

            Return Nothing
        End Function

        ''' <summary>
        ''' Copies the header values, strength included, and the one member that matches the
        ''' source's storage type; children are not copied here, which the copy constructor does
        ''' separately.
        ''' </summary>
        Friend Sub LoadLocalImg(ByVal fi As CFieldImg)

            'Local and Remote
            Me.m_ImgStength = fi.m_ImgStength
            Me.m_iCompVerCounter = fi.m_iCompVerCounter
            Me.m_fid = fi.m_fid
            Me.m_dt = fi.m_dt

            Select Case fi.p_st
                Case EStorageType.EiidAgrRef
                    Me.m_Agr_iRec = fi.m_Agr_iRec
                    Me.m_Agr_iUniqueID = fi.m_Agr_iUniqueID
                    Me.m_Agr_uidType = fi.m_Agr_uidType

                Case EStorageType.EiidCompRef

                Case EStorageType.FixedLengthString
                    Me.m_s = fi.m_s

                Case EStorageType.Float
                    Me.m_f = fi.m_f

                Case EStorageType.Int
                    Me.m_i64 = fi.m_i64

                Case EStorageType.D8
                    Me.m_date = fi.m_date

                Case EStorageType.Blob
                    Me.m_blob = fi.MakeCopyOfBlob

                Case Else
                    gAssert(False, "unknown type")

            End Select

        End Sub

        ''' <summary>
        ''' Storage type is always derived from m_dt, so changing m_dt changes which member is in
        ''' use.
        ''' </summary>
        Friend ReadOnly Property p_st() As EStorageType
            Get
                Return gDataTypeToStorageType(Me.m_dt)
            End Get
        End Property

        Friend ReadOnly Property p_dt() As EDataType
            Get
                Return Me.m_dt
            End Get
        End Property

        ''' <summary>
        ''' Copies values from a live field; strength is not set here, so the caller must set
        ''' m_ImgStength itself, as the CField constructor does before calling this.
        ''' </summary>
        Friend Sub LoadLocalImg(ByVal f As CField)

            Me.m_iCompVerCounter = f.m_iCompVerCounter
            Me.m_fid = f.m_pd.m_fid
            Me.m_dt = f.p_dt


            Select Case f.p_st
                Case EStorageType.EiidAgrRef
                    Me.m_Agr_iRec = f.p_eiidRef.p_iRec
                    Me.m_Agr_iUniqueID = f.p_eiidRef.p_iUniqueID
                    ' Nothing assigns 0 to the Int64, so a reference without a type ends up as the
                    ' empty zero triple.
                    Me.m_Agr_uidType = Nothing
                    If f.p_eiidRef.p_et IsNot Nothing Then
                        Me.m_Agr_uidType = f.p_eiidRef.p_et.m_uid
                    End If

                Case EStorageType.FixedLengthString
                    Me.m_s = f.p_flstr

                Case EStorageType.Float
                    Me.m_f = f.p_float

                Case EStorageType.Int
                    Me.m_i64 = f.p_int64

                Case EStorageType.EiidCompRef
                    'here should not copy children - unless states to

                Case EStorageType.D8
                    Me.m_date = f.p_date

                Case EStorageType.Blob
                    Me.m_blob = f.MakeCopyOfBlob()

                Case Else
                    gAssert(False, "unknown type")

            End Select


        End Sub

        ''' <summary>
        ''' Maps the requested depth to the one used for children: Shallow gives None, so a shallow
        ''' copy keeps one level and its children copy no further, while Deep stays Deep.
        ''' </summary>
        Private Function WorkOutDepthToPassOn(ByVal id As EImgDepth) As EImgDepth
            Select Case id
                Case EImgDepth.None
                    Return EImgDepth.None

                Case EImgDepth.Shallow
                    Return EImgDepth.None

                Case EImgDepth.Deep
                    Return EImgDepth.Deep

            End Select
        End Function


        ''' <summary>
        ''' Copies another image; children are copied only for composite references when the depth
        ''' is not None, each through CElementImg with the narrowed depth.
        ''' </summary>
        Friend Sub New(ByVal fi As CFieldImg, ByVal id As EImgDepth)

            Me.LoadLocalImg(fi)

            If id = EImgDepth.None Or fi.p_st <> EStorageType.EiidCompRef Then
                Return
            Else
                Dim cidChild As EImgDepth = WorkOutDepthToPassOn(id)

                Me.m_idChild = cidChild

                Dim ei2 As CElementImg
                For Each ei2 In fi.m_zChildren

                    Dim eiChild As New CElementImg(ei2, cidChild)

                    Me.m_zChildren.Add(eiChild)

                Next ei2
                Me.m_bRefChildrenImagesCreated = True
            End If
        End Sub

        ''' <summary>
        ''' Builds an image from a live field at the given strength, which is set before
        ''' LoadLocalImg because that overload does not set it.
        ''' </summary>
        Friend Sub New(ByVal f As CField, ByVal id As EImgDepth, ByVal ImgStength As EImgStength)

            Me.m_ImgStength = ImgStength
            Me.LoadLocalImg(f)

            If id = EImgDepth.None Or f.p_st <> EStorageType.EiidCompRef Then
                Return
            Else


                Dim cidChild As EImgDepth = WorkOutDepthToPassOn(id)

                Me.m_idChild = cidChild

                Dim ei2 As CElementImg
                Dim eiid As CEIID
                eiid = f.p_eiidRef
                ' Walks the reference chain through p_Next, adding one child image per occupied
                ' identifier until the first unoccupied one.
                Do While eiid.p_bIsOccupied

                    ei2 = New CElementImg(eiid.p_e, cidChild, ImgStength, Nothing)

                    Me.m_zChildren.Add(ei2)

                    eiid = eiid.p_Next
                Loop

                Me.m_bRefChildrenImagesCreated = True
            End If
        End Sub
    End Class
End Namespace
