' Reads the state of the field-design form's radio buttons, combo boxes and expression editors and
' turns it into the values a caller needs to build a field: data type, property kind, flags,
' reference type, term and string length. Most getters depend on which type radio button is
' checked, on m_Weight (storage versus view) and on p_TableType. p_PropertyType in turn decides
' p_envInUse, which supplies name and marker checks and object lookups. Changing a type radio
' button runs ReviewEnabling, which shows, enables and resets controls to suit that type.
' GetReasonForInvalidIfAny then checks the finished form and returns the first problem as a
' message, or an empty string when the form is complete.
#Region " Imports "

Imports System.ComponentModel
Imports VB = Microsoft.VisualBasic
Imports IXTETO.Generic
Imports IXTETO.Language
Imports IXTETO.General
Imports IXTETO.Element
Imports IXTETO.UI_General
Imports IXTETO.Screen
Imports IXTETO.UI_Page
Imports IXTETO.UI_calc
Imports IXTETO.UI_DataDesign
Imports IXTETO.UI_Clause
Imports IXTETO.UI_Sparse
Imports IXTETO.UI_IntegralDd
Imports IXTETO.calc
#End Region

Namespace UI_IntegralDd
#Region " CPropertyDesign "
    ''' <summary>
    ''' This form is used to add or edit a property of an element type.
    ''' It is also used to define fields of views.
    ''' We also refer to the fields of views as figment fds, as the real fields comes from the type of element that is wrapped by the view.
    ''' </summary>
    Partial Friend Class WPropertyDesign
        Inherits CMargined

#Region " Properties "

        ''' <summary>
        ''' Builds the flag set by ORing one bit per option. For example, the 'hidden in views and
        ''' calcs' visibility with Freezable checked gives HiddenInViews Or HiddenInCalcs Or
        ''' Freezable.
        ''' </summary>
        Public ReadOnly Property p_FieldDefFlags() As FFieldDefFlags
            Get
                Dim lgClient As FFieldDefFlags = FFieldDefFlags.None

                ' The visibility combo is matched by its displayed text, so the combo's item
                ' strings must equal the k_sVisibility_ constants.
                Dim sVisibility As String = c_cbVisibility.Text
                Select Case sVisibility
                    Case k_sVisibility_Normal
                        lgClient = lgClient Or FFieldDefFlags.None
                    Case k_sVisibility_Hidden_V
                        lgClient = lgClient Or FFieldDefFlags.HiddenInViews
                    Case k_sVisibility_Hidden_VC
                        lgClient = lgClient Or FFieldDefFlags.HiddenInViews Or FFieldDefFlags.HiddenInCalcs
                    Case Else
                        ' Unrecognised visibility text stops here and returns None, dropping any
                        ' freezable, default-value or restricted-edit bits.
                        gStop()
                        Return FFieldDefFlags.None
                End Select

                ' These bits are added regardless of visibility. InitToDefaultValue can only be
                ' set for date/time fields, because p_bInitToDefaultValue requires c_rbDateTime.
                If p_bFreezable() Then lgClient = lgClient Or FFieldDefFlags.Freezable
                If p_bInitToDefaultValue Then lgClient = lgClient Or FFieldDefFlags.InitToDefaultValue


                If p_bRestrictedEdit Then lgClient = lgClient Or FFieldDefFlags.RestrictedEdit

                Return lgClient
            End Get
        End Property
        Public ReadOnly Property p_sFieldHint() As String
            Get
                Return c_tbFieldHint.Text
            End Get
        End Property

        ''' <summary>
        ''' p_edt: The EDataType of the field as defined by the users interaction with the form.
        ''' </summary>
        Friend ReadOnly Property p_edt() As EDataType
            Get
                ' A field shown as a tab is always treated as a composite reference collection,
                ' whatever radio button is checked.
                If m_VisibleAs = EVisibleAs.Tab Then Return EDataType.CompRefCol

                ' Radio buttons are tested in a fixed order and the first checked one wins. Text
                ' and Caption both map to Str, and Embedded File and Rich Text both map to
                ' CompRefSolo; p_sRefType tells each pair apart.
                If c_rbText.Checked Then
                    Return EDataType.Str
                ElseIf c_rbNumber.Checked Then
                    Return EDataType.Float
                ElseIf c_rbInteger.Checked Then
                    Return EDataType.Int
                ElseIf c_rbDateTime.Checked Then
                    Return EDataType.D8
                ElseIf c_rbDuration.Checked Then
                    Return EDataType.Duration
                ElseIf c_rbEmbededFile.Checked Then
                    Return EDataType.CompRefSolo
                ElseIf c_rbRichText.Checked Then
                    Return EDataType.CompRefSolo
                ElseIf c_rbFlag.Checked Then
                    Return EDataType.Bool
                ElseIf c_rbReference.Checked Then
                    Return EDataType.AggReference
                ElseIf c_rbCaption.Checked Then
                    Return EDataType.Str
                ElseIf c_rbTable.Checked Then
                    Return EDataType.CompRefCol
                End If

                ' Derived fields take their type from the return type of the entered expression,
                ' so they have no type until p_dtTerm evaluates without error.
                If c_rbVirtualTable.Checked Or c_rbCalcualtedValue.Checked Then
                    Dim dt As CDataType = p_dtTerm
                    If dt IsNot Nothing Then Return dt.m_dt
                End If

                ' An input item takes its type from the data type held by the selected CInputType.
                If c_rbInput.Checked Then
                    If c_cbInputTypes.SelectedItem IsNot Nothing Then
                        Dim client As CInputType = CType(c_cbInputTypes.SelectedItem, CInputType)
                        Return client.m_dt.m_dt
                    End If
                End If

                ' A calc grid takes the cell's data type, but only once the grid editor can
                ' produce a sparse description.
                If c_rbCalcGrid.p_Checked Then
                    Dim scd As CSparseDesc_Calc
                    scd = c_GridCalcs.GetSparseDescCalcWithoutFormat
                    If scd IsNot Nothing Then
                        Dim dtCell As CDataType = c_GridCalcs.GetCellDataType
                        If dtCell IsNot Nothing Then
                            Return dtCell.m_dt
                        End If
                    End If
                End If
                ' Nothing here is the enum's zero value; callers such as p_PropertyType and
                ' p_bIsOkToShowExit compare the result against EDataType.none.
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Uses separate If statements, not ElseIf, so only the one checked radio button sets the
        ''' help. Input, managed grid and calc grid have no branch, so the current help stays shown
        ''' for them.
        ''' </summary>
        Public Sub SetHelpFromSelectedType()
            If c_rbText.Checked Then SetHelp(EHelpType.Str)
            If c_rbNumber.Checked Then SetHelp(EHelpType.Float)
            If c_rbInteger.Checked Then SetHelp(EHelpType.Int)
            If c_rbDateTime.Checked Then SetHelp(EHelpType.D8)
            If c_rbDuration.Checked Then SetHelp(EHelpType.Duration)
            If c_rbEmbededFile.Checked Then SetHelp(EHelpType.File)
            If c_rbRichText.Checked Then SetHelp(EHelpType.DocText)
            If c_rbFlag.Checked Then SetHelp(EHelpType.Bool)
            If c_rbReference.Checked Then SetHelp(EHelpType.AggReference)
            If c_rbCaption.Checked Then SetHelp(EHelpType.Title)
            If c_rbTable.Checked Then SetHelp(EHelpType.Table)
            If c_rbVirtualTable.Checked Then SetHelp(EHelpType.ViewCalc)
            If c_rbCalcualtedValue.Checked Then SetHelp(EHelpType.Calc)
            If c_rbSpinTable.Checked Then SetHelp(EHelpType.SpinTable)
        End Sub

        ''' <summary>
        ''' Used by view calculation and table spinners.
        ''' </summary>
        Public ReadOnly Property p_dtTerm() As CDataType
            Get
                ' Evaluates the current expression and returns its type, or Nothing when there is
                ' no term or evaluation reports an error.
                Dim term As CTerm
                Dim rfc As UI_calc.WDualExpEditor = Nothing
                term = Nothing

                ' Reference-list tables keep their expression in the row-term editor; every other
                ' kind uses the main term editor. The editor chosen also supplies the context for
                ' evaluation.
                If p_TableType = EKindOfTable.RefList Then
                    term = c_TermRow.p_term
                    rfc = c_TermRow

                Else
                    term = c_TermEdit.p_term
                    rfc = c_TermEdit
                End If

                If term IsNot Nothing Then
                    Dim dt As CDataType
                    Dim error_msg As String = ""


                    ' The term is typed as if evaluated on an object of the editor's context
                    ' definition, so the context must be set first (see
                    ' SetupTermEditContextAccordingToWeight).
                    dt = term.GetReturnType(New CDataType(EDataType.Obj, rfc.p_odContext.p_id), error_msg)

                    ' A type is accepted only when it is non-null and no error message came back.
                    ' A type returned together with an error is discarded.
                    If ((Not dt Is Nothing) And (error_msg = "")) Then
                        Return dt
                    End If
                End If
                Return Nothing
            End Get
        End Property

#End Region

        ''' <summary>
        ''' Checks run in priority order. Virtual-table and calculated-value fields are stored
        ''' FieldDefs when the form works on storage, and view calcs otherwise. Spin table, input,
        ''' managed grid and calc grid come next. Everything else is a FieldDef, or None when no
        ''' data type can be worked out.
        ''' </summary>
        Public ReadOnly Property p_PropertyType() As EPropertyType
            Get
                If c_rbVirtualTable.Checked Then
                    If m_Weight = EWeight.Storage Then
                        Return EPropertyType.FieldDef
                    Else
                        Return EPropertyType.view_Calc_table
                    End If
                End If
                If c_rbCalcualtedValue.Checked Then
                    If m_Weight = EWeight.Storage Then
                        Return EPropertyType.FieldDef
                    Else
                        Return EPropertyType.view_Calc_value
                    End If
                End If
                If c_rbSpinTable.Checked Then
                    Return EPropertyType.SpinTable_View
                End If
                If c_rbInput.p_Checked Then
                    Return EPropertyType.Input
                ElseIf c_rbManagedGrid.p_Checked Then
                    Return EPropertyType.SparseEdit
                ElseIf c_rbCalcGrid.p_Checked Then
                    Return EPropertyType.CalcGrid
                Else
                    If p_edt = EDataType.none Then
                        Return EPropertyType.None
                    Else
                        Return EPropertyType.FieldDef
                    End If
                End If

            End Get
        End Property

        ''' <summary>
        ''' Both this and p_bCalcTabled report whether the virtual-table option is chosen.
        ''' </summary>
        Public ReadOnly Property p_bListAsTable() As Boolean
            Get
                Return c_rbVirtualTable.Checked
            End Get
        End Property
        Public ReadOnly Property p_bCalcTabled() As Boolean
            Get
                Return c_rbVirtualTable.Checked
            End Get
        End Property

        ''' <summary>
        '''  The termExpression sent to e.term by the user.
        ''' </summary>
        Friend ReadOnly Property p_term() As CTerm
            Get
                ' For reference-list tables the row expression counts only while its checkbox is
                ' ticked. Otherwise the term is Nothing, even if the row editor holds one.
                If p_TableType = EKindOfTable.RefList Then
                    If c_cbTermRefPop.p_checked Then
                        Return c_TermRow.p_term
                    End If
                    Return Nothing
                End If
                Return c_TermEdit.p_term
            End Get
        End Property

        Friend ReadOnly Property p_iStringLength() As Integer
            Get
                Return SafeCint(c_tbFixedTextLength.Text)
            End Get
        End Property

        ''' <summary>
        ''' The form may be left only once some data type can be worked out from the controls.
        ''' </summary>
        Public ReadOnly Property p_bIsOkToShowExit() As Boolean
            Get
                Return Not (p_edt = EDataType.none)
            End Get
        End Property

#Region " Adding Data Columns Or Calcs - checkFormComplete "
        ''' <remarks>
        ''' For lists you create the a new table element type then set the reference.
        ''' Like the 'select lists' is the container.
        ''' </remarks>
        Friend Function GetReasonForInvalidIfAny() As String
            ' Holds each sub-check's message. An empty string means that check passed. The
            ' function returns as soon as any check gives a non-empty message.
            Dim sNameError As String = ""

            ' An empty name fails before any type-specific check runs.
            If p_sFieldName = "" Then Return "No name has been entered for the field."

            Select Case p_PropertyType
                Case EPropertyType.FieldDef
                    ' Stored calculated fields are checked by their expression. A calculated value
                    ' only needs a term, while a virtual table must also resolve to a typed list.
                    If p_bIsCalcField Then
                        'we just use the existence of the term to indicate it is derived.
                        If c_rbCalcualtedValue.p_Checked Then
                            If p_term Is Nothing Then
                                Return "You must enter an expression."
                            End If
                        Else
                            sNameError = CheckForTableExpressionError()
                            If sNameError <> "" Then Return sNameError
                        End If
                    Else

                        'We are testing to see that all necessary componants have been entered - in this case a name for a new type
                        If p_edt = EDataType.CompRefCol Then
                            If p_bIsRefList Then
                                If p_sMetaRefType = "" Then
                                    Return "You must specify the row type that will be referenced by the table."
                                End If

                            Else 'Ccr has it own name in p_sNewRefTypeName
                                ' When editing an existing table column, its apparent reference
                                ' type is passed to the name check as the prospective parent.
                                Dim etProspectiveParent As CElementTypeImg = Nothing
                                If p_fdOriginal IsNot Nothing Then
                                    If p_fdOriginal.p_dt = EDataType.CompRefCol Then
                                        etProspectiveParent = m_ddi.p_ElementTypeDefImg(p_fdOriginal.p_uidAparantRef)
                                    End If
                                End If

                                If p_sNewRefTypeName.Trim() = "" Then
                                    sNameError = "You have not entered a 'Row Type' name."
                                End If
                                If sNameError = "" Then
                                    ' IsNewElementTypeNameOk returns an empty string when the name
                                    ' is acceptable, so sNameError stays empty on success.
                                    sNameError = m_ddi.IsNewElementTypeNameOk(p_sNewRefTypeName, etProspectiveParent, "")
                                End If


                                If sNameError <> "" Then Return sNameError
                                If p_bIsManaged Then
                                    ' Managed tables additionally need Y and X feeder tables with
                                    ' matching references. The description is read once from the
                                    ' form controls.
                                    Dim mfd As CManDesc = GetManagedFieldDesc()


                                    ' The root of user objects is where absolute feeder table
                                    ' paths are resolved.
                                    Dim etStore As CElementType = m_store.p_etUserObjectRoot

                                    If mfd.m_sTableY = "" Then Return "You must specify a Y feeder table."


                                    If mfd.m_sRefY = "" Then Return "You must specify a reference for the Y feeder."

                                    'The X table is optional if a reference is not specified because it defaults to the Y fields
                                    If mfd.m_sTableX <> "" And mfd.m_sRefX = "" Then Return "If you specify an X feeder table then you must also specify a reference for it."

                                    ' Sparse layout requires an X table as well as the Y table.
                                    If mfd.m_bSparse And (mfd.m_sTableX = "") Then Return "The sparse option is only vallid when you specify both Y and X feeder tables."

                                    ' Y is non-empty by this point, so this only rejects a
                                    ' non-empty X that names the same table as Y; an empty X
                                    ' cannot match.
                                    If mfd.m_sTableY = mfd.m_sTableX Then Return "The X and Y feeder tables must be different."

                                    ' The named version is used for the feeder-table lookups
                                    ' below, while the raw description is used for the marker
                                    ' checks.
                                    Dim managed As CManDesc = mfd.MakeNamedVersion()

                                    ' Each reference must be a valid marker in the environment in
                                    ' use. The X reference is checked only when an X table is
                                    ' given.
                                    sNameError = modCalc.IsValidMarker(p_envInUse, mfd.m_sRefY)
                                    If sNameError <> "" Then

                                        Return "Y Feeder reference : " & sNameError
                                    End If
                                    If mfd.m_sTableX <> "" Then
                                        sNameError = modCalc.IsValidMarker(p_envInUse, mfd.m_sRefX)
                                        If sNameError <> "" Then
                                            Return "X Feeder reference : " & sNameError
                                        End If
                                    End If




                                    ' The cross-checks against the host table run only when
                                    ' editing an existing field, because a new field has no parent
                                    ' or reference type yet.
                                    If p_fdOriginal IsNot Nothing Then
                                        Dim hostStore As CElementType
                                        Dim etHostTable As CElementType

                                        hostStore = p_fdOriginal.p_etParent
                                        etHostTable = p_fdOriginal.p_etRefType

                                        ' Both the table that owns the field and the table the
                                        ' field refers to must resolve, or the specification is
                                        ' rejected.
                                        If ((etHostTable IsNot Nothing) And (hostStore IsNot Nothing)) Then
                                            Dim etY As CElementType
                                            Dim sYTable As String = mfd.m_sTableY
                                            If sYTable <> "" Then
                                                'In the code the full paths are used, the e.terms look like this: "productTypes/units/parent/Category/sub-category/productType"
                                                'In the UI - they look like this: "sub-category"

                                                'Each table element has a FD that will be like "parent/Category/sub-category" which points to 
                                                'the 'stuff' type and the menu items.
                                                'The componant could be absolute "{currentcontext}\parent\Category\productType
                                                'eg productTypes->units->parent->Category - "Category is an absolute chained apparant reference"
                                                'now for productType 'productType->Category' is absolute eg:
                                                '  "{currentContext}/parent/Category\ProductType/brand"
                                                'ie prodcutType is (Refcontainer) an aggref type stored in the managed Prodcut type

                                                'The feeder table may be absolute or relative to the host.
                                                etY = GetFeederTableType(etStore, hostStore, managed.m_sTableY, managed.m_bFeederYAbs)
                                                ' The Y feeder must resolve to a composite
                                                ' collection field's apparent type. Otherwise
                                                ' GetFeederTableType returns Nothing and the
                                                ' specification is rejected.
                                                If Not etY Is Nothing Then
                                                    'If the table does change a CRuleTable 'renderer' will cause a managed tabel to point to a new table
                                                    'Since a new table now shares members with the 'managed table' the old table is effectively redundant, it had better be empty though.

                                                    If Not (etHostTable.p_FieldDef(managed.m_sRefY) Is Nothing) Then
                                                        ' If the host table already has a field named by the
                                                        ' Y reference, it must be an aggregate reference to
                                                        ' the feeder's row type. A missing field is not an
                                                        ' error here.
                                                        If Not CheckFd_AgrRef(etHostTable.p_FieldDef(managed.m_sRefY), etY.m_uid) Then
                                                            Return "The reference must refer to the same type as the feeder field to which they relate."
                                                        End If
                                                    End If
                                                Else
                                                    Return "There is a problem with the managed table specification."
                                                End If
                                            Else
                                                Return "You must specify a Y feeder table."
                                            End If

                                            Dim etX As CElementType
                                            Dim sXTable As String = managed.m_sTableX
                                            ' The X feeder is checked the same way as Y, but only
                                            ' when an X table is named.
                                            If sXTable <> "" Then

                                                'In the code the full path are used.
                                                etX = GetFeederTableType(etStore, hostStore, sXTable, managed.m_bFeederXAbs)
                                                If Not etX Is Nothing Then

                                                    If Not (etHostTable.p_FieldDef(managed.m_sRefX) Is Nothing) Then
                                                        If Not CheckFd_AgrRef(etHostTable.p_FieldDef(managed.m_sRefX), etX.m_uid) Then
                                                            Return "The reference must refer to the same type as the feeder fieldto which they relate."
                                                        End If
                                                    End If

                                                Else
                                                    Return "There is a problem with the managed table specification."
                                                End If

                                            End If
                                        Else
                                            Return "There is a problem with the managed table specification."
                                        End If
                                    End If
                                End If ' end of managed specific validation

                            End If
                        End If


                        'Below tests nec componant versus data type - ie Object type must have name.
                        If p_edt = EDataType.CompRefSolo And p_sRefType = "" Then
                            Return "Embedded column must specify a type to embed."
                        End If
                        If p_edt = EDataType.Str Then

                            ' The accepted range is 1 to 1000 inclusive. 1001 is the first value
                            ' rejected.
                            If p_iMaxStringLength <= 0 Then
                                Return "Maximum text length must be greater than 0."
                            ElseIf p_iMaxStringLength > 1000 Then
                                Return "Maximum text length must be less than " & (1000 + 1).ToString()
                            End If

                            If p_bIsCaption Then
                                Dim bExistingIsTitle As Boolean = False
                                If p_fdOriginal IsNot Nothing AndAlso p_fdOriginal.p_bIsCaption Then 'changing a non caption to a caption
                                    bExistingIsTitle = True
                                End If
                                ' A title column can be added to a keyed table only when the field
                                ' being edited is already a caption.
                                If Not bExistingIsTitle AndAlso m_etContext.p_bIsKeyed Then Return "You can not add a title column to this table because it has a key column."
                            End If

                        End If
                        ' A plain reference column must name the row type it refers to.
                        If p_edt = EDataType.AggReference And p_sRefType = "" Then
                            Return "You must specify the row type that will be referenced by this column."
                        End If
                        'end of testing only for the ui/page
                    End If
                    '==========================================================================================================================
                Case EPropertyType.view_Calc_value '({calcfd} - cell calcs)
                    If p_term Is Nothing Then
                        Return "You must enter an expression."
                    End If
                Case EPropertyType.view_Calc_table
                    sNameError = CheckForTableExpressionError()
                    If sNameError <> "" Then Return sNameError
                Case EPropertyType.SpinTable_View
                    If p_term Is Nothing Then
                        Return "You must enter a valid list expression."
                    End If
                Case EPropertyType.Input
                    ' An input item needs a chosen control kind, and the description built from
                    ' the form must also carry a kind.
                    If p_InputControlType = EInputControlType.None Then
                        Return "You must specify what kind of data can be entered by the user in the input view item."
                    Else
                        Dim idesc As CInputDesc = p_InputDesc
                        If idesc Is Nothing Then
                            Return "Error. - Please try again."
                        End If
                        If idesc.m_type = EInputControlType.None Then
                            Return "Error. - Please try again."
                        End If
                    End If
                Case EPropertyType.SparseEdit
                    ' Both combos must have a selection. The property names are MarkerToName
                    ' applied to the selected items' text.
                    If p_sBoundManagedField = "" Or Me.p_sBoundManagedCell = "" Then Return "Must specify a managed field and a column from that field."
                Case EPropertyType.CalcGrid
                    Dim manDesc As CSparseDesc_Calc
                    ' The grid needs X and Y list expressions plus a cell expression. A missing
                    ' description or any missing part gives the same message.
                    manDesc = MakeCalcGridDesc()
                    If manDesc Is Nothing Then Return "Grid Expressions are incomplete"
                    If manDesc.m_listX Is Nothing Or manDesc.m_listY Is Nothing Or manDesc.m_termCell Is Nothing Then Return "Grid Expressions are incomplete"
                    Dim dt As CDataType

                    Dim dtThisContext As CDataType
                    dtThisContext = New CDataType(EDataType.Obj, 120020006)
                    ' The cell expression's type is checked against a fixed object context. A null
                    ' type counts as incomplete.
                    dt = manDesc.m_termCell.GetReturnType(dtThisContext, "")
                    If Not dt Is Nothing Then
                        ' The cell must yield a single value or object: an expression typed as an
                        ' object list or value list is rejected.
                        Select Case ToCalcType(dt.m_dt)
                            Case ECalcDataType.ObjList, ECalcDataType.ValueList
                                Return "Cell expression should not resolve to a list"
                        End Select
                    Else
                        Return "Grid Expressions are incomplete"
                    End If

                Case EPropertyType.None
                    Return "No 'type' has been selected."
            End Select

            ' The comparison ignores case, so "ID" and "id" are rejected as well as "Id".
            If p_sFieldName.ToLower = "Id".ToLower Then
                Return ("Only an 'Id' field can be called 'Id'")
            End If
            'test to see if the name chosen might enter a clash with terminology
            sNameError = modCalc.IsValidLabel(p_envInUse, p_sFieldName, EAllowSpaces.No, "label")


            ' Ends with the label check. Its empty result means the whole form passed; anything
            ' else is the name problem it found.
            Return sNameError
        End Function

        ''' <summary>
        ''' Resolves a feeder table name to a row type. An absolute name is looked up among
        ''' etTables' fields and a relative one among the host's fields. The result is Nothing when
        ''' the field is missing or is not a composite collection.
        ''' </summary>
        Public Function GetFeederTableType(ByVal etTables As CElementType, ByVal etHost As CElementType, ByVal sFeederTable As String, ByVal bAbs As Boolean) As CElementType
            Dim etY As CElementType
            'In the code the full path are used.
            If bAbs Then
                etY = GetFdCompApparantType(etTables.p_FieldDef(sFeederTable))

            Else
                etY = GetFdCompApparantType(etHost.p_FieldDef(sFeederTable))

            End If
            Return etY
        End Function

        ''' <summary>
        ''' True only when fd is an aggregate reference whose referenced type has the given uid. A
        ''' null field, another data type or an unresolved reference type all give False.
        ''' </summary>
        Public Function CheckFd_AgrRef(ByVal fd As CFieldDef, ByVal uid As Long) As Boolean
            If fd Is Nothing Then Return False


            If fd.m_edt <> EDataType.AggReference Then Return False

            If fd.p_etRefType Is Nothing Then Return False
            If fd.p_etRefType.m_uid <> uid Then Return False
            Return True
        End Function

        ''' <summary>
        ''' Only composite collection fields have an apparent reference type here; a null field or
        ''' any other data type gives Nothing.
        ''' </summary>
        Public Function GetFdCompApparantType(ByVal fd As CFieldDef) As CElementType
            Dim etRet As CElementType = Nothing
            If Not (fd Is Nothing) AndAlso (fd.m_edt = EDataType.CompRefCol) Then
                etRet = fd.p_etAparantRefType
            End If
            Return etRet
        End Function
        ''' <summary>
        ''' Same test as CheckFd_AgrRef, but for a composite collection's apparent reference type.
        ''' </summary>
        Public Function CheckFd_CompRefApparant(ByVal fd As CFieldDef, ByVal uid As Long) As Boolean
            If fd Is Nothing Then Return False

            If fd.m_edt <> EDataType.CompRefCol Then Return False
            If fd.p_etAparantRefType Is Nothing Then Return False
            If fd.p_etAparantRefType.m_uid <> uid Then Return False
            Return True
        End Function

        'are compoant references relative etc - based on this env type.
        Public ReadOnly Property p_envInUse() As IEnv

            Get
                ' Stored field definitions are resolved against the store. Every other property
                ' kind, including view calcs and inputs, uses the page environment. So this result
                ' depends on p_PropertyType rather than directly on m_Weight.
                Select Case p_PropertyType
                    Case EPropertyType.FieldDef
                        Return m_store
                    Case Else
                        Return m_envPage
                End Select
            End Get
        End Property
        Private Function CheckForTableExpressionError() As String
            ' Expression check shared by stored virtual tables and view calc tables. An empty
            ' string means no problem.
            If p_term Is Nothing Then Return "You must enter an expression to generate the virtual list."

            If p_bCalcTabled Then
                Dim dt As CDataType

                dt = p_dtTerm
                If dt Is Nothing Then
                    Return "Unrecognized return type for derived value."
                End If

                ' A table display needs an object collection with a known element type. For
                ' example, a list of numbers, or an object list with element type uid 0, is
                ' rejected.
                If ((p_dtTerm.m_dt <> EDataType.ObjCollection) Or (p_dtTerm.p_uidElementType = 0)) Then
                    Return "An expression that is to be shown as a table must resolve to a list of explicit row types."
                End If

            End If
            Return ""
        End Function
#End Region

        Private Sub c_rbReference_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles c_rbReference.CheckedChanged
            ReviewEnabling()
            OnFormatAssumptionsCompromized()
        End Sub

        Private Sub c_rbSolo_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)
            ReviewEnabling()
            OnFormatAssumptionsCompromized()
        End Sub

        Public ReadOnly Property p_bIsTitle() As Boolean
            Get
                Return p_fdOriginal IsNot Nothing AndAlso p_fdOriginal.p_bIsKey
            End Get
        End Property

        Public ReadOnly Property p_bIsRefStorage() As Boolean
            Get


                Return p_edt = EDataType.AggReference
            End Get
        End Property


        Public ReadOnly Property p_bIsEnumerationRefStorage() As Boolean
            Get
                If p_bIsRefStorage And (p_sRefType <> "") Then
                    Dim client As IObjDef = m_store.p_dd.GetElementType(p_sRefType)
                    If Not client Is Nothing Then
                        Return ((client.p_Flags And EObjDefFlags.Enumeration) <> 0)
                    End If
                End If
                Return False
            End Get
        End Property


        ''' <summary>
        ''' Recomputes every dependent control from the checked type, p_TableType, m_Weight and
        ''' whether the field is a title (p_bIsTitle). Each type-changing handler calls it.
        ''' </summary>
        Private Sub ReviewEnabling()

            'this fitlers which radio buttons are visible and which enabled.
            'So the user always starts with the field types 'a'
            'Filters in the view details 'b'
            'The outcome is the p_edt.

            c_tbNewRowType.Enabled = Not (p_TableType() = EKindOfTable.None Or p_TableType() = EKindOfTable.RefList)

            ' An existing key field keeps its type and text length, so those groups are locked.
            c_gbFixedTextLength.Enabled = Not p_bIsTitle

            c_gbType.Enabled = Not p_bIsTitle

            c_gbRefElementType.Visible = c_rbReference.Checked

            c_gbFixedTextLength.Visible = (c_rbText.Checked)


            c_gbTableRowType.Visible = c_rbTable.Checked

            'Default value
            c_pnlDefaultValue.Visible = c_rbDateTime.p_Checked
            ' The default-value panel matches p_bInitToDefaultValue, which only takes effect for
            ' date/time fields.
            c_pnlDefaultValue.Enabled = (c_rbDateTime.p_Checked)

            'tab item stuff
            c_pnlBackAdderButton.Visible = (c_rbVirtualTable.p_Checked)


            If (c_rbText.Checked Or c_rbCaption.Checked) Then
                ' Supplies a default of 64 characters when switching to text or caption with an
                ' empty length box, so the 1 to 1000 range check passes by default.
                If c_tbFixedTextLength.Text = "" Then c_tbFixedTextLength.Text = "64"
            End If

            c_gbName.Enabled = True
            ' Visibility options only apply to stored non-title fields; the last chosen value is
            ' restored when they come back into use.
            If p_PropertyType = EPropertyType.FieldDef And Not p_bIsTitle Then
                c_cbVisibility.Enabled = True
                c_cbVisibility.SelectedItem = m_sVisibilityLastSet
                c_lbVisibility.Enabled = True
            Else


                'Can not specify a none model as physical
                'hidden
                c_cbVisibility.Enabled = False
                ' Forcing Normal here means p_FieldDefFlags adds no hidden bits for views, calcs
                ' or titles.
                c_cbVisibility.SelectedItem = k_sVisibility_Normal
                c_lbVisibility.Enabled = False
            End If

            c_gbExpression.Visible = (c_rbCalcualtedValue.Checked Or c_rbVirtualTable.Checked Or c_rbSpinTable.Checked)
            c_TermEdit.p_ListWizardStatus = WDualExpEditor.EListWizardStatus.Both_OnlySummary

            ' Sets what the expression must return: any type for calculated values and virtual
            ' tables, and an object collection for spin tables.
            If c_rbCalcualtedValue.Checked Then

                c_TermEdit.p_dtRequired = New CDataType(EDataType.Any)

            ElseIf c_rbVirtualTable.Checked Then
                c_TermEdit.p_dtRequired = New CDataType(EDataType.Any)
                'do not enter the summary at this stage.
                c_TermEdit.p_ListWizardStatus = WDualExpEditor.EListWizardStatus.OnlyWiz_NoSummary

            ElseIf c_rbSpinTable.Checked Then
                c_TermEdit.p_dtRequired = New CDataType(EDataType.ObjCollection)
                'do not enter the summary at this stage.
                c_TermEdit.p_ListWizardStatus = WDualExpEditor.EListWizardStatus.OnlyWiz_NoSummary
            End If
            ' A reference list's row expression must return a collection of the chosen row type.
            ' The requirement is only set when that type resolves.
            If p_TableType = EKindOfTable.RefList Then
                Dim odMeta As IObjDef

                odMeta = p_odMetaRefType
                If Not (odMeta Is Nothing) Then
                    c_TermRow.p_dtRequired = New CDataType((EDataType.ObjCollection), odMeta.p_id)
                End If
                c_TermRow.p_ListWizardStatus = WDualExpEditor.EListWizardStatus.OnlyWiz_NoSummary
            End If

            c_GridCalcs.Visible = c_rbCalcGrid.Checked
            c_gbInputTypes.Visible = c_rbInput.Checked
            c_gbManagedFields.Visible = c_rbManagedGrid.Checked

            ' Spin tables, virtual tables and titles cannot be freezable; the box is also unticked
            ' so p_FieldDefFlags drops the bit.
            If Not (c_rbSpinTable.Checked Or c_rbVirtualTable.Checked) And Not p_bIsTitle Then
                c_cbFreezableField.Enabled = True
            Else
                c_cbFreezableField.Enabled = False
                c_cbFreezableField.p_checked = False
            End If


            'This only applies to store elements.
            c_cbSortBy.Visible = (m_Weight = EWeight.Storage) And Not c_rbTable.p_Checked
            ' Sort-by is unticked whenever it is disabled, so no stale choice is left behind.
            If p_bIsSelectinSortable Then
                c_cbSortBy.Enabled = True
            Else
                c_cbSortBy.Enabled = False
                c_cbSortBy.p_checked = False
            End If

            ' Restricted editing is not offered for managed tables and is cleared when the kind
            ' becomes managed.
            c_cbRestrictedEdit.Enabled = p_TableType <> EKindOfTable.Managed
            If p_TableType = EKindOfTable.Managed Then c_cbRestrictedEdit.p_checked = False

            c_cbShowRowHeaders.Visible = (c_rbTable.Checked Or c_rbCalcualtedValue.Checked Or c_rbVirtualTable.Checked)

            c_hlpBtnFreezable.Visible = (p_TableType = EKindOfTable.Normal)

            ApplyRowDisplayState()
        End Sub

        ''' <summary>
        ''' Points both expression editors at the same environment and context object. p_dtTerm
        ''' evaluates terms against the editor's context, so this decides the type an expression
        ''' resolves to.
        ''' </summary>
        Public Sub SetupTermEditContextAccordingToWeight()
            Dim envInUse As IEnv = Nothing
            If m_Weight = EWeight.Storage Then
                envInUse = m_store
            Else
                envInUse = m_envPage
            End If

            c_TermEdit.SetEnv(envInUse)
            c_TermEdit.p_odContext = Me.p_odCalcContext
            c_TermRow.SetEnv(envInUse)
            c_TermRow.p_odContext = Me.p_odCalcContext
        End Sub

        ''' <summary>
        ''' Storage fields use the element type being designed as context; view fields use the
        ''' view's object definition.
        ''' </summary>
        Public ReadOnly Property p_odCalcContext() As IObjDef
            Get
                If m_Weight = EWeight.Storage Then
                    Return m_etContext
                End If
                Return m_odViewContext

            End Get
        End Property
        Private Sub c_rbText_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles c_rbText.CheckedChanged
            ReviewEnabling()
            OnFormatAssumptionsCompromized()
        End Sub

        Private Sub c_rbCompoundList_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)
            ReviewEnabling()
            SetHelpFromSelectedType()
            OnFormatAssumptionsCompromized()
        End Sub

        Private Sub c_rbCalculation_view_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles c_rbVirtualTable.Click
            ' Clears any existing expression before re-enabling, so an expression entered for
            ' another derived kind is not kept.
            c_TermEdit.SetTermAndFormatWithoutRecalc(Nothing, "")
            ReviewEnabling()
            SetHelpFromSelectedType()
            OnFormatAssumptionsCompromized()
        End Sub
        Private Sub c_rbSpinTable_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles c_rbSpinTable.Click
            ReviewEnabling()
            SetHelpFromSelectedType()
            OnFormatAssumptionsCompromized()
        End Sub

        ''' <summary>
        ''' Reruns the enabling logic when any of the three derived-value buttons is resized.
        ''' </summary>
        Private Sub c_rbDerviedValue_ClientSizeChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles c_rbCalcualtedValue.ClientSizeChanged, c_rbSpinTable.ClientSizeChanged, c_rbVirtualTable.ClientSizeChanged
            ReviewEnabling()
            OnFormatAssumptionsCompromized()
        End Sub

        ''' <summary>
        ''' Clears the expression whenever the calculated-value option is switched on or off, for
        ''' the same reason as the virtual-table handlers.
        ''' </summary>
        Private Sub c_rbDerviedValue_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles c_rbCalcualtedValue.CheckedChanged
            c_TermEdit.SetTermAndFormatWithoutRecalc(Nothing, "")
            ReviewEnabling()
            OnFormatAssumptionsCompromized()
        End Sub


        Private Sub c_rbVirtualTable_CheckedChanged(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles c_rbVirtualTable.CheckedChanged

            c_TermEdit.SetTermAndFormatWithoutRecalc(Nothing, "")
            ReviewEnabling()
            OnFormatAssumptionsCompromized()
        End Sub

        ''' <summary>
        ''' Parsed from the same text box as p_iStringLength, and checked against the 1 to 1000
        ''' range in GetReasonForInvalidIfAny.
        ''' </summary>
        Public ReadOnly Property p_iMaxStringLength() As Integer
            Get
                Return SafeCint(c_tbFixedTextLength.Text)
            End Get
        End Property

#Region " ref list properties "


        Public ReadOnly Property p_bIsRefList() As Boolean
            Get
                Return p_TableType = EKindOfTable.RefList
            End Get
        End Property

        Public ReadOnly Property p_odMetaRefType() As IObjDef
            Get
                Return p_envInUse.GetObjDef(p_sMetaRefType)
            End Get
        End Property
        ''' <summary>
        ''' Non-empty only for a table column of the reference-list kind; for every other field, the
        ''' validation check for a missing row type cannot trigger.
        ''' </summary>
        Public ReadOnly Property p_sMetaRefType() As String
            Get

                If c_rbTable.Checked And p_TableType = EKindOfTable.RefList Then
                    Return c_cbRefListType.Text.Trim
                End If

                Return ""
            End Get
        End Property
#End Region

        Public ReadOnly Property p_sNewRefTypeName() As String
            Get
                Return c_tbNewRowType.Text.Trim()
            End Get
        End Property

        Public ReadOnly Property p_bRestrictedEdit() As Boolean
            Get
                Return c_cbRestrictedEdit.p_checked
            End Get
        End Property

        ''' <summary>
        ''' Reads the committable-row checkbox directly; nothing in this file enables or disables
        ''' it.
        ''' </summary>
        Public ReadOnly Property p_bRowTypeCommittable() As Boolean
            Get
                Return c_cbCommittableRow.p_checked
            End Get
        End Property


        Public ReadOnly Property p_bIsSparseManaged() As Boolean
            Get
                Return c_ManProp.p_bIsSparseManaged
            End Get
        End Property
        Public ReadOnly Property p_bIsManaged() As Boolean
            Get
                Return p_TableType = EKindOfTable.Managed
            End Get
        End Property
        Public ReadOnly Property p_bInitToDefaultValue() As Boolean
            Get
                ' Requires the date/time type, so a box left ticked under another type has no
                ' effect.
                Return c_rbDateTime.Checked AndAlso _
                c_cbInitValueToDefault.Checked
            End Get
        End Property
        Public ReadOnly Property p_bBackAdder() As Boolean
            Get
                ' Requires the virtual-table type, matching when ReviewEnabling shows the
                ' back-adder panel.
                Return c_rbVirtualTable.Checked AndAlso _
                c_cbBackAdderButton.Checked
            End Get
        End Property

        Public ReadOnly Property p_bRowTypeEnumeration() As Boolean
            Get
                Return p_TableType = EKindOfTable.Enumeration 'cuurrently used for dropdowns in VB
            End Get
        End Property

        ''' <summary>
        ''' Could be used to encapsulate the global name - in the given encapsualted definiton.
        ''' </summary>
        Public ReadOnly Property p_odReftype() As IObjDef
            Get
                ' The reference type text is treated as a marker and converted to a name before
                ' lookup in the environment in use.
                Dim sReftypeMarkup As String = p_sRefType()
                If sReftypeMarkup = "" Then Return Nothing
                Return p_envInUse.GetObjDef(modElement.MarkerToName(sReftypeMarkup))
            End Get
        End Property

        Public ReadOnly Property p_sRefType() As String
            Get

                ' Tables and tab fields use the new row type name typed by the user, because that
                ' type may not exist yet. Reference lists always use the fixed "RefContainer" type
                ' instead.
                If c_rbTable.Checked Or m_VisibleAs = EVisibleAs.Tab Then

                    'We can not access the ref in the case that it is a new table as it will not yet exist.

                    If p_TableType = EKindOfTable.RefList Then

                        Return "RefContainer" 'c home for the ref list of the dataset

                    Else
                        Return c_tbNewRowType.Text.Trim

                    End If

                ElseIf c_rbRichText.Checked Then


                    ' Reading this property sets a feature feedback flag each time rich text or
                    ' embedded file is the chosen type.
                    SetFeedBackFlag(general.FBrabeVikFeatureFlags.RichTextCol)
                    Return "TextPage"
                ElseIf c_rbEmbededFile.Checked Then

                    SetFeedBackFlag(general.FBrabeVikFeatureFlags.EmbededFileCol)
                    Return "File"
                ElseIf c_rbInput.Checked Then
                    If c_cbInputTypes.SelectedItem IsNot Nothing Then
                        Dim clientDest As CInputType = CType(c_cbInputTypes.SelectedItem, CInputType)

                        ' Input items have a reference type only when their data type is an object
                        ' or an aggregate reference; any other input gives an empty string.
                        If clientDest.m_dt.m_dt = EDataType.Obj Or clientDest.m_dt.m_dt = EDataType.AggReference Then
                            Return clientDest.m_sRefElementType
                        End If
                    End If
                    Return ""
                ElseIf c_rbCalcGrid.p_Checked Then
                    Dim scd As CSparseDesc_Calc
                    scd = c_GridCalcs.GetSparseDescCalcWithoutFormat


                    If Not scd Is Nothing Then
                        Dim dt As CDataType

                        dt = c_GridCalcs.GetCellDataType
                        ' For a calc grid, the reference type is the name of the object type the
                        ' cell resolves to, looked up without ghosts. Non-object cells give an
                        ' empty string.
                        If (Not dt Is Nothing) AndAlso ToCalcType(dt.m_dt) = ECalcDataType.Obj Then
                            Dim od As IObjDef = p_envInUse.GetObjDef(dt.p_uidElementType, EGhost.No)
                            If Not od Is Nothing Then
                                Return od.p_sName
                            End If
                        End If
                    End If
                    Return ""
                Else
                    ' All remaining types take the reference type from the reference element type
                    ' combo, trimmed.
                    Return c_cmRefElementType.Text.Trim
                End If
            End Get
        End Property

        Public ReadOnly Property p_sBoundManagedCell() As String
            Get
                If c_cbManagedCells.SelectedItem IsNot Nothing Then
                    ' The selected item's text is treated as a marker and converted to a plain
                    ' name.
                    Return modElement.MarkerToName(c_cbManagedCells.SelectedItem.ToString)
                Else
                    Return ""
                End If

            End Get
        End Property

        Public ReadOnly Property p_sBoundManagedField() As String
            Get
                If c_cbManagedFields.SelectedItem IsNot Nothing Then
                    Return modElement.MarkerToName(c_cbManagedFields.SelectedItem.ToString)
                Else
                    Return ""
                End If
            End Get
        End Property
        Public ReadOnly Property p_fdBoundManagedCell() As CFieldDef
            Get
                If c_cbManagedCells.SelectedItem IsNot Nothing Then
                    ' Casts the selected item itself, so this relies on the managed-cells combo
                    ' holding CFieldDef items.
                    Return CType(c_cbManagedCells.SelectedItem, CFieldDef)
                Else
                    Return Nothing
                End If

            End Get
        End Property
    End Class
#End Region
End Namespace
