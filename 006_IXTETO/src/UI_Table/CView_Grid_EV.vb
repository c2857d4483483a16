' Loads, saves and builds default columns for a grid view of elements, and defines the abstract
' column item that such grids hold. CView_Grid_Element reads its settings after the base grid's
' data, choosing a layout by an Int32 marker from 1234 to 1238, and always writes the 1238 layout,
' so reads and writes must stay in step field by field. Sub-table views are nested grids read and
' written recursively within the same stream. Shared factories choose a bound column type from a
' property's flags and data type. CViewItem_Column appends width, permanent id and minimized state
' to the base item's serialized data and chooses a cell formatter by data type.
Option Strict On
Option Explicit On 

Namespace UI_Table
''' <summary>
''' A list-type grid view tied to an element type context; it can be built from a stream, from a
''' view carrier's byte buffer, or empty for a given row type.
''' </summary>
Friend Class CView_Grid_Element
	Inherits GenericUI.CView_Grid

	Friend m_bColumnFilters As Boolean = False
	Friend m_termFilterCond As calc.CTerm
	Friend m_zSortLevels As New Collection
	''' <summary>
	''' Bound pids are stored with each pid string as its own key, so each pid appears at most once.
	''' </summary>
	Friend m_zBoundPids As New Collection
	''' <summary>
	''' Nested grids, one per sub-table element type, serialized inside this view's stream.
	''' </summary>
	Friend m_zSubTableViews As New Collection
	Friend m_idObjDef_Summaries As Int64			'This object definition will nto exist if  m_ObjDef_ViewSpec is IObjDef_viewSpec_Simple or IObjDef_ViewSpec_QMark
	Friend m_idObjDef_RowContext As Int64			'This object definition will not exist if m_ObjDef_viewSpec IS ObjDef_ViewSpec_Simple
	Friend m_idObjDef_FilterContext As Int64
	Friend m_bFilterTermApplied As Boolean = False
	''' <summary>
	''' Stays -1 unless set by a load.
	''' </summary>
	Friend m_iNextPermanentColumnId As Integer = -1
	Friend m_iRowHeaderWidth As Integer = 80		'Defualt width of the row headers
	Friend m_bShowRowTexts As Boolean = False
	''' <summary>
	''' Remains Int32.MinValue unless the stream was written in the 1237 or 1238 layout.
	''' </summary>
	Friend m_idPermanentRightMostFrozenCol As Integer = Int32.MinValue
	Friend m_bBackAdder As Boolean = False

	Public Overrides ReadOnly Property p_ViewType() As Reports.EViewType
		Get
			Return Reports.EViewType.List
		End Get
	End Property
    ''' <summary>
    ''' Stable partition: maximized columns keep their relative order and are followed by the
    ''' minimized ones in theirs; for example A(min), B, C(min), D becomes B, D, A, C.
    ''' </summary>
    Public Sub MoveMinimizedColumnsToTheEnd()
        Dim zMaximized As New Collection
        Dim zMinimized As New Collection
        Dim i As CViewItem_Column_EV
        For Each i In p_zViewItems
            If i.m_MinimizedState = UI_Page.EMinimizedState.Minimized Then
                zMinimized.Add(i)
            Else
                zMaximized.Add(i)
            End If
        Next i
        p_zViewItems.Clear()
        For Each i In zMaximized
            p_zViewItems.Add(i)
        Next i
        For Each i In zMinimized
            p_zViewItems.Add(i)
        Next i
    End Sub
	''' <summary>
	''' Base data is read first, then a marker selects the layout; 1235 adds a row-text flag, 1236
	''' adds a bound-pid list, 1237 adds the frozen column id, and 1238 adds the back-adder flag.
	''' Fields absent from older layouts keep their current values.
	''' </summary>
	Public Overrides Sub ReadFromBr(ByVal envLoadContext As calc.IEnv, ByVal br As System.IO.BinaryReader)
		MyBase.ReadFromBr(envLoadContext, br)
		m_bShowRowTexts = False
		Select Case br.ReadInt32
			Case 1234

				Dim idObjDef_ElementContext As Int64 = br.ReadInt64
				' The context is resolved through the load environment, then cast to an element
				' type.
				m_etContext = CType(envLoadContext.GetObjDef(idObjDef_ElementContext, calc.EGhost.No), Element.CElementType)

				'Columns:-Context for formulas

				'We read an ElementType key, but, since the data dictionary may or
				'may not give us what we ask for, we need to look at the actual m_et
				'to get an ElementType value here
				m_idObjDef_FilterContext = br.ReadInt64
				m_idObjDef_RowContext = br.ReadInt64
				m_idObjDef_Summaries = br.ReadInt64

				m_bColumnFilters = br.ReadBoolean
				m_termFilterCond = calc.modCalc.gBrGetTerm(envLoadContext, br) 'm_bColumnFilters supercedes this.
				m_bFilterTermApplied = br.ReadBoolean
				' A count prefixes the sort levels; each CSortLevel reads its own bytes.
				Dim iCount As Integer = br.ReadInt32
				For i As Integer = 1 To iCount
					m_zSortLevels.Add(New Datagrid.CSortLevel(br))
				Next i

				'A bunch of bound pids
				MyBase.ReadViewItemsFromBr(envLoadContext, br)
				m_iRowHeaderWidth = br.ReadInt32
				m_iNextPermanentColumnId = br.ReadInt32
				Dim idElementType As Int64 = 0
				' Each sub-view record is True, an element type id, then the nested view's full
				' data; False ends the list. The nested view is built even when the type is
				' unknown so that its bytes are consumed and the stream stays aligned, but it is
				' kept only when the type resolves.
				While br.ReadBoolean
					idElementType = br.ReadInt64
					Dim et As Element.CElementType = m_store.p_dd.GetElementType(idElementType)
					Dim vSubView As New CView_Grid_Element(m_store, envLoadContext, et, br)

					If Not et Is Nothing Then
						m_zSubTableViews.Add(vSubView)
					End If
				End While

			Case 1235


				Dim idObjDef_ElementContext As Int64 = br.ReadInt64
				m_etContext = CType(envLoadContext.GetObjDef(idObjDef_ElementContext, calc.EGhost.No), Element.CElementType)

				'Columns:-Context for formulas
				'We read an ElementType key, but, since the data dictionary may or
				'may not give us what we ask for, we need to look at the actual m_et
				'to get an ElementType value here

				m_idObjDef_FilterContext = br.ReadInt64
				m_idObjDef_RowContext = br.ReadInt64
				m_idObjDef_Summaries = br.ReadInt64

				m_bColumnFilters = br.ReadBoolean
				m_termFilterCond = calc.modCalc.gBrGetTerm(envLoadContext, br) 'm_bColumnFilters supercedes this.
				m_bFilterTermApplied = br.ReadBoolean
				m_bShowRowTexts = br.ReadBoolean
				' The flag is read so that the following fields line up, then forced back to
				' False.
				m_bShowRowTexts = False
				Dim iCount As Integer = br.ReadInt32
				For i As Integer = 1 To iCount
					m_zSortLevels.Add(New Datagrid.CSortLevel(br))
				Next i

				'A bunch of bound pids
				MyBase.ReadViewItemsFromBr(envLoadContext, br)
				m_iRowHeaderWidth = br.ReadInt32
				m_iNextPermanentColumnId = br.ReadInt32
				Dim idElementType As Int64 = 0
				While br.ReadBoolean
					idElementType = br.ReadInt64
					Dim et As Element.CElementType = m_store.p_dd.GetElementType(idElementType)
					Dim vSubView As New CView_Grid_Element(m_store, envLoadContext, et, br)
					If Not et Is Nothing Then
						m_zSubTableViews.Add(vSubView)
					End If
				End While

			Case 1236
				'Views
                Dim idObjDef_ElementContext As Int64 = br.ReadInt64
                m_etContext = CType(envLoadContext.GetObjDef(idObjDef_ElementContext, calc.EGhost.No), Element.CElementType)

                'Columns:-Context for formulas
                'We read an ElementType key, but, since the data dictionary may or
                'may not give us what we ask for, we need to look at the actual m_et
                'to get an ElementType value here

                m_idObjDef_FilterContext = br.ReadInt64
				m_idObjDef_RowContext = br.ReadInt64
				m_idObjDef_Summaries = br.ReadInt64

				m_bColumnFilters = br.ReadBoolean
				m_termFilterCond = calc.modCalc.gBrGetTerm(envLoadContext, br) 'm_bColumnFilters supercedes this.
				m_bFilterTermApplied = br.ReadBoolean
				m_bShowRowTexts = br.ReadBoolean
				m_bShowRowTexts = False
				Dim iCount As Integer = br.ReadInt32
				For i As Integer = 1 To iCount
					m_zSortLevels.Add(New Datagrid.CSortLevel(br))
				Next i


				'A bunch of bound pids
				MyBase.ReadViewItemsFromBr(envLoadContext, br)
				m_iRowHeaderWidth = br.ReadInt32
				m_iNextPermanentColumnId = br.ReadInt32
				Dim idElementType As Int64 = 0
				While br.ReadBoolean
					idElementType = br.ReadInt64
					Dim et As Element.CElementType = m_store.p_dd.GetElementType(idElementType)
					Dim vSubView As New CView_Grid_Element(m_store, envLoadContext, et, br)

					If Not et Is Nothing Then
						m_zSubTableViews.Add(vSubView)
					End If
				End While

				'End Block for v_175
				While br.ReadBoolean
					Dim pidIter As String = br.ReadString
                    ' The pid is its own key, so a repeated pid in the stream throws when added.
                    m_zBoundPids.Add(pidIter, pidIter)
                End While

			Case 1237

                'Views
                Dim idObjDef_ElementContext As Int64 = br.ReadInt64
                m_etContext = CType(envLoadContext.GetObjDef(idObjDef_ElementContext, calc.EGhost.No), Element.CElementType)

                'Columns:-Context for formulas
                'We read an ElementType key, but, since the data dictionary may or
                'may not give us what we ask for, we need to look at the actual m_et
                'to get an ElementType value here

                m_idObjDef_FilterContext = br.ReadInt64
				m_idObjDef_RowContext = br.ReadInt64
				m_idObjDef_Summaries = br.ReadInt64

				m_bColumnFilters = br.ReadBoolean
				m_termFilterCond = calc.modCalc.gBrGetTerm(envLoadContext, br) 'm_bColumnFilters supercedes this.
				m_bFilterTermApplied = br.ReadBoolean
				m_bShowRowTexts = br.ReadBoolean
				m_bShowRowTexts = False
				Dim iCount As Integer = br.ReadInt32
				For i As Integer = 1 To iCount
					m_zSortLevels.Add(New Datagrid.CSortLevel(br))
				Next i

				'A bunch of bound pids
				MyBase.ReadViewItemsFromBr(envLoadContext, br)
				m_iRowHeaderWidth = br.ReadInt32
				m_iNextPermanentColumnId = br.ReadInt32
				Dim idElementType As Int64 = 0
				While br.ReadBoolean
					idElementType = br.ReadInt64
					Dim et As Element.CElementType = m_store.p_dd.GetElementType(idElementType)
					Dim vSubView As New CView_Grid_Element(m_store, envLoadContext, et, br)

					If Not et Is Nothing Then
						m_zSubTableViews.Add(vSubView)
					End If
				End While
				'End Block for v_175
				While br.ReadBoolean
					Dim pidIter As String = br.ReadString
					m_zBoundPids.Add(pidIter, pidIter)
                End While
				' Marker 1237 adds only this trailing field over the 1236 layout.
				m_idPermanentRightMostFrozenCol = br.ReadInt32
			Case 1238

                'Views
                Dim idObjDef_ElementContext As Int64 = br.ReadInt64
                m_etContext = CType(envLoadContext.GetObjDef(idObjDef_ElementContext, calc.EGhost.No), Element.CElementType)

                'Columns:-Context for formulas
                'We read an ElementType key, but, since the data dictionary may or
                'may not give us what we ask for, we need to look at the actual m_et
                'to get an ElementType value here
                m_idObjDef_FilterContext = br.ReadInt64
				m_idObjDef_RowContext = br.ReadInt64
				m_idObjDef_Summaries = br.ReadInt64

				m_bColumnFilters = br.ReadBoolean
				m_termFilterCond = calc.modCalc.gBrGetTerm(envLoadContext, br) 'm_bColumnFilters supercedes this.
				m_bFilterTermApplied = br.ReadBoolean
				m_bShowRowTexts = br.ReadBoolean
				m_bShowRowTexts = False
				Dim iCount As Integer = br.ReadInt32
				For i As Integer = 1 To iCount
					m_zSortLevels.Add(New Datagrid.CSortLevel(br))
				Next i

				'A bunch of bound pids
				MyBase.ReadViewItemsFromBr(envLoadContext, br)
				m_iRowHeaderWidth = br.ReadInt32
				m_iNextPermanentColumnId = br.ReadInt32
				Dim idElementType As Int64 = 0
				While br.ReadBoolean
					idElementType = br.ReadInt64
					Dim et As Element.CElementType = m_store.p_dd.GetElementType(idElementType)
					Dim vSubView As New CView_Grid_Element(m_store, envLoadContext, et, br)

					If Not et Is Nothing Then
						m_zSubTableViews.Add(vSubView)
					End If
				End While
				While br.ReadBoolean
					Dim pidIter As String = br.ReadString
					m_zBoundPids.Add(pidIter, pidIter)
                End While
				m_idPermanentRightMostFrozenCol = br.ReadInt32
				' Marker 1238 is the layout WriteToBw produces, with this flag last.
				m_bBackAdder = br.ReadBoolean

			Case Else
				' Any other marker stops the load rather than misreading the remaining bytes.
				Throw New System.IO.IOException("Failed corruption check whilst loading CView_ElementGrid")
		End Select
	End Sub

	''' <summary>
	''' Always writes the 1238 layout, so a view loaded from an older layout is upgraded on its next
	''' save. The write order must match the 1238 branch of ReadFromBr exactly.
	''' </summary>
	Public Overrides Sub WriteToBw(ByVal bw As System.IO.BinaryWriter)
		MyBase.WriteToBw(bw)
		bw.Write(1238)

		If Not m_etContext Is Nothing Then
			bw.Write(m_etContext.m_uid)
		Else
			' A missing context is written as id 0, which the reader passes to GetObjDef like any
			' other id.
			bw.Write(0L)
		End If

		'Columns:-Context for formulas
		bw.Write(m_idObjDef_FilterContext)
		bw.Write(m_idObjDef_RowContext)
		bw.Write(m_idObjDef_Summaries)

		bw.Write(m_bColumnFilters)
		If m_termFilterCond Is Nothing Then
			bw.Write(7)
		Else
			m_termFilterCond.WriteToBw(bw)
		End If
		bw.Write(m_bFilterTermApplied)
		' Written to keep the layout, although every load discards it.
		bw.Write(m_bShowRowTexts)
		Dim iCount As Integer = m_zSortLevels.Count
		bw.Write(iCount)
		For Each sl As Datagrid.CSortLevel In m_zSortLevels
			sl.WriteToBw(bw)
		Next sl
		MyBase.WriteViewItemsToBw(bw)
		bw.Write(CInt(m_iRowHeaderWidth))
		bw.Write(m_iNextPermanentColumnId)
		' Sub-views without a context are left out entirely; each one written gets the True marker
		' and type uid that the reader's loop expects before the nested data.
		For Each sgv As CView_Grid_Element In m_zSubTableViews
			If Not sgv.m_etContext Is Nothing Then
				bw.Write(True)
				bw.Write(sgv.m_etContext.m_uid)
				sgv.WriteToBw(bw)
			End If
		Next sgv
		bw.Write(False)
		'No Deprecated code goes here

		For Each pid As String In m_zBoundPids
			bw.Write(True)

			bw.Write(pid)
		Next pid
		bw.Write(False)
		bw.Write(m_idPermanentRightMostFrozenCol)
		bw.Write(m_bBackAdder)
	End Sub

	''' <summary>
	''' The base is built with no row type, and everything else, including the context, comes from
	''' the stream.
	''' </summary>
	Public Sub New(ByVal store As Store.CStore, ByVal envLoadContext As calc.IEnv, ByVal etHost As Element.CElementType, ByVal br As System.IO.BinaryReader)
		MyBase.New(store, Nothing)
		ReadFromBr(envLoadContext, br)
	End Sub

	''' <summary>
	''' Reads the view from the carrier's stored bytes, so each grid built from the same carrier
	''' gets its own objects rather than sharing them.
	''' </summary>
	Public Sub New(ByVal store As Store.CStore, ByVal envLoadContext As calc.IEnv, ByVal etHost As Element.CElementType, ByVal view As Reports.CViewCarrier)
		MyBase.New(store, Nothing)
		general.GAssert(view Is Nothing = False, "")
		If Not view Is Nothing Then
			'Problem:-
			'The views can be shared by multiple users, such as columns.
			'Furthermore, they are defined in the system and stored in the inserted  
			'files.  This solution the issue by sharing the data via a byte array only.
			'Therefore, read a byte array
			Dim bufferCopy As Byte() = view.m_buffer
			' The MemoryStream wraps the carrier's existing array without copying it.
			Dim ms As New IO.MemoryStream(view.m_buffer)
			Dim br As New IO.BinaryReader(ms)
			ReadFromBr(envLoadContext, br)
		End If
	End Sub

	Public Sub New(ByVal store As Store.CStore, ByVal etRowType As Element.CElementType)
		MyBase.New(store, etRowType)
	End Sub

	''' <summary>
	''' Returns a self-bound column only when the context exists, a bespoke type manager is
	''' registered for its uid, and it is not tagged tag_NotInColumn; otherwise Nothing.
	''' </summary>
	Shared Function GetDefaultEV_Bound_Self(ByVal store As Store.CStore, ByVal etContext As Element.CElementType, ByVal idObjDef As Int64, ByVal idPropertyDef As Int32) As CViewItem_Column_EV_Bound_Self
		'Make sure the element is bound to a bespoke type
		If Not etContext Is Nothing Then
			Dim bespokeType As Store.CBespokeTypeManager = store.GetRegisteredBespokeTypeManager(etContext.m_uid)
			If (Not bespokeType Is Nothing) And (etContext.IsTag("tag_NotInColumn") = False) Then
				Return New CViewItem_Column_EV_Bound_Self(store, idObjDef, etContext, idPropertyDef)
			End If
		End If
		Return Nothing
	End Function

    ''' <summary>
    ''' The supplier is set before any id is drawn. Then three consecutive object-definition ids go
    ''' to filter, row and summary contexts; a supplier whose next id is 10 gives 10, 11 and 12. The
    ''' self column, if any, is added ahead of the default items.
    ''' </summary>
    Public Sub InitializeAsDefault(ByVal ObjDefIdSupplier As GenericUI.IObjDefIdSupplier)
        general.GAssert(Not ObjDefIdSupplier Is Nothing, "")
        SetObjIdSupplier(ObjDefIdSupplier)
        m_idObjDef_FilterContext = ObjDefIdSupplier.GetNextObjDefId
        m_idObjDef_RowContext = ObjDefIdSupplier.GetNextObjDefId
        m_idObjDef_Summaries = ObjDefIdSupplier.GetNextObjDefId
        Dim vi As CViewItem_Column_EV_Bound_Self = CView_Grid_Element.GetDefaultEV_Bound_Self(m_store, m_etContext, GetNextObjDefId, GetNextPropertyDefId)
        If Not vi Is Nothing Then
            AddViewItem(vi)
        End If

        AddDefaultViewItems()

    End Sub

	''' <summary>
	''' Builds a child-bound column on the context's identity property path; idViewItem is not used.
	''' </summary>
	Friend Shared Function MakeDefaultIndexViewItem(ByVal store As Store.CStore, ByVal etContext As Element.CElementType, ByVal idViewItem As Integer, ByVal idObjDef As System.Int64) As CViewItem_Column_EV
		Dim pd As calc.IPropDef = etContext.p_propdefpath_Identity

		Return New CViewItem_Column_EV_Bound_Child(store, idObjDef, etContext, pd)
	End Function

	''' <summary>
	''' Properties flagged Inheriting or PseudoWrite get no column. Calculation property defs and
	''' the listed scalar types get a child-bound column. CompRefSolo needs a referenced definition
	''' with a registered bespoke manager and without NotBindableToGridColumn. CompRefCol with a
	''' referenced definition gets a sublist column. Anything else returns Nothing; for example a
	''' CompRefCol whose p_RefObjDef is Nothing gets no column.
	''' </summary>
	Friend Shared Function MakeDefaultViewItem(ByVal store As Store.CStore, ByVal etContext As Element.CElementType, ByVal pd As calc.IPropDef, ByVal idViewItem As Integer, ByVal idObjDef As System.Int64) As CViewItem_Column_EV
		If (pd.p_Flags And (calc.EPropDefFlags.Inheriting Or calc.EPropDefFlags.PseudoWrite)) = 0 Then
			' This is an exact type match, so subclasses of CCalculationPropertyDef go through the
			' data-type checks instead.
			If pd.GetType Is GetType(Element.CCalculationPropertyDef) Then
				Return New CViewItem_Column_EV_Bound_Child(store, idObjDef, etContext, pd)
			Else
				Dim dtFix As calc.EDataType = Element.AttemptFieldDefDataType(pd.p_dt)
				If dtFix = calc.EDataType.AggReference Or dtFix = calc.EDataType.Bool _
					Or dtFix = calc.EDataType.D8 Or dtFix = calc.EDataType.Enumeration _
					Or dtFix = calc.EDataType.Float Or dtFix = calc.EDataType.Int _
					Or dtFix = calc.EDataType.Str Or dtFix = calc.EDataType.Duration Then

					Return New CViewItem_Column_EV_Bound_Child(store, idObjDef, etContext, pd)
				Else
					If dtFix = calc.EDataType.CompRefSolo Then
						If Not (pd.p_RefObjDef Is Nothing) Then
							Dim reg As Store.CBespokeTypeManager = store.GetRegisteredBespokeTypeManager(pd.p_RefObjDef.p_id)
							If (Not reg Is Nothing) And (pd.p_RefObjDef.p_Flags And calc.EObjDefFlags.NotBindableToGridColumn) = 0 Then
								Return New CViewItem_Column_EV_Bound_Child(store, idObjDef, etContext, pd)
							End If
						End If
					Else
						If dtFix = calc.EDataType.CompRefCol Then
							If Not pd.p_RefObjDef Is Nothing Then
								Return New CViewItem_Column_EV_Bound_Child_Sublist(store, idObjDef, etContext, pd)
							End If
						End If
					End If
				End If
			End If
		End If

		Return Nothing

	End Function

	''' <summary>
	''' Forwards to the shared factory with this view's store and context, drawing a new
	''' object-definition id on each call.
	''' </summary>
	Protected Overrides Function MakeDefualtViewItem(ByVal fd As calc.IPropDef, ByVal idViewItem As Integer) As UI_General.CViewItem
		Return MakeDefaultViewItem(m_store, m_etContext, fd, idViewItem, Me.GetNextObjDefId)
	End Function


End Class
''' <summary>
''' Base for grid columns, adding width, a permanent id and a minimized state to the general view
''' item.
''' </summary>
Friend MustInherit Class CViewItem_Column
	Inherits UI_General.CViewItem

	Protected m_EPContainer As IXTETO.UI_Page.WGenericDlg_EPContainer

	''' <summary>
	''' New columns start 65 wide, with permanent id -1, maximized.
	''' </summary>
	Friend m_iWidth As Integer = 65
	Friend m_idPermanent As Integer = -1
	Friend m_MinimizedState As UI_Page.EMinimizedState = UI_Page.EMinimizedState.MAximized
    Friend MustOverride Function GetFormatter() As general.CFormatter

    Public MustOverride ReadOnly Property p_sName() As String


    Public MustOverride ReadOnly Property p_sHint() As String

    'Each viewitem has:-
    'A column description from the formatter and
    'A bespokeGui which hosts the cell.
    Friend MustOverride Function GetColDesc() As Datagrid.CColDesc


    ''' <summary>
    ''' Picks a formatter by the corrected data type and returns Nothing for any type not listed.
    ''' </summary>
    Friend Overridable Function GetFormatter(ByVal dt As calc.CDataType, ByVal env As calc.IEnv, ByVal sTypedFormat As String) As general.CFormatter
        Dim dtFix As calc.EDataType = Element.AttemptFieldDefDataType(dt.m_dt)
        If dtFix = calc.EDataType.Bool Then
            Return New general.CFormatter_IntBool(sTypedFormat)
        ElseIf dtFix = calc.EDataType.D8 Then
            Return New UI_Format.CFormatterDate(sTypedFormat)
        ElseIf dtFix = calc.EDataType.Enumeration Then
            ' Enumeration formatting asserts that the enum type uid resolves in the data
            ' dictionary.
            Dim en As Element.CEnumType = m_store.m_dbs.m_DataDictionary.p_EnumType(dt.p_uidEnum)
            general.GAssert(Not en Is Nothing)
            Return New Store.CFormatter_CEnum(en)
        ElseIf dtFix = calc.EDataType.Float Then
            Return New UI_Format.CFormatter_Float(sTypedFormat)
        ElseIf dtFix = calc.EDataType.Int Then
            Return New general.CFormatter_Int(sTypedFormat)
        ElseIf dtFix = calc.EDataType.Duration Then
            Return New UI_Format.CFormatter_Duration(sTypedFormat)
        ElseIf dtFix = calc.EDataType.Str Then
            Return New general.CFormatter_str(general.ETextControlSize.AsPerFormat, sTypedFormat, dt.p_StrLen)

        ElseIf dtFix = calc.EDataType.AggReference Or dtFix = calc.EDataType.Obj Then
            Return New IXTETO.UI_Ref.CFormatter_BoundAgrRef(Me.m_store, sTypedFormat)

        ElseIf dtFix = calc.EDataType.CompRefSolo Then
            ' CompRefSolo prefers the registered bespoke manager's formatter, falls back to the
            ' generic component formatter when the element type resolves, and returns Nothing if
            ' neither is available.
            Dim f As general.CFormatter = Nothing
            Dim et As Element.CElementType = m_store.m_dbs.GetElememtType(dt.p_uidElementType)
            Dim bgt As Store.CBespokeTypeManager = Nothing
            If et IsNot Nothing Then
                bgt = m_store.GetRegisteredBespokeTypeManager(et.m_uid)
            End If
            If bgt IsNot Nothing Then
                f = bgt.GetFormatter(Me.m_store)
            End If
            If f Is Nothing And (Not et Is Nothing) Then
                f = New IXTETO.UI_General.CFormatter_Ref_CompGeneric(Me.m_store, et)
            End If
            Return f
        ElseIf dtFix = calc.EDataType.CompRefCol Then
            ' And binds tighter than AndAlso, so both character tests run only on a non-empty
            ' format; "LT" or "L2T" give the implicit-link formatter, while "TL" or "" give the
            ' object list.
            If sTypedFormat.Length > 0 AndAlso sTypedFormat(0) = "L"c And sTypedFormat.Contains("T") Then
                Return New UI_Clause.CFormatter_ImplicitLink()
            Else
                Return New IXTETO.UI_General.CFormatter_ObjList(sTypedFormat)
            End If

        ElseIf dtFix = calc.EDataType.ValueCollection Then
            Return New IXTETO.UI_General.CFormatter_ValueCollection()
        ElseIf dtFix = calc.EDataType.Simple Then
            ' Simple types need an environment to build their read-only typed formatter.
            general.GAssert((Not env Is Nothing))
            Dim txd As New UI_General.CFormatter_ReadOnlyTyped(env)
            txd.SetTypedFormatString(sTypedFormat)
            Return txd
        End If
        Return Nothing
    End Function

    Friend Overrides Sub WriteToBw(ByVal bw As System.IO.BinaryWriter)
        MyBase.WriteToBw(bw)
        ' This marker precedes the column fields; the loader checks for it only when the base
        ' reports load version 23439001.
        bw.Write(CInt(32453400))
        bw.Write(CInt(m_iWidth))
        bw.Write(m_idPermanent)
        bw.Write(CInt(m_MinimizedState))
    End Sub
    Public Sub New(ByVal store As Store.CStore, ByVal envLoadContext As calc.IEnv, ByVal etContext As Element.CElementType, ByVal br As IO.BinaryReader)
        MyBase.New(store, envLoadContext, etContext, br)
        ' Version 0 reads the three fields without a marker; under 23439001, a missing marker
        ' calls GStop. Any other version leaves the defaults.
        Select Case m_iLoadVersion
            Case 0
                m_iWidth = br.ReadInt32
                m_idPermanent = CInt(br.ReadInt32)
                m_MinimizedState = CType(br.ReadInt32, UI_Page.EMinimizedState)
            Case 23439001
                Dim ver As Integer = br.ReadInt32
                If ver = 32453400 Then
                    m_iWidth = br.ReadInt32
                    m_idPermanent = CInt(br.ReadInt32)
                    m_MinimizedState = CType(br.ReadInt32, UI_Page.EMinimizedState)
                Else
                    general.GStop()
                End If
        End Select
    End Sub
    ''' <summary>
    ''' Builds a fresh column with default width, id and state.
    ''' </summary>
    Friend Sub New(ByVal store As Store.CStore, ByVal etContext As Element.CElementType, ByVal idPropDef As Int32)
        MyBase.New(store, etContext, idPropDef)
    End Sub

	Protected Function GetPropsFormat() As GenericUI.ViewManagement.WNamed_Props_Format
		' Looks up the "Format" paragraph; this needs m_EPContainer to be set, and CType throws if
		' the paragraph has another type.
		Return CType(m_EPContainer.GetPropertiesParagraph("Format"), GenericUI.ViewManagement.WNamed_Props_Format)
	End Function

	Protected Function GetPara_Prop_NameAndHint() As UI_Page.WProps_NameAndHint
		Return CType(m_EPContainer.GetPropertiesParagraph("NaH"), UI_Page.WProps_NameAndHint)
	End Function

	''' <summary>
	''' Copies the selected bound field's name, without adornments, into the name-and-hint
	''' paragraph, showing "Id" as "Record"; nothing happens if either control or the selection is
	''' missing.
	''' </summary>
	Protected Sub AutoSetParaName(ByVal fb As GenericUI.ViewManagement.WProps_BoundField, ByVal p As UI_Page.WProps_NameAndHint)
		If Not (fb Is Nothing) And Not (p Is Nothing) Then
			If Not (fb.m_bfrSelected Is Nothing) Then
                Dim sName As String = fb.m_bfrSelected(GenericUI.ViewManagement.CBoundFieldRep.EWithAdornemnts.No)
                If sName = "Id" Then
                    sName = "Record"
                End If
				p.p_sNameProperty = sName
			End If
		End If
	End Sub
	''' <summary>
	''' Columns have no format type unless a subclass overrides this.
	''' </summary>
	Public Overridable ReadOnly Property p_FormatType() As UI_Format.EFormatType
		Get
			Return UI_Format.EFormatType.None
		End Get
	End Property
End Class
End Namespace
