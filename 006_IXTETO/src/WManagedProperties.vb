' Property page that edits how a reference-collection field is managed: two feeder-table combos,
' two reference combos and a sparse checkbox. SetManagementProperties first fills the feeder lists
' through SetHostEt and the reference lists through SetRefEt. It then builds a CManDesc from the
' field and selects the matching entries, so the lists must be filled before GetFeederItem can
' find anything. SetManDesc does the reverse, copying the controls into a CManDesc. SetWinName and
' ClearWinName pass the page's window name, plus a per-control suffix, to each child control.
Partial Class WManagedProperties
	Inherits IXTETO.UI_Page.CMargined

	Public Sub New()
		MyBase.New()

		'This call is required by the Windows Form Designer.
		InitializeComponent()

		'Add any initialization after the InitializeComponent() call.

	End Sub

	Public Overrides Sub SetWinName(ByVal sWinName As String)
		MyBase.SetWinName(sWinName)
		c_cbTable_X.SetWinName(sWinName & ".cbTable_X")
		c_gbFirst.SetWinName(sWinName & ".gbFirst")
		Label2.SetWinName(sWinName & ".Label2")
		c_cbRef_X.SetWinName(sWinName & ".c_cbRef_X")
		Label3.SetWinName(sWinName & ".Label3")
		c_gbSecond.SetWinName(sWinName & ".gbSecond")
		c_cbRef_Y.SetWinName(sWinName & ".cbRef_Y")
		Label4.SetWinName(sWinName & ".Label4")
		c_cbTable_Y.SetWinName(sWinName & ".cbTable_Y")
		Label5.SetWinName(sWinName & ".Label5")
		c_cbSparse.SetWinName(sWinName & ".cbSparse")
	End Sub
	Public Overrides Sub ClearWinName()
		MyBase.ClearWinName()
		c_cbTable_X.ClearWinName()
		c_gbFirst.ClearWinName()
		Label2.ClearWinName()
		c_cbRef_X.ClearWinName()
		Label3.ClearWinName()
		c_gbSecond.ClearWinName()
		c_cbRef_Y.ClearWinName()
		Label4.ClearWinName()
		c_cbTable_Y.ClearWinName()
		Label5.ClearWinName()
		c_cbSparse.ClearWinName()
	End Sub


#Region " My Methods "

#Region " Feeders "
	''' <summary>
	''' Combo entry wrapping one field definition; a Nothing field is the blank "no feeder" entry
	''' and displays as an empty string.
	''' </summary>
	Public Class CFeeder
		Public Sub New(ByVal fd As IXTETO.Element.CFieldDef)
			m_fd = fd
		End Sub
		Public Overrides Function ToString() As String
			If m_fd IsNot Nothing Then
				If p_bAbsolute Then
					Return "Tables." & m_fd.p_sName
				Else
					Return m_fd.p_sName
				End If
			End If
			Return ""
		End Function
		''' <summary>
		''' True only when the field belongs to the user-object root type. For example, a root field
		''' named Orders displays as "Tables.Orders", while a host field with the same name shows
		''' just "Orders".
		''' </summary>
		Public ReadOnly Property p_bAbsolute() As Boolean
			Get
				Return m_fd IsNot Nothing _
				AndAlso m_fd.p_etParent IsNot Nothing _
				AndAlso m_fd.p_etParent.m_uid = Store.k_uidEt_UserObjectRoot
			End Get
		End Property
		Public m_fd As Element.CFieldDef
	End Class

	''' <summary>
	''' Yields Nothing when no entry is selected, so callers must check before reading m_fd.
	''' </summary>
	Private ReadOnly Property p_FeederX() As CFeeder
		Get
			If c_cbTable_X.SelectedItem IsNot Nothing Then
				Return c_cbTable_X.SelectedItem
			Else
				Return Nothing
			End If
		End Get
	End Property
	Private ReadOnly Property p_FeederY() As CFeeder
		Get
			If c_cbTable_Y.SelectedItem IsNot Nothing Then
				Return c_cbTable_Y.SelectedItem
			Else
				Return Nothing
			End If
		End Get
	End Property

	''' <summary>
	''' A missing feeder, or the blank entry, is written as an empty marker with the absolute flag
	''' False. Reference texts are stored trimmed.
	''' </summary>
	Public Sub SetManDesc(ByVal md As Element.CManDesc)
		md.m_bSparse = c_cbSparse.Checked
		If p_FeederX IsNot Nothing AndAlso p_FeederX.m_fd IsNot Nothing Then
			' The marker is stored rather than the display name; GetFeederItem turns it back into
			' a name with MarkerToName.
			md.m_sTableX = p_FeederX.m_fd.p_sMarker
			md.m_bFeederXAbs = p_FeederX.p_bAbsolute
		Else
			md.m_sTableX = ""
			md.m_bFeederXAbs = False
		End If
		If p_FeederY IsNot Nothing AndAlso p_FeederY.m_fd IsNot Nothing Then
			md.m_sTableY = p_FeederY.m_fd.p_sMarker
			md.m_bFeederYAbs = p_FeederY.p_bAbsolute
		Else
			md.m_sTableY = ""
			md.m_bFeederYAbs = False
		End If
		md.m_sRefX = c_cbRef_X.Text.Trim
		md.m_sRefY = c_cbRef_Y.Text.Trim
	End Sub

	Public Sub Setup(ByVal store As Store.CStore)
		Me.c_hTableX.SetHelpId(store, UI_Help.k_linkdesc_propprop_man_Table)
		Me.c_hRefX.SetHelpId(store, UI_Help.k_linkdesc_propprop_man_Ref)
		Me.c_hTableY.SetHelpId(store, UI_Help.k_linkdesc_propprop_man_Table)
		Me.c_hRefY.SetHelpId(store, UI_Help.k_linkdesc_propprop_man_Ref)
		Me.c_hSparse.SetHelpId(store, UI_Help.k_linkdesc_propprop_man_Sparse)
	End Sub

	'find the combo-box item that corresponds to the table name;
	Public Function GetFeederItem(ByVal cbFeeder As IXTETO.UI_General.CComboBox, _
	ByVal sTableMarker As String, ByVal bAbs As Boolean) As CFeeder
		' A match needs both the same absolute flag and a case-insensitive name match, which keeps
		' a host field apart from a root field of the same name. The blank entry is skipped, and
		' Nothing is returned when nothing matches.
		For Each o As CFeeder In cbFeeder.Items.Itterator
			If o.m_fd IsNot Nothing Then
				If o.p_bAbsolute = bAbs And o.m_fd.p_sName.ToLower = Element.modElement.MarkerToName(sTableMarker).ToLower Then
					Return o
				End If
			End If
		Next
		Return Nothing
	End Function

	Public Sub SetManagementProperties(ByVal fd As Element.CFieldDef)
		Dim etHost, etRef As Element.CElementType
		etHost = fd.p_etParent
		etRef = fd.p_etRefType
		' If either the parent type or the referenced type is missing, the controls are left
		' exactly as they were.
		If (etHost IsNot Nothing) And (etRef IsNot Nothing) Then
			SetHostEt(etHost, fd)
			SetRefEt(etRef)
			Dim md As Element.CManDesc = Element.CManDesc.MakeManDescFromFd(fd)
			If md IsNot Nothing Then
				c_cbTable_X.SelectedItem = GetFeederItem(c_cbTable_X, md.m_sTableX, md.m_bFeederXAbs)
				c_cbTable_Y.SelectedItem = GetFeederItem(c_cbTable_Y, md.m_sTableY, md.m_bFeederYAbs)
				c_cbRef_X.Text = md.m_sRefX
				c_cbRef_Y.Text = md.m_sRefY
				c_cbSparse.Checked = md.m_bSparse
			End If
		End If
	End Sub

	''' <summary>
	''' Both lists are cleared first. If the host has no database or the root type cannot be found,
	''' they stay empty, without even the blank entry. Candidates are visible CompRefCol fields that
	''' have a referenced type, excluding the field being edited.
	''' </summary>
	Public Sub SetHostEt(ByVal etHost As Element.CElementType, ByVal fdOriginal As Element.CFieldDef)
		c_cbTable_X.Items.clear()
		c_cbTable_Y.Items.clear()
		If etHost.p_db IsNot Nothing Then
			Dim et As Element.CElementType
			et = etHost.p_db.m_DataDictionary.GetElementType(Store.k_uidEt_UserObjectRoot)
			If et IsNot Nothing Then
				c_cbTable_X.Items.Add(New CFeeder(Nothing))
				c_cbTable_Y.Items.Add(New CFeeder(Nothing))
				For Each fd As Element.CFieldDef In etHost.p_zFieldDefs
					If fd.m_edt = calc.EDataType.CompRefCol _
					And fd.p_etRefType IsNot Nothing _
					And (fd.p_Flags And calc.EPropDefFlags.Hidden) = 0 _
					And fd IsNot fdOriginal Then
						c_cbTable_X.Items.Add(New CFeeder(fd))
						c_cbTable_Y.Items.Add(New CFeeder(fd))
					End If
				Next
				' Root fields are added only when the host is not itself the root, so no field is
				' listed twice.
				If et IsNot etHost Then
					For Each fd As Element.CFieldDef In et.p_zFieldDefs
						If fd.m_edt = calc.EDataType.CompRefCol _
						And fd.p_etRefType IsNot Nothing _
						And (fd.p_Flags And calc.EPropDefFlags.Hidden) = 0 _
						And fd IsNot fdOriginal Then
							c_cbTable_X.Items.Add(New CFeeder(fd))
							c_cbTable_Y.Items.Add(New CFeeder(fd))
						End If
					Next
				End If
			End If
		End If
	End Sub

	''' <summary>
	''' Receives the referenced type, not the host. Only visible AggReference fields are offered,
	''' after a blank first entry that allows no reference.
	''' </summary>
	Public Sub SetRefEt(ByVal etHost As Element.CElementType)
		c_cbRef_X.Items.clear()
		c_cbRef_Y.Items.clear()
		c_cbRef_X.Items.Add("")
		c_cbRef_Y.Items.Add("")

		For Each fd As Element.CFieldDef In etHost.p_zFieldDefs
			If fd.m_edt = calc.EDataType.AggReference _
			And fd.p_etRefType IsNot Nothing _
			And (fd.p_Flags And calc.EPropDefFlags.Hidden) = 0 Then
				c_cbRef_X.Items.Add(fd)
				c_cbRef_Y.Items.Add(fd)
			End If
		Next
	End Sub

#End Region

	''' <summary>
	''' Same checkbox value that SetManDesc writes to m_bSparse.
	''' </summary>
	Public ReadOnly Property p_bIsSparseManaged() As Boolean
		Get
			Return c_cbSparse.Checked
		End Get
	End Property


#End Region

End Class
