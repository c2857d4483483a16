' Splits an element type's property definitions into a bound list and an unbound list, and lets
' the user move items between them. SetProps fills both lists: each candidate goes through SortPd,
' which checks the marker collection. The buttons and double-clicks then move items with
' Bind/BindOne and Unbind/UnBindOne. p_zBound reads back whatever the bound list holds at that
' moment. SetProps only appends items and never clears either list.
Imports IXTETO.Element

Namespace UI_IntegralDd
Partial Friend Class WBoundFieldManager
	Inherits IXTETO.UI_Page.CMargined

	''' <summary>
	''' Holds the element type passed to the most recent SetProps call.
	''' </summary>
	Friend m_etContext As IXTETO.Element.CElementType

	''' <summary>
	''' Gives each child the parent name plus a dotted suffix, so "Dlg" produces "Dlg.lbBound".
	''' ClearWinName below clears the same set of children.
	''' </summary>
	Public Overrides Sub SetWinName(ByVal sWinName As String)
		MyBase.SetWinName(sWinName)
		c_lbBound.SetWinName(sWinName & ".lbBound")
		c_btnUnBind.SetWinName(sWinName & ".btnUnBind")
		c_btnBind.SetWinName(sWinName & ".btnBind")
		c_btnSelectAll_bound.SetWinName(sWinName & ".btnSelectAll_bound")
		c_btnSelectAll.SetWinName(sWinName & ".btnSelectAll")
		Label1.SetWinName(sWinName & ".Label1")
		Label2.SetWinName(sWinName & ".Label2")
		Label3.SetWinName(sWinName & ".Label3")
		c_btnDeselectAll.SetWinName(sWinName & ".btnDeselectAll")
		c_btnDeselectAll_Bound.SetWinName(sWinName & ".btnDeselectAll_Bound")
		c_lbUnbound.SetWinName(sWinName & ".lbUnbound")
		c_lblBoundTo.SetWinName(sWinName & ".lblBoundTo")

	End Sub

	Public Overrides Sub ClearWinName()
		MyBase.ClearWinName()
		c_lbBound.ClearWinName()
		c_btnUnBind.ClearWinName()
		c_btnBind.ClearWinName()
		c_btnSelectAll_bound.ClearWinName()
		c_btnSelectAll.ClearWinName()
		Label1.ClearWinName()
		Label2.ClearWinName()
		Label3.ClearWinName()
		c_btnDeselectAll.ClearWinName()
		c_btnDeselectAll_Bound.ClearWinName()
		c_lbUnbound.ClearWinName()
		c_lblBoundTo.ClearWinName()

	End Sub

	Public Sub New()
		InitializeComponent()
	End Sub

	'=================================================================================================
	' This class represents the Bound Field Manager page of the Manage Columns dialog 
	'=================================================================================================
	Public ReadOnly Property p_zBound() As Collection
		Get
			' Builds a new Collection on each read, in the bound list's current order, so callers
			' can change it without affecting the list.
			Dim item As CBindable
			Dim result As New Collection
			For Each item In c_lbBound.items
				result.Add(item)
			Next
			Return result
		End Get
	End Property

	''' <summary>
	''' A Nothing marker collection is replaced by an empty one, which puts every candidate in the
	''' unbound list.
	''' </summary>
	Public Sub SetProps(ByVal etContext As IXTETO.Element.CElementType, ByVal zMarkers As Collection, ByVal Purpopse As EPurpopse)
		If zMarkers Is Nothing Then
			zMarkers = New Collection
		End If

		m_etContext = etContext
		Dim fd As CFieldDef
		For Each fd In etContext.p_zFieldDefs
			' The base exclusion mask is a fixed flag value. Column purpose adds
			' NotBindableToGridColumn to it.
			Dim lFlags As IXTETO.calc.EPropDefFlags = CType(1028, IXTETO.calc.EPropDefFlags)

			If Purpopse = EPurpopse.Colomn Then
				lFlags = lFlags Or IXTETO.calc.EPropDefFlags.NotBindableToGridColumn
			End If

			' A field definition is listed only if none of its p_Flags bits match the mask and its
			' Cache field flag is clear. Calculation property definitions and the index definition
			' skip this filter.
			If (fd.p_Flags And lFlags) = 0 And _
				   (fd.p_FieldDefFlags And IXTETO.Element.FFieldDefFlags.Cache) = 0 Then
				SortPd(fd, zMarkers)
			End If
		Next

		Dim cfd As Element.CCalculationPropertyDef
		For Each cfd In etContext.p_zCalcPropDefs
			SortPd(cfd, zMarkers)
		Next

		SortPd(etContext.p_pdIndex, zMarkers)

		c_lblBoundTo.Text = "For Row Type : " & etContext.p_sName

	End Sub

	''' <summary>
	''' Collection.Contains tests keys, so markers must be keyed by the id's string form: an id of
	''' 42 needs the key "42".
	''' </summary>
	Public Sub SortPd(ByVal pd As IXTETO.calc.IPropDef, ByVal zmarkers As Collection)
		If zmarkers.Contains(pd.p_id.ToString) Then
			c_lbBound.items.Add(New CBindable(pd))
		Else
			c_lbUnbound.items.Add(New CBindable(pd))
		End If
	End Sub
	Private Sub c_btnSelectAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_btnSelectAll.Click
		' Clears the selection first, so the loop leaves every unbound item selected.
		c_lbUnbound.ClearSelected()
		Dim item As Object
		For Each item In c_lbUnbound.items
			c_lbUnbound.AddMultiSelection(item)
		Next
	End Sub

	Private Sub c_btnDeselectAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_btnDeselectAll.Click
		c_lbUnbound.ClearSelected()
	End Sub
	''' <summary>
	''' Nothing is ignored, so a double-click with no last-clicked item changes nothing.
	''' </summary>
	Public Sub BindOne(ByVal item As Object)

		If Not item Is Nothing Then
			c_lbBound.items.Add(item)
			c_lbUnbound.items.Remove(item)

		End If
	End Sub


	Public Sub Bind()
		' The selection is copied first because BindOne removes items from the list whose
		' selection is being enumerated. Moving them during that enumeration would disturb it.
		Dim selectedItems As New Collection
		Dim item As CBindable
		For Each item In c_lbUnbound.p_zSelectedItems
			selectedItems.Add(item)
		Next

		For Each item In selectedItems
			BindOne(item)
		Next

	End Sub

	Private Sub c_btnBind_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_btnBind.Click
		Bind()
	End Sub

	Public Sub UnBindOne(ByVal item As Object)
		If Not item Is Nothing Then
			c_lbUnbound.items.Add(item)
			c_lbBound.items.Remove(item)
		End If
	End Sub
	Public Sub Unbind()
		' The selection is copied first for the same reason as in Bind, since UnBindOne removes
		' items from the bound list.
		Dim selectedItems As New Collection
		Dim item As CBindable
		For Each item In c_lbBound.p_zSelectedItems
			selectedItems.Add(item)
		Next

		For Each item In selectedItems
			UnBindOne(item)
		Next

	End Sub

	Private Sub c_btnUnBind_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_btnUnBind.Click
		Unbind()
	End Sub

	Private Sub c_btnSelectAll_bound_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_btnSelectAll_bound.Click
		c_lbBound.ClearSelected()
		Dim item As Object
		For Each item In c_lbBound.items
			c_lbBound.AddMultiSelection(item)
		Next
	End Sub

	Private Sub c_btnDeselectAll_Bound_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles c_btnDeselectAll_Bound.Click
		c_lbBound.ClearSelected()
	End Sub

	''' <summary>
	''' Double-clicking moves only the last-clicked item, whatever else is selected.
	''' </summary>
	Private Sub c_lbUnbound_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_lbUnbound.DoubleClick
		BindOne(c_lbUnbound.p_ItemLastClicked)
	End Sub

	Private Sub c_lbBound_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_lbBound.DoubleClick
		UnBindOne(c_lbBound.p_ItemLastClicked)
	End Sub

End Class

End Namespace
