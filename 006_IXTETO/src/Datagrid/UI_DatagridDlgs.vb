' Provides a sort-order editor with up to three levels, each a field combo box plus
' ascending/descending radio buttons, and a generic dialog that hosts it. The panel is loaded from
' the grid's sort-level collection in its constructor, and each user field choice re-runs
' ReviewLevelEnabling so a level opens only once the level above it has a field. Each combo's list
' is rebuilt when it drops down, leaving out fields already chosen at other enabled levels. The
' result is read through p_zSortLevels, which the dialog forwards, while m_bTextBeingChangedByApp
' keeps the code's own text clears from re-entering the enabling logic.
Imports IXTETO.UI_General
Imports IXTETO.UI_Table

Namespace Datagrid
	Partial Friend Class WEditSortOrder

		Private m_datagrid As CDataGrid

        ''' <summary>
        ''' Names each child control under the panel's own name; with the dialog's names this gives,
        ''' for example, "SortDlg.Sort.cbFieldOne".
        ''' </summary>
        Public Overrides Sub SetWinName(ByVal sWinName As String)
            MyBase.SetWinName(sWinName)
            c_cbFieldOne.SetWinName(sWinName & ".cbFieldOne")
            c_rbOneAsc.SetWinName(sWinName & ".rbOneAsc")
            c_rbOneDesc.SetWinName(sWinName & ".rbOneDesc")
            c_cbFieldTwo.SetWinName(sWinName & ".cbFieldTwo")
            c_cbFieldThree.SetWinName(sWinName & ".cbFieldThree")
            Label1.SetWinName(sWinName & ".Label1")
            Label2.SetWinName(sWinName & ".Label2")
            c_rbTwoAsc.SetWinName(sWinName & ".rbTwoAsc")
            c_rbTwoDesc.SetWinName(sWinName & ".rbTwoDesc")
            c_rbThreeAsc.SetWinName(sWinName & ".rbThreeAsc")
            c_rbThreeDesc.SetWinName(sWinName & ".rbThreeDesc")
            Label3.SetWinName(sWinName & ".Label3")
            GroupBox1.SetWinName(sWinName & ".GroupBox1")
            GroupBox2.SetWinName(sWinName & ".GroupBox2")
            GroupBox3.SetWinName(sWinName & ".GroupBox3")
        End Sub

        ''' <summary>
        ''' Releases the names that SetWinName gave to the panel and to each of its named children.
        ''' </summary>
        Public Overrides Sub ClearWinName()
            MyBase.ClearWinName()
            c_cbFieldOne.ClearWinName()
            c_rbOneAsc.ClearWinName()
            c_rbOneDesc.ClearWinName()
            c_cbFieldTwo.ClearWinName()
            c_cbFieldThree.ClearWinName()
            Label1.ClearWinName()
            Label2.ClearWinName()
            c_rbTwoAsc.ClearWinName()
            c_rbTwoDesc.ClearWinName()
            c_rbThreeAsc.ClearWinName()
            c_rbThreeDesc.ClearWinName()
            Label3.ClearWinName()
            GroupBox1.ClearWinName()
            GroupBox2.ClearWinName()
            GroupBox3.ClearWinName()
        End Sub

#Region "Access"
		Public Sub New(ByVal datagrid As CDataGrid)
			MyBase.New()

			'This call is required by the Windows Form Designer.
			InitializeComponent()

			'Add any initialization after the InitializeComponent() call.
			m_datagrid = datagrid

			' All levels start blank and ascending, so any level not filled from the grid stays
			' empty.
			ClearAll()

			Dim i As Integer
            Dim iIncrement As Integer
			iIncrement = 0
			' The grid's collection is 1-based and keeps the most significant level last, so it is
			' read backwards: with two entries, item(2) fills level 0 and item(1) fills level 1.
			' This mirrors the order in which p_zSortLevels writes levels.
			For i = m_datagrid.p_zSortLevels.Count - 1 To 0 Step -1
				Dim sl As CSortLevel
				sl = m_datagrid.p_zSortLevels.item(i + 1)
				SetLevel(iIncrement, sl)
				iIncrement += 1
			Next
			' Opens or closes levels to match what was just loaded.
			ReviewLevelEnabling()

		End Sub

#Region "Populate fields"
		''' <summary>
		''' The blank first entry lets the user empty a level. A column is offered only if no other
		''' enabled level already shows its label, which keeps the keys added in p_zSortLevels
		''' distinct. Text left in disabled levels does not count.
		''' </summary>
		Private Sub FillFieldList(ByVal iLevel As Integer, ByVal zcolumns As Collection)
			Dim bAvailable As Boolean
			Dim col As CColumn
			Dim i As Integer


			p_cbField(iLevel).Items.clear()
			p_cbField(iLevel).Items.Add("")

            For Each col In zcolumns
                bAvailable = True
                For i = 0 To 2
                    If Not (i = iLevel) And p_cbField(i).Enabled And p_cbField(i).Text = col.m_sLabel Then
                        bAvailable = False
                        Exit For
                    End If
                Next i
                If bAvailable Then p_cbField(iLevel).Items.Add(col.m_sLabel)
            Next col

		End Sub

		''' <summary>
		''' Finds the column by its permanent id and shows its label. Down checks the descending
		''' button and any other direction checks the ascending one. If the id matches no column,
		''' the level is left as it was.
		''' </summary>
		Private Function SetLevel(ByVal iLevel As Integer, ByVal sl As CSortLevel) As Boolean
			Dim col As CColumn

			col = m_datagrid.GetColFromPermanentIdString(sl.m_spermanentidCol)
			If col IsNot Nothing Then
				p_cbField(iLevel).Text = col.m_sLabel
				If sl.m_SortDirection = ESortDirection.Down Then
					p_rbDesc(iLevel).p_Checked = True
				Else
					p_rbAsc(iLevel).p_Checked = True
				End If
			Else
				Return False
			End If
		End Function

#End Region

#Region "enable levels"
		''' <summary>
		''' Maps level index 0, 1 or 2 to its ascending button. Any other index gives Nothing, and
		''' the two properties below follow the same pattern.
		''' </summary>
		Private ReadOnly Property p_rbAsc(ByVal iLevel As Integer) As CRadioButton
			Get
				Select Case iLevel
					Case 0
						Return c_rbOneAsc
					Case 1
						Return c_rbTwoAsc
					Case 2
						Return c_rbThreeAsc
				End Select
				Return Nothing
			End Get
		End Property
		Private ReadOnly Property p_rbDesc(ByVal iLevel As Integer) As CRadioButton
			Get
				Select Case iLevel
					Case 0
						Return c_rbOneDesc
					Case 1
						Return c_rbTwoDesc
					Case 2
						Return c_rbThreeDesc
				End Select
				Return Nothing
			End Get
		End Property
		Private ReadOnly Property p_cbField(ByVal iLevel As Integer) As CComboBox
			Get
				Select Case iLevel
					Case 0
						Return c_cbFieldOne
					Case 1
						Return c_cbFieldTwo
					Case 2
						Return c_cbFieldThree
				End Select
				Return Nothing
			End Get
		End Property
        ''' <summary>
        ''' Set while the code itself changes combo text, so that the SelectedValueChanged handlers
        ''' skip ReviewLevelEnabling.
        ''' </summary>
        Private m_bTextBeingChangedByApp As Boolean = False

#End Region '"enable levels"

#Region "Enable levels"
		''' <summary>
		''' Puts a level in its "no field yet" state. The text is cleared under the guard flag, and
		''' the direction buttons are disabled because there is nothing to sort. Only the combo
		''' follows bEnable.
		''' </summary>
		Private Sub EnableLevelEmpty(ByVal iLevel As Integer, ByVal bEnable As Boolean)
			m_bTextBeingChangedByApp = True
			p_cbField(iLevel).Text = ""
			m_bTextBeingChangedByApp = False
			p_rbAsc(iLevel).Enabled = False
			p_rbDesc(iLevel).Enabled = False
			p_cbField(iLevel).Enabled = bEnable
		End Sub

		Private Sub EnableLevel(ByVal iLevel As Integer, ByVal bEnable As Boolean)
			p_rbAsc(iLevel).Enabled = bEnable
			p_rbDesc(iLevel).Enabled = bEnable
			p_cbField(iLevel).Enabled = bEnable
		End Sub

#End Region

#Region "Clear levels"
		''' <summary>
		''' Fully resets a level to disabled, blank and ascending.
		''' </summary>
		Private Sub ClearLevel(ByVal iLevel As Integer)
			' Disable control.
			EnableLevel(iLevel, False)
			' Clear text.
			m_bTextBeingChangedByApp = True
			p_cbField(iLevel).Text = ""
			m_bTextBeingChangedByApp = False
			' Select ascending as default.
            p_rbAsc(iLevel).p_Checked = True
		End Sub

        ''' <summary>
        ''' Clears all three levels, then reopens level 0 so the user can start again.
        ''' </summary>
        Friend Sub ClearAll()
            ClearLevel(0)
            ClearLevel(1)
            ClearLevel(2)
            ReviewLevelEnabling()
        End Sub

#End Region

#Region "Evaluate Properties"

#Region "p_SortDirection"
		''' <summary>
		''' Any state other than ascending being checked, including neither button checked, counts
		''' as Down.
		''' </summary>
		Private Function p_SortDirection(ByVal iLevel As Integer) As ESortDirection
			If p_rbAsc(iLevel).Checked Then
				Return ESortDirection.Up
			Else
				Return ESortDirection.Down
			End If
		End Function

#End Region '"p_SortDirection"

#Region "p_zSortLevels"
		''' <summary>
		''' Builds a new collection on each read, walking from level 2 down to 0 so that level 0
		''' ends up last. Blank levels and labels that match no column are skipped. Each entry is
		''' keyed by its column's permanent id, so Collection.Add raises an error if two levels name
		''' the same column.
		''' </summary>
		Public ReadOnly Property p_zSortLevels() As Collection
			Get
				Dim zSortLevels As New Collection
				Dim col As CColumn
				Dim i As Integer


				For i = 2 To 0 Step -1
					If Not (p_cbField(i).Text = "") Then
						'** Only add fields which have a label assigned
						col = m_datagrid.GetColFromLabel(p_cbField(i).Text)
						If col IsNot Nothing Then
                            zSortLevels.Add(New CSortLevel(col.p_idPermanent.ToString, p_SortDirection(i)), col.p_idPermanent.ToString)
						End If
					End If
				Next

				Return zSortLevels
			End Get
		End Property

#End Region '"p_zSortLevels"

#End Region

#Region "Review state"
		''' <summary>
		''' Works down from the top. A blank level 0 clears levels 1 and 2, and a filled level 0
		''' opens level 1, whose blank state in turn clears level 2. A level is therefore open only
		''' when every level above it has a field, and emptying a level discards the choices below
		''' it.
		''' </summary>
		Private Sub ReviewLevelEnabling()
			EnableLevel(0, True)
			If p_cbField(0).Text = "" Then
				EnableLevelEmpty(0, True)
				ClearLevel(1)
				ClearLevel(2)
			Else
				EnableLevel(0, True)
				EnableLevel(1, True)
				If p_cbField(1).Text = "" Then
					EnableLevelEmpty(1, True)
					ClearLevel(2)
				Else
					EnableLevel(1, True)
					If p_cbField(2).Text = "" Then
						EnableLevelEmpty(2, True)
					Else
						EnableLevel(2, True)
					End If
				End If
			End If
		End Sub

#End Region '"Review state" 

#Region "Manage combo dropdown"
		''' <summary>
		''' The list is rebuilt on each drop-down, so it reflects the current choices at the other
		''' levels.
		''' </summary>
		Private Sub c_cbFieldOne_DropDown(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_cbFieldOne.DropDown
			FillFieldList(0, m_datagrid.p_zColumns)
		End Sub

		Private Sub c_cbFieldTwo_DropDown(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_cbFieldTwo.DropDown
			FillFieldList(1, m_datagrid.p_zColumns)
		End Sub

		Private Sub c_cbFieldThree_DropDown(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_cbFieldThree.DropDown
			FillFieldList(2, m_datagrid.p_zColumns)
		End Sub
#End Region

		''' <summary>
		''' A user's choice of field re-evaluates which levels are open, while changes made by the
		''' code itself are ignored.
		''' </summary>
		Private Sub c_cbFieldOne_SelectedValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_cbFieldOne.SelectedValueChanged
			If Not m_bTextBeingChangedByApp Then
				ReviewLevelEnabling()
			End If
		End Sub
		Private Sub c_cbFieldTwo_SelectedValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_cbFieldTwo.SelectedValueChanged
			If Not m_bTextBeingChangedByApp Then
				ReviewLevelEnabling()
			End If
		End Sub
		Private Sub c_cbFieldThree_SelectedValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_cbFieldThree.SelectedValueChanged
			If Not m_bTextBeingChangedByApp Then
				ReviewLevelEnabling()
			End If
		End Sub

#End Region '"Access"

	End Class

	''' <summary>
	''' Hosts the sort panel in a fixed-size generic dialog with OK, Cancel and ClearAll buttons and
	''' exposes the chosen levels.
	''' </summary>
	Friend Class WGeneridDlg_EditSortOrder
		Inherits WGenericDlg

#Region "Windows Form Designer generated code"

		Friend c_EditSortOrder As WEditSortOrder

        Friend Overrides Sub SetWinName(ByVal sWinName As String)
            MyBase.SetWinName(sWinName)
            c_EditSortOrder.SetWinName(sWinName & ".Sort")
        End Sub

        Friend Overrides Sub ClearWinName()
            MyBase.ClearWinName()
            c_EditSortOrder.ClearWinName()
        End Sub

#End Region

#Region "Access"
		''' <summary>
		''' The panel is built from the grid before it is placed and named, because SetWinName
		''' reaches into its controls.
		''' </summary>
		Public Sub New(ByVal store As IXTETO.Store.CStore, ByVal datagrid As CDataGrid)
			MyBase.New(store, "Edit sort order.", "")

			c_EditSortOrder = New WEditSortOrder(datagrid)
			SetPanel(c_EditSortOrder, EAutoPosition.Centre)

			SetDlgSizeAndPosition(600, 270, _
				   ESizingPolicy.FixedSize, _
				   0, -1)

			SetButtons(IXTETO.UI_Page.EButtons.OK, IXTETO.UI_Page.EButtons.Cancel, IXTETO.UI_Page.EButtons.ClearAll)
			SetButtonEnableState(True, True, True, False)

			AddHelpLink(modElementGridHelp.k_linkdescElementGrid_Sorting)

			SetWinName("SortDlg")
		End Sub

        ''' <summary>
        ''' Names are released only after the base close handling has run.
        ''' </summary>
        Protected Overrides Sub OnClosed(ByVal e As System.EventArgs)
            MyBase.OnClosed(e)
            ClearWinName()
        End Sub

        ''' <summary>
        ''' Resets the panel to a single blank first level and returns Retry.
        ''' </summary>
        Protected Overrides Function Event_Other() As EEventBtnResult
            c_EditSortOrder.ClearAll()
            Return EEventBtnResult.Retry
        End Function

        ''' <summary>
        ''' Forwards the panel's collection, which is rebuilt from the controls on every read.
        ''' </summary>
        Public ReadOnly Property p_zSortLevels() As Collection
            Get
                Return c_EditSortOrder.p_zSortLevels
            End Get
        End Property
#End Region

	End Class

End Namespace
