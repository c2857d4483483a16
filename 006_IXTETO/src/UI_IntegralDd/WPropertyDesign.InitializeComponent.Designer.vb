Option Strict On
Option Explicit On
Imports IXTETO.UI_General
Imports IXTETO.UI_Page
Imports IXTETO.UI_calc
Imports IXTETO.general
Namespace UI_IntegralDd
  Partial Friend Class WPropertyDesign
    Inherits CMargined

#Region "Windows Form Designer generated code"
    Private Sub InitializeComponent()
      Me.c_TermEdit = New UI_calc.WDualExpEditor(Me.m_store, Nothing, Me.m_etContext, System.Windows.Forms.BorderStyle.FixedSingle)
      Me.c_TermRow = New UI_calc.WDualExpEditor(Me.m_store, Nothing, Me.m_etContext, System.Windows.Forms.BorderStyle.FixedSingle)
      Me.c_gbType.SuspendLayout()
      Me.c_gbRefElementType.SuspendLayout()
      Me.c_gbExpression.SuspendLayout()
      Me.c_gbFixedTextLength.SuspendLayout()
      Me.c_gbHint.SuspendLayout()
      Me.c_pnlBackColor_RowType.SuspendLayout()
      Me.c_gbTableRowType.SuspendLayout()
      Me.c_gbContextHelp.SuspendLayout()
      Me.c_cbCommittableRow.SuspendLayout()
      Me.c_cbRestrictedEdit.SuspendLayout()
      Me.c_cbFreezableField.SuspendLayout()
      Me.SuspendLayout()
      '
      'c_tbFieldMarker
      '
      Me.c_tbFieldMarker.Dock = System.Windows.Forms.DockStyle.Fill
      Me.c_tbFieldMarker.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
      Me.c_tbFieldMarker.Location = New System.Drawing.Point(3, 19)
      Me.c_tbFieldMarker.Name = "c_tbFieldName"
      Me.c_tbFieldMarker.Size = New System.Drawing.Size(297, 20)
      Me.c_tbFieldMarker.TabIndex = 1
      '
      'c_gbName
      '
      Me.c_gbName.Controls.Add(Me.c_tbFieldMarker)
      Me.c_gbName.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
      Me.c_gbName.ForeColor = System.Drawing.Color.Black
      Me.c_gbName.Location = New System.Drawing.Point(0, 3)
      Me.c_gbName.Name = "c_gbName"
      Me.c_gbName.Size = New System.Drawing.Size(303, 46)
      Me.c_gbName.TabIndex = 2
      Me.c_gbName.TabStop = False
      Me.c_gbName.Text = "Name"
      '
      'c_gbType
      '
      Me.c_gbType.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
      Me.c_gbType.ForeColor = System.Drawing.Color.Black
      Me.c_gbType.Location = New System.Drawing.Point(309, 3)
      Me.c_gbType.Name = "c_gbType"
      Me.c_gbType.Size = New System.Drawing.Size(345, 576)
      Me.c_gbType.TabIndex = 4
      Me.c_gbType.TabStop = False
      Me.c_gbType.Text = "Type"
      '
      'm_iTypePanelWidth
      '
      Me.m_iTypePanelWidth = Me.c_gbType.DisplayRectangle.Width
      Me.m_iTypePanelDisplayLeft = Me.c_gbType.DisplayRectangle.Left
      '
      'InitializeSimpleTable
      Me.c_gbType.Controls.Add(Me.c_lblSimple_SubTitle)
      Me.c_gbType.Controls.Add(Me.c_rbText)
      Me.c_gbType.Controls.Add(Me.c_rbNumber)
      Me.c_gbType.Controls.Add(Me.c_rbInteger)
      Me.c_gbType.Controls.Add(Me.c_lbAgrRef_Comment)
      Me.c_gbType.Controls.Add(Me.c_rbDateTime)
      Me.c_gbType.Controls.Add(Me.c_lbText_Comment)
      Me.c_gbType.Controls.Add(Me.c_lbDuration_Comment)
      Me.c_gbType.Controls.Add(Me.c_lbFlag_Comment)
      Me.c_gbType.Controls.Add(Me.c_rbDuration)
      Me.c_gbType.Controls.Add(Me.c_lbInteger_Comment)
      Me.c_gbType.Controls.Add(Me.c_rbFlag)
      Me.c_gbType.Controls.Add(Me.c_rbReference)
      Me.c_lblSimple_SubTitle.Visible = False
      Me.c_rbText.Visible = False
      Me.c_rbNumber.Visible = False
      Me.c_rbInteger.Visible = False
      Me.c_lbAgrRef_Comment.Visible = False
      Me.c_rbDateTime.Visible = False
      Me.c_lbText_Comment.Visible = False
      Me.c_lbDuration_Comment.Visible = False
      Me.c_lbFlag_Comment.Visible = False
      Me.c_rbDuration.Visible = False
      Me.c_lbInteger_Comment.Visible = False
      Me.c_rbFlag.Visible = False
      Me.c_rbReference.Visible = False
      '
      'InitializeThrusterTable
      Me.c_gbType.Controls.Add(Me.c_ExoticTypes_subTitle)
      Me.c_gbType.Controls.Add(Me.c_rbCaption)
      Me.c_gbType.Controls.Add(Me.c_lbFile_Comment)
      Me.c_gbType.Controls.Add(Me.c_rbTable)
      Me.c_gbType.Controls.Add(Me.c_lbRichText_Comment)
      Me.c_gbType.Controls.Add(Me.c_lbTable_Comment)
      Me.c_gbType.Controls.Add(Me.c_rbEmbededFile)
      Me.c_gbType.Controls.Add(Me.c_rbRichText)
      Me.c_ExoticTypes_subTitle.Visible = False
      Me.c_rbCaption.Visible = False
      Me.c_lbFile_Comment.Visible = False
      Me.c_rbTable.Visible = False
      Me.c_lbRichText_Comment.Visible = False
      Me.c_lbTable_Comment.Visible = False
      Me.c_rbEmbededFile.Visible = False
      Me.c_rbRichText.Visible = False
      '
      'InitializeDerivableTable
      Me.c_gbType.Controls.Add(Me.c_lblDerived_SubTitle)
      Me.c_gbType.Controls.Add(Me.c_rbSpinTable)
      Me.c_gbType.Controls.Add(Me.c_rbVirtualTable)
      Me.c_gbType.Controls.Add(Me.c_rbCalcualtedValue)
      Me.c_gbType.Controls.Add(Me.c_rbInput)
      Me.c_gbType.Controls.Add(Me.c_rbCalcGrid)
      Me.c_gbType.Controls.Add(Me.c_lbCalcGrid)
      Me.c_gbType.Controls.Add(Me.c_rbManagedGrid)
      Me.c_gbType.Controls.Add(Me.c_lbVirtualSubTable_Comment)
      Me.c_gbType.Controls.Add(Me.c_lbSpin_Comment)
      Me.c_gbType.Controls.Add(Me.c_lbSoftCalc_Comment)
      Me.c_gbType.Controls.Add(Me.c_lbInput_Comment)
      Me.c_gbType.Controls.Add(Me.c_lbAutoGrid_Comment)
      Me.c_lblDerived_SubTitle.Visible = False
      Me.c_rbSpinTable.Visible = False
      Me.c_rbVirtualTable.Visible = False
      Me.c_rbCalcualtedValue.Visible = False
      Me.c_rbInput.Visible = False
      Me.c_rbCalcGrid.Visible = False
      Me.c_lbCalcGrid.Visible = False
      Me.c_rbManagedGrid.Visible = False
      Me.c_lbVirtualSubTable_Comment.Visible = False
      Me.c_lbSpin_Comment.Visible = False
      Me.c_lbSoftCalc_Comment.Visible = False
      Me.c_lbInput_Comment.Visible = False
      Me.c_lbAutoGrid_Comment.Visible = False
      '
      'c_cbVisibility
      '
      Me.c_cbVisibility.Location = New System.Drawing.Point(74, 0)
      Me.c_cbVisibility.Name = "c_cbVisibility"
      Me.c_cbVisibility.Size = New System.Drawing.Size(206, 21)
      Me.c_cbVisibility.TabIndex = 13
      '
      'c_lbVisibility
      '
      Me.c_lbVisibility.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
      Me.c_lbVisibility.Location = New System.Drawing.Point(0, 0)
      Me.c_lbVisibility.Name = "c_lbVisibility"
      Me.c_lbVisibility.Size = New System.Drawing.Size(68, 21)
      Me.c_lbVisibility.TabIndex = 14
      Me.c_lbVisibility.Text = "Visibility"
      Me.c_lbVisibility.TextAlign = System.Drawing.ContentAlignment.MiddleRight
      '
      'c_pnlVisibility
      '
      Me.c_pnlVisibility.Controls.Add(New UI_Help.CHelpBtn(Me.m_store, UI_Help.modHelp.k_linkdesc_propprop_Visibility, Me.c_cbVisibility.Right + 2, Me.c_cbVisibility, UI_Help.EPosFlags.None))
      Me.c_pnlVisibility.Controls.Add(Me.c_cbVisibility)
      Me.c_pnlVisibility.Controls.Add(Me.c_lbVisibility)
      Me.c_pnlVisibility.Size = New System.Drawing.Size(Me.c_cbVisibility.Right, Me.c_cbVisibility.Height)
      Me.c_pnlVisibility.Name = "c_pnlVisibility"
      '
      'InitializeValueToDefaultCheckBox
      Me.c_cbInitValueToDefault.Name = "c_cbInitEnumToLowestId"
      Me.c_cbInitValueToDefault.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
      Me.c_cbInitValueToDefault.TextAlign = System.Drawing.ContentAlignment.MiddleRight
      Me.c_cbInitValueToDefault.Text = "Initialize to 'Now'"
      Me.c_cbInitValueToDefault.Font = New System.Drawing.Font(Me.Font, System.Drawing.FontStyle.Bold)

      '
      'InitializeValueToDefaultPanel
      Me.c_pnlDefaultValue.Name = "c_pnlRefFlags"
      Me.c_pnlDefaultValue.Size = New System.Drawing.Size(300, Me.c_cbInitValueToDefault.Height)
      Me.c_cbInitValueToDefault.Width = 280
      Me.c_cbInitValueToDefault.Anchor = AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Right

      Me.c_cbInitValueToDefault.Location = New System.Drawing.Point(0, 0)


      Me.c_pnlDefaultValue.Controls.Add(c_cbInitValueToDefault)

      '
      'InitializeBackAdderButtonCheckBox
      '
      Me.c_cbBackAdderButton.Name = "c_cbBackAdderButton"
      Me.c_cbBackAdderButton.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
      Me.c_cbBackAdderButton.TextAlign = System.Drawing.ContentAlignment.MiddleRight
      Me.c_cbBackAdderButton.Text = "With 'Add Row' Button"
      Me.c_cbBackAdderButton.Font = New System.Drawing.Font(Me.Font, System.Drawing.FontStyle.Bold)


      c_pnlBackAdderButton.Name = " c_pnlBackAdderButton"
      '
      '
      Me.c_pnlBackAdderButton.Size = New System.Drawing.Size(300, Me.c_cbBackAdderButton.Height)
      c_cbBackAdderButton.Width = 280
      c_cbBackAdderButton.Anchor = AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Right

      c_cbBackAdderButton.Location = New System.Drawing.Point(0, 0)
      Me.c_pnlBackAdderButton.Controls.Add(c_cbBackAdderButton)


      Me.c_pnlBackAdderButton.Controls.Add(New UI_Help.CHelpBtn(Me.m_store, UI_Help.modHelp.k_linkdesc_propprop_BackAdder, Me.c_cbBackAdderButton.Right + 4, Me.c_cbBackAdderButton, UI_Help.EPosFlags.AnchorToRight))

      '
      'InitializeReferencedElementTypeCombo
      '
      Me.c_cmRefElementType.Anchor = AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Right
      Me.c_cmRefElementType.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
      Me.c_cmRefElementType.Location = New System.Drawing.Point(3, 16)
      Me.c_cmRefElementType.Name = "c_cmRefElementType"
      Me.c_cmRefElementType.Size = New System.Drawing.Size(194, 21)
      Me.c_cmRefElementType.TabIndex = 0
      '
      'c_gbRefElementType
      '
      Me.c_gbRefElementType.Controls.Add(Me.c_cmRefElementType)
      Me.c_gbRefElementType.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
      Me.c_gbRefElementType.ForeColor = System.Drawing.Color.Black
      Me.c_gbRefElementType.Location = New System.Drawing.Point(652, 481)
      Me.c_gbRefElementType.Name = "c_gbRefElementType"
      Me.c_gbRefElementType.Size = New System.Drawing.Size(200, 46)
      Me.c_gbRefElementType.TabIndex = 4
      Me.c_gbRefElementType.TabStop = False
      Me.c_gbRefElementType.Text = "Reference Row Type"
      '
      'InitializeReferencedElementTypeHelp
      UI_Help.modHelp.InsertHlpBtnNextToDock(Me.m_store, Me.c_cmRefElementType, UI_Help.modHelp.k_linkdescPropProp_RefRowTypeSelector)


      '
      'InitializeInputTypeCombo
      '
      Me.c_cbInputTypes.Anchor = AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Right
      Me.c_cbInputTypes.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
      Me.c_cbInputTypes.Location = New System.Drawing.Point(3, 16)
      Me.c_cbInputTypes.Name = "c_cbInputTypes"
      Me.c_cbInputTypes.Size = New System.Drawing.Size(194, 21)
      Me.c_cbInputTypes.TabIndex = 0
      '
      'c_gbInputTypes
      '
      Me.c_gbInputTypes.Controls.Add(Me.c_cbInputTypes)
      Me.c_gbInputTypes.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
      Me.c_gbInputTypes.ForeColor = System.Drawing.Color.Black
      Me.c_gbInputTypes.Location = New System.Drawing.Point(652, 481)
      Me.c_gbInputTypes.Name = "c_gbInputTypes"
      Me.c_gbInputTypes.Size = New System.Drawing.Size(200, 46)
      Me.c_gbInputTypes.TabIndex = 4
      Me.c_gbInputTypes.TabStop = False
      Me.c_gbInputTypes.Text = "Input Type"
      '
      'InitializeInputTypeHelp
      UI_Help.modHelp.InsertHlpBtnNextToDock(Me.m_store, Me.c_cbInputTypes, UI_Help.modHelp.k_linkdescPropProp_InputTypes)


      '
      'c_GridCalcs
      '
      Me.c_GridCalcs.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
      Me.c_GridCalcs.Initialize()
      '
      'InitializeManagedFieldsCombo
      '
      Me.c_cbManagedFields.Anchor = AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Right
      Me.c_cbManagedFields.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
      Me.c_cbManagedFields.Location = New System.Drawing.Point(103, 16)
      Me.c_cbManagedFields.Name = "c_cbManagedFields"
      Me.c_cbManagedFields.Size = New System.Drawing.Size(94, 21)
      Me.c_cbManagedFields.TabIndex = 0
      '
      'InitializeGridFieldLabel
      '
      Me.c_lblGridField.Anchor = CType(AnchorStyles.Left Or AnchorStyles.Top, AnchorStyles)
      Me.c_lblGridField.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
      Me.c_lblGridField.Location = New System.Drawing.Point(3, 16)
      Me.c_lblGridField.Name = "c_cblGridField"
      Me.c_lblGridField.Size = New System.Drawing.Size(100, 21)
      Me.c_lblGridField.Text = "Managed Table"
      '
      'InitializeGridCellsCombo
      '
      Me.c_cbManagedCells.Anchor = AnchorStyles.Left Or AnchorStyles.Top Or AnchorStyles.Right
      Me.c_cbManagedCells.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
      Me.c_cbManagedCells.Location = New System.Drawing.Point(103, 36)
      Me.c_cbManagedCells.Name = "c_cbManagedCells"
      Me.c_cbManagedCells.Size = New System.Drawing.Size(94, 21)
      '
      'InitializeGridCellsLabel
      '
      Me.c_lblGridCells.Anchor = CType(AnchorStyles.Left Or AnchorStyles.Top, AnchorStyles)
      Me.c_lblGridCells.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
      Me.c_lblGridCells.Location = New System.Drawing.Point(3, 36)
      Me.c_lblGridCells.Name = "c_lblGridCells"
      Me.c_lblGridCells.Size = New System.Drawing.Size(100, 21)
      Me.c_lblGridCells.Text = "Contents Field"
      '
      'InitializeGridFieldAndCellsPanel
      '
      Me.c_gbManagedFields.Controls.Add(Me.c_cbManagedFields)
      Me.c_gbManagedFields.Controls.Add(Me.c_lblGridField)
      Me.c_gbManagedFields.Controls.Add(Me.c_cbManagedCells)
      Me.c_gbManagedFields.Controls.Add(Me.c_lblGridCells)
      Me.c_gbManagedFields.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
      Me.c_gbManagedFields.ForeColor = System.Drawing.Color.Black
      Me.c_gbManagedFields.Location = New System.Drawing.Point(652, 481)
      Me.c_gbManagedFields.Name = "c_gbManagedFieldss"
      Me.c_gbManagedFields.Size = New System.Drawing.Size(200, 60)
      Me.c_gbManagedFields.TabIndex = 5
      Me.c_gbManagedFields.TabStop = False
      Me.c_gbManagedFields.Text = "Target Managed Table"
      '
      'InitializeGridFieldHelp
      UI_Help.modHelp.InsertHlpBtnAtEndOf(Me.m_store, Me.c_cbManagedFields, UI_Help.modHelp.k_linkdescPropProp_ManagedGrid)
      UI_Help.modHelp.InsertHlpBtnAtEndOf(Me.m_store, Me.c_cbManagedCells, UI_Help.modHelp.k_linkdescPropProp_ManagedGrid_Cell)

      '
      'c_gbExpression
      '
      Me.c_TermEdit.Dock = System.Windows.Forms.DockStyle.Fill
      Me.c_TermEdit.BackColor = System.Drawing.Color.Empty
      Me.c_TermEdit.Visible = True
      Me.c_TermEdit.Enabled = True
      Me.c_gbExpression.Controls.Add(Me.c_TermEdit)
      Me.c_gbExpression.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
      Me.c_gbExpression.ForeColor = System.Drawing.Color.Black
      Me.c_gbExpression.Location = New System.Drawing.Point(652, 533)
      Me.c_gbExpression.Name = "c_gbExpression"
      Me.c_gbExpression.Size = New System.Drawing.Size(200, 145)
      Me.c_gbExpression.TabIndex = 2
      Me.c_gbExpression.TabStop = False
      Me.c_gbExpression.Text = "Expression"
      '
      'c_gbFixedTextLength
      '
      Me.c_gbFixedTextLength.Controls.Add(Me.c_tbFixedTextLength)
      Me.c_gbFixedTextLength.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
      Me.c_gbFixedTextLength.ForeColor = System.Drawing.Color.Black
      Me.c_gbFixedTextLength.Location = New System.Drawing.Point(652, 207)
      Me.c_gbFixedTextLength.Name = "c_gbFixedTextLength"
      Me.c_gbFixedTextLength.Size = New System.Drawing.Size(200, 43)
      Me.c_gbFixedTextLength.TabIndex = 2
      Me.c_gbFixedTextLength.TabStop = False
      Me.c_gbFixedTextLength.Text = "Maximum Text Length"
      '
      'c_tbFixedTextLength
      '
      Me.c_tbFixedTextLength.Anchor = CType(((AnchorStyles.Top Or AnchorStyles.Left) Or AnchorStyles.Right), AnchorStyles)
      Me.c_tbFixedTextLength.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
      Me.c_tbFixedTextLength.Location = New System.Drawing.Point(3, 16)
      Me.c_tbFixedTextLength.Name = "c_tbFixedTextLength"
      Me.c_tbFixedTextLength.Size = New System.Drawing.Size(194, 20)
      Me.c_tbFixedTextLength.TabIndex = 1
      '
      'c_lbContextHelp
      '
      Me.c_lbContextHelp.Anchor = CType((((AnchorStyles.Top Or AnchorStyles.Bottom) _
                  Or AnchorStyles.Left) _
                  Or AnchorStyles.Right), AnchorStyles)
      Me.c_lbContextHelp.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
      Me.c_lbContextHelp.Location = New System.Drawing.Point(7, 28)
      Me.c_lbContextHelp.Name = "c_lbContextHelp"
      Me.c_lbContextHelp.Size = New System.Drawing.Size(297, 158)
      Me.c_lbContextHelp.TabIndex = 6
      Me.c_lbContextHelp.Text = "Click Each Type Button to see its description here."
      '
      'c_gbHint
      '
      Me.c_gbHint.Controls.Add(Me.c_tbFieldHint)
      Me.c_gbHint.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
      Me.c_gbHint.ForeColor = System.Drawing.Color.Black
      Me.c_gbHint.Location = New System.Drawing.Point(3, 55)
      Me.c_gbHint.MinimumSize = New System.Drawing.Size(0, 46)
      Me.c_gbHint.Name = "GroupBox5"
      Me.c_gbHint.Size = New System.Drawing.Size(300, 62)
      Me.c_gbHint.TabIndex = 2
      Me.c_gbHint.TabStop = False
      Me.c_gbHint.Text = "Description"
      '
      'c_tbFieldHint
      '
      Me.c_tbFieldHint.Dock = System.Windows.Forms.DockStyle.Fill
      Me.c_tbFieldHint.Location = New System.Drawing.Point(3, 19)
      Me.c_tbFieldHint.Multiline = True
      Me.c_tbFieldHint.Name = "c_tbFieldHint"
      Me.c_tbFieldHint.Size = New System.Drawing.Size(294, 40)
      Me.c_tbFieldHint.TabIndex = 1
      '
      'c_lbTypeSelected
      '
      Me.c_lbTypeSelected.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
      Me.c_lbTypeSelected.Location = New System.Drawing.Point(0, 0)
      Me.c_lbTypeSelected.Name = "c_lbTypeSelected"
      Me.c_lbTypeSelected.Size = New System.Drawing.Size(181, 24)
      Me.c_lbTypeSelected.TabIndex = 8
      Me.c_lbTypeSelected.Text = "Help with Types"
      '
      'c_pnlContextHelpLinks
      '
      Me.c_pnlContextHelpLinks.Anchor = CType(((AnchorStyles.Bottom Or AnchorStyles.Left) Or AnchorStyles.Right), AnchorStyles)
      Me.c_pnlContextHelpLinks.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
      Me.c_pnlContextHelpLinks.Location = New System.Drawing.Point(0, 189)
      Me.c_pnlContextHelpLinks.Name = "c_pnlContextHelpLinks"
      Me.c_pnlContextHelpLinks.Size = New System.Drawing.Size(297, 26)
      Me.c_pnlContextHelpLinks.TabIndex = 7
      '
      'Label27
      '
      Me.Label27.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
      Me.Label27.Location = New System.Drawing.Point(-66, 0)
      Me.Label27.Name = "Label27"
      Me.Label27.Size = New System.Drawing.Size(60, 25)
      Me.Label27.TabIndex = 8
      Me.Label27.Text = "Background "

      '
      'c_gbContextHelp
      '
      Me.c_gbContextHelp.BackColor = System.Drawing.SystemColors.ControlLight
      Me.c_gbContextHelp.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
      Me.c_gbContextHelp.Controls.Add(Me.c_lbTypeSelected)
      Me.c_gbContextHelp.Controls.Add(Me.c_lbContextHelp)
      Me.c_gbContextHelp.Controls.Add(Me.c_pnlContextHelpLinks)
      Me.c_gbContextHelp.Location = New System.Drawing.Point(0, 174)
      Me.c_gbContextHelp.Name = "c_gbContextHelp"
      Me.c_gbContextHelp.Size = New System.Drawing.Size(302, 220)
      Me.c_gbContextHelp.TabIndex = 7
      '
      'c_cbFreezableField
      '
      Me.c_cbFreezableField.Location = New System.Drawing.Point(0, 148)
      Me.c_cbFreezableField.Name = "c_cbFreezableField"
      Me.c_cbFreezableField.Size = New System.Drawing.Size(282, 16)
      Me.c_cbFreezableField.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
      Me.c_cbFreezableField.TextAlign = System.Drawing.ContentAlignment.MiddleRight
      Me.c_cbFreezableField.Text = "Lock on Freeze"
      Me.c_cbFreezableField.Font = New System.Drawing.Font(Me.Font, System.Drawing.FontStyle.Bold)
      Me.c_hbFreezableField = New UI_Help.CHelpBtn(Me.m_store, UI_Help.modHelp.k_linkdesc_propprop_Freezablility, Me.c_cbFreezableField.Right + 2, Me.c_cbFreezableField.Top - 4, UI_Help.EPosFlags.None)
      Me.Controls.Add(Me.c_hbFreezableField)

      '
      'c_cbSortBy
      '
      Me.c_cbSortBy.Location = New System.Drawing.Point(0, 170)
      Me.c_cbSortBy.Name = "c_cbSortBy"
      Me.c_cbSortBy.Size = New System.Drawing.Size(282, 16)
      Me.c_cbSortBy.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
      Me.c_cbSortBy.TextAlign = System.Drawing.ContentAlignment.MiddleRight
      Me.c_cbSortBy.Text = "Use this Column for Sorting"
      Me.c_cbSortBy.Font = New System.Drawing.Font(Me.Font, System.Drawing.FontStyle.Bold)
      Me.c_hbSortedBy = New UI_Help.CHelpBtn(Me.m_store, UI_Help.modHelp.k_linkdesc_propprop_SortedBy, Me.c_cbSortBy.Right + 2, Me.c_cbSortBy.Top - 4, UI_Help.EPosFlags.None)
      Me.Controls.Add(Me.c_hbSortedBy)


      InitializeTableRowType()
      Me.c_cbShowRowHeaders.Size = New System.Drawing.Size(295, 20)
      Me.c_cbShowRowHeaders.Location = New System.Drawing.Point(3, 563)
      Me.c_cbShowRowHeaders.Name = "c_cbShowRowHeaders"
      Me.c_cbShowRowHeaders.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
      Me.c_cbShowRowHeaders.TextAlign = System.Drawing.ContentAlignment.MiddleRight
      Me.c_cbShowRowHeaders.Text = "Show row titles in row headers"
      Me.c_cbShowRowHeaders.Font = New System.Drawing.Font(Me.Font, System.Drawing.FontStyle.Bold)
      Me.c_cbShowRowHeaders.Enabled = True

      Me.Controls.Add(Me.c_pnlVisibility)
      Me.Controls.Add(Me.c_pnlDefaultValue)
      Me.Controls.Add(Me.c_pnlBackAdderButton)

      Me.Controls.Add(Me.c_cbSortBy)
      Me.Controls.Add(Me.c_cbFreezableField)
      Me.Controls.Add(Me.c_gbTableRowType)
      Me.Controls.Add(Me.c_gbRefElementType)
      Me.Controls.Add(Me.c_gbType)
      Me.Controls.Add(Me.c_gbHint)
      Me.Controls.Add(Me.c_gbName)
      Me.Controls.Add(Me.c_gbInputTypes)
      Me.Controls.Add(Me.c_GridCalcs)
      Me.Controls.Add(Me.c_gbManagedFields)
      Me.Controls.Add(Me.c_gbFixedTextLength)
      Me.Controls.Add(Me.c_gbExpression)
      Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
      Me.Name = "WSimpleFieldDef"
      Me.Size = New System.Drawing.Size(765, 585)
      Me.c_gbName.ResumeLayout(False)
      Me.c_gbName.PerformLayout()
      Me.c_gbType.ResumeLayout(False)
      Me.c_gbType.PerformLayout()
      Me.c_gbRefElementType.ResumeLayout(False)
      Me.c_gbExpression.ResumeLayout(False)
      Me.c_gbExpression.PerformLayout()
      Me.c_gbFixedTextLength.ResumeLayout(False)
      Me.c_gbFixedTextLength.PerformLayout()
      Me.c_gbHint.ResumeLayout(False)
      Me.c_gbHint.PerformLayout()
      Me.c_pnlBackColor_RowType.ResumeLayout(False)
      Me.c_gbTableRowType.ResumeLayout(False)
      Me.c_gbTableRowType.PerformLayout()
      Me.c_gbContextHelp.ResumeLayout(False)
      Me.c_cbFreezableField.ResumeLayout(False)
      Me.c_cbCommittableRow.ResumeLayout(False)
      Me.c_cbRestrictedEdit.ResumeLayout(False)

      Me.ResumeLayout(False)

    End Sub

#End Region

  End Class
End Namespace
