Option Explicit On
Option Strict On

Imports IXTETO.calc
Imports IXTETO.general
Imports IXTETO.UI_Table

Namespace UI_Sparse
''' <summary>
''' Cell showing a bound field of the row's element. The column supplies the field id and the row
''' supplies the element.
''' </summary>
Friend Class CItem_Sparse_EditBound
	Inherits CItem_Sparse

	''' <summary>
	''' Returns Nothing unless the grid, row and column are all found and the row eiid is occupied.
	''' </summary>
	Public Overrides Function GetEditHost() As Element.CField
		Dim seRow As CRow_Sparse
		Dim seCol As CCol_Sparse_Bound
		Dim gt As WSparseGrid
		'
		' find the ui groupings we want to work with
		'
		gt = GetReferenceToParentSparseEditGrid()
		seRow = p_seRow
		seCol = p_seCol_Bound

		If Not gt Is Nothing And Not seRow Is Nothing And Not seCol Is Nothing Then
			If Not (Element.IsEiidEmptyOrNothing(seRow.m_eiid)) Then
				Dim eiid As Element.CEIID = seRow.m_eiid

				If Element.IsEiidOccupied(eiid) Then
					Return eiid.p_e.p_field(seCol.m_pdBound.p_id)
				End If
			End If
		End If
	End Function

    ''' <summary>
    ''' Returns an edit control only when the column has a bound def, the row has an eiid, and the
    ''' def lacks OnlyRead; otherwise it returns Nothing. AndAlso means the flags are read only
    ''' after the earlier tests pass.
    ''' </summary>
    Friend Overrides Function GetEditControl_Val(ByVal store As IXTETO.Store.CStore, ByVal env As calc.IEnv) As UI_General.IBindableEditControl
        Dim s As Boolean = False
        Dim b, bRes As UI_General.IBindableEditControl
        Dim seRow As CRow_Sparse
        Dim seCol As CCol_Sparse_Bound
        Dim gt As WSparseGrid
        '
        ' find the ui groupings we want to work with
        '
        gt = GetReferenceToParentSparseEditGrid()
        seRow = p_seRow
        seCol = p_seCol_Bound

        If Not gt Is Nothing And Not seRow Is Nothing And Not seCol Is Nothing Then

            If Not seCol.m_pdBound Is Nothing And (Not (Element.IsEiidEmptyOrNothing(seRow.m_eiid))) AndAlso ((seCol.m_pdBound.p_Flags And calc.EPropDefFlags.OnlyRead) = 0) Then
                s = True
                b = GenericUI.modGenericUI.MakeBindableEditControl(store, env, seCol.m_pdBound, seCol.m_pdBound.p_sTypedFormat, BorderStyle.None, GenericUI.EEditContext.Col, "")
            End If
        End If
        If s Then bRes = b
        Return bRes
    End Function

	'
	'   changes the value of items value (m_cv, Render Values, and DisplayValue)
	'
    Public Overrides Function Update_try(ByVal ua As calc.CUpdateArgs) As ETryOpenResult
        ' The fetched value is discarded and only the try result is passed on, since m_value reads
        ' the field afresh.
        Dim tryRes As ETryOpenResult = ETryOpenResult.OK
        '
        ' in the expectation that this is called only from CCell and this
        '
        tryRes = GetValue_try_ornot(ua, Nothing)

        Return tryRes

    End Function

    ''' <summary>
    ''' Returns OK and leaves value untouched when the row or column is missing or the row eiid is
    ''' not occupied.
    ''' </summary>
    Function GetValue_try_ornot(ByVal ua As calc.CUpdateArgs, ByRef value As Object) As ETryOpenResult
        Dim tryRes As ETryOpenResult = ETryOpenResult.OK
        Dim seRow As CRow_Sparse
        Dim seCol As CCol_Sparse_Bound
        '
        ' find the ui groupings we want to work with
        '
        seRow = p_seRow
        seCol = p_seCol_Bound

        If Not seRow Is Nothing And Not seCol Is Nothing AndAlso Element.IsEiidOccupied(seRow.m_eiid) Then
            tryRes = seRow.m_eiid.GetObjPropertyValue_try_ornot(seCol.p_fidBound, ua, value)
        End If

        Return tryRes

    End Function


    ''' <summary>
    ''' Each read fetches the field again with no update args, so the value is never cached in the
    ''' cell.
    ''' </summary>
    Public Overrides Property m_value() As Object
        Get
            ' ensure the value is the same, should be done automatically by property
            Dim v As Object = Nothing

            GetValue_try_ornot(Nothing, v)
            Return v
        End Get
        Set(ByVal Value As Object)
            '   Changing a CV is done via update Value only
            general.modGeneral.gStop()
        End Set
    End Property

	Public Overrides Sub OnRendererCleared()
		'
		' called when the Value passed to the renderer has become Illegal
		'
		MyBase.OnRendererCleared()
	End Sub

	Public Overrides Sub OnRendererReset()
		'
		' called when renderer has been reset because the Format spec for the cell was changed
		'
		MyBase.OnRendererReset()
	End Sub

	Public Overrides Function ShouldRenderableBeUpdated() As Boolean
		'
		' return true if the current renderer needs to have new data before it starts to render
		' false will mean the data is probabally up to date
		'
	End Function

	Public Overrides Sub OnRendererBroughtUptoDate()
		'
		' The row height May need to be updated
		'
		MyBase.OnRendererBroughtUptoDate()
	End Sub

	Public Overrides Sub OnRenderOutOfDate()
		MyBase.OnRenderOutOfDate()
	End Sub

	''' <summary>
	''' CType throws InvalidCastException if the panel parent is not a WSparseGrid.
	''' </summary>
	Public Function GetReferenceToParentSparseEditGrid() As WSparseGrid
		Return CType(m_colParent.m_pnl.p_parent, WSparseGrid)
	End Function

	Public ReadOnly Property p_seCol_Bound() As CCol_Sparse_Bound
		Get
			Return CType(m_colParent, CCol_Sparse_Bound)
		End Get
	End Property

    ''' <summary>
    ''' Same steps as the calculated cell, except the formatter comes from the column and the value
    ''' from m_value, which re-reads the field on every call.
    ''' </summary>
    Public Overrides Sub EnsureRenderValueUptoDate(ByVal g As System.Drawing.Graphics, ByVal w As Integer)
        Dim ip As WSparseGrid
        Dim sec As CCol_Sparse_Bound
        '
        ' find the ui groupings we want to work with
        '
        ip = GetReferenceToParentSparseEditGrid()
        sec = p_seCol_Bound
        If Not ip Is Nothing And Not sec Is Nothing Then

            Dim fmt As general.CFormatter

            fmt = sec.p_formatter

            If Not fmt Is Nothing Then

                If m_renderer Is Nothing Then m_renderer = fmt.GetRenderer

                Dim whv As Object = m_value
                Dim value As Object = Nothing

                If fmt.GetRenderableData_try(whv, p_env, value) <> general.ETryOpenResult.OK Then
                    value = Nothing
                End If

                ' The renderer is refreshed only on a change, with the width reduced by both cell
                ' margins.
                If Not m_renderer.IsRenderableValueTheSame(value) Then

                    Dim ri As general.CRenderInfo

                    ri = m_colParent.p_RenderInfo
                    '
                    ' this clears the dirty flag ( different for edit normal )
                    '
                    ri.ClearFlags()
                    m_renderer.SetData(value, g, w - (m_colParent.p_iCellLeftMargin + m_colParent.p_iCellRightMargin), ri)

                End If

            End If
        End If
    End Sub
End Class

End Namespace
