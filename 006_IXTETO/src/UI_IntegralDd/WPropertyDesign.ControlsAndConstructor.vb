' Builds and fills a property-design panel for one field or view item, choosing its type, table
' kind, reference targets, input type, row colours and visibility flags. The constructor first
' stores its arguments and runs InitializeComponent. It then fills the combos from the store's
' types, the data dictionary image and the context type's managed fields. Next it loads the
' existing item according to vip.p_PropertyEditType, calling SetExistingRowTypeDetails and
' SetFieldDefFlags to push stored values into the controls. Only after all loading does it
' snapshot the property type and term as the originals, so those snapshots hold the loaded state
' rather than defaults.
Imports IXTETO.UI_Page
Imports IXTETO.Element
Imports System.Windows.Forms
Imports IXTETO.UI_General
Imports IXTETO.general
Imports IXTETO.UI_Help
Imports IXTETO.UI_DataDesign
Imports IXTETO.UI_View
Imports IXTETO.UI_Sparse
Imports IXTETO.Store
Imports IXTETO.calc
Imports IXTETO.UI_User
Imports IXTETO.UI_Clause

Namespace UI_IntegralDd
  ' Two look____
  ' 'edit panel',which has    Name
  '                          Flags
  '                          Field Type
  '                          Calculation as applicable
  ' 'view panel, appears when the selected item has a view component 
  '  'data input direct?
  '  'owning table?
  '                          ,View Calculation if type is view calculation or virtual table
  '
  Partial Friend Class WPropertyDesign
    Inherits CMargined
#Region " Windows Form Designer generated code "

    ''' <summary>
    ''' These controls are created in their field initializers, which run before the constructor
    ''' body, so each one exists before InitializeComponent and the setup code below touch it.
    ''' </summary>
    Friend WithEvents c_cbRestrictedEdit As New IXTETO.UI_General.CCheckBox
    Friend WithEvents c_cbSortBy As New IXTETO.UI_General.CCheckBox
    Friend WithEvents c_cbTermRefPop As New IXTETO.UI_General.CCheckBox
    Friend WithEvents c_ManProp As New IXTETO.WManagedProperties
    Friend WithEvents c_cbInitValueToDefault As New IXTETO.UI_General.CCheckBox
    Friend WithEvents c_pnlDefaultValue As New IXTETO.UI_General.CPanel
    Friend WithEvents c_gbRefListType As New IXTETO.UI_General.CGroupBox
    Friend WithEvents c_cbRefListType As New IXTETO.UI_General.CComboBox
    Friend WithEvents c_cbCommittableRow As New IXTETO.UI_General.CCheckBox
    Friend WithEvents c_cbBackAdderButton As New IXTETO.UI_General.CCheckBox
    Friend WithEvents c_pnlBackAdderButton As New IXTETO.UI_General.CPanel
    Friend WithEvents c_pnlVisibility As New IXTETO.UI_General.CPanel
    Friend WithEvents c_btnAdvancedRowType As New IXTETO.UI_General.CButton
    Friend WithEvents c_cbTableType As New IXTETO.UI_General.CComboBox
    Friend WithEvents c_gbTableTypes As New IXTETO.UI_General.CGroupBox

    Friend WithEvents c_cbInputTypes As New IXTETO.UI_General.CComboBox
    Friend WithEvents c_gbInputTypes As New IXTETO.UI_General.CGroupBox

    Friend WithEvents c_rbInput As New IXTETO.UI_General.CRadioButton
    Friend WithEvents c_lbInput_Comment As New IXTETO.general.CLabel
    Friend WithEvents c_rbManagedGrid As New IXTETO.UI_General.CRadioButton
    Friend WithEvents c_lbAutoGrid_Comment As New IXTETO.general.CLabel

    Friend WithEvents c_lblGridCells As New System.Windows.Forms.Label
    Friend WithEvents c_lblGridField As New System.Windows.Forms.Label
    Friend WithEvents c_cbManagedFields As New IXTETO.UI_General.CComboBox
    Friend WithEvents c_cbManagedCells As New IXTETO.UI_General.CComboBox
    Friend WithEvents c_gbManagedFields As New IXTETO.UI_General.CGroupBox
    Friend WithEvents c_lbTypeSelected As New IXTETO.general.CLabel

    Friend WithEvents c_rbCalcualtedValue As New IXTETO.UI_General.CRadioButton
    Friend WithEvents c_lbVirtualSubTable_Comment As New IXTETO.general.CLabel
    Friend WithEvents c_lbAgrRef_Comment As New IXTETO.general.CLabel
    Friend WithEvents c_rbReference As New IXTETO.UI_General.CRadioButton
    Friend WithEvents c_lblDerived_SubTitle As New IXTETO.general.CLabel
    Friend WithEvents c_rbVirtualTable As New IXTETO.UI_General.CRadioButton
    Friend WithEvents c_rbTable As New IXTETO.UI_General.CRadioButton
    Friend WithEvents c_rbSpinTable As New IXTETO.UI_General.CRadioButton
    Friend WithEvents c_lbSpin_Comment As New IXTETO.general.CLabel
    Friend WithEvents c_lbSoftCalc_Comment As New IXTETO.general.CLabel
    Friend WithEvents c_lbTable_Comment As New IXTETO.general.CLabel
    Friend WithEvents c_pnlBackColor_RowType As New IXTETO.UI_General.CPanel
    Friend WithEvents Label27 As New IXTETO.general.CLabel
    Friend WithEvents c_gbTableRowType As New IXTETO.UI_General.CPanel
    Friend WithEvents c_lbCalcGrid As New IXTETO.general.CLabel
    Friend WithEvents c_rbCalcGrid As New IXTETO.UI_General.CRadioButton
    ''' <summary>
    ''' Declared with Dim, so it is private to this class, unlike the Friend controls around it;
    ''' SetRowTypePropertiesEnabling decides when it can be typed into.
    ''' </summary>
    Dim WithEvents c_tbNewRowType As New IXTETO.UI_General.CTextBox(BorderStyle.None)
    Friend WithEvents c_lbText_Comment As New IXTETO.general.CLabel
    Friend WithEvents c_rbCaption As New IXTETO.UI_General.CRadioButton
    Friend WithEvents c_rbNumber As New IXTETO.UI_General.CRadioButton
    Friend WithEvents c_rbInteger As New IXTETO.UI_General.CRadioButton
    Friend WithEvents c_rbDateTime As New IXTETO.UI_General.CRadioButton
    Friend WithEvents c_rbDuration As New IXTETO.UI_General.CRadioButton
    Friend WithEvents c_rbRichText As New IXTETO.UI_General.CRadioButton
    Friend WithEvents c_rbEmbededFile As New IXTETO.UI_General.CRadioButton
    Friend WithEvents c_tbFieldMarker As New IXTETO.UI_General.CTextBox(BorderStyle.None)
    Friend WithEvents c_gbName As New IXTETO.UI_General.CGroupBox
    Friend WithEvents c_lbInteger_Comment As New IXTETO.general.CLabel
    Friend WithEvents c_lbRichText_Comment As New IXTETO.general.CLabel
    Friend WithEvents c_lbFile_Comment As New IXTETO.general.CLabel
    Friend WithEvents c_gbType As New IXTETO.UI_General.CGroupBox
    Friend WithEvents c_gbRefElementType As New IXTETO.UI_General.CGroupBox
    Friend WithEvents c_cmRefElementType As New IXTETO.UI_General.CComboBox
    Friend WithEvents c_gbFixedTextLength As New IXTETO.UI_General.CGroupBox
    Friend WithEvents c_tbFixedTextLength As New IXTETO.UI_General.CTextBox(BorderStyle.None)
    Friend WithEvents c_lbContextHelp As New IXTETO.general.CLabel
    Friend WithEvents c_rbText As New IXTETO.UI_General.CRadioButton
    Friend WithEvents c_gbHint As New IXTETO.UI_General.CGroupBox
    Friend WithEvents c_gbExpression As New IXTETO.UI_General.CGroupBox
    Friend WithEvents c_pnlContextHelpLinks As New IXTETO.UI_General.CPanel
    ''' <summary>
    ''' Not created at declaration: the constructor builds it from the store and docks it to fill
    ''' c_pnlContextHelpLinks.
    ''' </summary>
    Dim c_HelpLinksPanel As WHelpLinksPanel
    Friend WithEvents c_lbFlag_Comment As New IXTETO.general.CLabel
    Friend WithEvents c_rbFlag As New IXTETO.UI_General.CRadioButton
    Friend WithEvents c_lbDuration_Comment As New IXTETO.general.CLabel
    Friend WithEvents c_ExoticTypes_subTitle As New IXTETO.general.CLabel
    Friend WithEvents c_lblSimple_SubTitle As New IXTETO.general.CLabel
    Friend WithEvents c_tbFieldHint As New IXTETO.UI_General.CTextBox(BorderStyle.None)
    Friend WithEvents c_cbVisibility As New IXTETO.UI_General.CComboBox
    Friend WithEvents c_lbVisibility As New IXTETO.general.CLabel
    Friend WithEvents c_gbContextHelp As New IXTETO.UI_General.CPanel
    Friend WithEvents c_cbFreezableField As New IXTETO.UI_General.CCheckBox
    Friend WithEvents c_cbShowRowHeaders As New IXTETO.UI_General.CCheckBox
    Friend WithEvents c_lbTypeNamePrompt As New IXTETO.general.CLabel
#End Region
    ''' <summary>
    ''' The store, data dictionary image, context element type and calculation environment are all
    ''' captured from the constructor arguments before InitializeComponent runs.
    ''' </summary>
    Dim m_store As CStore
    Dim m_ddi As CDataDictionaryImg
    Dim m_etContext As CElementType
    Dim m_envPage As IXTETO.calc.IEnv

    Dim m_modevip As CView_p_modevip
    Dim m_OrginalSparseDescEdit As CSparseDesc_Edit

    ''' <summary>
    ''' The item being edited; its p_PropertyEditType chooses which branch of the constructor loads
    ''' existing values, and None means a new item.
    ''' </summary>
    Dim m_ViewItemProperties As CViewItemProperties = Nothing
    Dim m_bEdittingEnum As Boolean = False
    Dim m_bEdittingTable As Boolean = False
    Dim m_bSuspendAutoTypeGeneration As Boolean = False
    Dim m_RestoreFieldtype As EPropertyType
    Dim m_Weight As EWeight
    Dim m_VisibleAs As EVisibleAs
    Dim m_odViewContext As Object

    'Do we need this definition to stay near the definition of the types?

    Dim m_aKindsOfTable(5) As CTableType

    Enum ERowTypeDisplay
      Advanced
      Basic
    End Enum
    ''' <summary>
    ''' Starts in Advanced mode.
    ''' </summary>
    Dim m_RowTypeDisplay As ERowTypeDisplay = ERowTypeDisplay.Advanced
    Dim iTypeRbLeft As Integer = 2
    Dim iTypeRbWidth As Integer = 130
    ''' <summary>
    ''' Derived from the two values above: 2 + 130 - 2 = 130, so the comment label begins two pixels
    ''' before the radio button's right edge at 132.
    ''' </summary>
    Dim iTypeLbLeft As Integer = iTypeRbLeft + iTypeRbWidth - 2
    Dim m_iTypeLbWidth As Integer = 182
    Dim m_iTypeHelpLeft As Integer = 321
    Dim iRbTypeGutter As Integer = 5
    Dim iTypeMidGutter As Integer = 4
    Dim iTypeLbYOffset As Integer = 0
    Dim m_iTypePanelWidth As Integer = 250
    Dim m_iTypePanelDisplayLeft As Integer = 1
    '      Do                 simpletype      detailsOnly    Dest
    'none                        whatever    x             ref/Managed
    'simple list                 Norm/DDL    refOnly/Struct       N/A
    'Table(Multi Choice)        Enum               x             ???
    'Table                       Normal         x             ???
    'Managed                    Hidden Normal          x                Managed
    Sub SetExistingRowTypeDetails(ByVal fd As CFieldDef)
      ' Copies a table field's row element type into the row-type controls: its name, grid and
      ' back colours, and the Commitable bit of its element-type flags. fd.p_etRefType and its
      ' m_ElementTypeDef are dereferenced, so both must be set.
      Dim fl As EElementTypeFlags = fd.p_etRefType.m_ElementTypeDef.p_ElementTypeFlags
      c_tbNewRowType.Text = fd.p_etRefType.p_sName
      c_cmGridColor.p_SelectedColor = fd.p_etRefType.m_colorGrid
      c_cmBackColor.p_SelectedColor = fd.p_etRefType.m_colorBack
      ' Bit test: the box is ticked only when the Commitable bit is present in the flags, whatever
      ' other bits are set.
      c_cbCommittableRow.p_checked = ((fl And EElementTypeFlags.Commitable) <> 0)
      c_cbRestrictedEdit.p_checked = ((fd.p_FieldDefFlags And FFieldDefFlags.RestrictedEdit) <> 0)
      c_ManProp.SetManagementProperties(fd)
      ' When the field reports no table kind, the combo keeps whatever it already shows, which the
      ' constructor has preset to Normal.
      Dim kt As EKindOfTable = fd.GetTableType
      If kt <> EKindOfTable.None Then
        c_cbTableType.SelectedItem = m_aKindsOfTable(kt)
      End If
      ' Passing True turns the row-type controls on, but the name box still depends on p_TableType
      ' not being None or RefList.
      SetRowTypePropertiesEnabling(True)
    End Sub

    ''' <summary>
    ''' The arguments are stored first, so later setup code can read the store, context type, weight
    ''' and visibility mode. vip is dereferenced further down, so it must not be Nothing.
    ''' </summary>
    Sub New(ByVal store As CStore, ByVal envPage As IXTETO.calc.IEnv, ByVal ddi As CDataDictionaryImg _
            , ByVal etContext As CElementType, ByVal odViewContext As IXTETO.calc.IObjDef, ByVal vip As CViewItemProperties _
            , ByVal weight As EWeight, ByVal VisibleAs As EVisibleAs)

      m_store = store
      m_etContext = etContext
      m_envPage = envPage
      m_Weight = weight
      m_VisibleAs = VisibleAs
      m_ViewItemProperties = vip
      m_ddi = ddi
      ' Built from the same store, environment and view context as the rest of the panel, ahead of
      ' InitializeComponent.
      c_GridCalcs = New WGridCalcProps(store, envPage, odViewContext)
      ' This call is required by the Windows Form Designer.
      InitializeComponent()

      ' Add any initialization after the InitializeComponent() call

      c_cbVisibility.DropDownStyle = ComboBoxStyle.DropDownList
      ' Only two visibility strings are offered here, and Normal is preselected; SetFieldDefFlags
      ' later selects whichever string matches the stored flags.
      c_cbVisibility.Items.Add(k_sVisibility_Normal)
      c_cbVisibility.Items.Add(k_sVisibility_Hidden_V)
      c_cbVisibility.SelectedItem = k_sVisibility_Normal

      m_odViewContext = odViewContext
      ' Every optional group starts hidden except the fixed text length group.
      c_gbRefElementType.Visible = False
      c_gbExpression.Visible = False
      c_gbFixedTextLength.Visible = True
      c_pnlDefaultValue.Visible = False
      c_pnlBackAdderButton.Visible = False
      c_gbRefElementType.Visible = False
      c_gbTableRowType.Visible = False

      c_gbInputTypes.Visible = False
      c_gbInputTypes.Visible = False

      c_HelpLinksPanel = New WHelpLinksPanel(store)
      c_HelpLinksPanel.Dock = DockStyle.Fill
      c_pnlContextHelpLinks.Controls.Add(c_HelpLinksPanel)
      ' Ties the managed-properties editor to the context type and the original field definition
      ' held by vip.
      c_ManProp.SetHostEt(etContext, vip.p_fdOriginal)
      ' The background colour combo is docked into its own panel and gets nine fixed colours.
      c_cmBackColor.Dock = DockStyle.Fill
      c_pnlBackColor_RowType.Controls.Add(c_cmBackColor)
      c_cmBackColor.p_bGrid = True
      c_cmBackColor.p_GridColor = System.Drawing.Color.White
      c_cmBackColor.Items.Add(New CColorItem(System.Drawing.Color.FromArgb(255, 231, 255, 255)))
      c_cmBackColor.Items.Add(New CColorItem(System.Drawing.Color.FromArgb(255, 200, 255, 255)))
      c_cmBackColor.Items.Add(New CColorItem(System.Drawing.Color.FromArgb(255, 230, 255, 215)))
      c_cmBackColor.Items.Add(New CColorItem(System.Drawing.Color.FromArgb(255, 255, 218, 255)))
      c_cmBackColor.Items.Add(New CColorItem(System.Drawing.Color.FromArgb(255, 255, 192, 255)))
      c_cmBackColor.Items.Add(New CColorItem(System.Drawing.Color.FromArgb(255, 225, 200, 255)))
      c_cmBackColor.Items.Add(New CColorItem(System.Drawing.Color.FromArgb(255, 255, 255, 180)))
      c_cmBackColor.Items.Add(New CColorItem(System.Drawing.Color.FromArgb(255, 255, 220, 160)))
      c_cmBackColor.Items.Add(New CColorItem(System.Drawing.Color.FromArgb(255, 230, 230, 230)))

      c_cmGridColor.Dock = DockStyle.Fill
      c_cmGridColor.p_bGrid = True
      c_cmGridColor.p_GridColor = System.Drawing.Color.White
      ' The grid list reuses the same nine CColorItem objects as the background list, then adds a
      ' darkened copy of each (factor 0.75), then two fixed colours, giving 9 + 9 + 2 = 20
      ' entries.
      For Each clr As CColorItem In c_cmBackColor.Items.Itterator
        c_cmGridColor.Items.Add(clr)
      Next
      For Each clr As CColorItem In c_cmBackColor.Items.Itterator
        c_cmGridColor.Items.Add(New CColorItem(modGeneral.Darken(clr.p_color, 0.75)))
      Next
      c_cmGridColor.Items.Add(New CColorItem(System.Drawing.Color.FromArgb(255, 100, 100, 100)))
      c_cmGridColor.Items.Add(New CColorItem(System.Drawing.Color.FromArgb(255, 0, 0, 0)))

      ' Added after the grid list is copied, so this colour appears only in the background list,
      ' which ends with ten entries.
      c_cmBackColor.Items.Add(New CColorItem(System.Drawing.Color.FromArgb(255, 255, 255, 255)))

      Dim etFilter As CElementType
      Dim zNoDupes As New Collection
      ' A type is listed when it is either untagged as system or tagged as usable-friendly, and is
      ' not tagged Tag_NonAgrRef. For example, a type carrying both Tag_System and Tag_UseFriendly
      ' but not Tag_NonAgrRef is included.
      For Each etFilter In store.p_dd.m_zTypes
        If (Not etFilter.IsTag("Tag_System") Or etFilter.IsTag("Tag_UseFriendly")) AndAlso _
               Not etFilter.IsTag("Tag_NonAgrRef") Then
          zNoDupes.Add(etFilter.p_sName)
        End If
      Next

      ' Each kind of table gets one shared display object, so the combo selection can later be set
      ' by reference to the same array entry.
      m_aKindsOfTable(0) = New CTableType("None", EKindOfTable.None)
      m_aKindsOfTable(1) = New CTableType("Normal", EKindOfTable.Normal)
      m_aKindsOfTable(2) = New CTableType("Enumeration", EKindOfTable.Enumeration)
      m_aKindsOfTable(3) = New CTableType("Table of References", EKindOfTable.RefList)
      m_aKindsOfTable(4) = New CTableType("Managed", EKindOfTable.Managed)

      ' Combo order is Normal, then Enumeration only when the context type is the user object
      ' root, then Managed, then Table of References; None is never offered.
      c_cbTableType.Items.Add(m_aKindsOfTable(1))
      If m_etContext.m_uid = IXTETO.Store.modNodes.k_uidEt_UserObjectRoot Then
        c_cbTableType.Items.Add(m_aKindsOfTable(2))
      End If
      c_cbTableType.Items.Add(m_aKindsOfTable(4))
      c_cbTableType.Items.Add(m_aKindsOfTable(3))
      ' VB Collection items are numbered from 1, hence Item(i + 1) when copying into the
      ' zero-based array. The sorted names fill both the reference element type combo and the
      ' reference list type combo.
      If zNoDupes.Count > 0 Then
        Dim DisplayText(zNoDupes.Count - 1) As String
        For i As Integer = 0 To zNoDupes.Count - 1 : DisplayText(i) = zNoDupes.Item(i + 1).ToString : Next
        System.Array.Sort(DisplayText)
        For i As Integer = 0 To zNoDupes.Count - 1
          c_cmRefElementType.Items.Add(DisplayText(i))
          c_cbRefListType.Items.Add(DisplayText(i))
        Next
      End If
      m_bEdittingTable = False
      ' Five fixed input types come first, ahead of the sorted reference entries added below.
      c_cbInputTypes.Items.Add(New CInputType(New CDataType(EDataType.Str), "Text"))
      c_cbInputTypes.Items.Add(New CInputType(New CDataType(EDataType.Float), "Number"))
      c_cbInputTypes.Items.Add(New CInputType(New CDataType(EDataType.Int), "Integer"))
      c_cbInputTypes.Items.Add(New CInputType(New CDataType(EDataType.D8), "Date:Time"))
      c_cbInputTypes.Items.Add(New CInputType(New CDataType(EDataType.Bool), "Flag"))
      Dim zTypes As New Collection
      ' Uses the same tag filter as above, but over the data dictionary image. Each kept type
      ' becomes an AggReference data type tagged with its uid, so it can be matched exactly when
      ' an existing input is loaded.
      For Each etImgFilter As CElementTypeImg In ddi.m_zElementTypeImgs
        If (Not etImgFilter.IsTag("Tag_System") Or etImgFilter.IsTag("Tag_UseFriendly")) AndAlso _
               Not etImgFilter.IsTag("Tag_NonAgrRef") Then
          zTypes.Add(New CInputType(New CDataType(EDataType.AggReference, etImgFilter.m_uid), "Drop Down List of '" & etImgFilter.p_sName & "'", etImgFilter.p_sName))
        End If
      Next

      For Each fd As CFieldDef In etContext.p_zFieldDefs
        ' Only managed, non-hidden fields of the context type can be picked as the target of a
        ' managed grid.
        If fd.p_bIsManaged And (fd.p_Flags And EPropDefFlags.Hidden) = 0 Then c_cbManagedFields.Items.Add(fd)
      Next
      If zTypes.Count > 0 Then
        Dim it(zTypes.Count - 1) As CInputType
        Dim i As Integer = 0
        For Each ct As CInputType In zTypes
          it(i) = ct
          i = i + 1
        Next
        ' Array.Sort compares the CInputType objects themselves, so the type must be comparable or
        ' the sort throws.
        System.Array.Sort(it)
        For i = 0 To it.Length - 1
          c_cbInputTypes.Items.Add(it(i))
        Next
      End If

      ' Without data-design write permission, every type radio button is disabled. The loading
      ' branches below re-enable the single button for the existing item's type, so that button
      ' still shows as enabled.
      If Not store.AffirmWritePermissions(EUserPermissions.DataDesign, CStore.EReviewWithUser.No) Then
        c_rbTable.Enabled = False
        c_rbDateTime.Enabled = False
        c_rbCalcualtedValue.Enabled = False
        c_rbDuration.Enabled = False
        c_rbEmbededFile.Enabled = False
        c_rbFlag.Enabled = False
        c_rbInteger.Enabled = False
        c_rbNumber.Enabled = False
        c_rbReference.Enabled = False
        c_rbRichText.Enabled = False
        c_rbText.Enabled = False
        c_rbCaption.Enabled = False
      End If
      ' p_TableType starts at None even though the combo shows Normal; the CompRefCol branch below
      ' replaces it with the field's actual kind.
      p_TableType = EKindOfTable.None
      c_cbTableType.SelectedItem = m_aKindsOfTable(1)
      'sets to normal, interacts with SetExistingRowTypeDetails, so set after or just disable first call
      ReviewEnabling()
      If vip.p_PropertyEditType <> EPropertyEditType.None Then 'if we are editting an Item
        ' Marker and hint are loaded from the originals for every kind of existing item.
        c_tbFieldMarker.Text = p_sOriginalMarker
        c_tbFieldHint.Text = p_sOriginalHint
        Select Case vip.p_PropertyEditType
          Case EPropertyEditType.FieldDef_ID
            ' An ID field keeps its freezable box disabled.
            c_cbFreezableField.Enabled = False
          Case EPropertyEditType.FieldDef_Calc
            ' The calculated and virtual-table buttons are enabled even when permissions disabled
            ' them above. p_bIsTable decides which one is checked, and the term is loaded without
            ' recalculating.
            Dim cpd As CCalculationPropertyDef = p_cpdOriginal
            c_rbCalcualtedValue.Enabled = True
            c_rbVirtualTable.Enabled = True
            If cpd.p_bIsTable Then
              c_rbVirtualTable.Checked = True
            Else
              c_rbCalcualtedValue.Checked = True
            End If
            c_TermEdit.SetTermAndFormatWithoutRecalc(cpd.m_term, "")
            ' The back adder box is ticked when the original typed format string contains "A".
            c_cbBackAdderButton.p_checked = vip.p_sOriginalTypedFormat.Contains("A")
            SetFieldDefFlags(cpd.m_FieldDefFlags)
          Case EPropertyEditType.FieldDef_standard, EPropertyEditType.FieldDef_title
            Dim fd As CFieldDef = p_fdOriginal
            Dim bSortedBy As Boolean = False
            ' Sort-by is ticked only when the field has a parent whose sorted-by field id equals
            ' this field's id; without a parent it stays unticked.
            If fd.p_etParent IsNot Nothing Then bSortedBy = fd.p_etParent.p_fidSortedBy = fd.p_id
            c_cbSortBy.p_checked = bSortedBy
            ' Maps the stored data type to its radio button, enabling that one button even if
            ' permissions disabled it.
            Select Case fd.m_edt
              Case EDataType.Bool
                c_rbFlag.Enabled = True
                c_rbFlag.Checked = True
              Case EDataType.D8
                c_rbDateTime.Enabled = True
                c_rbDateTime.Checked = True
                ' Only date fields also load the InitToDefaultValue bit into the
                ' initialise-to-default box.
                c_cbInitValueToDefault.p_checked = ((fd.p_FieldDefFlags And FFieldDefFlags.InitToDefaultValue) <> 0)
              Case EDataType.Duration
                c_rbDuration.Enabled = True
                c_rbDuration.Checked = True
              Case EDataType.Float
                c_rbNumber.Enabled = True
                c_rbNumber.Checked = True
              Case EDataType.Int
                c_rbInteger.Enabled = True
                c_rbInteger.Checked = True
              Case EDataType.Str
                ' The caption field, identified by k_fidCaption, uses the caption button; any
                ' other string uses the text button. Both show the fixed data length.
                If fd.p_id = k_fidCaption Then
                  c_rbCaption.Checked = True
                  c_rbCaption.Enabled = True
                  c_tbFixedTextLength.Text = fd.p_iFixedDataLen.ToString
                Else
                  c_rbText.Enabled = True
                  c_rbText.Checked = True
                  c_tbFixedTextLength.Text = fd.p_iFixedDataLen.ToString
                End If
              ' Enumeration fields check no type button.
              Case EDataType.Enumeration
              Case EDataType.CompRefSolo
                ' Single composite references are told apart by the referenced type's name. Any
                ' name other than "File" or "TextPage" only fills the reference combo text, with
                ' no button checked.
                If fd.p_etRefType.p_sName = "File" Then
                  c_rbEmbededFile.Enabled = True
                  c_rbEmbededFile.Checked = True
                ElseIf fd.p_etRefType.p_sName = "TextPage" Then
                  c_rbRichText.Enabled = True
                  c_rbRichText.Checked = True
                Else
                  c_cmRefElementType.Text = fd.p_etRefType.p_sName
                End If

              Case EDataType.AggReference
                c_rbReference.Enabled = True
                c_rbReference.Checked = True
                c_cmRefElementType.Text = fd.p_etRefType.p_sName

              Case EDataType.CompRefCol
                c_tbFieldMarker.Text = fd.p_sMarker
                c_tbFieldHint.Text = fd.p_sHint
                ' A reference-list table keeps its meta reference type and tick-box state for the
                ' helper term, and loads that term. Every other table kind goes through
                ' SetExistingRowTypeDetails.
                p_TableType = fd.GetTableType
                If fd.GetTableType = EKindOfTable.RefList Then
                  p_TableType = EKindOfTable.RefList
                  m_etOrginalShortcutRef = fd.p_etMetaRefType 'keep an eye out for this variable
                  c_cbRefListType.Text = fd.p_etMetaRefType.p_sName
                  c_cbTermRefPop.p_checked = fd.p_termHelper IsNot Nothing
                  c_TermRow.SetTermAndFormatWithoutRecalc(fd.p_termHelper, "")
                Else
                  SetExistingRowTypeDetails(fd)
                End If

                ' Runs for both kinds of table; for non-reference tables it repeats the call
                ' already made inside SetExistingRowTypeDetails.
                c_ManProp.SetManagementProperties(fd)
              Case Else
                ' Any other data type falls through to gStop.
                gStop()
            End Select
            c_cbFreezableField.Enabled = True
            SetFieldDefFlags(fd.p_FieldDefFlags)
            ReviewEnabling()
          Case EPropertyEditType.View_SparseEdit
            ' Selects the managed field whose id matches the sparse description's target.
            ' SetupManagedCells runs between the two searches, so the cell list is built after the
            ' target field is chosen. If no id matches, nothing is selected.
            c_rbManagedGrid.p_Checked = True
            Dim sde As CSparseDesc_Edit = vip.p_sdeOriginal
            For Each fd As CFieldDef In c_cbManagedFields.Items.Itterator
              If fd.p_id = sde.m_fidTarget Then
                c_cbManagedFields.SelectedItem = fd
                Exit For
              End If
            Next
            SetupManagedCells()
            For Each fd As CFieldDef In c_cbManagedCells.Items.Itterator
              If fd.p_id = sde.m_fidCell Then
                c_cbManagedCells.SelectedItem = fd
                Exit For
              End If
            Next
          Case EPropertyEditType.View_CalcGrid
            c_rbCalcGrid.p_Checked = True
            c_GridCalcs.SetSparseDesc_Calc(vip.p_sdcOriginal)
          Case EPropertyEditType.View_Input
            c_rbInput.p_Checked = True
            Dim dt As New CDataType(EDataType.none)
            ' Converts the original input control type into a data type. For example,
            ' EInputControlType.Int becomes EDataType.Int, which matches the "Integer" entry. A
            ' Ref also carries the target type's uid, so only the matching "Drop Down List" entry
            ' compares as exactly the same.
            Select Case p_idOriginal.m_type
              Case EInputControlType.Boolean : dt.m_dt = EDataType.Bool
              Case EInputControlType.Date : dt.m_dt = EDataType.D8
              Case EInputControlType.Duration : dt.m_dt = EDataType.Duration
              Case EInputControlType.Float : dt.m_dt = EDataType.Float
              Case EInputControlType.Int : dt.m_dt = EDataType.Int
              Case EInputControlType.Text : dt.m_dt = EDataType.Str
              Case EInputControlType.Ref : dt.m_dt = EDataType.AggReference
                dt.SetTag(p_idOriginal.m_uidEtRef)
            End Select

            ' The loop does not exit on a match, so the last matching entry wins; an unmapped
            ' control type stays none and selects nothing.
            For Each t As CInputType In c_cbInputTypes.Items.Itterator
              If t.m_dt.IsExactlyTheSameAs(dt) Then c_cbInputTypes.SelectedItem = t
            Next
            c_cbFreezableField.Enabled = False
          Case EPropertyEditType.View_Calc
            ' View calculations, virtual tables and spin tables all load the original term without
            ' recalculation, and none of them can be made freezable.
            c_rbCalcualtedValue.Checked = True
            c_TermEdit.SetTermAndFormatWithoutRecalc(vip.p_termOriginal, "")
            c_cbFreezableField.Enabled = False
          Case EPropertyEditType.View_VirtualTable
            c_rbVirtualTable.Checked = True
            c_TermEdit.SetTermAndFormatWithoutRecalc(vip.p_termOriginal, "")
            c_cbFreezableField.Enabled = False
            ' The back adder box is read from the typed format only when the view has an original
            ' property definition.
            If vip.p_pdViewOriginal IsNot Nothing Then
              c_cbBackAdderButton.p_checked = vip.p_sOriginalTypedFormat.Contains("A")
            End If
          Case EPropertyEditType.View_SpinTable
            c_rbSpinTable.Checked = True
            c_TermEdit.SetTermAndFormatWithoutRecalc(vip.p_termOriginal, "")
            c_cbFreezableField.Enabled = False
        End Select
        ReviewEnabling()
        SetHelpFromSelectedType()
      ElseIf m_VisibleAs = EVisibleAs.Tab Then ' do not know what we want to add here.
        If m_Weight = EWeight.Storage Then p_TableType = EKindOfTable.Normal
        ReviewEnabling()
      Else
        ' Any other new item gets the default grid and background colours, and its flags make it
        ' freezable with normal visibility.
        c_cmGridColor.p_SelectedColor = k_colorDefaultProperty_Grid
        c_cmBackColor.p_SelectedColor = k_colorDefaultProperty_Gridbackground
        SetFieldDefFlags(FFieldDefFlags.Freezable)
      End If

      ' Final setup runs for every path. The original property type and term are captured last,
      ' after all loading, so they reflect the loaded item.
      ReviewEnabling()
      SetupTermEditContextAccordingToWeight()
      c_ManProp.Setup(store)
      SetupView()
      SetRowNamePrompt()
      m_OriginalPropertyType = p_PropertyType
      m_termOriginal = p_term

    End Sub
    ''' <summary>
    ''' Turns field flag bits into the visibility combo and the freezable and restricted-edit boxes.
    ''' HiddenInCalcs takes precedence over HiddenInViews, so a value carrying both bits selects
    ''' k_sVisibility_Hidden_VC. The chosen string is kept in m_sVisibilityLastSet.
    ''' </summary>
    Sub SetFieldDefFlags(ByVal FieldDefFlags As FFieldDefFlags)
      If (FieldDefFlags And FFieldDefFlags.HiddenInCalcs) <> 0 Then
        m_sVisibilityLastSet = k_sVisibility_Hidden_VC
      ElseIf (FieldDefFlags And FFieldDefFlags.HiddenInViews) <> 0 Then
        m_sVisibilityLastSet = k_sVisibility_Hidden_V
      Else
        m_sVisibilityLastSet = k_sVisibility_Normal
      End If
      c_cbFreezableField.p_checked = ((FieldDefFlags And FFieldDefFlags.Freezable) <> 0)
      c_cbRestrictedEdit.p_checked = ((FieldDefFlags And FFieldDefFlags.RestrictedEdit) <> 0)
      c_cbVisibility.SelectedItem = m_sVisibilityLastSet
    End Sub

    Dim m_OriginalPropertyType As EPropertyType = EPropertyType.None
    Dim m_termOriginal As CTerm = Nothing
    Dim m_sVisibilityLastSet As String = k_sVisibility_Normal
    ''' <summary>
    ''' Instance fields despite the k_ prefix; the constructor applies them only to new, non-tab
    ''' items.
    ''' </summary>
    Dim k_colorDefaultProperty_Grid As System.Drawing.Color = System.Drawing.Color.FromArgb(255, 200, 200, 255)
    Dim k_colorDefaultProperty_Gridbackground As System.Drawing.Color = System.Drawing.Color.White
    Sub SetRowNamePrompt()
      ' The prompt text is fixed whatever the table kind.
      c_lbTypeNamePrompt.Text = "Name of New Row Type"
    End Sub
    Sub SetRowTypePropertiesEnabling(value As Boolean)
      ' The name box needs a real, non-reference table kind as well as value. For example, RefList
      ' with value True leaves it disabled, because a reference list has no row type of its own to
      ' name.
      c_tbNewRowType.Enabled = (Not p_TableType = EKindOfTable.None) And
        Not p_TableType = EKindOfTable.RefList And value
      c_cmBackColor.Enabled = value
      c_cmGridColor.Enabled = value
      c_cbCommittableRow.Enabled = value
      c_ManProp.Enabled = value
      c_gbTableTypes.Enabled = value
      c_gbRefListType.Enabled = value
      ' These two boxes are enabled whatever value is passed.
      c_cbTermRefPop.Enabled = True
      c_cbRestrictedEdit.Enabled = True

    End Sub
    ReadOnly Property p_bFreezable() As Boolean
      Get
        ' Reads the freezable box directly, so it reflects any change the user makes after
        ' loading.
        Return c_cbFreezableField.p_checked
      End Get
    End Property
    ReadOnly Property p_bIsSelectinSortable() As Boolean
      Get
        ' True when any of the six scalar types is chosen; flag, reference, rich text, file and
        ' table types never count as sortable.
        Return (c_rbInteger.p_Checked Or c_rbNumber.p_Checked Or _
                c_rbDateTime.p_Checked Or c_rbCaption.p_Checked Or c_rbText.p_Checked Or c_rbDuration.p_Checked)
      End Get
    End Property
    ReadOnly Property p_bSortBy() As Boolean
      Get
        ' The sort-by box counts only while a sortable type is selected, so a stale tick under a
        ' flag or table type returns False.
        Return c_cbSortBy.p_checked And p_bIsSelectinSortable
      End Get
    End Property
    '
    Friend WithEvents c_cmBackColor As New IXTETO.UI_General.CComboBox
    ''' <summary>
    ''' Filled in the constructor with the background colours, their darkened copies and two fixed
    ''' colours.
    ''' </summary>
    Friend WithEvents c_cmGridColor As New IXTETO.UI_General.CComboBox
  End Class

End Namespace
