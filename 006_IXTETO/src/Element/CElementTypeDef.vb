' Holds the schema of one element type: field definitions keyed by field id, calculation property
' definitions keyed by their own id, type flags and the sort field. RedoReclen derives the record
' body length from the fields, and it reruns whenever a field is added or the field collection is
' replaced; p_StartOfRecordd uses that length to locate records. WriteToChangor_io writes the
' schema, and io_SynchronizeFromFile reads the same layout back. On reading, it merges into
' existing objects by id so that references held elsewhere stay live, and it invalidates objects
' that are no longer present. MakeFieldId creates new field ids at random and checks them against
' the fields already here and the reserved ids.
Option Strict On
Imports IXTETO.general

Namespace Element

    Friend Class CElementTypeDef
        ''' <summary>
        ''' Owning element type; MakeMetaDirty, p_db and m_tmParent all forward to it, so it must be
        ''' set before any of those are used.
        ''' </summary>
        Public m_etParent As CElementType

        ''' <summary>
        ''' Byte length of one record body, recomputed by RedoReclen from the current fields;
        ''' p_StartOfRecordd adds a fixed 120 to it to get the full record stride.
        ''' </summary>
        Public m_iRecBodyLen As Integer
        ''' <summary>
        ''' Field definitions keyed by the decimal string of their fid; collection order is the
        ''' order used for the version signature, the record length and writing.
        ''' </summary>
        Private m_zPropertyDefsByID As Collection
        ''' <summary>
        ''' Calculation property definitions keyed by the decimal string of their m_idPropDef.
        ''' </summary>
        Private m_zCalcPropertyDefs As Collection = New Microsoft.VisualBasic.Collection()

        'when we define asystem behaviour for element type, like when we cretae a record it will be placed in
        Private m_ElementTypeFlags As EElementTypeFlags = EElementTypeFlags.None
        ''' <summary>
        ''' Persisted, together with the flags, only in the marked header layout that
        ''' WriteToChangor_io writes.
        ''' </summary>
        Dim m_fidSortedBy As Integer = 0 'when we sort by field id

        Property p_fidSortedBy() As Integer
            Get
                p_fidSortedBy = m_fidSortedBy
            End Get
            Set(ByVal Value As Integer)
                m_fidSortedBy = Value
            End Set
        End Property
        Property p_bIsCommitable() As Boolean
            Get
                Return IsElementTypeFlagsSet(EElementTypeFlags.Commitable)
            End Get
            Set(ByVal Value As Boolean)
                If Value Then
                    m_ElementTypeFlags = m_ElementTypeFlags Or EElementTypeFlags.Commitable
                Else
                    ' The mask &HFFFFFFFE clears only the lowest bit and keeps every other flag.
                    m_ElementTypeFlags = m_ElementTypeFlags And CType(&HFFFFFFFE, EElementTypeFlags)
                End If
            End Set
        End Property

        Function IsElementTypeFlagsSet(ByVal ElementTypeFlags As EElementTypeFlags) As Boolean
            ' True when any bit of the given mask is set, so a combined mask tests for at least
            ' one flag, not for all of them.
            Return (Not ((m_ElementTypeFlags And ElementTypeFlags) = 0))
        End Function

        Friend Property p_ElementTypeFlags() As EElementTypeFlags
            Get
                p_ElementTypeFlags = m_ElementTypeFlags
            End Get
            Set(ByVal Value As EElementTypeFlags)
                m_ElementTypeFlags = Value
            End Set
        End Property

        Friend Function MakeFieldsVersionSigniature() As String
            Dim fd As CFieldDef
            Dim sSign As String = ""
            ' Joins the fids in collection order with commas, e.g. fields 17 and 42 give "17,42";
            ' with no fields the result is an empty string.
            For Each fd In m_zPropertyDefsByID
                If sSign <> "" Then sSign = sSign & ","
                sSign = sSign & fd.m_fid.ToString()
            Next
            MakeFieldsVersionSigniature = sSign
        End Function

        Friend ReadOnly Property P_zCalcPropertyDefs(ByVal idPropDef As Integer) As CCalculationPropertyDef
            Get
                ' Collection.Item throws when no definition has this id, whereas
                ' p_CalculationProp(Integer) returns Nothing instead.
                Return DirectCast(m_zCalcPropertyDefs.Item(idPropDef.ToString()), CCalculationPropertyDef)
            End Get
        End Property
        Friend ReadOnly Property p_bIsKeyed() As Boolean
            Get
                ' True when a field definition is stored under k_fidKey.
                Return (p_FieldDef(k_fidKey) Is Nothing) = False
            End Get
        End Property
        Friend Function IsFidVallid(ByVal fid As Integer) As Boolean
            Return IsFidUsed(fid)
        End Function

        Friend ReadOnly Property p_zFieldDefs() As Collection
            Get
                Return m_zPropertyDefsByID
            End Get
        End Property

        Public ReadOnly Property P_zCalcPropertyDefs() As Microsoft.VisualBasic.Collection
            Get
                Return Me.m_zCalcPropertyDefs
            End Get
        End Property


        '''//////////////////////////////////////////////////////////////
        ''' <summary>
        ''' Checks if the FID is used. 
        ''' </summary>
        ''' <param name="fid">
        ''' The FID we would like to test.
        ''' </param>
        ''' <returns>
        ''' True if the Fid is vallid for Or used by the ElementTypeDef
        ''' </returns>
        ''' <remarks>
        ''' Each FID mus tbe unique Across the DataDictionary, sow e use the Parent etdef to veryfy uniquness.
        ''' </remarks>
        Friend Function IsFidUsed(ByVal fid As Integer) As Boolean
            Dim f As CFieldDef
            ' Linear scan over this definition's own fields; when none match, it falls through to
            ' the Boolean default of False.
            For Each f In p_zFieldDefs
                If f.m_fid = fid Then Return True
            Next
        End Function

        '''//////////////////////////////////////////////////////////////
        ''' <summary>
        ''' Creates FID with vesing vallid that is gurateed to be unused, and as random as possible.
        ''' </summary>
        ''' <returns>
        ''' the next FID Value.
        ''' </returns>
        ''' <remarks>
        ''' Each FID mus tbe unique Across the DataDictionary, sow e use the Parent etdef to veryfy uniquness.
        ''' </remarks>
        Friend Function MakeFieldId() As Integer
            Dim fid As Integer
            Do
                ' Draws random positive ids until one is neither used by a field here nor
                ' reserved; each collision is logged at verbose level and the draw is retried.
                fid = MakePositiveUid32()
                If IsFidUsed(fid) = False And IsReservedFid(fid) = False Then
                    Exit Do
                Else
                    g_Log.Log("Write", ell.Verbose, "CElementTypeDef - RandomUid32 hit - " + fid.ToString())
                End If
            Loop Until (IsFidUsed(fid) = False And IsReservedFid(fid) = False)
            Return fid
        End Function

        Friend Sub MakeMetaDirty()
            Me.m_etParent.MakeMetaDirty()
        End Sub
        Friend ReadOnly Property p_CalculationProp(ByVal idCalcPropDef As Integer) As CCalculationPropertyDef
            Get
                ' Returns Nothing for an unknown id rather than throwing.
                If m_zCalcPropertyDefs.Contains(idCalcPropDef.ToString()) Then
                    Return DirectCast(m_zCalcPropertyDefs.Item(idCalcPropDef.ToString()), CCalculationPropertyDef)
                Else
                    Return Nothing
                End If
            End Get
        End Property
        Friend ReadOnly Property p_CalculationProp(ByVal sCalcPropDef As String) As CCalculationPropertyDef
            Get
                Dim cpd As CCalculationPropertyDef
                ' Case-insensitive match on the name derived from the marker; the first match in
                ' collection order wins.
                For Each cpd In m_zCalcPropertyDefs
                    If cpd.m_sName.ToLower = sCalcPropDef.ToLower Then
                        Return cpd
                    End If
                Next
                Return Nothing
            End Get
        End Property
        ReadOnly Property p_termCalculationProperty(ByVal idCalcPropDef As Integer) As calc.CTerm
            Get
                If m_zCalcPropertyDefs.Contains(idCalcPropDef.ToString()) Then
                    ' Nothing means the id is unknown, but a known definition can also hold a
                    ' Nothing term.
                    Return DirectCast(m_zCalcPropertyDefs.Item(idCalcPropDef.ToString()), CCalculationPropertyDef).m_term
                Else
                    Return Nothing
                End If
            End Get
        End Property

        Friend ReadOnly Property p_FieldDef(ByVal sField As String) As CFieldDef
            Get
                Dim fd As CFieldDef
                ' Case-insensitive linear search; the first match wins, and Nothing is returned
                ' when there is none.
                For Each fd In m_zPropertyDefsByID
                    If fd.m_sName.ToLower = sField.ToLower Then
                        Return fd
                    End If
                Next
                Return Nothing
            End Get
        End Property
        Friend ReadOnly Property m_tmParent() As CDataDictionary
            Get
                Return Me.m_etParent.m_tmParent
            End Get
        End Property

        Private Sub NullInit()
            ' A fresh empty collection gives a body length of 10 after recomputing (8 plus the
            ' trailing 2).
            m_zPropertyDefsByID = New Collection()
            RedoReclen()
        End Sub
        Friend Sub io_ReLoadPropertyDefenitionFromFile(ByVal env As calc.IEnv, ByVal idSession As Integer, ByVal odThis As calc.IObjDef, ByVal File As CAccessor)
            ' Clearing the fields first means every field read is treated as new and gets this
            ' session id, and no earlier field object is reused or invalidated; calculation
            ' definitions are not cleared and still merge by id.
            NullInit()
            io_SynchronizeFromFile(env, idSession, odThis, File)


        End Sub
        Public Sub WriteToChangor_io(ByVal Changor As CChangor)
            ' Marker pair announcing the layout that carries flags and the sort field;
            ' io_SynchronizeFromFile checks both markers in this order.
            Changor.Write(12345678)
            Changor.Write(34590001)
            Changor.Write(CInt(m_ElementTypeFlags))
            Changor.Write(m_fidSortedBy)
            Dim iCount As Integer = m_zPropertyDefsByID.Count
            ' Each list is written as its count followed by its entries, matching the two counted
            ' loops in io_SynchronizeFromFile.
            Changor.Write_io(iCount)
            Dim fdef As CFieldDef
            For Each fdef In m_zPropertyDefsByID
                fdef.io_WriteToFile(Changor)
            Next
            Changor.Write_io(Me.m_zCalcPropertyDefs.Count)
            Dim cpd As CCalculationPropertyDef
            For Each cpd In Me.m_zCalcPropertyDefs
                cpd.WriteToBw_io(Changor)
            Next
        End Sub
        Friend Sub io_SynchronizeFromFile(ByVal env As calc.IEnv, ByVal idSession As Integer, ByVal odThis As calc.IObjDef, ByVal File As CAccessor)
            Dim zFDsAtStart As Collection
            Dim zCalcPropAtStart As Collection
            Dim iCountFields As Integer
            Dim fdOld As CFieldDef
            Dim fdNew As CFieldDef
            Dim i As Integer
            Dim cpd As CCalculationPropertyDef
            Dim cpdOld As CCalculationPropertyDef
            Dim sPropDefId As String
            Dim j As Integer
            Dim cpdNew As CCalculationPropertyDef

            Dim marker As Integer = 0
            ' The first integer is either the marker or, in the unmarked layout, the flags
            ' themselves; in the unmarked layout m_fidSortedBy keeps its current value.
            File.Read_io(marker)
            If (marker = 12345678) Then
                Dim marker2 As Integer = 0
                File.Read_io(marker2)
                If (marker2 = 34590001) Then
                    File.Read_io(marker)
                    Me.m_ElementTypeFlags = CType(marker, EElementTypeFlags)
                    File.Read_io(m_fidSortedBy)
                Else
                    ' A first marker that is not followed by the second one is treated as stream
                    ' corruption.
                    Throw New System.IO.IOException("Stream corruptino at CELementTypeDef.")
                End If
            Else
                Me.m_ElementTypeFlags = CType(marker, EElementTypeFlags)
            End If

            File.Read_io(iCountFields)

            ' The old collection is kept so that field objects with a matching fid can be reused,
            ' which keeps references to them held elsewhere valid.
            zFDsAtStart = m_zPropertyDefsByID
            m_zPropertyDefsByID = New Collection()
            ' Recomputes for the now empty collection; AddProperty recomputes again for each field
            ' added below.
            RedoReclen()
            For i = 1 To iCountFields
                fdNew = New CFieldDef(Me)
                fdNew.io_InitFromFile(env, File)

                If zFDsAtStart.Contains(fdNew.m_fid.ToString()) Then
                    fdOld = DirectCast(zFDsAtStart.Item((fdNew.m_fid.ToString())), CFieldDef)
                Else
                    fdOld = Nothing
                End If

                ' A fid not seen before is stamped with the session that introduced it. For a
                ' known fid, the changeable properties are copied from the freshly read definition
                ' into the old object, which goes into the new collection and is removed from the
                ' leftovers.
                If (fdOld Is Nothing) Then
                    fdNew.m_idSessionAdded = idSession
                    AddProperty(fdNew)
                Else
                    fdOld.LoadChangableProperties(fdNew)
                    AddProperty(fdOld)
                    zFDsAtStart.Remove(fdOld.m_fid.ToString())
                    'make the object live again
                End If
            Next
            'turn dead
            For Each fdOld In zFDsAtStart
                ' Whatever is left in the old collection was absent from the file, so those field
                ' definitions are invalidated.
                fdOld.Invallidate()
            Next

            ' Calculation definitions are merged the same way: an old object whose id appears in
            ' the file is reloaded and kept, and the rest are invalidated.
            zCalcPropAtStart = Me.m_zCalcPropertyDefs
            Me.m_zCalcPropertyDefs = New Microsoft.VisualBasic.Collection()

            File.Read_io(iCountFields)
            sPropDefId = ""
            For j = 1 To iCountFields
                cpd = New CCalculationPropertyDef(env, odThis, File)
                sPropDefId = cpd.m_idPropDef.ToString()
                If (zCalcPropAtStart.Contains(sPropDefId)) Then
                    cpdOld = DirectCast(zCalcPropAtStart.Item(sPropDefId), CCalculationPropertyDef)
                    cpdOld.Reload(cpd)
                    Me.AddCalculationPropdertDef(cpdOld)


                    zCalcPropAtStart.Remove(sPropDefId)
                Else
                    'new property, or out of sync
                    Me.AddCalculationPropdertDef(cpd)
                End If
            Next

            For Each cpdNew In zCalcPropAtStart
                cpdNew.Invallidate()
            Next

        End Sub

        Private Sub AddCalculationPropdertDef(ByVal CalculationPropdertDef As CCalculationPropertyDef)
            ' Collection.Add throws on a duplicate id key.
            Me.m_zCalcPropertyDefs.Add(CalculationPropdertDef, CalculationPropdertDef.m_idPropDef.ToString())
        End Sub

        Public Sub New(ByVal etParent As CElementType)
            MyBase.New()
            ' NullInit runs before m_etParent is set; it only builds the empty collection and
            ' computes the length.
            NullInit()
            m_etParent = etParent
        End Sub

        Friend Sub New(ByVal etParent As CElementType, ByVal zFds As Collection, ByVal zCds As Collection, ByVal ElementTypeFlags As EElementTypeFlags, ByVal fidSortedBy As Integer)
            Me.New(etParent)
            Dim cpd As CCalculationPropertyDef
            Dim fd As CFieldDef


            ' Fields go through AddProperty so that each gets this definition as its container and
            ' the record length is updated; calculation definitions are added directly under their
            ' id key.
            For Each fd In zFds
                AddProperty(fd)
            Next

            For Each cpd In zCds
                Me.m_zCalcPropertyDefs.Add(cpd, cpd.m_idPropDef.ToString())
            Next
            m_ElementTypeFlags = ElementTypeFlags
            m_fidSortedBy = fidSortedBy

        End Sub

        Friend Sub InitFromAccessor_io(ByVal env As calc.IEnv, ByVal idSession As Integer, ByVal odThis As calc.IObjDef, ByVal File As CAccessor)
            io_SynchronizeFromFile(env, idSession, odThis, File)
        End Sub

        Friend ReadOnly Property p_db() As CDataBase
            Get
                Return m_etParent.p_db
            End Get
        End Property
        ReadOnly Property p_StartOfRecordd(ByVal iRec As Integer) As Long
            Get
                Dim iRecLen As Long
                ' The full record stride is 120 plus the body, placed after a 22-byte offset; e.g.
                ' a body of 30 and record 2 give 22 + 2 × 150 = 322, and the multiplication is
                ' done in Long.
                iRecLen = 120L + Me.m_iRecBodyLen
                Return 22L + (iRec * iRecLen)
            End Get
        End Property
        Friend ReadOnly Property p_FieldDef(ByVal idField As Integer) As CFieldDef
            Get
                ' Returns Nothing for an unknown fid.
                If m_zPropertyDefsByID.Contains(idField.ToString()) Then
                    Return DirectCast((m_zPropertyDefsByID.Item(idField.ToString())), CFieldDef)
                Else
                    Return Nothing
                End If
            End Get
        End Property
        Public Function sGetPropertyNameFromID(ByVal idPropertyName As Integer) As String
            ' Collection.Item throws when the fid is unknown.
            Return DirectCast(m_zPropertyDefsByID.Item(idPropertyName.ToString()), CFieldDef).m_sName
        End Function
        Public Function idGetPropertyIDFromName(ByVal sPropertyName As String) As Integer
            ' An unknown name makes p_FieldDef return Nothing, so reading m_fid then throws.
            Return p_FieldDef(sPropertyName).m_fid
        End Function
        Friend Function AddProperty(ByVal fd As CFieldDef) As CFieldDef
            Dim i As Integer = m_zPropertyDefsByID.Count()
            Dim sKey As String
            sKey = fd.m_fid.ToString()

            ' Keyed by fid, so a duplicate fid makes Add throw; After is the current count, which
            ' places the field behind the existing ones.
            m_zPropertyDefsByID.Add(Item:=fd, Key:=sKey, Before:=Nothing, After:=i)

            ' The field records this definition as its container before the length is recomputed
            ' and logged.
            fd.SetEtdContainer(Me)
            RedoReclen()
            g_Log.Log("General", ell.Medium, "Property added '" & fd.m_sMarker & "' reclen up " & fd.p_RecSize.ToString().Trim() & " to " & m_iRecBodyLen.ToString().Trim())

            Return fd
        End Function
        Friend Sub RedoReclen()
            ' The body length is 8, plus each field's p_RecSize and 2 more per field, plus a final
            ' 2; e.g. fields of size 4 and 8 give 8 + 6 + 10 + 2 = 26.
            m_iRecBodyLen = 8

            Dim fd As CFieldDef
            For Each fd In m_zPropertyDefsByID
                m_iRecBodyLen += (fd.p_RecSize + 2)
            Next
            m_iRecBodyLen += 2
        End Sub
        Friend Function AddProperty(ByVal dd As CDataDictionary, ByVal fdesc As CFieldDesc, Optional ByVal fid As Integer = 0) As CFieldDef
            ' Asserts that the name has no leading or trailing spaces; fid 0 is passed on
            ' unchanged to the CFieldDef constructor.
            gAssert(fdesc.m_sName.Length = fdesc.m_sName.Trim().Length, "")
            Dim fd As CFieldDef = New CFieldDef(Me, dd, fdesc, fid)
            AddProperty(fd)
            Return fd
        End Function
    End Class
End Namespace
