' An abstract base for a column property editor: it holds a store, a calc environment and an
' editable data-dictionary image (m_ddi), plus snapshots of the column being edited that derived
' classes fill in. DoPropertyPageWork builds two paragraphs in a dialog container, a
' field-definition paragraph (c_PFD) and a format paragraph (c_PF). Most read-only properties
' forward to c_PFD and return Nothing or a default until that paragraph exists. On commit,
' ApplyFieldDefPropertyChangesToDataDictionary_Val compares the edited values with the snapshots,
' then either removes the field and re-adds it through AddFieldDefToDataDictionary_Val or patches
' the existing image in place, and pushes the image to the store through
' m_ddi.ApplyChanges_Att_Vali. RedoFormatPage runs after the paragraphs are built and whenever
' c_PFD raises its data-type or format-assumption events, so the format paragraph keeps matching
' the chosen data type.
Namespace UI_IntegralDd
    ''' <summary>
    ''' Derived classes must supply p_Weight and may override p_sdeOriginal, p_sdcOriginal and
    ''' p_idOriginal. Apart from m_dtOriginalHardCalcPropContext, this class never assigns the
    ''' m_...Original snapshot fields, so they keep their declared defaults unless a derived class
    ''' sets them.
    ''' </summary>
    Friend MustInherit Class CViewItemProperties
        Implements IXTETO.UI_Page.IEditableProperties

        ''' <summary>
        ''' The store is the source of the data dictionary, the environment used for FieldDef
        ''' formats in RedoFormatPage, and the owner of the write session opened after an
        ''' enumeration change.
        ''' </summary>
        Protected m_store As IXTETO.Store.CStore
        Protected m_env As IXTETO.calc.IEnv
        ''' <summary>
        ''' Built in New from the store's data dictionary. Every add, remove and patch in this class
        ''' goes to this image, and reaches the store only through ApplyChanges_Att_Vali.
        ''' </summary>
        Protected m_ddi As IXTETO.UI_DataDesign.CDataDictionaryImg
        ''' <summary>
        ''' The element type whose columns are edited. Its name locates the view image (etiCalcView)
        ''' in m_ddi, and New reads its p_id, so it must not be Nothing.
        ''' </summary>
        Protected m_etContext As IXTETO.Element.CElementType = Nothing
        ''' <summary>
        ''' Passed unchanged to the field-definition paragraph when it is created.
        ''' </summary>
        Protected m_odCalcContext As IXTETO.calc.IObjDef
        ''' <summary>
        ''' Set only when DoPropertyPageWork receives the SetParrent request.
        ''' </summary>
        Protected WithEvents m_Container As UI_Page.WGenericDlg_EPContainer
        'The Container form that control the page.

        Protected m_VisibleAs As EVisibleAs = EVisibleAs.Paragraph

        ''' <summary>
        ''' When set, it is called with the old property name and the new field name just before a
        ''' structurally changed property is removed from the view image.
        ''' </summary>
        Protected m_SubstiutionHandler As mod_IntegralDD.PrepareForFieldSubstitution = Nothing
        ''' <summary>
        ''' Stored by New and exposed through p_zMarkers; this class does not read it otherwise.
        ''' </summary>
        Protected m_zMarkers As Microsoft.VisualBasic.Collection
        ''' <summary>
        ''' Selects which snapshot p_pdOriginal returns and which change test the apply method uses.
        ''' While it is None, p_pdOriginal is Nothing, so applying always adds a new column.
        ''' </summary>
        Protected m_PropertyEditType As EPropertyEditType = EPropertyEditType.None

        ''' <summary>
        ''' When RedoFormatPage resets the format type without building a lookup path, it uses this
        ''' string as the format.
        ''' </summary>
        Protected m_sOriginalTypedFormat As String = ""
        Protected m_sOriginalMarker As String = ""
        Protected m_sOriginalHint As String = ""

        ''' <summary>
        ''' Compared with the paragraph's calc flag. Any difference counts as a structural change
        ''' for a standard or title field.
        ''' </summary>
        Protected m_bOriginalIsCalcField As Boolean = False
        Protected m_edtOriginal As calc.EDataType = calc.EDataType.none

        Protected m_rcldOriginal As Store.CRecursiveCompListDef

        ''' <summary>
        ''' Set in New to an Obj data type that carries the context element type's id.
        ''' </summary>
        Protected m_dtOriginalHardCalcPropContext As IXTETO.calc.CDataType
        Protected m_dtOriginalCalcPropCache As IXTETO.calc.CDataType
        Friend m_bOriginallyFreezable As Boolean = False

        ''' <summary>
        ''' Returned by p_pdOriginal for FieldDef_Calc. Its p_id also locates the calculation image
        ''' to patch when a calc field is edited in place.
        ''' </summary>
        Protected m_CalculationPropertyDef As Element.CCalculationPropertyDef = Nothing
        Protected m_cpdOriginal As Element.CCalculationPropertyDef = Nothing
        Protected m_fdOriginal As IXTETO.Element.CFieldDef = Nothing
        Protected m_termOriginal As IXTETO.calc.CTerm = Nothing
        Protected m_pdViewOriginal As IXTETO.calc.IPropDef = Nothing
        Protected m_bDisplayAsTable_Original As Boolean = False

        ''' <summary>
        ''' Both paragraphs are created on the AddPropertyParagraphs request, so they are Nothing
        ''' before it. The two c_PFD events are handled at the end of the class by rerunning
        ''' RedoFormatPage.
        ''' </summary>
        Protected WithEvents c_PFD As WNamed_Props_FieldDef
        Protected WithEvents c_PF As GenericUI.ViewManagement.WNamed_Props_Format

        ''' <summary>
        ''' Passed to the field-definition paragraph as its weight when DoPropertyPageWork creates
        ''' it.
        ''' </summary>
        Public MustOverride ReadOnly Property p_Weight() As UI_General.EWeight


        ''' <summary>
        ''' Returns Nothing when there is no field-definition paragraph or when that paragraph
        ''' yields no descriptor.
        ''' </summary>
        Public Function MakeCalcGridDesc() As IXTETO.UI_Sparse.CSparseDesc_Calc
            If c_PFD Is Nothing Then
                Return Nothing
            End If
            Dim sdcInner As UI_Sparse.CSparseDesc_Calc = c_PFD.MakeCalcGridDesc()
            If Not sdcInner Is Nothing Then
                ' Uses the derived typed format, so a tabled object collection gets "LT" or "LTA"
                ' here rather than the format paragraph's raw string.
                Dim tf As String = p_sTypedFormat
                ' The descriptor keeps whatever format the paragraph gave it unless the format
                ' paragraph exists.
                If Not c_PF Is Nothing Then
                    sdcInner.m_sTypedFormat = tf

                End If
            End If
            Return sdcInner
        End Function
        ''' <summary>
        ''' The base class has no snapshot descriptor; overriding classes supply one.
        ''' </summary>
        Public Overridable ReadOnly Property p_sdeOriginal() As UI_Sparse.CSparseDesc_Edit
            Get
                Return Nothing
            End Get
        End Property
        Public Overridable ReadOnly Property p_sdcOriginal() As UI_Sparse.CSparseDesc_Calc
            Get
                Return Nothing
            End Get
        End Property
        ''' <summary>
        ''' This property and the two after it read the managed-binding details from the
        ''' field-definition paragraph, and return Nothing before it exists.
        ''' </summary>
        Public ReadOnly Property p_fdBoundManagedField() As Element.CFieldDef
            Get
                If c_PFD Is Nothing Then
                    Return Nothing
                Else
                    Return c_PFD.p_fdBoundManagedField
                End If
            End Get
        End Property
        Public ReadOnly Property p_sBoundManagedField() As String
            Get
                If c_PFD Is Nothing Then
                    Return Nothing
                Else
                    Return c_PFD.p_sBoundManagedField
                End If
            End Get
        End Property
        Public ReadOnly Property p_sBoundManagedCell() As String
            Get
                If c_PFD Is Nothing Then
                    Return Nothing
                Else
                    Return c_PFD.p_sBoundManagedCell
                End If
            End Get
        End Property
        Public ReadOnly Property p_pdViewOriginal() As IXTETO.calc.IPropDef
            Get
                Return m_pdViewOriginal
            End Get
        End Property
        Public ReadOnly Property p_InputDesc() As IXTETO.UI_Clause.CInputDesc
            Get
                ' Reads c_PFD and c_PF with no Nothing check, so it is only usable after the
                ' paragraphs are built.
                Dim idRet As IXTETO.UI_Clause.CInputDesc = c_PFD.p_InputDesc
                If Not idRet Is Nothing Then
                    ' Stamps the format paragraph's own string, not the derived p_sTypedFormat, so
                    ' the "LT"/"LTA" override does not reach input descriptors.
                    idRet.m_sTypedFormat = c_PF.p_sTypedFormat
                End If
                Return idRet
            End Get
        End Property
        Public Overridable ReadOnly Property p_idOriginal() As UI_Clause.CInputDesc
            Get
                Return Nothing
            End Get
        End Property
        Public ReadOnly Property p_cpdOriginal() As Element.CCalculationPropertyDef
            Get
                Return m_cpdOriginal
            End Get
        End Property
        Public ReadOnly Property p_dtOriginalHardCalcPropContext() As calc.CDataType
            Get
                Return m_dtOriginalHardCalcPropContext
            End Get
        End Property
        Public ReadOnly Property p_dtOriginalCalcPropCache() As calc.CDataType
            Get
                Return m_dtOriginalCalcPropCache
            End Get
        End Property
        Public ReadOnly Property p_bOriginalIsCalcField() As Boolean
            Get
                Return m_bOriginalIsCalcField
            End Get
        End Property
        Public ReadOnly Property p_bDisplayAsTable_Original() As Boolean
            Get
                Return m_bDisplayAsTable_Original
            End Get
        End Property

        Public ReadOnly Property p_zMarkers() As Microsoft.VisualBasic.Collection
            Get
                Return m_zMarkers
            End Get
        End Property
        ''' <summary>
        ''' This property and the getters below (p_Eld, p_sMarker, p_sName, p_sHint) return Nothing
        ''' until the field-definition paragraph exists. The marker, name and hint map to that
        ''' paragraph's p_sFieldMarker, p_sFieldName and p_sFieldHint.
        ''' </summary>
        Public ReadOnly Property p_term() As IXTETO.calc.CTerm
            Get
                If c_PFD Is Nothing Then
                    Return Nothing
                End If
                Return c_PFD.p_term

            End Get
        End Property

        Public ReadOnly Property p_Eld() As UI_Table.CListDef_Term
            Get
                If c_PFD Is Nothing Then
                    Return Nothing
                End If
                Return c_PFD.p_Eld
            End Get
        End Property
        Public ReadOnly Property p_sMarker() As String
            Get
                If c_PFD Is Nothing Then
                    Return Nothing
                End If
                Return c_PFD.p_sFieldMarker
            End Get
        End Property
        Public ReadOnly Property p_sName() As String
            Get
                If c_PFD Is Nothing Then
                    Return Nothing
                End If
                Return c_PFD.p_sFieldName
            End Get
        End Property
        Public ReadOnly Property p_sHint() As String
            Get

                If c_PFD Is Nothing Then
                    Return Nothing
                End If
                Return c_PFD.p_sFieldHint
            End Get
        End Property


        ''' <summary>
        ''' Computes the typed format stored on field and calc images, chosen by which paragraphs
        ''' exist. With both paragraphs, a tabled object collection yields "LT" (or "LTA"), and
        ''' anything else yields the format paragraph's string. With only the field-definition
        ''' paragraph, the result comes from the data type. With neither, the result is "".
        ''' </summary>
        Public ReadOnly Property p_sTypedFormat() As String
            Get
                ' Uses the non-short-circuit And, so both paragraphs are tested; the branch needs
                ' both to be present.
                If (Not c_PF Is Nothing) And (Not c_PFD Is Nothing) Then
                    Dim result As String
                    Select Case Me.p_PropertyType
                        ' The tabled override is considered only for FieldDef and view_Calc_table
                        ' property types. Every other type falls through to the format paragraph's
                        ' string.
                        Case EPropertyType.FieldDef, EPropertyType.view_Calc_table
                            Dim dt As IXTETO.calc.CDataType = c_PFD.p_dtTerm
                            If Not (dt Is Nothing) Then
                                ' A collection whose element-type uid is 0 skips the override.
                                ' Example: ObjCollection with uid 12, calc-tabled and back-adder
                                ' on, gives "L" "T" plus "A", so "LTA"; with back-adder off it
                                ' gives "LT".
                                If dt.m_dt = calc.EDataType.ObjCollection And Not (dt.p_uidElementType = 0) Then
                                    If c_PFD.p_bCalcTabled Then
                                        'test removed for regression.
                                        result = "LT"
                                        If c_PFD.p_bBackAdder Then
                                            result &= "A"
                                        End If
                                        Return result
                                    End If
                                End If
                            End If
                    End Select
                    Return c_PF.p_sTypedFormat
                Else
                    If (Not c_PFD Is Nothing) Then
                        'kludge.
                        Dim d As String
                        ' Without a format paragraph, both kinds of collection map to "L". Other
                        ' types take the default format string of the format type matching their
                        ' data type.
                        If c_PFD.p_dt = calc.EDataType.ObjCollection OrElse c_PFD.p_dt = calc.EDataType.CompRefCol Then
                            Return "L"
                        Else
                            d = UI_Format.modFormat.Format_GetDefaultFormatString(UI_Format.modFormat.DataTypeToFormatType(c_PFD.p_dt))
                            ' A missing default is turned into "" so callers never receive Nothing
                            ' from this branch.
                            If d Is Nothing Then
                                d = ""
                            End If
                            Return d
                        End If
                    Else
                        Return ""
                    End If
                End If
            End Get
        End Property

        Public ReadOnly Property p_termOriginal() As IXTETO.calc.CTerm
            Get
                Return m_termOriginal
            End Get
        End Property

        Public ReadOnly Property p_edtOriginal() As calc.EDataType
            Get
                Return m_edtOriginal
            End Get
        End Property


        Public ReadOnly Property p_sOriginalHint() As String
            Get
                Return m_sOriginalHint
            End Get
        End Property
        Public ReadOnly Property p_sOriginalMarker() As String
            Get
                Return m_sOriginalMarker
            End Get
        End Property
        Public ReadOnly Property p_PropertyEditType() As EPropertyEditType
            Get
                Return m_PropertyEditType
            End Get
        End Property
        ''' <summary>
        ''' Reads c_PFD directly, so it needs the field-definition paragraph to exist.
        ''' </summary>
        Public ReadOnly Property p_bIsCalculation() As Boolean
            Get
                Return c_PFD.p_bIsCalculation
            End Get
        End Property
        Public ReadOnly Property p_CalculationPropertyDef() As Element.CCalculationPropertyDef
            Get
                Return m_CalculationPropertyDef
            End Get
        End Property

        Public ReadOnly Property p_fdOriginal() As IXTETO.Element.CFieldDef
            Get
                Return m_fdOriginal
            End Get
        End Property
        ''' <summary>
        ''' Table/Paragraph  meaning.
        ''' </summary>
        Public ReadOnly Property p_VisibleAs() As EVisibleAs
            Get
                Return m_VisibleAs
            End Get
        End Property
        Public ReadOnly Property p_etContext() As IXTETO.Element.CElementType
            Get
                Return m_etContext
            End Get
        End Property

        Public ReadOnly Property p_rcldOriginal() As IXTETO.Store.CRecursiveCompListDef
            Get
                Return m_rcldOriginal
            End Get
        End Property

        Public Sub EnsureInitialFocus()
            c_PFD.EnsureInitialFocus()
        End Sub
        ''' <summary>
        ''' None doubles as the answer before the paragraph exists. That keeps RedoFormatPage and
        ''' p_sTypedFormat on their non-FieldDef paths.
        ''' </summary>
        Public ReadOnly Property p_PropertyType() As EPropertyType
            Get
                If c_PFD Is Nothing Then
                    Return EPropertyType.None
                End If
                Return c_PFD.p_PropertyType
            End Get
        End Property

        ''' <summary>
        ''' Standard and title edits return the field snapshot, and calc edits return
        ''' m_CalculationPropertyDef (not m_cpdOriginal). Every other edit type gives Nothing, which
        ''' the apply method reads as "create a new column".
        ''' </summary>
        Public ReadOnly Property p_pdOriginal() As IXTETO.calc.IPropDef
            Get
                Select Case m_PropertyEditType
                    Case EPropertyEditType.FieldDef_standard, EPropertyEditType.FieldDef_title
                        Return m_fdOriginal
                    Case EPropertyEditType.FieldDef_Calc
                        Return m_CalculationPropertyDef
                    Case Else
                        Return Nothing
                End Select
            End Get
        End Property

        ''' <summary>
        ''' Commits the dialog to the store. It validates once, then either adds a new column,
        ''' rebuilds a structurally changed one, or patches an unchanged one in place.
        ''' ErrorDisplayedToUser starts at No, and the called methods may set it to show that a
        ''' message was already given.
        ''' </summary>
        Friend Function ApplyFieldDefPropertyChangesToDataDictionary_Val( _
            ByRef ErrorDisplayedToUser As IXTETO.general.EErrorDisplayedToUser _
            ) As IXTETO.general.EOpenResult

            Dim result As IXTETO.general.EOpenResult = general.EOpenResult.OK
            ErrorDisplayedToUser = IXTETO.general.EErrorDisplayedToUser.No


            'Grab the common definitions.
            '***BAD Kludge.
            Dim etiRet As IXTETO.Element.CElementType = Nothing
            ' Validation runs before anything is touched. If a reason comes back, no image is
            ' changed and the reason is shown at the end.
            Dim sReasonInvalid As String = GetReasonForInvalidIfAny()

            Dim bDirtyFormat As Boolean = False

            If sReasonInvalid = "" Then 'Validate
                Dim etiCalcView As UI_DataDesign.CElementTypeImg
                Dim etiUserObjetRoot As UI_DataDesign.CElementTypeImg
                Dim PFD As WNamed_Props_FieldDef = p_FieldDefProps  'Provides direct access to attributes.
                Dim PF As GenericUI.ViewManagement.WNamed_Props_Format = p_FormatProps
                'Note the difference with WP (m_etCalcViewOwner)
                etiCalcView = m_ddi.p_ElementTypeDefImg(m_etContext.p_sName)
                etiUserObjetRoot = m_ddi.p_ElementTypeDefImg(Store.modNodes.k_uidEt_UserObjectRoot)

                ' An existing property is compared with its snapshot; with no snapshot, the else
                ' branch adds a new column.
                If Not (p_pdOriginal Is Nothing) Then
                    'We are editing an existing property.
                    'Is it still the same?
                    Dim bChanged As Boolean
                    Dim bOKToFlipSettingsForCalcField As Boolean
                    Dim sexistingRefTypeName As String
                    Dim sExistingMetRefTypeName As String

                    ' bChanged means the change cannot be patched in place and the property must
                    ' be removed and re-added.
                    Select Case m_PropertyEditType
                        Case EPropertyEditType.FieldDef_Calc
                            ' For a calculation property, only switching the calc flag off counts
                            ' as structural.
                            bChanged = Not (PFD.p_bIsCalcField)
                        Case EPropertyEditType.FieldDef_ID
                            bChanged = False
                        Case EPropertyEditType.FieldDef_standard, EPropertyEditType.FieldDef_title

                            ' Each check runs only when the earlier ones found no difference:
                            ' property type first, then data type, then calc flag, then per-type
                            ' details.
                            If PFD.p_PropertyType <> EPropertyType.FieldDef Then
                                bChanged = True
                            Else
                                If m_fdOriginal.m_edt <> PFD.p_dt Then
                                    bChanged = True
                                Else
                                    If p_bOriginalIsCalcField <> PFD.p_bIsCalcField Then
                                        bChanged = True
                                    Else
                                        '!!!BAD.
                                        'Can only tell if the type of ref (not the name
                                        '   if p_etRefType is not loaded.
                                        sexistingRefTypeName = ""
                                        If Not (m_fdOriginal.p_etRefType Is Nothing) Then
                                            sexistingRefTypeName = m_fdOriginal.p_etRefType.p_sName
                                        End If
                                        sExistingMetRefTypeName = ""
                                        If Not (m_fdOriginal.p_etMetaRefType Is Nothing) Then
                                            sExistingMetRefTypeName = m_fdOriginal.p_etMetaRefType.p_sName
                                        End If
                                        Select Case PFD.p_dt
                                            Case calc.EDataType.AggReference, calc.EDataType.CompRefSolo
                                                ' Reference types compare both the reference and
                                                ' meta-reference type names case-insensitively.
                                                ' Example: an original "Customer" against an edited
                                                ' "customer" is unchanged, but any change to the
                                                ' meta-reference name marks it changed.
                                                bChanged = (Not (sexistingRefTypeName.ToLower = PFD.p_sRefType.ToLower)) Or (Not (sExistingMetRefTypeName.ToLower = PFD.p_sMetaRefType.ToLower))
                                            Case calc.EDataType.CompRefCol
                                                'BAD NOTE SELECT CASE
                                                'PROB:  Cannot tell the types of reflists
                                                '   given current info.
                                                'Just find out if the MRT changed.  (Assume it's the right thing for the ref).
                                                If PFD.p_bIsRefList Then
                                                    ' For a reference list, only the meta-reference name
                                                    ' is compared, and here the comparison is
                                                    ' case-sensitive. An original without a
                                                    ' meta-reference type always counts as changed.
                                                    If Not (m_fdOriginal.p_etMetaRefType Is Nothing) Then
                                                        bChanged = Not (m_fdOriginal.p_etMetaRefType.p_sName = PFD.p_sMetaRefType)
                                                    Else
                                                        bChanged = True
                                                    End If
                                                Else
                                                    ' Leaving the reference-list form counts as changed
                                                    ' only if the original had a meta-reference type;
                                                    ' otherwise bChanged keeps its False default.
                                                    If Not (m_fdOriginal.p_etMetaRefType Is Nothing) Then
                                                        'we went for table to not table.
                                                        bChanged = True
                                                    End If
                                                End If
                                            Case calc.EDataType.Enumeration
                                                'a repetoire change leaves the field def alone.
                                            Case calc.EDataType.Str
                                                'Fundamental format change enough to specify a data dict change.
                                                If m_fdOriginal.m_iFixedDataLen <> PFD.p_iMaxStringLength Then
                                                    ' For strings, a different maximum length is
                                                    ' structural. So is toggling caption status, where
                                                    ' the original is a caption exactly when its id
                                                    ' equals k_fidCaption.
                                                    bChanged = True
                                                ElseIf PFD.p_bIsCaption <> (m_fdOriginal.p_id = Element.k_fidCaption) Then
                                                    bChanged = True
                                                End If
                                        End Select
                                    End If
                                End If
                            End If
                        Case EPropertyEditType.View_Calc

                            bChanged = False
                        Case EPropertyEditType.View_VirtualTable
                            bChanged = False
                        Case Else
                            general.modGeneral.gStop()
                            bChanged = Nothing
                    End Select

                    Dim etiiChanged As UI_DataDesign.CElementTypeImg = Nothing
                    ' The substitution handler runs first, while the old name still exists in the
                    ' image. The old definition is removed before the add, so the new one goes
                    ' into an image that no longer holds the original.
                    If bChanged Then
                        ' The flag is set to True just above its test, so the rebuild block always
                        ' runs when bChanged is true.
                        bOKToFlipSettingsForCalcField = True
                        If bOKToFlipSettingsForCalcField Then
                            'Don't call a change if we just converted the calc address
                            ' or display as table.
                            If Not m_SubstiutionHandler Is Nothing Then
                                m_SubstiutionHandler(p_pdOriginal.p_sName, PFD.p_sFieldName)
                            End If
                            etiCalcView.RemoveFieldDefImg(p_pdOriginal.p_sName)
                            ' The add revalidates and applies the image to the store itself, so
                            ' this path does not reach the bDirtyFormat apply below.
                            result = AddFieldDefToDataDictionary_Val(ErrorDisplayedToUser)
                        End If
                    Else
                        ' Only FieldDef property types are patched in place. Other unchanged types
                        ' leave the image alone and return the initial OK.
                        If PFD.p_PropertyType = EPropertyType.FieldDef Then
                            ' A calc field is found through the calculation definition's id.
                            ' Marker, hint, typed format, term and flags are overwritten, and the
                            ' image is marked dirty so it gets applied.
                            If PFD.p_bIsCalcField Then
                                'Check to see if we need to make any update regarding the fact
                                '        that this is a calc field.
                                Dim CFI As UI_DataDesign.CCalculationPropdertDef_img
                                If Not (Me.m_CalculationPropertyDef Is Nothing) Then
                                    Debug.Assert(Me.m_CalculationPropertyDef.p_id <> 0)
                                    CFI = etiCalcView.p_CalcPropDefImg(m_CalculationPropertyDef.p_id)
                                End If
                                If Not (CFI Is Nothing) Then

                                    CFI.m_sMarker = PFD.p_sFieldMarker
                                    CFI.m_sHint = PFD.p_sFieldHint
                                    'kludge.
                                    CFI.p_sTypedFormat = Me.p_sTypedFormat
                                    CFI.SetTerm(PFD.p_term)
                                    CFI.m_FieldDefFlags = PFD.p_FieldDefFlags
                                    bDirtyFormat = True 'this is a classic case but with an old address for its new calc format to be set.
                                Else
                                    IXTETO.general.modGeneral.gStop()
                                End If
                            Else
                                If Not (m_fdOriginal Is Nothing) Then
                                    ' A plain field is found by its original id in the view image,
                                    ' and the editable descriptor attributes are copied across.
                                    Dim FI As IXTETO.UI_DataDesign.CFieldDefImg = etiCalcView(m_fdOriginal.p_id)
                                    If Not (FI Is Nothing) Then
                                        FI.m_FieldDesc.m_sMarker = PFD.p_sFieldMarker
                                        FI.m_FieldDesc.m_sHint = PFD.p_sFieldHint
                                        FI.m_FieldDesc.m_sTypedFormat = p_sTypedFormat
                                        FI.m_FieldDesc.m_FieldDefFlags = PFD.p_FieldDefFlags
                                        bDirtyFormat = True
                                    Else
                                        IXTETO.general.modGeneral.gStop()
                                    End If
                                    ' Turning sort on claims the view's sort for this field.
                                    ' Turning it off clears the sort only if this field holds it.
                                    ' Example: with the view sorted by fid 7, editing fid 9 with
                                    ' sort off leaves 7 in place.
                                    If PFD.p_bSortBy Then
                                        etiCalcView.p_fidSortedBy = FI.m_fid
                                    Else
                                        If etiCalcView.p_fidSortedBy = FI.m_fid Then
                                            etiCalcView.p_fidSortedBy = 0
                                        End If
                                    End If
                                    ' After the common attributes, some data types need extra
                                    ' work; an enumeration needs none.
                                    Select Case FI.m_FieldDesc.m_edt
                                        Case Is = IXTETO.calc.EDataType.Enumeration

                                        Case calc.EDataType.CompRefCol
                                            ' For a composite collection, the management settings,
                                            ' the helper term and the row table's attributes are
                                            ' each brought in line with the paragraph.
                                            Dim etiRef As IXTETO.UI_DataDesign.CElementTypeImg = FI.p_etiRef
                                            'Is the table filter settings worth doing anything with?
                                            If PFD.p_bIsManaged Then
                                                'We know there is something different going on in the managed settings, otherwise
                                                ' changed would be false.  Just redo it.
                                                ApplyManagementSettingsToManagedFieldDescImg(etiUserObjetRoot, PFD.GetManagedFieldDesc, etiCalcView, FI.m_FieldDesc, etiRef)
                                            Else
                                                'REMOVE management desc.
                                                FI.ClearManagement()
                                            End If
                                            ' The helper term is replaced only when CompareTerms
                                            ' reports a difference. It stores the paragraph term's
                                            ' Clone, or Nothing when the paragraph has no term.
                                            If Not calc.modCalc.CompareTerms(FI.m_FieldDesc.m_termHelper, PFD.p_term) Then
                                                'Problem here: it does not make sure that that Term's context is set right (so its not Nothing).
                                                If Not PFD.p_term Is Nothing Then
                                                    Debug.Assert(PFD.p_term.m_env IsNot Nothing)
                                                    FI.m_FieldDesc.m_termHelper = PFD.p_term.Clone
                                                Else
                                                    FI.m_FieldDesc.m_termHelper = Nothing
                                                End If
                                                bDirtyFormat = True
                                            End If


                                            If Not etiRef Is Nothing Then
                                                'Did it  change between table, enum, or sub.
                                                If PFD.p_TableType = IXTETO.Element.EKindOfTable.Normal Or PFD.p_TableType = IXTETO.Element.EKindOfTable.Managed Or PFD.p_TableType = IXTETO.Element.EKindOfTable.Enumeration Then

                                                    '' sname is an optimization.  If it is different, then quite possibly the table was renamed.
                                                    If etiRef.m_sName <> Me.p_FieldDefProps.p_sNewRefTypeName Then

                                                        bDirtyFormat = True
                                                        etiRef.m_sName = Me.p_FieldDefProps.p_sNewRefTypeName
                                                    End If

                                                    If etiRef.m_colorBack <> Me.p_FieldDefProps.p_colorBack Then

                                                        bDirtyFormat = True
                                                        etiRef.m_colorBack = Me.p_FieldDefProps.p_colorBack
                                                    End If

                                                    If etiRef.m_colorGrid <> Me.p_FieldDefProps.p_colorGrid Then
                                                        bDirtyFormat = True
                                                        etiRef.m_colorGrid = Me.p_FieldDefProps.p_colorGrid
                                                    End If
                                                    If etiRef.p_bIsCommitable <> Me.p_FieldDefProps.p_bRowTypeCommittable Then
                                                        bDirtyFormat = True
                                                        etiRef.p_bIsCommitable = Me.p_FieldDefProps.p_bRowTypeCommittable
                                                    End If
                                                End If
                                                ' A flip of the enumeration flag records the row
                                                ' type in etiiChanged. That triggers the
                                                ' enumeration-field initialisation after a
                                                ' successful apply. EnsureEtiEnumerationStatus then
                                                ' adds or removes enumeration status on the image.
                                                If etiRef.IsTag("Enumeration") <> Me.p_FieldDefProps.p_bEnumerationTable Then
                                                    'A change on this flag will cause
                                                    'the member to be rebuilt in control.
                                                    'So doesn't need to be set 
                                                    '   (on system table) here
                                                    bDirtyFormat = True
                                                    'Need to change the enumeration field and permissions.
                                                    etiiChanged = etiRef
                                                    etiRet = m_store.p_dd.GetElementType(etiiChanged.m_uid)

                                                    EnsureEtiEnumerationStatus(etiRef, p_FieldDefProps.p_bEnumerationTable, IXTETO.UI_DataDesign.ECreating.no)

                                                End If

                                            End If
                                        Case Else
                                    End Select
                                End If
                            End If
                            ' The image is applied only when something was marked dirty.
                            If (sReasonInvalid = "") And bDirtyFormat Then
                                result = m_ddi.ApplyChanges_Att_Vali(m_store, m_store.p_dd, Element.EVolume.Load, ErrorDisplayedToUser)
                                If result = general.EOpenResult.OK Then
                                    If Not (etiiChanged Is Nothing) Then
                                        ' The write session is opened only when the enumeration
                                        ' flag flipped and the apply returned OK. The session id
                                        ' is converted into an open result.
                                        Dim i As Integer = m_store.p_db.StartWriteSession(True)
                                        result = IXTETO.general.modSession.idSessionToEor(i)
                                        If result = general.EOpenResult.OK Then
                                            ' Each apparent element of the row type's enumeration
                                            ' field is initialised as an enumeration element once
                                            ' the field opens successfully.
                                            Dim field As IXTETO.Element.CField = m_store.GetEnumField(etiiChanged.m_uid)
                                            If Not field Is Nothing Then
                                                result = general.modGeneral.TorToEor(field.EnsureOpen_try(False))
                                                If result = general.EOpenResult.OK Then
                                                    For Each EIID As IXTETO.Element.CEIID In field.m_zeiidAparantList
                                                        Store.CActionElement_New.InitializeEnumElement(EIID.p_e)
                                                    Next
                                                End If
                                            End If
                                        End If
                                        ' Ending the session is attempted whatever happened inside
                                        ' it. OrElse skips EndWriteSession when m_dbs is Nothing.
                                        ' Either a missing m_dbs or a failed end reports
                                        ' Disconnected, replacing any earlier result.
                                        If m_store.m_dbs Is Nothing OrElse m_store.m_dbs.EndWriteSession(i) = False Then
                                            result = IXTETO.general.EOpenResult.Disconnected
                                        End If
                                    End If

                                End If
                            End If

                        End If
                    End If
                Else
                    ' With no snapshot to compare against, the edit is treated as a new column.
                    result = AddFieldDefToDataDictionary_Val(ErrorDisplayedToUser)
                End If
            End If
            ' The message is shown only if validation failed and no called method has already
            ' displayed an error, so the user never sees two messages.
            If (Not (sReasonInvalid = "")) And ErrorDisplayedToUser = IXTETO.general.EErrorDisplayedToUser.No Then
                ShowProprtiesError(sReasonInvalid, m_store)
            End If

            Return result
        End Function

        ''' <summary>
        ''' Does nothing for a Nothing row type. Turning enumeration on is delegated to the image's
        ''' EnsureEnumerationStatus. Turning it off acts only on a type currently tagged
        ''' "Enumeration".
        ''' </summary>
        Public Sub EnsureEtiEnumerationStatus(ByVal etiRef As IXTETO.UI_DataDesign.CElementTypeImg, ByVal bEnumTable As Boolean, ByVal Creating As IXTETO.UI_DataDesign.ECreating)
            'Un null

            If Not (etiRef Is Nothing) Then
                If bEnumTable Then
                    etiRef.EnsureEnumerationStatus(Creating)
                Else
                    If etiRef.IsTag("Enumeration") Then
                        '#registration
                        etiRef.RemoveTag("Enumeration")
                        ' Indexing the image by a field id returns the field image, or Nothing
                        ' when that id is absent. The key field is removed by its name.
                        If Not etiRef(Element.modElement.k_fidKey) Is Nothing Then
                            etiRef.RemoveFieldDefImg(etiRef(Element.modElement.k_fidKey).p_sName)
                        End If

                        ' After leaving enumeration status, a type without a caption gets a
                        ' 64-character "Name" string caption, so it keeps a display column.
                        If etiRef(Element.k_fidCaption) Is Nothing Then
                            Dim FDesc As IXTETO.UI_DataDesign.CFieldDescImg = New IXTETO.UI_DataDesign.CFieldDescImg("Name", calc.EDataType.Str, 64)
                            etiRef.AddFieldDefImg(New IXTETO.UI_DataDesign.CFieldDefImg(FDesc, Element.k_fidCaption))
                        End If

                    End If
                End If
            End If
        End Sub
        ''' <summary>
        ''' Builds a new column in the view image from the paragraphs and applies the image to the
        ''' store. It revalidates first. Property types other than FieldDef add nothing but still go
        ''' through the apply.
        ''' </summary>
        Friend Function AddFieldDefToDataDictionary_Val(ByRef ErrorDisplayedToUser As IXTETO.general.EErrorDisplayedToUser) As IXTETO.general.EOpenResult
            Dim result As IXTETO.general.EOpenResult = general.EOpenResult.OK
            Dim sReasonInvalid As String = GetReasonForInvalidIfAny()
            If sReasonInvalid = "" Then   'Validate.
                Dim etiUserObjectROOT As IXTETO.UI_DataDesign.CElementTypeImg = m_ddi.p_ElementTypeDefImg(IXTETO.Store.modNodes.k_uidEt_UserObjectRoot)
                Dim PF As GenericUI.ViewManagement.WNamed_Props_Format = p_FormatProps
                Dim pfd As WNamed_Props_FieldDef = p_FieldDefProps
                If pfd.p_PropertyType = EPropertyType.FieldDef Then
                    ' Passed as the second argument of the new CFieldDefImg. It stays 0 except for
                    ' caption strings, where it becomes k_fidCaption.
                    Dim sortID As Integer = 0
                    Dim etiCalcView As IXTETO.UI_DataDesign.CElementTypeImg = m_ddi.p_ElementTypeDefImg(m_etContext.p_sName)
                    If pfd.p_bIsCalcField Then
                        general.modGeneral.SetFeedBackFlag(general.FBrabeVikFeatureFlags.AddSimpleCalculationCol)
                        ' A calc field becomes a calculation image built from marker, hint, term,
                        ' derived typed format and flags. No plain field descriptor is made.
                        Dim ci As UI_DataDesign.CCalculationPropdertDef_img = etiCalcView.AddCalcDefImg(pfd.p_sFieldMarker, pfd.p_sFieldHint, pfd.p_term, p_sTypedFormat, pfd.p_FieldDefFlags, 0)
                    Else
                        Dim FDI As IXTETO.UI_DataDesign.CFieldDescImg
                        Select Case pfd.p_dt
                            ' For an enumeration, FDI stays Nothing, so no field image is added,
                            ' though the apply below still runs.
                            Case calc.EDataType.Enumeration
                            Case calc.EDataType.Str
                                If pfd.p_bIsCaption Then
                                    FDI = New IXTETO.UI_DataDesign.CFieldDescImg(pfd.p_sFieldMarker, pfd.p_dt, pfd.p_iMaxStringLength)
                                    'For the moment arbitrary.
                                    sortID = Element.k_fidCaption
                                    ' A caption claims the view's sort only when the view has none
                                    ' (0).
                                    If etiCalcView.m_fidSortedBy = 0 Then
                                        etiCalcView.m_fidSortedBy = sortID
                                    End If
                                Else
                                    FDI = New IXTETO.UI_DataDesign.CFieldDescImg(pfd.p_sFieldMarker, pfd.p_dt, pfd.p_iMaxStringLength)
                                End If

                            Case calc.EDataType.AggReference
                                ' The reference type is resolved by name in the image. If it is
                                ' missing, FDI stays Nothing and the reason is set, so the apply
                                ' is replaced by a message box.
                                Dim rt As IXTETO.UI_DataDesign.CElementTypeImg = m_ddi.p_ElementTypeDefImg(pfd.p_sRefType)
                                If Not (rt Is Nothing) Then
                                    FDI = New IXTETO.UI_DataDesign.CFieldDescImg(pfd.p_sFieldMarker, pfd.p_dt, rt)
                                Else
                                    sReasonInvalid = "Row Type " & pfd.p_sRefType & " not found."
                                End If
                                general.modGeneral.SetFeedBackFlag(general.FBrabeVikFeatureFlags.AddAgrRefCol)

                            Case calc.EDataType.CompRefSolo
                                Dim rt As IXTETO.UI_DataDesign.CElementTypeImg = m_ddi.p_ElementTypeDefImg(pfd.p_sRefType)
                                If Not (rt Is Nothing) Then
                                    FDI = New IXTETO.UI_DataDesign.CFieldDescImg(pfd.p_sFieldMarker, pfd.p_dt, rt)
                                Else
                                    sReasonInvalid = "Row Type " & pfd.p_sRefType & " not found."
                                End If
                            Case calc.EDataType.CompRefCol
                                general.modGeneral.gAssert(Not m_ddi Is Nothing, "")

                                Dim tHelper As calc.CTerm = Nothing
                                Dim etiRef As UI_DataDesign.CElementTypeImg
                                Dim mdt As UI_DataDesign.CElementTypeImg = Nothing

                                'METERTYPE_IMPLIED:::



                                If pfd.p_bIsRefList Then
                                    ' A reference list uses the shared Ref element type plus the
                                    ' named meta-reference type. Only a self-populating list gets
                                    ' a helper term, taken as a Clone of the paragraph term.
                                    etiRef = m_ddi.p_ElementTypeDefImg(Element.modElement.k_uidEt_Ref)
                                    mdt = m_ddi.p_ElementTypeDefImg(pfd.p_sMetaRefType)
                                    If pfd.p_bIsRefListSelfPopulating Then
                                        tHelper = (pfd.p_term.Clone)
                                    End If

                                Else
                                    'Create a new ref type as well as the element type to return.
                                    etiRef = New IXTETO.UI_DataDesign.CElementTypeImg(Me.p_FieldDefProps.p_sNewRefTypeName, 0)
                                    etiRef.m_colorBack = Me.p_FieldDefProps.p_colorBack
                                    etiRef.m_colorGrid = Me.p_FieldDefProps.p_colorGrid
                                    etiRef.p_bIsCommitable = Me.p_FieldDefProps.p_bRowTypeCommittable

                                    If pfd.p_bEnumerationTable Then
                                        EnsureEtiEnumerationStatus(etiRef, True, IXTETO.UI_DataDesign.ECreating.Yes)
                                    Else
                                        Dim FDesc As IXTETO.UI_DataDesign.CFieldDescImg = New IXTETO.UI_DataDesign.CFieldDescImg("Name", calc.EDataType.Str, 64)
                                        etiRef.AddFieldDefImg(New IXTETO.UI_DataDesign.CFieldDefImg(FDesc, Element.k_fidCaption))
                                        etiRef.m_fidSortedBy = Element.k_fidCaption
                                    End If


                                    ' The new row type goes into the image before the field that
                                    ' points to it. The feedback flag is set only when the view is
                                    ' not the user object root, compared case-insensitively.
                                    m_ddi.AddElementTypeDefImg(etiRef)
                                    If etiCalcView.p_sName.ToLower <> IXTETO.Store.modNodes.k_sEtUserObjectRoot.ToLower Then
                                        general.modGeneral.SetFeedBackFlag(general.FBrabeVikFeatureFlags.AddSubTable)
                                    End If
                                End If

                                FDI = New IXTETO.UI_DataDesign.CFieldDescImg(p_FieldDefProps.p_sFieldMarker, calc.EDataType.CompRefCol, etiRef)
                                FDI.m_termHelper = tHelper
                                If Not mdt Is Nothing Then
                                    FDI.SetMetRef(mdt)

                                End If
                                ' Management writes into FDI.m_ManProp and may add reference
                                ' columns to etiRef, so FDI must already exist at this point.
                                If pfd.p_bIsManaged Then
                                    'MUST do after FDI initialization here.
                                    ApplyManagementSettingsToManagedFieldDescImg(etiUserObjectROOT, pfd.GetManagedFieldDesc, etiCalcView, FDI, etiRef)
                                End If

                            Case Else
                                ' Remaining data types need only the marker and the data type.
                                FDI = New IXTETO.UI_DataDesign.CFieldDescImg(pfd.p_sFieldMarker, pfd.p_dt)
                        End Select
                        ' Flags, derived typed format and hint are set on every descriptor that
                        ' was built. The sort, if requested, uses the fid of the image that
                        ' AddFieldDefImg returns.
                        If Not (FDI Is Nothing) Then
                            FDI.m_FieldDefFlags = pfd.p_FieldDefFlags
                            FDI.m_sTypedFormat = p_sTypedFormat
                            FDI.m_sHint = pfd.p_sFieldHint

                            Dim fldImg As UI_DataDesign.CFieldDefImg = etiCalcView.AddFieldDefImg(New IXTETO.UI_DataDesign.CFieldDefImg(FDI, sortID))

                            If pfd.p_bSortBy Then
                                etiCalcView.p_fidSortedBy = fldImg.m_fid
                            End If
                        End If
                    End If

                End If
            End If
            ' A reason found here, such as a missing row type, is shown in a box instead of
            ' applying the image.
            If sReasonInvalid = "" Then
                result = m_ddi.ApplyChanges_Att_Vali(m_store, m_store.p_dd, Element.EVolume.Load, ErrorDisplayedToUser)
            Else

                UI_General.modUI_General.MyMsgBox(sReasonInvalid, MsgBoxStyle.OkOnly, "Error whilst creating Column.", Nothing)

            End If
            Return result
        End Function

        ''' <summary>
        ''' Writes the management settings into fdesc.m_ManProp, and adds any missing reference
        ''' columns to the row type etiRef. A Nothing or unmanaged description just clears the
        ''' settings.
        ''' </summary>
        Public Function ApplyManagementSettingsToManagedFieldDescImg(ByVal etiTables As IXTETO.UI_DataDesign.CElementTypeImg, _
                    ByVal md As IXTETO.Element.CManDesc, _
                    ByVal eti As IXTETO.UI_DataDesign.CElementTypeImg, _
                    ByVal fdesc As IXTETO.UI_DataDesign.CFieldDescImg, _
                    ByVal etiRef As IXTETO.UI_DataDesign.CElementTypeImg) As Boolean

            If Not md Is Nothing Then
                If md.m_bManaged Then
                    md = md.MakeNamedVersion
                    'Here is the name of the row column, tell us where it lives.
                    Dim FDX As IXTETO.UI_DataDesign.CFieldDefImg = Nothing
                    ' An absolute feeder is looked up by name among etiTables, the user object
                    ' root; a relative one among the view's own fields. The feeder element type is
                    ' that field's apparent reference type.
                    If md.m_bFeederXAbs Then
                        FDX = etiTables(md.m_sTableX)
                    Else
                        FDX = eti(md.m_sTableX)
                    End If
                    Dim etiFeederX As IXTETO.UI_DataDesign.CElementTypeImg = Nothing
                    If Not FDX Is Nothing Then
                        etiFeederX = FDX.p_etiAparantRef
                    End If

                    Dim FDY As IXTETO.UI_DataDesign.CFieldDefImg = Nothing
                    If md.m_bFeederYAbs Then
                        FDY = etiTables(md.m_sTableY)
                    Else
                        FDY = eti(md.m_sTableY)
                    End If
                    Dim etiFeederY As IXTETO.UI_DataDesign.CElementTypeImg = Nothing
                    If Not FDY Is Nothing Then
                        etiFeederY = FDY.p_etiAparantRef
                    End If

                    Dim RFX As IXTETO.UI_DataDesign.CFieldDefImg = Nothing
                    Dim RFY As IXTETO.UI_DataDesign.CFieldDefImg = Nothing

                    ' For each feeder found, the row type gets a reference column named by the
                    ' description, pointing at the feeder. An existing column with that name is
                    ' reused instead of being duplicated.
                    If Not (etiFeederX Is Nothing) Then
                        RFX = etiRef(md.m_sRefX)
                        If RFX Is Nothing Then
                            Dim fdescRefX As New IXTETO.UI_DataDesign.CFieldDescImg(md.m_sRefX, calc.EDataType.AggReference, etiFeederX)
                            fdescRefX.m_sHint = "Under system management"

                            RFX = etiRef.AddFieldDefImg(New IXTETO.UI_DataDesign.CFieldDefImg(fdescRefX, 0))

                        End If
                    End If
                    If Not (etiFeederY Is Nothing) Then
                        RFY = etiRef(md.m_sRefY)
                        If RFY Is Nothing Then
                            Dim fdescRefY As New IXTETO.UI_DataDesign.CFieldDescImg(md.m_sRefY, calc.EDataType.AggReference, etiFeederY)
                            fdescRefY.m_sHint = "Under system management"
                            RFY = etiRef.AddFieldDefImg(New IXTETO.UI_DataDesign.CFieldDefImg(fdescRefY, 0))
                        End If
                    End If

                    ' The settings are cleared and then rebuilt. An axis is recorded only when
                    ' both its feeder field and its reference column exist. The sparse flag is
                    ' copied only together with the X axis.
                    fdesc.m_ManProp.Clear()
                    fdesc.m_ManProp.m_bManaged = True
                    If Not FDX Is Nothing And Not RFX Is Nothing Then
                        fdesc.m_ManProp.m_fidFeederX = FDX.m_fid
                        fdesc.m_ManProp.m_fidRefX = RFX.m_fid
                        fdesc.m_ManProp.m_bFeederXAbs = md.m_bFeederXAbs
                        fdesc.m_ManProp.m_bSparse = md.m_bSparse
                    End If
                    If Not (FDY Is Nothing) And Not (RFY Is Nothing) Then
                        fdesc.m_ManProp.m_fidFeederY = FDY.m_fid
                        fdesc.m_ManProp.m_fidRefY = RFY.m_fid
                        fdesc.m_ManProp.m_bFeederYAbs = md.m_bFeederYAbs
                    End If
                Else
                    fdesc.m_ManProp.Clear()
                End If
            Else
                fdesc.m_ManProp.Clear()

            End If
        End Function

        ''' <summary>
        ''' Stores the collaborators and builds m_ddi from the store's data dictionary and m_dbs.
        ''' The paragraphs are not created here; that waits for DoPropertyPageWork.
        ''' </summary>
        Public Sub New(ByVal store As IXTETO.Store.CStore, _
         ByVal env As IXTETO.calc.IEnv, _
         ByVal etContext As IXTETO.Element.CElementType, _
         ByVal odViewContext As IXTETO.calc.IObjDef, _
         ByVal zMarkers As Microsoft.VisualBasic.Collection, _
            ByVal VisibleAs As EVisibleAs, _
            Optional ByVal SubstiutionHandler As mod_IntegralDD.PrepareForFieldSubstitution = Nothing)
            Me.m_store = store

            Me.m_etContext = etContext
            m_odCalcContext = odViewContext

            Me.m_VisibleAs = VisibleAs
            m_env = env
            m_ddi = New IXTETO.UI_DataDesign.CDataDictionaryImg(store.p_dd, store.m_dbs)

            m_SubstiutionHandler = SubstiutionHandler

            Me.m_zMarkers = zMarkers

            m_dtOriginalHardCalcPropContext = New IXTETO.calc.CDataType(IXTETO.calc.EDataType.Obj, etContext.p_id)
        End Sub

        ''' <summary>
        ''' Reads and writes c_PFD directly, so it needs the field-definition paragraph to exist.
        ''' </summary>
        Public Property p_InputControlType() As UI_Clause.EInputControlType
            Get
                Return c_PFD.p_InputControlType
            End Get
            Set(ByVal value As UI_Clause.EInputControlType)
                c_PFD.p_InputControlType = value
            End Set
        End Property
        Public ReadOnly Property p_FieldDefProps() As WNamed_Props_FieldDef
            Get
                Return c_PFD
            End Get
        End Property

        Public ReadOnly Property p_FormatProps() As IXTETO.GenericUI.ViewManagement.WNamed_Props_Format
            Get
                Return c_PF
            End Get
        End Property

        Public ReadOnly Property p_sOriginalTypedFormat() As String
            Get
                Return m_sOriginalTypedFormat
            End Get
        End Property

        ''' <summary>
        ''' Answers the container's requests. Unhandled requests leave sRet untouched, and every
        ''' request returns OK.
        ''' </summary>
        Public Function DoPropertyPageWork( _
            ByVal container As UI_Page.WGenericDlg_EPContainer, _
            ByVal request As UI_Page.EEPStringRequests, _
            ByRef sRet As String _
        ) As IXTETO.general.ETryOpenResult Implements UI_Page.IEditableProperties.DoPropertyPageWork
            Select Case request
                Case UI_Page.EEPStringRequests.GetPropertyDialogHint
                    sRet = "These properties define a column."
                Case UI_Page.EEPStringRequests.PropertyDialogName
                    sRet = "Column."

                Case UI_Page.EEPStringRequests.AddPropertyParagraphs
                    ' The field-definition paragraph is created first and receives Me, the weight
                    ' and the visibility mode. The format paragraph starts with type None and
                    ' reference uid 0.
                    c_PFD = New WNamed_Props_FieldDef(m_store, m_ddi, m_env, m_etContext, m_odCalcContext, Me, "FieldDef", "General", container, p_Weight, m_VisibleAs)

                    container.AddPropertiesParagraph(c_PFD)

                    c_PF = New GenericUI.ViewManagement.WNamed_Props_Format(m_store, m_env, "Format", IXTETO.UI_Format.EFormatType.None, "", m_etContext, 0L, container)
                    container.AddPropertiesParagraph(c_PF)
                    ' Because the format paragraph starts as None with uid 0, RedoFormatPage
                    ' resets it for any data type that maps to another format type. Example: an
                    ' AggReference column moves it to Reference.
                    RedoFormatPage()

                Case UI_Page.EEPStringRequests.ReasonForInvalidIfAny
                    ' Only the field-definition paragraph is checked here, unlike
                    ' GetReasonForInvalidIfAny, which also checks the format paragraph. Without a
                    ' paragraph, sRet is left as passed in.
                    Dim pfd As WNamed_Props_FieldDef = p_FieldDefProps
                    If Not pfd Is Nothing Then
                        sRet = pfd.GetReasonForInvalidIfAny(m_ddi)
                    End If
                    Return IXTETO.general.ETryOpenResult.OK
                Case UI_Page.EEPStringRequests.SetParrent
                    m_Container = container
            End Select

            Return IXTETO.general.ETryOpenResult.OK
        End Function


        Public Function ImplimmentProperties_try( _
         ByVal container As UI_Page.WGenericDlg_EPContainer, _
         ByVal ua As calc.CUpdateArgs _
        ) As IXTETO.general.ETryOpenResult Implements UI_Page.IEditableProperties.ImplimmentProperties_try
        End Function


        ''' <summary>
        ''' The field-definition paragraph is checked first, and the format paragraph only if the
        ''' first passes, so only the first reason is reported. "" means valid. This reads
        ''' p_FieldDefProps without a Nothing check.
        ''' </summary>
        Friend Function GetReasonForInvalidIfAny() As String
            Dim sRet As String = p_FieldDefProps.GetReasonForInvalidIfAny(m_ddi)
            If sRet = "" Then
                If Not p_FormatProps Is Nothing Then
                    sRet = p_FormatProps.GetReasonForInvalidIfAny
                End If
            End If
            Return sRet
        End Function
        ''' <summary>
        ''' Keeps the format paragraph consistent with the chosen data type and reference table,
        ''' then adjusts the format string of calculated object lists. Without the field-definition
        ''' paragraph it does nothing.
        ''' </summary>
        Friend Sub RedoFormatPage()
            If c_PFD Is Nothing Then
                Exit Sub
            End If

            Dim uidAgrRefList As Long = 0
            Dim iEnvUse As calc.IEnv = m_store

            ' An aggregate reference takes the m_uid of its named reference type. A "RefContainer"
            ' collection takes the p_id of its meta-reference type. Otherwise the uid stays 0.
            If c_PFD.p_dt = calc.EDataType.AggReference Then
                If c_PFD.p_sRefType <> "" Then
                    Dim et As IXTETO.Element.CElementType
                    et = m_store.p_dd.GetElementType(c_PFD.p_sRefType)
                    If Not et Is Nothing Then
                        uidAgrRefList = et.m_uid
                    End If
                End If
            ElseIf c_PFD.p_dt = calc.EDataType.CompRefCol Then
                If c_PFD.p_sRefType = "RefContainer" Then
                    Dim et As IXTETO.Element.CElementType
                    et = m_store.p_dd.GetElementType(c_PFD.p_sMetaRefType)
                    If Not et Is Nothing Then
                        uidAgrRefList = et.p_id
                    End If
                End If
            End If

            ' FieldDef columns format against the store, and everything else against the editor's
            ' environment; this replaces the initial value.
            If p_PropertyType = EPropertyType.FieldDef Then
                iEnvUse = m_store
            Else
                iEnvUse = m_env
            End If

            If c_PF Is Nothing Then
                Exit Sub
            End If
            Dim ft As IXTETO.UI_Format.EFormatType
            'This funny one does not use the format type but the PFD data type.
            ft = UI_Format.modFormat.DataTypeToFormatType(c_PFD.p_dt)

            ' A reset happens only when the format type or the reference uid differs from what the
            ' paragraph holds. Repeated events with the same data type leave the format alone.
            If (ft <> c_PF.p_FormatType) Or (uidAgrRefList <> c_PF.p_uidAgrRefList) Then
                Dim bResetsFromFlatList As Boolean = False
                If (ft = UI_Format.EFormatType.Reference) Or (ft = UI_Format.EFormatType.ObjList) Then
                    Dim bUseFancy As Boolean = True
                    'Compare old to new.
                    If Not m_fdOriginal Is Nothing Then
                        If IXTETO.UI_Format.modFormat.DataTypeToFormatType(m_fdOriginal.p_dt) = ft Then
                            If m_fdOriginal.m_edt = c_PFD.p_dt Then
                                If m_fdOriginal.p_etAparantRefType.p_sName = c_PFD.p_sRefType Then
                                    bUseFancy = False
                                End If
                            End If
                        End If
                    End If
                    If bUseFancy Then
                        Dim etiCalcViewRoot As IXTETO.Element.CElementType = m_store.p_etUserObjectRoot
                        ' A lookup path runs from the user object root to the first composite
                        ' table of the reference uid. Without one, the reset below uses the
                        ' original typed format.
                        Dim el As calc.CFlatListDef = etiCalcViewRoot.FindPathToFirstCompositeTableOf(iEnvUse, uidAgrRefList)
                        If Not el Is Nothing Then
                            Dim StartLookupSpec As New UI_Ref.CMenuListSpec
                            StartLookupSpec.p_MenuListSpecType = IXTETO.UI_Ref.EMenuListSpecType.OneOnly
                            ' The lookup is a single-term menu spec: a dot flat list from the user
                            ' object root's calc address along that path. Its format string, with
                            ' the type added, becomes the new format.
                            StartLookupSpec.p_termSingle = New IXTETO.calc.CTermDotFlatList(iEnvUse, New IXTETO.calc.CTerm_ObjRef(iEnvUse, m_store.p_eiidUserObjectRoot.p_sCalcAddress), el)
                            c_PF.SetFormatType(ft, UI_Format.modFormat.FormatString_AddType(StartLookupSpec.p_sFormatString, ft), m_etContext, uidAgrRefList, iEnvUse)
                            bResetsFromFlatList = True
                        End If
                    End If
                End If
                If Not bResetsFromFlatList Then
                    c_PF.SetFormatType(ft, m_sOriginalTypedFormat, m_etContext, uidAgrRefList, iEnvUse)
                End If
            End If
            ' For calculated object lists, the format string is forced after any reset: "LT" or
            ' "LTA" when shown as a table, otherwise "".
            If c_PF.p_FormatType = UI_Format.EFormatType.ObjList And p_bIsCalculation Then
                'Additional processing on the format field.....
                If c_PFD.p_bListAsTable Then


                    Dim tf3 As String = "LT"
                    If c_PFD.p_bBackAdder Then
                        tf3 &= "A"
                    End If

                    c_PF.p_format.p_FormatString = tf3

                Else

                    c_PF.p_format.p_FormatString = ""
                End If
            End If
        End Sub

        ''' <summary>
        ''' Any data-type change in the field-definition paragraph re-syncs the format paragraph.
        ''' </summary>
        Private Sub c_PFD_Event_DataTypeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_PFD.Event_DataTypeChanged
            RedoFormatPage()
        End Sub

        ''' <summary>
        ''' The paragraph raises this when its format assumptions no longer hold, and the format is
        ''' re-synced the same way.
        ''' </summary>
        Private Sub c_PFD_Event_FormatAssumptionsCompromized(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_PFD.Event_FormatAssumptionsCompromized
            RedoFormatPage()
        End Sub
    End Class

End Namespace
