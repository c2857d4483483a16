' Provides the controls for picking a field to bind to, and the combo box and panel used for
' datagrid column filters. CComboBox_FlatLists lists an element type's collection fields as
' recursive list definitions, and items whose types hold sublists expand into nested fields on
' demand. WFields combines a field list, radio buttons and that combo, and turns the user's choice
' into a CBoundFieldRep in m_bfrSelected before raising Event_SelectionChanged. WProps_BoundField
' hosts WFields on a wizard page and reacts to each change. WFields.Load must run before layout or
' list contents mean anything, because ResetFieldsList and Reformat read the context type and
' field flags it stores.
Option Strict On
Imports IXTETO.general
Imports IXTETO.Element
Imports IXTETO.Lex
Imports IXTETO.calc
Imports IXTETO.Store
Imports IXTETO.UI_Page
Imports IXTETO.general.generic
Imports IXTETO.UI_General
Imports IXTETO.general.modGeneral
Imports IXTETO.Datagrid


Namespace GenericUI.ViewManagement
	''' <summary>
	''' Each item in this combo box is a CItemRcld (or a popup subclass) that pairs a
	''' CRecursiveCompListDef with its display name; the constructor sets "." as the path separator.
	''' </summary>
	Friend Class CComboBox_FlatLists
		Inherits IXTETO.UI_General.CComboBox

		''' <summary>
		''' The combo box shows m_sName through ToString, while m_rcld carries the path that a
		''' selection resolves to.
		''' </summary>
		Public Class CItemRcld
			Protected m_sName As String = ""
			Friend m_rcld As CRecursiveCompListDef

			Public Overloads Overrides Function ToString() As String
				Return m_sName
			End Function

			Public Sub New(ByVal rcld As CRecursiveCompListDef, ByVal sName As String)
				m_rcld = rcld
				m_sName = sName
			End Sub
		End Class

		''' <summary>
		''' Reports the Extender popup style, so its children are read from p_zItems when it is
		''' expanded rather than being built up front.
		''' </summary>
		Public Class CItemRcld_Popup
			Inherits CItemRcld
			Implements IPopupItem

			Public ReadOnly Property p_ExtenderToolTip() As CToolTipDesc Implements general.IPopupItem.p_ExtenderToolTip
				Get
					Return Nothing
				End Get
			End Property

			Public ReadOnly Property p_PopupStyle() As EPopupStyle Implements general.IPopupItem.p_PopupStyle
				Get
					Return EPopupStyle.Extender
				End Get
			End Property

			''' <summary>
			''' Builds the children anew on every read. For each visible CompRefCol or CompRefSolo
			''' field of m_rcld's referenced type, it extends a copy of the path by that field.
			''' Fields whose type contains sublists (checked with EInclude.Solos) become further
			''' popups; the rest become leaf items. Hidden fields, fields with no referenced type
			''' and fields of other data types are skipped.
			''' </summary>
			Public ReadOnly Property p_zItems() As Collection Implements general.IPopupItem.p_zItems
				Get
					Dim fd As CFieldDef
					Dim rcld2 As CRecursiveCompListDef
					Dim zItems As New Collection

					For Each fd In m_rcld.m_etRefType.p_zFieldDefs
						' Each child gets its own definition copied from m_rcld before fd is
						' added, so sibling items do not share one path.
						rcld2 = New CRecursiveCompListDef(m_rcld)
						rcld2.Add(fd)
						Select Case fd.m_edt
							Case EDataType.CompRefCol, EDataType.CompRefSolo
								If ((fd.p_Flags And EPropDefFlags.Hidden) = 0) And fd.p_etRefType IsNot Nothing Then
									If fd.p_etRefType.p_bContainsSublists(CElementType.EInclude.Solos) Then
										zItems.Add(New CItemRcld_Popup(rcld2, fd.p_sName))
									Else
										zItems.Add(New CItemRcld(rcld2, fd.p_sName))
									End If

								End If
						End Select
					Next
					Return zItems
				End Get
			End Property

			Public Overloads Overrides Function ToString() As String
				Return m_sName
			End Function

			Public Sub New(ByVal rcld As CRecursiveCompListDef, ByVal sName As String)
				MyBase.New(rcld, sName)
			End Sub
		End Class

		Public Overrides Sub ClearHost()

		End Sub

		Public Overrides Property p_font() As System.Drawing.Font
			Get
				Return MyBase.Font
			End Get
			Set(ByVal Value As System.Drawing.Font)
				MyBase.Font = Value
			End Set
		End Property

		Private m_store As CStore
		Private m_etContext As CElementType = Nothing
		Public Sub New(ByVal store As CStore)
			m_store = store
			p_sSeparator = "."
		End Sub

		''' <summary>
		''' Appends one top-level item per visible CompRefCol field of etContext that has a
		''' referenced type; items already in the list are not cleared first. The top level tests
		''' sublists with EInclude.None, while nested popups use EInclude.Solos.
		''' </summary>
		Public Sub Load(ByVal etContext As CElementType)
			Dim fd As CFieldDef
			Dim sn As String = ""
			Dim zRefs As Collection

			m_etContext = etContext
			For Each fd In etContext.p_zFieldDefs
				Select Case fd.m_edt
					Case EDataType.CompRefCol
						If ((fd.p_Flags And EPropDefFlags.Hidden) = 0) And fd.p_etRefType IsNot Nothing Then

							zRefs = New Collection
							zRefs.Add(fd)
							sn = fd.p_sName
							If fd.p_etRefType.p_bContainsSublists(CElementType.EInclude.None) Then
								Me.Items.Add(New CItemRcld_Popup(New CRecursiveCompListDef(m_store.m_dbs, zRefs, -1), sn))
							Else
								Me.Items.Add(New CItemRcld(New CRecursiveCompListDef(m_store.m_dbs, zRefs, -1), sn))
							End If
						End If
				End Select
			Next

		End Sub

		''' <summary>
		''' The getter returns Nothing when no item is selected. The setter wraps Value in a new
		''' CItemRcld named by its "_"/"_R" display path and writes the same path to Text; Nothing
		''' clears the selection.
		''' </summary>
		Public Property p_rcldSelected() As CRecursiveCompListDef
			Get
				Dim itemRcld As CItemRcld

				itemRcld = CType(Me.SelectedItem, CItemRcld)
				If itemRcld Is Nothing Then
					Return Nothing
				End If
				Return itemRcld.m_rcld

			End Get
			Set(ByVal Value As CRecursiveCompListDef)
				If Value IsNot Nothing Then
					Me.SelectedItem = New CItemRcld(Value, Value.p_sDisplayPath("_", "_R"))
					Me.Text = Value.p_sDisplayPath("_", "_R")
				Else
					Me.SelectedItem = Nothing
				End If

			End Set
		End Property
	End Class

	''' <summary>
	''' Panel with a field list, radio buttons, a recursive checkbox and the flat-list combo; it
	''' tracks which of the list or the combo is the current selection source.
	''' </summary>
	Friend Class WFields
		Inherits CMargined

		Private WithEvents c_lbFields As New CListBox
		Private WithEvents c_cbSublists_Simple As New IXTETO.UI_General.CRadioButton
		Private WithEvents c_cbSublists_Compound As New IXTETO.UI_General.CRadioButton
		Private WithEvents c_cbSublists_Recursive As New IXTETO.UI_General.CCheckBox
		Private WithEvents c_cbRCLDs As CComboBox_FlatLists

		Public Overrides Sub SetWinName(ByVal sWinName As String)
			MyBase.SetWinName(sWinName)
			c_lbFields.SetWinName(sWinName & ".FieldList")
			c_cbSublists_Simple.SetWinName(sWinName & ".ChkBox_Simple")
			c_cbSublists_Compound.SetWinName(sWinName & ".ChkBox_Compount")
			c_cbSublists_Recursive.SetWinName(sWinName & ".ChkBox_Recursive")
			c_cbRCLDs.SetWinName(sWinName & ".ComboBoxRclds")
		End Sub

		Public Overrides Sub ClearWinName()
			MyBase.ClearWinName()
			c_lbFields.ClearWinName()
			c_cbSublists_Simple.ClearWinName()
			c_cbSublists_Compound.ClearWinName()
			c_cbSublists_Recursive.ClearWinName()
			c_cbRCLDs.ClearWinName()
		End Sub


		Public ReadOnly Property p_lbFields() As CListBox
			Get
				Return c_lbFields
			End Get
		End Property

		Public Sub New(ByVal store As CStore)
			MyBase.New()

			m_store = store
			c_cbSublists_Simple.Text = "Select 'simple' sublists."
			c_cbSublists_Compound.Text = "Select 'compound' sublists."
			c_cbSublists_Recursive.Text = "Show 'recursive' sublists."

			' The combo needs the store to build its list definitions from m_store.m_dbs.
			c_cbRCLDs = New CComboBox_FlatLists(store)
			c_cbRCLDs.Height = c_cbRCLDs.p_iPreferredHeight
			Me.Controls.Add(c_cbSublists_Simple)
			Me.Controls.Add(c_cbRCLDs)
			Me.Controls.Add(c_cbSublists_Compound)
			Me.Controls.Add(c_lbFields)
			' The guard flag stops the Click handlers from treating these programmatic check
			' changes as user choices; the panel starts in list mode, with the combo disabled.
			m_bResetingCheckBoxes = True
			c_cbSublists_Simple.p_Checked = True
			c_cbSublists_Compound.p_Checked = False
			c_cbSublists_Recursive.p_checked = False
			m_bResetingCheckBoxes = False
			c_cbRCLDs.Enabled = False
			c_lbFields.Enabled = True

			Me.SetAllMargins(0)

			Me.p_iLeftMargin = 5
			Me.p_iRightMargin = 5

			c_lbFields.p_BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
		End Sub

		''' <summary>
		''' Rebuilds the list from m_etContext and m_FieldTypes and drops the selection, so it
		''' always ends by raising Event_SelectionChanged. Simple properties are added only when the
		''' flag test with 4 passes; sublist entries are added when either sublist property is true.
		''' </summary>
		Private Sub ResetFieldsList()

			Dim pd As IPropDef
			Dim rcld As CRecursiveCompListDef
			Dim bfr As CBoundFieldRep
			Dim bSkip As Boolean

			c_lbFields.items.Clear()
			m_bfrSelected = Nothing
			' bSkip only affects CompRefSolo properties below.
			bSkip = gIsSet(m_FieldTypes, 8)
			If gIsSet(m_FieldTypes, 4) Then
				For Each pd In m_etContext.p_zPropDefs

					If ((pd.p_Flags And EPropDefFlags.Hidden) = 0) Then
						Select Case pd.p_dt

							' Only properties of these data types yield Simple entries; properties
							' of any other type are left out of the list.
							Case EDataType.Bool, EDataType.D8, EDataType.Enumeration, EDataType.Float _
															, EDataType.Int, EDataType.Str, EDataType.Duration _
															, EDataType.AggReference _
															, EDataType.CompRefSolo
								bfr = New CBoundFieldRep
								bfr.m_type = EBoundFieldRepType.Simple
								bfr.m_PropDef = pd
								' A CompRefSolo property is kept only if it has a referenced
								' object definition with a registered bespoke type manager. When
								' bSkip is also set, it is dropped if that definition carries
								' NotBindableToGridColumn and m_NonGridTypes is No.
								If pd.p_dt = EDataType.CompRefSolo Then
									If pd.p_RefObjDef Is Nothing Then
										bfr = Nothing
									ElseIf Me.m_store.GetRegisteredBespokeTypeManager(pd.p_RefObjDef.p_id) Is Nothing Then
										bfr = Nothing
									ElseIf bSkip Then
										If pd.p_RefObjDef IsNot Nothing Then
											If Not ((pd.p_RefObjDef.p_Flags And EObjDefFlags.NotBindableToGridColumn) = 0) And Me.m_NonGridTypes = ENonGridTypes.No Then
												bfr = Nothing
											End If
										Else
											bfr = Nothing
										End If
									End If
								End If

								If bfr IsNot Nothing Then
									c_lbFields.items.Add(bfr)
								End If

						End Select
					End If
				Next
			End If

			' fStyle is built from the checkbox states. For example, with simple checked and
			' recursive and compound unchecked, it is Real alone.
			If Me.p_bCompoundSubList Or Me.p_bRealSubList Then
				Dim zRcld As New Collection
				Dim fStyle As FSubListTypes
				Dim zRcld2 As New Collection

				fStyle = FSubListTypes.None
				If Me.c_cbSublists_Recursive.Checked Then
					fStyle = fStyle Or FSubListTypes.Recursive
				End If
				If Me.c_cbSublists_Simple.Checked Then
					fStyle = fStyle Or FSubListTypes.Real
				End If
				If Me.c_cbSublists_Compound.Checked Then
					fStyle = fStyle Or FSubListTypes.Compound
				End If

				m_etContext.MakeListOfRecursiveCompLists(zRcld2, fStyle, Nothing, Nothing)
				For Each rcld In zRcld2
					' Keeps a definition only when its kind is allowed: real lists need
					' p_bRealSubList, and non-real ones need p_bCompoundSubList.
					If (rcld.p_bIsReal And Me.p_bRealSubList) Or ((Not rcld.p_bIsReal) And Me.p_bCompoundSubList) Then

						bfr = New CBoundFieldRep
						bfr.m_type = EBoundFieldRepType.List
						bfr.m_rcld = rcld
						c_lbFields.items.Add(bfr)
					End If
				Next
			End If
			Me.OnSelectionChanged()
		End Sub
		''' <summary>
		''' Stores the context and flags before ResetFieldsList reads them. It then preselects the
		''' index that FindString returns for the saved description; a negative index leaves nothing
		''' selected. The combo is loaded last, followed by layout.
		''' </summary>
		Friend Sub Load(ByVal etContext As CElementType _
										, ByVal FieldTypes As FFieldTypes _
										, ByVal sFieldDescription_Selected As String _
										, ByVal NonGridTypes As ENonGridTypes)
			Dim index As Integer

			m_etContext = etContext
			m_FieldTypes = FieldTypes
			m_NonGridTypes = NonGridTypes
			ResetFieldsList()
			index = c_lbFields.FindString(sFieldDescription_Selected)
			If index >= 0 Then
				c_lbFields.SelectedIndex = index
				m_bfrSelected = CType(c_lbFields.items(index), CBoundFieldRep)
			End If
			c_cbRCLDs.Load(etContext)
			Me.Reformat()
		End Sub

		Private m_etContext As CElementType
		Private m_FieldTypes As FFieldTypes
		Private m_store As CStore
		Private m_NonGridTypes As ENonGridTypes
		Private Overloads ReadOnly Property p_bCompoundSubList() As Boolean
			Get
				' True when any bit of the literal mask 3 is set in m_FieldTypes; Reformat uses
				' the same test to choose its layout.
				Return (Not (((m_FieldTypes) And (CType(3, FFieldTypes))) = 0))
			End Get
		End Property

		Private Overloads ReadOnly Property p_bRealSubList() As Boolean
			Get
				Return Not (m_FieldTypes And FFieldTypes.RealSubList) = 0
			End Get
		End Property

		Private ReadOnly Property p_bSimple() As Boolean
			Get
				Return Not (m_FieldTypes And FFieldTypes.Simple) = 0
			End Get
		End Property

		''' <summary>
		''' When sublists are allowed, the radio buttons sit 16 px in from the left, and the combo
		''' and list are fixed at 210 px wide. Otherwise the sublist controls are moved to -1000,
		''' off the visible area, and the list starts at the left edge.
		''' </summary>
		Friend Overrides Sub Reformat()
			Dim iLeft As Integer
			Dim iTop As Integer

			c_cbRCLDs.Top = Me.p_TopEdge + 16
			If ((m_FieldTypes) And (CType(3, FFieldTypes))) <> 0 Then
				c_cbSublists_Simple.Left = Me.p_LeftEdge + 16
				c_cbSublists_Compound.Left = Me.p_LeftEdge + 16
				c_cbSublists_Recursive.Left = Me.p_LeftEdge + 16

				iLeft = c_cbSublists_Simple.Right
				c_cbRCLDs.Left = iLeft
				c_cbRCLDs.Width = 210
				iTop = c_cbRCLDs.Bottom + 25
				c_lbFields.Width = 210
			Else
				iTop = Me.p_TopEdge
				c_cbRCLDs.Left = -1000
				c_cbSublists_Simple.Left = -1000

				c_cbSublists_Compound.Left = -1000
				c_cbSublists_Recursive.Left = -1000
				iLeft = Me.p_LeftEdge
				' This reads the list's Left as it stood before this call, because Left is only
				' assigned further down.
				c_lbFields.Width = Me.p_HGap - c_lbFields.Left
			End If
			Dim iWidth As Integer = 175
			c_cbSublists_Simple.Width = iWidth
			c_cbSublists_Compound.Width = iWidth
			c_cbSublists_Recursive.Width = iWidth

			' Compound and recursive choices are unchecked under the guard flag whenever compound
			' sublists are not allowed, so their Click handlers do nothing.
			m_bResetingCheckBoxes = True
			If (Me.p_bCompoundSubList) Then
				c_cbSublists_Compound.Enabled = True
				c_cbSublists_Recursive.Enabled = True
			Else
				c_cbSublists_Compound.Enabled = False
				c_cbSublists_Compound.p_Checked = False
				c_cbSublists_Recursive.Enabled = False
				c_cbSublists_Recursive.p_checked = False
			End If
			m_bResetingCheckBoxes = False
			c_cbSublists_Compound.Top = Me.p_TopEdge + 10
			c_cbSublists_Simple.Top = iTop - (5)
			c_lbFields.Top = iTop
			c_lbFields.Left = iLeft
			' The list fills down to 16 px above the bottom edge.
			c_lbFields.Height = Me.p_BottomEdge - c_lbFields.Top - 16
			MyBase.Reformat()

		End Sub

		''' <summary>
		''' Set while code changes check states, so the Click handlers ignore those changes.
		''' </summary>
		Private m_bResetingCheckBoxes As Boolean = False
		''' <summary>
		''' Choosing compound makes the combo the selection source and disables the list.
		''' </summary>
		Private Sub c_cbSublists_Compound_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_cbSublists_Compound.Click
			If Not m_bResetingCheckBoxes Then
				c_cbRCLDs.Enabled = True
				c_lbFields.Enabled = False
				SetBfrSelectedFromCombo()
				OnSelectionChanged()
			End If
		End Sub

		''' <summary>
		''' Choosing simple makes the list the selection source again and disables the combo.
		''' </summary>
		Private Sub c_cbSublists_Simple_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_cbSublists_Simple.Click
			If Not m_bResetingCheckBoxes Then
				c_cbRCLDs.Enabled = False
				c_lbFields.Enabled = True
				SetBfrSelectedFromList()
				OnSelectionChanged()
			End If
		End Sub

		Private Sub SetBfrSelectedFromList()
			If c_lbFields.SelectedIndex >= 0 Then
				m_bfrSelected = CType(c_lbFields.SelectedItem, CBoundFieldRep)
			Else
				m_bfrSelected = Nothing
			End If
		End Sub

		Private Sub c_lbFields_Event_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_lbFields.Event_SelectedIndexChanged
			SetBfrSelectedFromList()
			OnSelectionChanged()
		End Sub

		Public Event Event_SelectionChanged As general.EventType_NoArgs
		''' <summary>
		''' Raised after every change of selection source or value; WProps_BoundField listens for
		''' it.
		''' </summary>
		Public Sub OnSelectionChanged()
			RaiseEvent Event_SelectionChanged(Me, New System.EventArgs)
		End Sub
		''' <summary>
		''' Layout depends on the panel's size, so every resize lays the controls out again.
		''' </summary>
		Protected Overrides Sub OnSizeChanged(ByVal e As System.EventArgs)
			MyBase.OnSizeChanged(e)
			Me.Reformat()
		End Sub

		Private m_bfrSelected As CBoundFieldRep
		''' <summary>
		''' Nothing whenever the active source has no selection.
		''' </summary>
		Public ReadOnly Property p_bfrSelected() As CBoundFieldRep
			Get
				Return m_bfrSelected
			End Get
		End Property

		''' <summary>
		''' Builds a new List-type CBoundFieldRep from the combo's definition each time, or Nothing
		''' when the combo has no selection.
		''' </summary>
		Private Sub SetBfrSelectedFromCombo()
			Dim rcld As CRecursiveCompListDef

			rcld = c_cbRCLDs.p_rcldSelected
			If rcld IsNot Nothing Then
				m_bfrSelected = New CBoundFieldRep
				m_bfrSelected.m_rcld = rcld
				m_bfrSelected.m_type = EBoundFieldRepType.List
			Else
				m_bfrSelected = Nothing
			End If
		End Sub

		Private Sub c_cbRCLDs_SelectedValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_cbRCLDs.SelectedValueChanged
			SetBfrSelectedFromCombo()
			OnSelectionChanged()
		End Sub
	End Class

	''' <summary>
	''' Wizard page that hosts WFields inside a "Fields" group box and is valid once a field is
	''' chosen.
	''' </summary>
	Friend Class WProps_BoundField
		Inherits WProps

		Private c_gbField As New CGroupBox
		Private WithEvents c_fields As WFields

		Public Overrides Sub SetWinName(ByVal sWinName As String)
			MyBase.SetWinName(sWinName)
			c_gbField.SetWinName(sWinName & ".gbField")
			c_fields.SetWinName(sWinName & ".fields")
		End Sub

		Public Overrides Sub ClearWinName()
			MyBase.ClearWinName()
			c_gbField.ClearWinName()
			c_fields.ClearWinName()
		End Sub

		Public ReadOnly Property m_bfrSelected() As CBoundFieldRep
			Get
				Return c_fields.p_bfrSelected
			End Get
		End Property

		Friend Overrides ReadOnly Property p_AutoPosition() As IXTETO.UI_General.EAutoPosition
			Get
				Return IXTETO.UI_General.EAutoPosition.Fill
			End Get
		End Property

		''' <summary>
		''' WFields is loaded before it is docked into the group box; the name and hint rows are
		''' blanked and hidden.
		''' </summary>
		Public Sub New(ByVal store As CStore _
										, ByVal etContext As CElementType _
										, ByVal ft As FFieldTypes _
										, ByVal sID As String _
										, ByVal sFieldDescription_Selected As String _
										, ByVal container As WGenericDlg_EPContainer _
										, ByVal NonGridTypes As ENonGridTypes)
			MyBase.New(store, sID, "Field", container)
			c_fields = New WFields(store)
			m_etContext = etContext
			m_ft = ft
			c_fields.Load(etContext, ft, sFieldDescription_Selected, NonGridTypes)
			c_gbField.Text = "Fields"
			c_gbField.Dock = DockStyle.Fill

			Me.Controls.Add(c_gbField)
			c_fields.Dock = DockStyle.Fill
			c_gbField.Controls.Add(c_fields)
			SetWizardPrompt("Select a field to bind to.")
			Me.SetNameAndHint("", "")
			Me.p_IsHintVisible = False
			Me.p_IsNameVisible = False
		End Sub
		''' <summary>
		''' Matches list entries by name without adornments, selects the first match and stops; if
		''' nothing matches, the selection is left unchanged.
		''' </summary>
		Friend Sub SetBoundRcld(ByVal rcld As CRecursiveCompListDef)
			Dim boundRcldBfr As New CBoundFieldRep
			Dim bfr As CBoundFieldRep

			boundRcldBfr.m_rcld = rcld
			boundRcldBfr.m_type = EBoundFieldRepType.List
			For Each bfr In c_fields.p_lbFields.items
				If bfr.m_sName(CBoundFieldRep.EWithAdornemnts.No) = boundRcldBfr.m_sName(CBoundFieldRep.EWithAdornemnts.No) Then
					c_fields.p_lbFields.SelectedItem = bfr
					Return
				End If
			Next
		End Sub

		Private m_etContext As CElementType
		Private m_ft As FFieldTypes
		Public Overrides ReadOnly Property p_IsVallid() As Boolean
			Get
				Return (c_fields.p_bfrSelected IsNot Nothing)
			End Get
		End Property

		''' <summary>
		''' Each selection change re-evaluates the parent's buttons, signals a significant change
		''' and raises the leaving-page notification.
		''' </summary>
		Private Sub c_fields_Event_SelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_fields.Event_SelectionChanged
			m_propertiesParent.ReviewButtenEnabling()
			Me.OnSignificantChange()
			Me.OnLeavingPage(New System.EventArgs)
		End Sub

	End Class
End Namespace


Namespace Datagrid
	''' <summary>
	''' Column filter combo box that fetches its entries from the grid on drop-down and, on
	''' selection, applies the chosen filter term to its column.
	''' </summary>
	Friend Class WComboBox_DropDownFilter
		Inherits IXTETO.UI_General.CComboBox

		Public Overrides Sub ClearHost()

		End Sub

		Friend m_colHost As CColumn
		Public Sub New(ByVal env As IXTETO.calc.IEnv, ByVal colHost As CColumn, ByVal datagridParent As CDataGrid)
			MyBase.New()
			m_colHost = colHost
			m_datagridParent = datagridParent
			' Shows the column's current filter name only when the column already has a filter
			' term.
			If m_colHost.p_termFilter IsNot Nothing Then
				SetTextQuietly(m_colHost.p_sFilterName)
			End If
			Me.SetAllMargins(0)

		End Sub

		Friend Property p_bSelected() As Boolean
			Get
				Return m_bSelected
			End Get
			Set(ByVal Value As Boolean)
				m_bSelected = Value
			End Set
		End Property

		Public Overrides ReadOnly Property p_sCheckStateText() As String
			Get
				Return Me.Text
			End Get
		End Property


		Private m_bTextBeingSetByProgram As Boolean = False
		Private m_bSelected As Boolean = False
		''' <summary>
		''' The flag makes OnSelectedValueChanged ignore this Text change, so setting Text from code
		''' never reapplies filters.
		''' </summary>
		Public Sub SetTextQuietly(ByVal sText As String)
			m_bTextBeingSetByProgram = True
			Me.Text = sText
			m_bTextBeingSetByProgram = False
		End Sub

		Private m_datagridParent As CDataGrid
		''' <summary>
		''' Asks the grid for entries through OnColFilterNeedsList_Ignores; only when it supplies
		''' m_zMenuEntries are the m_Filter items cleared and the entries appended.
		''' </summary>
		Protected Overrides Sub OnDropDown(ByVal e As System.EventArgs)
			Dim objItemName As Object
			Dim argsColfilter As CEventArgs_ColFilter
			argsColfilter = New CEventArgs_ColFilter(Me)
			m_datagridParent.OnColFilterNeedsList_Ignores(argsColfilter)
			If argsColfilter.m_zMenuEntries IsNot Nothing Then
				argsColfilter.m_Filter.Items.clear()
				For Each objItemName In argsColfilter.m_zMenuEntries
					Me.Items.Add(objItemName)
				Next
			End If

		End Sub

		Friend Function p_bIsVallid() As Boolean
			Return m_colHost.p_bIsVallid()
		End Function

		''' <summary>
		''' Ignores changes made from code. When the selected supplier builds a term, the column
		''' filter is set and filters are reapplied. If no readable session exists, it opens one,
		''' retries when the column is valid and then closes the session. Only an OK result notifies
		''' the grid.
		''' </summary>
		Protected Overrides Sub OnSelectedValueChanged(ByVal e As System.EventArgs)
			Dim bResult As Boolean
			Dim tsFilter As CFilterTermSupplier

			If Not Me.m_bTextBeingSetByProgram Then
				Dim [try] As ETryOpenResult
				Dim iSession As Integer

				tsFilter = CType(Me.SelectedItem, CFilterTermSupplier)
				bResult = False
				If tsFilter IsNot Nothing AndAlso tsFilter.MakeTerm() Then

					m_colHost.SetFilter(tsFilter.p_termFilter, tsFilter.p_sTermName)
					bResult = True
				End If
				' The text is reset to the column's filter name whether or not the term was built,
				' so it shows the filter actually in force.
				SetTextQuietly(m_colHost.p_sFilterName)
				If bResult Then

					[try] = m_datagridParent.ReaplyFilters_try(Nothing)


					If [try] = ETryOpenResult.NoReadableSession Then
						iSession = m_colHost.m_pnl.m_SessionManager.StartReadSession_att()
						' A negative session number means no session was opened, which is treated
						' as GeneralFailure.
						If iSession >= 0 Then
							If p_bIsVallid() Then
								[try] = m_datagridParent.ReaplyFilters_try(Nothing)
							Else
								[try] = ETryOpenResult.GeneralFailure
							End If
							' Failing to end the session turns even a successful reapply into
							' GeneralFailure, so no notification is sent.
							If Not m_colHost.m_pnl.m_SessionManager.EndReadSession_att(iSession) Then
								[try] = ETryOpenResult.GeneralFailure
							End If
						Else
							[try] = ETryOpenResult.GeneralFailure
						End If
					End If
					If [try] = ETryOpenResult.OK Then
						m_datagridParent.OnFilterConditionsMightHaveChanged()
					End If
				End If
			End If
		End Sub

	End Class


	''' <summary>
	''' Panel that draws a bottom border and vertical separator lines at each child control's right
	''' edge and, where allowed, just left of its left edge.
	''' </summary>
	Friend Class CPanel_stripe
		Inherits IXTETO.UI_Page.CMargined
		''' <summary>
		''' When True, the left line is also drawn for children whose Left is 3 or less.
		''' </summary>
		Friend m_bDrawLeftMostLine As Boolean

		Public Sub New()
			MyBase.New()
			Me.m_bDrawLeftMostLine = False
		End Sub
		Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
			MyBase.OnPaint(e)

			Dim ctl As Control
			' The pen is disposed once painting ends.
			Dim pen As New System.Drawing.Pen(p_colorBorder)
			e.Graphics.DrawLine(pen, 0, Me.Height - 1, Me.Width, Me.Height - 1)
			For Each ctl In Me.Controls
				e.Graphics.DrawLine(pen, ctl.Right, 0, ctl.Right, Me.Height)
				If (Me.m_bDrawLeftMostLine Or ctl.Left > 3) Then
					e.Graphics.DrawLine(pen, ctl.Left - 1, 0, ctl.Left - 1, Me.Height)
				End If
			Next
			pen.Dispose()

		End Sub
	End Class

End Namespace
