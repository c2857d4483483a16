' Holds an editable design image of one element type (a table): its name, uid, colours, flags, the
' uid and name of the element type it was copied from, and three collections of field, calculation
' and parent-property images. An image is built from a live CElementType, read from a binary
' stream, or started from a bare name. Every add path gives the child an id from MakeFieldId when
' it has none; MakeFieldId skips ids already used in any of the three collections and reserved
' ids. Adding or removing fields raises FieldDefImgListChanged and tells the owning dictionary
' image. WriteToBw_io must write values in the same order that the stream constructor reads them
' for version 4357.
Namespace UI_DataDesign
Friend Class CElementTypeImg
    Inherits IXTETO.tags.CTagContainer
    Implements calc.IObjDef

    ''' <summary>
    ''' Copied from the source element type by the CElementType constructor; a zero m_uid_etOriginal
    ''' is what makes p_bIsNewCreation true and p_sOldName return Nothing.
    ''' </summary>
    Friend m_sName_etOriginal As String = ""
    Friend m_uid_etOriginal As Int64 = 0

    ' Aggregated structures
    Friend m_uid As Int64 = 0
    Friend m_sName As String = ""
    ''' <summary>
    ''' Keyed by each field's current name (see AddFieldDefImg), so adding a second field with the
    ''' same name makes Collection.Add throw; lookups by fid scan the list instead.
    ''' </summary>
    Friend m_zFieldDefImgs As New Collection   'Of CFieldDefImg
    ''' <summary>
    ''' Keyed by m_idPropDef as a string, which lets p_CalcPropDefImg(fid) use Contains instead of a
    ''' scan.
    ''' </summary>
    Friend m_zCalcPropDefImgs As New Collection   'Of CCalculationPropdertDef_img
    ''' <summary>
    ''' Also keyed by m_idPropDef as a string, for p_ParentPropDefImg.
    ''' </summary>
    Friend m_zParentPropDefImgs As New Collection   'Of CParentPropDefImg
    Friend m_colorBack As System.Drawing.Color = System.Drawing.Color.White
    Friend m_colorGrid As System.Drawing.Color = GenericUI.Global.k_colorDefaultGrid

    ' Sorting
    Friend m_fidSortedBy As Int32 = 0

    ' Display
    Friend m_ddiParent As CDataDictionaryImg
    ''' <summary>
    ''' Set from the "Tag_HiddenElementType" tag when built from an element type, and stored in both
    ''' stream formats.
    ''' </summary>
    Friend m_bHiden As Boolean = False


    ''' <summary>
    ''' Raised only through OnFieldDefImgListChanged, that is by AddFieldDefImg and
    ''' RemoveFieldDefImg; adding calculation or parent-property images does not raise it.
    ''' </summary>
    Friend Event FieldDefImgListChanged As IXTETO.general.EventType_NoArgs
    Const k_sAddPrompt_ElementType_AddField As String = "Add Column"
    Const k_sAddPrompt_ElementType_AddCalc As String = "Add Calculation Field"
    Const k_sAddPrompt_ElementType_DeleteField As String = "Delete Column"
    
    ''' <summary>
    ''' Depth-first search for a managed field reached through single (non-list) composite
    ''' references. A managed field is returned only when bAlreadyManaged is true, which holds if
    ''' the caller passes True or if some reference field on the path is managed. Example: table A
    ''' has a managed CompRefCol field pointing to B; A's own managed fields are skipped, then B is
    ''' searched with bAlreadyManaged True and B's first managed field is returned. zSafety holds
    ''' the uid strings of tables already on the path, so reference cycles stop; the starting table
    ''' is in it only if the caller put it there.
    ''' </summary>
    Public Function GetNextContainedManagedField(ByVal zSafety As Collection, Optional ByVal bAlreadyManaged As Boolean = False) As CFieldDefImg
        For Each fdi As CFieldDefImg In m_zFieldDefImgs
            If fdi.p_bIsManaged Then
                If bAlreadyManaged Then
                    Return fdi
                End If
            End If

            If fdi.p_dt = calc.EDataType.CompRefCol And fdi.p_etiRef IsNot Nothing And Not fdi.m_FieldDesc.p_bIsRefList Then
                ' A referenced table already on the current path is not entered again.
                If Not zSafety.Contains(fdi.p_etiRef.m_uid.ToString) Then
                    ' The path is copied for each branch, so sibling branches do not see each
                    ' other's tables and the caller's collection is never changed.
                    Dim zSafetyNew As New Collection
                    For Each eti As CElementTypeImg In zSafety
                        zSafetyNew.Add(eti, eti.m_uid.ToString)
                    Next
                    zSafetyNew.Add(fdi.p_etiRef, fdi.p_etiRef.m_uid.ToString)
                    Dim fdiContained As CFieldDefImg = fdi.p_etiRef.GetNextContainedManagedField(zSafetyNew, bAlreadyManaged Or fdi.p_bIsManaged)
                    If fdiContained IsNot Nothing Then
                        Return fdiContained
                    End If
                End If
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Prefers the key field, then the caption field; either may be a column or a calculation. When
    ''' neither exists it falls back to the element-type index id.
    ''' </summary>
    Public Function GetDefaulSortField() As Integer
        If Me.p_FieldOrCalcDefImg(Element.modElement.k_fidKey) IsNot Nothing Then
            Return Element.modElement.k_fidKey
        End If
        If Me.p_FieldOrCalcDefImg(Element.k_fidCaption) IsNot Nothing Then Return Element.k_fidCaption
        Return Element.modElement.k_fid_ElementType_Index  ' default Field ID
    End Function

    ''' <summary>
    ''' Marks a table as being on the current GetRootToSubTable path; it is cleared in Finally, so a
    ''' table reached by two separate paths is searched once on each.
    ''' </summary>
    Private m_bSearchingRoute As Boolean = False

    ''' <summary>
    ''' Depth-first search through CompRefCol fields for a referenced table whose p_id (its m_uid)
    ''' equals uidTarget. On success, each level inserts its field id ahead of those added by deeper
    ''' levels, so zRoute reads from this table downward. Example: A.f1 refers to B and B.f2 refers
    ''' to the target C; B puts f2 in the route, then A puts f1 ahead of it, giving f1, f2. The
    ''' first match in field order wins.
    ''' </summary>
    Public Function GetRootToSubTable(ByRef zRoute As Collection, ByVal uidTarget As Int64) As Boolean
        ' A table already on the current search path is not entered again, so reference cycles end.
        If m_bSearchingRoute Then Return False
        m_bSearchingRoute = True
        Try
        Dim eti As CElementTypeImg = Nothing
        For Each fid As CFieldDefImg In m_zFieldDefImgs
            If fid.p_dt = calc.EDataType.CompRefCol Then
                eti = fid.p_etiRef
                If eti IsNot Nothing Then
                    If eti.p_id = uidTarget Then
                        zRoute.Add(fid.p_id, , 1)
                        Return True
                    Else
                        If eti.GetRootToSubTable(zRoute, uidTarget) Then
                            zRoute.Add(fid.p_id, , 1)
                            Return True
                        End If
                    End If
                End If
            End If
        Next
        Return False
        Finally
            m_bSearchingRoute = False
        End Try
    End Function

    Public Property p_fidSortedBy() As Int32
        Get
            Return m_fidSortedBy
        End Get
        Set(ByVal value As Int32)
            m_fidSortedBy = value
        End Set
    End Property
    ''' <summary>
    ''' Idempotent because of the "Enumeration" tag: once the tag is present the method returns at
    ''' once. Columns removed later are therefore not put back, and the sort field is not reset.
    ''' </summary>
    Public Sub EnsureEnumerationStatus(ByVal Creating As ECreating)
        ' If what we are working on is not yet an enumeration, make it one and limit
        '	the fields that can be modified.
        If IsTag("Enumeration") Then Return

        Me.AddNullTag("Enumeration")

        ' Ensure that there is no 'Title' Column
        If Me.p_FieldDefImg(Element.k_fidCaption) IsNot Nothing Then
            ' Removal is by name, so a calculation with the same name as the caption column is
            ' removed as well, and the list-changed event is raised.
            Me.RemoveFieldDefImg(Me.p_FieldDefImg(Element.k_fidCaption).p_sName)
        End If

        ' Ensure that there is at least a 'Name' column
        If Me.p_FieldDefImg(Element.modElement.k_fidKey) Is Nothing Then
            ' AddKeyFieldDefImg always uses the fixed key fid and a 100-character string type, so
            ' the column is found by p_FieldDefImg(k_fidKey) from then on.
            Dim fdi As CFieldDefImg = Me.AddKeyFieldDefImg( _
                "Name")
            fdi.p_FieldDefFlags = fdi.p_FieldDefFlags Or Element.FFieldDefFlags.LockedDesign
        End If

        ' Ensure that there is a 'InitialDb' column.
        If Me.p_FieldDefImg( _
            Element.modElement.k_fidEnum_InitialDb) Is Nothing Then

            ' The fid is given explicitly, so AddFieldDefImg keeps it instead of generating one;
            ' the string length here is 32.
            Dim fdi As CFieldDefImg = Me.AddFieldDefImg(New CFieldDefImg(New IXTETO.UI_DataDesign.CFieldDescImg( _
                "InitialDb", IXTETO.Calc.EDataType.Str, 32), Element.modElement.k_fidEnum_InitialDb))
            fdi.p_FieldDefFlags = fdi.p_FieldDefFlags Or Element.FFieldDefFlags.LockedDesign
            ' Don't need to set the flag explicitly since the tag setter takes care of it.
            fdi.AddNullTag("HiddenField")
            fdi.AddNullTag("InitToDbId")
        End If

        ' Ensure that there is a 'InitialId' column.
        If Me.p_FieldDefImg( _
            Element.modElement.k_fidEnum_InitialId) Is Nothing Then

            Dim fdi As CFieldDefImg = Me.AddFieldDefImg(New CFieldDefImg(New IXTETO.UI_DataDesign.CFieldDescImg( _
                "InitialId", IXTETO.Calc.EDataType.Int), Element.modElement.k_fidEnum_InitialId))
            fdi.p_FieldDefFlags = fdi.p_FieldDefFlags Or Element.FFieldDefFlags.LockedDesign
            fdi.AddNullTag("HiddenField")
            fdi.AddNullTag("InitToDbId")
        End If

        ' Ensure that there is a sorted by.
        If Me.p_FieldOrCalcDefImg(m_fidSortedBy) Is Nothing Or _
            Creating = ECreating.Yes Then

            ' Runs when the stored sort fid no longer resolves to a field or calculation, for
            ' example after the caption column was removed above, and always when creating.
            m_fidSortedBy = Element.modElement.k_fidKey
        End If
    End Sub

    ''' <summary>
    ''' Passes the list of created images to each calculation term so that it can make its
    ''' references absolute; only calculations are visited, not plain fields.
    ''' </summary>
    Public Sub EnusureCalculationsRelatingToCreatedElements(ByVal zCreatedImgs As ObjectModel.Collection(Of Element.CCreatedImg))
        For Each calc As CCalculationPropdertDef_img In Me.m_zCalcPropDefImgs

            calc.m_term.AssureAbsoluteRefs(zCreatedImgs)
        Next
    End Sub
    ''' <summary>
    ''' Merges another image into this one. It handles fields first, by fid: a fid that is not
    ''' present adds the incoming object itself, which AddFieldDefImg re-parents to this table. A
    ''' fid that is present must be data-compatible and have the same marker; then only its non-data
    ''' features are copied. Calculations, matched by id, are merged only if no field conflicted.
    ''' The first conflict stops the loop and is returned as text; an empty string means success.
    ''' Items merged before a conflict stay merged. An incoming field with a new fid but an existing
    ''' name makes the name-keyed Add throw.
    ''' </summary>
    Public Function MergeWith(ByVal etiNew As CElementTypeImg) As String
        Dim fdiMain As CFieldDefImg
        Dim sError As String = ""
        For Each fdiNew As CFieldDefImg In etiNew.m_zFieldDefImgs
            fdiMain = Me.p_FieldDefImg(fdiNew.m_fid)

            If fdiMain Is Nothing Then
                Me.AddFieldDefImg(fdiNew)

            ElseIf fdiMain.IsDataCompatibleWith(fdiNew) _
                And fdiMain.m_sMarker = fdiNew.m_sMarker Then

                fdiMain.CopyNonDataFeatures(fdiNew)
            Else
                sError = "Conflict in field '" & fdiMain.p_sName & "' of '" & Me.p_sName
                Exit For
            End If
        Next
        If sError = "" Then
            For Each cpdiNew As CCalculationPropdertDef_img In etiNew.m_zCalcPropDefImgs
                Dim cpdiMain As CCalculationPropdertDef_img = Me.p_CalcPropDefImg(cpdiNew.p_id)
                If cpdiMain Is Nothing Then
                    Me.AddCalcPropDefImg(cpdiNew)
                ElseIf cpdiMain.m_sMarker = cpdiNew.m_sMarker Then
                    cpdiMain.CopyFeatures(cpdiNew)
                Else
                    sError = "Conflict in calculation field '" & cpdiMain.p_sName & "' of '" & Me.p_sName
                    Exit For
                End If
            Next
        End If
        Return sError
    End Function
    ''' <summary>
    ''' Sets or clears only the Commitable bit and leaves every other flag bit as it was.
    ''' </summary>
    Public Property p_bIsCommitable() As Boolean
        Get
            Return Me.IsElementTypeFlagsSet(IXTETO.Element.EElementTypeFlags.Commitable)
        End Get

        Set(ByVal value As Boolean)
            If value Then
                Me.m_ElementTypeFlags = Me.m_ElementTypeFlags Or IXTETO.Element.EElementTypeFlags.Commitable
            Else
                Me.m_ElementTypeFlags = Me.m_ElementTypeFlags And (Not IXTETO.Element.EElementTypeFlags.Commitable)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Written as an Int32 in stream version 4357; a version 4356 stream does not contain it, so it
    ''' stays zero.
    ''' </summary>
    Friend m_ElementTypeFlags As Element.EElementTypeFlags

    ''' <summary>
    ''' True when any of the given bits is set, not all of them; passing two flags combined returns
    ''' True if either one is set.
    ''' </summary>
    Public Function IsElementTypeFlagsSet(ByVal ElementTypeFlags As Element.EElementTypeFlags) As Boolean
        Return (Me.m_ElementTypeFlags And ElementTypeFlags) <> 0
    End Function

    ''' <summary>
    ''' Unlike MergeWith, this never reports a conflict: a field or calculation is added only when
    ''' both its id and its name are free here, and it is skipped silently otherwise. Added objects
    ''' are shared with eti, not copied.
    ''' </summary>
    Public Sub MargeFieldsandCalcs(ByVal eti As CElementTypeImg)
        For Each fdi As CFieldDefImg In eti.m_zFieldDefImgs
            If Me.p_FieldDefImg(fdi.m_fid) Is Nothing And Me.p_FieldDefImg(fdi.p_sName) Is Nothing Then
                Me.AddFieldDefImg(fdi)
            End If
        Next
        For Each calc As CCalculationPropdertDef_img In eti.m_zCalcPropDefImgs
            If Me.p_CalcPropDefImg(calc.m_idPropDef) Is Nothing And Me.p_CalcPropDefImg(calc.m_sName) Is Nothing Then
                Me.AddCalcPropDefImg(calc)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Builds a new unkeyed collection on each call, fields first and then calculations; parent
    ''' properties are left out. Changing the result does not change this image.
    ''' </summary>
    Public ReadOnly Property p_zFieldAndCalcImgs() As Collection
        Get
            ' AKA All properties of an element_type_image.
            Dim zFieldAndCalcImgs As New Collection
            For Each field As CFieldDefImg In m_zFieldDefImgs
                zFieldAndCalcImgs.Add(field)
            Next
            For Each calc As CCalculationPropdertDef_img In m_zCalcPropDefImgs
                zFieldAndCalcImgs.Add(calc)
            Next

            Return zFieldAndCalcImgs
        End Get
    End Property

    ''' <summary>
    ''' The marker is converted to a name first, and the name is compared case-insensitively against
    ''' both columns and calculations. fIgnore lets an item being renamed keep its own name. Returns
    ''' a message for a clash; otherwise it returns whatever IsValidLabel gives. This needs
    ''' m_ddiParent for its environment.
    ''' </summary>
    Friend Function IsNewFieldNameOk(ByVal sMarker As String, _
        Optional ByVal fIgnore As Object = Nothing) As String

        Dim sFieldName As String = Element.MarkerToName(sMarker)

        Dim fieldExisting As CFieldDefImg = Me.p_FieldDefImg(sFieldName)
        If fieldExisting IsNot Nothing And Not fieldExisting Is fIgnore Then
            Return "Name is already in use by an existing Column"
        End If

        Dim calcExisting As CCalculationPropdertDef_img = Me.p_CalcPropDefImg(sFieldName)
        If calcExisting IsNot Nothing And Not calcExisting Is fIgnore Then
            Return "Name is already in use by an existing 'Derived' column"
        End If
        Return Calc.IsValidLabel(m_ddiParent.m_env, sFieldName, IXTETO.General.modGeneral.EAllowSpaces.No, "label")
    End Function

    Friend Sub EnsureFieldReferences()
        For Each fdi As CFieldDefImg In Me.m_zFieldDefImgs
            fdi.EnsureFieldReferences()
        Next
    End Sub

    ''' <summary>
    ''' The base tag data comes first, then the format number 4357, then scalars in the order the
    ''' 4357 branch of the stream constructor reads them. Next come the field list, the 9876 marker,
    ''' the calculations and the parent properties, each list preceded by its count. The integer
    ''' literals and Count are Int32, so each takes four bytes, matching ReadInt32.
    ''' </summary>
    Friend Overloads Overrides Sub WriteToBw_io(ByVal bw As System.IO.BinaryWriter)
        MyBase.WriteToBw_io(bw)
        ' Dec 09 - changed version
        bw.Write(4357)
        bw.Write(Me.m_uid)
        bw.Write(Me.m_sName)
        bw.Write(IXTETO.General.modGeneral.ColorToI64(Me.m_colorBack))
        bw.Write(IXTETO.General.modGeneral.ColorToI64(Me.m_colorGrid))
        bw.Write(CType(Me.m_ElementTypeFlags, Int32))
        bw.Write(Me.m_bHiden)
        bw.Write(Me.m_sName_etOriginal)
        bw.Write(Me.m_uid_etOriginal)

        ' Write the field defs.
        bw.Write(m_zFieldDefImgs.Count)
        For Each fieldImg As CFieldDefImg In m_zFieldDefImgs
            fieldImg.WriteToBw_io(bw)
        Next

        bw.Write(9876)      ' For validation.

        ' Write the calculation properties.
        bw.Write(Me.m_zCalcPropDefImgs.Count)
        For Each calc As CCalculationPropdertDef_img In Me.m_zCalcPropDefImgs
            calc.WriteToBw_io(bw)
        Next

        ' Write the parent property images.
        bw.Write(Me.m_zParentPropDefImgs.Count)
        For Each ppdi As IXTETO.Element.CParentPropDefImg In Me.m_zParentPropDefImgs
            ppdi.WriteToBw_io(bw)
        Next
    End Sub

    ''' <summary>
    ''' The base constructor reads the tag data before the format number. Version 4356 differs from
    ''' 4357 only in lacking the flags Int32; any other number throws IOException. m_ddiParent is
    ''' set before the collections are read, so AddParentPropDefImg copies it onto each parent
    ''' property and the list-changed notifications for each field reach the dictionary image.
    ''' </summary>
    Public Sub New(ByVal env As calc.IEnv, ByVal ddiParent As CDataDictionaryImg, ByVal br As System.IO.BinaryReader)
        MyBase.New(br)

        Select Case br.ReadInt32
            Case 4356   ' added field defs to elementtype.

                Me.m_ddiParent = ddiParent
                ' Read aggregate data.
                Me.m_uid = br.ReadInt64
                Me.m_sName = br.ReadString
                Me.m_colorBack = IXTETO.General.modGeneral.ColorFromI64(br.ReadInt64)
                Me.m_colorGrid = IXTETO.General.modGeneral.ColorFromI64(br.ReadInt64)
                Me.m_bHiden = br.ReadBoolean
                Me.m_sName_etOriginal = br.ReadString
                Me.m_uid_etOriginal = br.ReadInt64

                ' Read aggregate collections.
                Dim i As Int32 = 0

                ' Read FieldDefs
                Dim cFieldDefs As Int32 = br.ReadInt32
                For i = 1 To cFieldDefs
                    Me.AddFieldDefImg(New CFieldDefImg(env, ddiParent, Me, br))
                Next
                ' Checks that the next Int32 is the 9876 marker written after the field list, so
                ' that a field list which read the wrong amount of data is noticed before the
                ' calculations are read.
                IXTETO.General.modGeneral.CheckInt_io(br, 9876)

                ' Read calculations
                Dim cCalcDef As Int32 = br.ReadInt32
                For i = 1 To cCalcDef
                    Me.AddCalcPropDefImg(New CCalculationPropdertDef_img(env, Me, br))
                Next

                ' Read parent properties.
                Dim cParentPropDef As Int32 = br.ReadInt32
                For i = 1 To cParentPropDef
                    Me.AddParentPropDefImg(New IXTETO.Element.CParentPropDefImg(br, ddiParent))
                Next

            Case 4357   ' added element type flags (after 4356)

                Me.m_ddiParent = ddiParent
                ' Read aggregate data.
                Me.m_uid = br.ReadInt64
                Me.m_sName = br.ReadString
                Me.m_colorBack = IXTETO.General.modGeneral.ColorFromI64(br.ReadInt64)
                Me.m_colorGrid = IXTETO.General.modGeneral.ColorFromI64(br.ReadInt64)
                ' The only line that differs from the 4356 branch.
                Me.m_ElementTypeFlags = CType(br.ReadInt32, Element.EElementTypeFlags)
                Me.m_bHiden = br.ReadBoolean
                Me.m_sName_etOriginal = br.ReadString
                Me.m_uid_etOriginal = br.ReadInt64

                ' Read aggregate collections.
                Dim i As Int32 = 0

                ' Read FieldDefs
                Dim cFieldDefs As Int32 = br.ReadInt32
                For i = 1 To cFieldDefs
                    Me.AddFieldDefImg(New CFieldDefImg(env, ddiParent, Me, br))
                Next
                IXTETO.General.modGeneral.CheckInt_io(br, 9876)

                ' Read calculations
                Dim cCalcDef As Int32 = br.ReadInt32
                For i = 1 To cCalcDef
                    Me.AddCalcPropDefImg(New CCalculationPropdertDef_img(env, Me, br))
                Next

                ' Read parent properties.
                Dim cParentPropDef As Int32 = br.ReadInt32
                For i = 1 To cParentPropDef
                    Me.AddParentPropDefImg(New IXTETO.Element.CParentPropDefImg(br, ddiParent))
                Next

            Case Else
                Throw New IO.IOException("Could not load row type.  Corruption")
        End Select
    End Sub

    ''' <summary>
    ''' Linear search for the first parent-property image whose container uid matches; Nothing if
    ''' there is none.
    ''' </summary>
    Friend Function GetParentPropDefFromTargetParentUid(ByVal uidParent As Int64) As IXTETO.Element.CParentPropDefImg
        For Each ppdi As IXTETO.Element.CParentPropDefImg In Me.m_zParentPropDefImgs
            If ppdi.m_uidEtContainer = uidParent Then Return ppdi
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' First half of a mark pass: clear every active mark, then call EnsureParentProperty for each
    ''' parent still present. Entries left inactive are not removed here.
    ''' </summary>
    Friend Sub ResetParentProperties()
        For Each ppdi As IXTETO.Element.CParentPropDefImg In Me.m_zParentPropDefImgs
            ppdi.m_bActive = False
        Next
    End Sub
    ''' <summary>
    ''' Reuses the existing entry for this parent table's uid or creates one with a fresh field id,
    ''' and marks it active in either case.
    ''' </summary>
    Friend Sub EnsureParentProperty(ByVal enti As CElementTypeImg)
        Dim ppdi As IXTETO.Element.CParentPropDefImg = Me.GetParentPropDefFromTargetParentUid( _
            enti.m_uid)
        If ppdi Is Nothing Then
            ppdi = New IXTETO.Element.CParentPropDefImg(enti.m_uid, MakeFieldId(), True, Me.m_ddiParent)
            Me.AddParentPropDefImg(ppdi)
        End If
        ppdi.m_bActive = True
    End Sub
    ''' <summary>
    ''' Builds a calculation image with a fresh id from MakeFieldId and this table's name, then
    ''' registers it through AddCalcPropDefImg.
    ''' </summary>
    Friend Function AddCalcDefImg(ByVal sName As String, ByVal sHint As String, ByVal term As calc.CTerm, _
        ByVal sTypedFormat As String, _
        ByVal FieldDefFlags As IXTETO.Element.FFieldDefFlags, ByVal fdiCache As Int32 _
        ) As CCalculationPropdertDef_img

        Return AddCalcPropDefImg(New CCalculationPropdertDef_img(Me, Me.m_sName, sName, sHint, Me.MakeFieldId(), term, sTypedFormat, _
            FieldDefFlags, fdiCache))
    End Function
    ''' <summary>
    ''' Asserts that this image matches a live element type: the same uid (checked only when this
    ''' image has one), the same number of fields, and each fid present in et. Each field is then
    ''' checked recursively.
    ''' </summary>
    Friend Sub TestValidate(ByVal et As IXTETO.Element.CElementType)
        If Me.m_uid <> 0 Then
            IXTETO.General.modGeneral.gAssert(et.m_uid = Me.m_uid, "")
        End If
        IXTETO.General.modGeneral.gAssert(m_zFieldDefImgs.Count = et.p_zFieldDefs.Count, "")

        For Each fdi As CFieldDefImg In Me.m_zFieldDefImgs
            Dim def As IXTETO.Element.CFieldDef = et.p_FieldDef(fdi.m_fid)
            IXTETO.General.modGeneral.gAssert(def IsNot Nothing, "")
            fdi.TestValidate(def)
        Next
    End Sub
    Public Sub New(ByVal sName As String, Optional ByVal uid As Int64 = 0)
        Me.m_sName = sName
        Me.m_uid = uid
    End Sub
    Public Sub New()
    End Sub

    Public ReadOnly Property p_sOldName() As String
        Get
            If Not Me.p_bIsNewCreation Then
                Return Me.m_sName_etOriginal
            Else
                Return Nothing
            End If
        End Get
    End Property
    ''' <summary>
    ''' Default property; a linear scan that returns the first field with this fid, or Nothing.
    ''' </summary>
    Default Friend Overloads ReadOnly Property p_FieldDefImg(ByVal fid As Int32) As CFieldDefImg
        Get
            For Each fdi As CFieldDefImg In m_zFieldDefImgs
                If fdi.m_fid = fid Then
                    Return fdi
                End If
            Next
            Return Nothing
        End Get
    End Property
    ''' <summary>
    ''' The name match is case-insensitive because both sides are lower-cased; this compares the
    ''' field description's name, not the original name.
    ''' </summary>
    Default Friend Overloads ReadOnly Property p_FieldDefImg(ByVal sFieldDef As String) As CFieldDefImg
        Get
            For Each fdi As CFieldDefImg In m_zFieldDefImgs
                If fdi.m_FieldDesc.m_sName.ToLower = sFieldDef.ToLower Then
                    Return fdi
                End If
            Next
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property p_bIsNewCreation() As Boolean
        Get
            Return Me.m_uid_etOriginal = 0
        End Get
    End Property

    ''' <summary>
    ''' Raises this image's own event first, then forwards the rename to the dictionary image if one
    ''' is set.
    ''' </summary>
    Friend Sub Event_NameChanged(ByVal sOldName As String, ByVal sNewName As String)
        Me.OnElementDefImgNameChanged(New System.EventArgs)
        If Me.m_ddiParent IsNot Nothing Then
            Me.m_ddiParent.Event_ElementTypeImgNameChanged(sOldName, sNewName)
        End If
    End Sub

    Friend Event Event_ElementDefImgNameChanged As IXTETO.general.EventType_NoArgs

    Friend Sub OnElementDefImgNameChanged(ByVal e As System.EventArgs)
        RaiseEvent Event_ElementDefImgNameChanged(Me, e)
    End Sub

    ''' <summary>
    ''' Builds images from the live definitions, using m_ddiParent as it is at the time of the call.
    ''' When called from the constructor, m_ddiParent is not yet set, which is why SetDdiParent runs
    ''' afterward.
    ''' </summary>
    Friend Sub LoadFieldDefenitions(ByVal et As IXTETO.Element.CElementType)
        Dim fdi As IXTETO.Element.CFieldDef
        For Each fdi In et.p_zFieldDefs
            Me.AddFieldDefImg(New CFieldDefImg(fdi, Me.m_ddiParent))
        Next

        Dim cpd As IXTETO.Element.CCalculationPropertyDef
        For Each cpd In et.p_zCalcPropDefs
            Me.AddCalcPropDefImg(New CCalculationPropdertDef_img(Me, et.m_sName, cpd))
        Next

        ' Load parent properties
        Dim ppdi As IXTETO.Element.CParentrPropDef
        For Each ppdi In et.p_zParentPropDefs
            Me.AddParentPropDefImg(New IXTETO.Element.CParentPropDefImg(ppdi, Me.m_ddiParent))
        Next

    End Sub


    Public Enum EWithFields
        Yes
        No
    End Enum
    ''' <summary>
    ''' Scalars are copied only when et is not Nothing. Fields are loaded before SetDdiParent, so no
    ''' dictionary notification happens while loading; SetDdiParent then fixes the parent reference
    ''' on field and parent-property images. Tags are copied last.
    ''' </summary>
    Public Sub New(ByVal ddiParent As CDataDictionaryImg, ByVal et As IXTETO.Element.CElementType, ByVal WithFields As EWithFields)
        MyBase.New(et)

        If et IsNot Nothing Then
            Me.m_uid = et.m_uid
            Me.m_sName = et.m_sName
            Me.m_colorBack = et.m_colorBack
            Me.m_colorGrid = et.m_colorGrid
            Me.m_sName_etOriginal = et.p_sName
            Me.m_uid_etOriginal = et.m_uid
            Me.m_bHiden = et.IsTag("Tag_HiddenElementType")
            Me.m_ElementTypeFlags = et.p_ElementTypeFlags

            ' Get the Sorting information
            Me.m_fidSortedBy = et.p_fidSortedBy
        End If

        If WithFields = EWithFields.Yes Then
            LoadFieldDefenitions(et)
        End If
        Me.SetDdiParent(ddiParent)
        Me.SetTags(et)
    End Sub

    ''' <summary>
    ''' Pushes the dictionary image down to every field and parent-property image; calculation
    ''' images are not touched.
    ''' </summary>
    Public Sub SetDdiParent(ByVal ddiParent As CDataDictionaryImg)
        Me.m_ddiParent = ddiParent
        For Each fdi As CFieldDefImg In Me.m_zFieldDefImgs
            fdi.m_ddi = ddiParent
        Next
        For Each fdi As IXTETO.Element.CParentPropDefImg In Me.m_zParentPropDefImgs
            fdi.m_ddiParent = ddiParent
        Next
    End Sub

    ''' <summary>
    ''' Raises the local event, then notifies the dictionary image when there is one.
    ''' </summary>
    Protected Overridable Sub OnFieldDefImgListChanged(ByVal e As EventArgs)
        RaiseEvent FieldDefImgListChanged(Me, e)
        If m_ddiParent IsNot Nothing Then
            m_ddiParent.Event_ElementTypeFieldDefListChanged(Me)
        End If
    End Sub

    ''' <summary>
    ''' Matches on m_sOriginalName, case-insensitively, so a field renamed during editing can still
    ''' be found by its name from before the edit.
    ''' </summary>
    Friend Function FindFieldDefImgFromOriginalName(ByVal sField As String) As CFieldDefImg
        For Each fdi As CFieldDefImg In m_zFieldDefImgs
            If fdi.m_sOriginalName.ToLower = sField.ToLower Then
                Return fdi
            End If
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Collection keys cannot change, so the field list is rebuilt in the same order, keyed by each
    ''' field's current name; the rename is then forwarded to m_ddiParent. A rename that leaves two
    ''' fields with the same name makes the rebuild throw.
    ''' </summary>
    Friend Sub Event_FieldDefImgNameChanged(ByVal sOldName As String, ByVal sNewName As String)

        Dim zCopy As Collection = m_zFieldDefImgs
        m_zFieldDefImgs = New Collection

        For Each field As CFieldDefImg In zCopy

            m_zFieldDefImgs.Add(field, field.m_FieldDesc.m_sName)
        Next
        m_ddiParent.Event_FieldDefImgNameChanged(sOldName, sNewName)
    End Sub
    ''' <summary>
    ''' Fields are checked before calculations, so if both share a fid the field is returned.
    ''' </summary>
    Friend ReadOnly Property p_FieldOrCalcDefImg(ByVal fid As Int32) As IFieldImg
        Get
            Dim field As IFieldImg = Me.p_FieldDefImg(fid)
            If field Is Nothing Then
                field = Me.p_CalcPropDefImg(fid)
            End If
            Return field
        End Get
    End Property
    ''' <summary>
    ''' Same order as the fid version, but by case-insensitive name.
    ''' </summary>
    Friend ReadOnly Property p_FieldOrCalcDefImg(ByVal sPropDef As String) As Object
        Get
            Dim field As Object = Me.p_FieldDefImg(sPropDef)
            If field Is Nothing Then
                field = Me.p_CalcPropDefImg(sPropDef)
            End If
            Return field
        End Get
    End Property
    Friend Function IsFieldOrCalcDef(ByVal sPropDef As String) As Boolean
        Return Me.p_FieldOrCalcDefImg(sPropDef) IsNot Nothing
    End Function

    ''' <summary>
    ''' Rebuilds both collections and drops every field and every calculation whose name matches
    ''' case-insensitively. Calculations are re-keyed by id, as AddCalcPropDefImg does. The
    ''' list-changed event is raised once, even when nothing matched.
    ''' </summary>
    Friend Sub RemoveFieldDefImg(ByVal sFieldDefImg As String)

        ' Remove any field which's name matches.
        Dim zOldFields As Collection = m_zFieldDefImgs
        m_zFieldDefImgs = New Collection

        For Each fieldSearch As CFieldDefImg In zOldFields

            If fieldSearch.m_FieldDesc.m_sName.ToLower = sFieldDefImg.ToLower Then
                ' Don't add.
            Else
                m_zFieldDefImgs.Add(fieldSearch, fieldSearch.m_FieldDesc.m_sName)
            End If
        Next

        ' Remove any calculations
        zOldFields = m_zCalcPropDefImgs
        m_zCalcPropDefImgs = New Collection

        For Each calc As CCalculationPropdertDef_img In zOldFields
            If calc.m_sName.ToLower = sFieldDefImg.ToLower Then
                ' Don't add.
            Else
                m_zCalcPropDefImgs.Add(calc, calc.m_idPropDef.ToString)
            End If
        Next

        Me.OnFieldDefImgListChanged(New System.EventArgs)
    End Sub

    ''' <summary>
    ''' Keyed lookup on the id string, so no scan is needed.
    ''' </summary>
    Public ReadOnly Property p_CalcPropDefImg(ByVal fid As Int32) As CCalculationPropdertDef_img
        Get
            If m_zCalcPropDefImgs.Contains(fid.ToString) Then
                Return CType(m_zCalcPropDefImgs(fid.ToString), CCalculationPropdertDef_img)
            Else
                Return Nothing
            End If
        End Get
    End Property
    Public ReadOnly Property p_CalcPropDefImg(ByVal sPropDef As String) As CCalculationPropdertDef_img
        Get
            For Each cpi As CCalculationPropdertDef_img In m_zCalcPropDefImgs
                If cpi.m_sName.ToLower = sPropDef.ToLower Then
                    Return cpi
                End If
            Next
            Return Nothing
        End Get
    End Property
    ''' <summary>
    ''' Keyed lookup on the parent property's id string.
    ''' </summary>
    Public ReadOnly Property p_ParentPropDefImg(ByVal fid As Int32) As IXTETO.Element.CParentPropDefImg
        Get
            If m_zParentPropDefImgs.Contains(fid.ToString) Then
                Return CType(m_zParentPropDefImgs(fid.ToString), IXTETO.Element.CParentPropDefImg)
            Else
                Return Nothing
            End If
        End Get
    End Property
    ''' <summary>
    ''' True when the id is used by any of the three collections; MakeFieldId relies on this.
    ''' </summary>
    Friend Function IsSub(ByVal fid As Int32) As Boolean
        If Me.p_FieldDefImg(fid) IsNot Nothing Then Return True
        If Me.p_CalcPropDefImg(fid) IsNot Nothing Then Return True
        If Me.p_ParentPropDefImg(fid) IsNot Nothing Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Draws candidates until one is neither used in this table nor reserved. When the macro
    ''' manager's mode is not None, candidates come from its incremental generator; otherwise they
    ''' come from MakePositiveUid32. The loop has no limit and ends only when a free id is found.
    ''' </summary>
    Friend Function MakeFieldId() As Int32
        While True

            Dim fid As Int32

            If Macro.Macro.g_MacroManager.p_mode <> Macro.CMacroManager.EMode.None Then
                fid = Macro.Macro.g_MacroManager.GetNextRndIncremental
            Else

                fid = IXTETO.General.modGeneral.MakePositiveUid32()
            End If

            If Not Me.IsSub(fid) And Not IXTETO.Element.modElement.IsReservedFid(fid) Then
                Return fid
            End If
        End While
    End Function

    ''' <summary>
    ''' With no marker the column is named "Title"; its fid is always the fixed key fid.
    ''' </summary>
    Friend Function AddKeyFieldDefImg(Optional ByVal sMarker As String = "") As CFieldDefImg
        If sMarker = "" Then sMarker = "Title"
        Dim fdi As CFieldDefImg = _
            New CFieldDefImg(New CFieldDescImg(sMarker, IXTETO.Calc.EDataType.Str, 100), _
                Element.modElement.k_fidKey)
        Return AddFieldDefImg(fdi)
    End Function
    ''' <summary>
    ''' A zero fid gets a fresh id; a non-zero fid is kept without a uniqueness check. The field is
    ''' re-parented to this table, added under its current name (a duplicate name throws), and the
    ''' list-changed event is raised.
    ''' </summary>
    Friend Function AddFieldDefImg(ByVal fdi As CFieldDefImg) As CFieldDefImg
        If fdi.m_fid = 0 Then
            fdi.m_fid = Me.MakeFieldId
        End If

        ' Setup the element_type_image parent of the new field.
        fdi.SetEtiParent(Me)

        ' Add it, the the collections.
        Me.m_zFieldDefImgs.Add(fdi, fdi.m_FieldDesc.m_sName)

        ' Signal that a change event that the list of fields has changed.
        Me.OnFieldDefImgListChanged(New System.EventArgs)

        ' Return the value for convienience.
        Return fdi
    End Function
    ''' <summary>
    ''' Re-parents the calculation and keys it by its id string, so a duplicate id throws; no
    ''' list-changed event is raised.
    ''' </summary>
    Friend Function AddCalcPropDefImg(ByVal cpdi As CCalculationPropdertDef_img) As CCalculationPropdertDef_img
        If cpdi.m_idPropDef = 0 Then cpdi.m_idPropDef = Me.MakeFieldId

        ' Add it to the Current ElementTypeImg Calculated Fields Collection. 
        cpdi.SetParentEti(Me)
        m_zCalcPropDefImgs.Add(cpdi, cpdi.m_idPropDef.ToString)

        Return cpdi
    End Function

    ''' <summary>
    ''' The dictionary image is assigned before the id, so even a parent property read from a stream
    ''' points at this table's dictionary.
    ''' </summary>
    Friend Sub AddParentPropDefImg(ByVal ppdi As IXTETO.Element.CParentPropDefImg)
        ppdi.m_ddiParent = Me.m_ddiParent

        If ppdi.m_idPropDef = 0 Then
            ppdi.m_idPropDef = Me.MakeFieldId
        End If

        Me.m_zParentPropDefImgs.Add(ppdi, ppdi.m_idPropDef.ToString)
    End Sub

    Friend Overrides Sub OnTagsDirty()
        ' We don't need to do anything here right now.
    End Sub

    Public ReadOnly Property p_Flags() As calc.EObjDefFlags Implements calc.IObjDef.p_Flags
        Get
            IXTETO.General.gStop()
            Return calc.EObjDefFlags.None
        End Get
    End Property

    ''' <summary>
    ''' The uid doubles as the object id, so a new image created with uid 0 reports 0.
    ''' </summary>
    Public ReadOnly Property p_id() As Int64 Implements calc.IObjDef.p_id
        Get
            Return Me.m_uid
        End Get
    End Property

    ''' <summary>
    ''' An image acts as its own ghost.
    ''' </summary>
    Public ReadOnly Property p_odGhost() As calc.IObjDef Implements calc.IObjDef.p_odGhost
        Get
            Return Me
        End Get
    End Property

    ''' <summary>
    ''' Two reserved ids produce a new CPropDef on each call: the integer "id" property and
    ''' "ParentList", a CompRefCol typed with this table's own uid. Any other id is looked up as a
    ''' field, then a calculation, then a parent property; Nothing means the id is unknown here.
    ''' </summary>
    Public ReadOnly Property p_Prop(ByVal id As Int32) As calc.IPropDef Implements calc.IObjDef.p_Prop
        Get
            If id = Element.modElement.k_fid_ElementType_Index Then
                Return New IXTETO.Calc.CPropDef(Me.m_ddiParent, Element.modElement.k_fid_ElementType_Index, _
                    "id", _
                    New IXTETO.Calc.CDataType(IXTETO.Calc.EDataType.Int), "", IXTETO.Calc.EPropertyHardness.Hard, _
                    IXTETO.Calc.EPropDefFlags.OnList Or IXTETO.Calc.EPropDefFlags.LockedDesign)
            ElseIf id = Element.modElement.k_fid_ElementType_ParentList Then
                Return New IXTETO.Calc.CPropDef(Me.m_ddiParent, Element.modElement.k_fid_ElementType_ParentList, _
                    "ParentList", _
                    New IXTETO.Calc.CDataType(IXTETO.Calc.EDataType.CompRefCol, Me.m_uid), "", IXTETO.Calc.EPropertyHardness.Hard, _
                    IXTETO.Calc.EPropDefFlags.OnList Or IXTETO.Calc.EPropDefFlags.LockedDesign)
            Else
                Dim o As Object = Me.p_FieldOrCalcDefImg(id)
                If o IsNot Nothing Then


                    If IXTETO.General.modGeneral.IsType(o, GetType(CFieldDefImg)) Then
                        Return CType(o, CFieldDefImg)
                    ElseIf IXTETO.General.modGeneral.IsType(o, GetType(CCalculationPropdertDef_img)) Then
                        Return CType(o, CCalculationPropdertDef_img)
                    End If
                End If
                Dim pd As calc.IPropDef = Me.p_ParentPropDefImg(id)
                If pd IsNot Nothing Then Return pd
            End If
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property p_Prop(ByVal sName As String) As calc.IPropDef Implements calc.IObjDef.p_Prop
        Get
            IXTETO.General.gStop()
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property p_sName() As String Implements calc.IObjDef.p_sName
        Get
            Return Me.m_sName
        End Get
    End Property

    Public ReadOnly Property p_zPropDefs() As Collection Implements calc.IObjDef.p_zPropDefs
        Get
            IXTETO.General.gStop()
            Return New Collection
        End Get
    End Property
End Class
End Namespace
