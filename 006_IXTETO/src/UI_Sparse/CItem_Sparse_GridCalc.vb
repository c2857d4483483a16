' A cell of a calculated sparse grid, whose value comes from resolving the grid's cell term
' against a context for its column and row. Update_try points the grid's shared
' CCalcGridContextObj at the column and row eiids and resolves p_termCell into m_result.
' EnsureRenderValueUptoDate later formats m_result with the grid's cell formatter and passes it to
' the renderer only when the renderable value has changed. Update_try must therefore run before
' rendering for a current value to show.
Option Explicit On 
Option Strict On

Namespace UI_Sparse
Friend Class CItem_Sparse_GridCalc
    Inherits CItem_Sparse

    ''' <summary>
    ''' Written by Update_try and by the m_value setter; Nothing when the column and row pair is not
    ''' occupied.
    ''' </summary>
    Friend m_result As Object


    Public Overrides Sub EnsureRenderValueUptoDate(ByVal g As System.Drawing.Graphics, ByVal w As Integer)
        Dim sgc As WSparseGrid_Calc
        Dim seRow As CRow_Sparse
        Dim eic As CCol_Sparse_Eiid
        '
        ' find the ui groupings we want to work with
        '
        sgc = GetReferenceToParentCalcGrid()
        seRow = p_seRow

        eic = p_seCol_Eiid

        If Not sgc Is Nothing And Not seRow Is Nothing And Not eic Is Nothing Then

            Dim fmt As general.CFormatter

            fmt = sgc.p_CellFormatter


            If Not fmt Is Nothing Then

                If m_renderer Is Nothing Then m_renderer = fmt.GetRenderer

                Dim value As Object = Nothing

                ' A formatting failure renders as Nothing instead of stopping the paint.
                If fmt.GetRenderableData_try(m_result, p_env, value) <> general.ETryOpenResult.OK Then
                    value = Nothing
                End If

                ' SetData is skipped when the renderer already holds the same value, so unchanged
                ' cells are not laid out again.
                If Not m_renderer.IsRenderableValueTheSame(value) Then

                    Dim ri As general.CRenderInfo

                    ri = m_colParent.p_RenderInfo
                    '
                    ' this clears the dirty flag ( different for edit normal )
                    '
                    ri.ClearFlags()
                    ' The width passed is the cell width less both column margins, e.g. 120 with
                    ' margins of 4 and 4 gives 112.
                    m_renderer.SetData(value, g, w - (m_colParent.p_iCellLeftMargin + m_colParent.p_iCellRightMargin), ri)

                End If

            End If
        End If
    End Sub


    ''' <summary>
    ''' CType throws if the panel's parent is not a calc grid.
    ''' </summary>
    Function GetReferenceToParentCalcGrid() As WSparseGrid_Calc
        Return CType(m_colParent.m_pnl.p_parent, WSparseGrid_Calc)
    End Function

    Public Overrides Function GetEditHost() As Element.CField
    End Function

    Public Overrides Property m_value() As Object
        Get
            Return m_result
        End Get
        Set(ByVal Value As Object)
            m_result = Value
        End Set
    End Property

    '
    '   changes m_result
    '
    Public Overrides Function Update_try(ByVal ua As calc.CUpdateArgs) As general.ETryOpenResult
        Dim tryres As general.ETryOpenResult
        Dim seRow As CRow_Sparse
        Dim eic As CCol_Sparse_Eiid
        Dim objCell As CCalcGridContextObj
        Dim sgc As WSparseGrid_Calc
        '
        ' find the ui groupings we want to work with
        '
        tryres = general.ETryOpenResult.OK
        '
        '   find the eiids that make the Context
        '
        sgc = GetReferenceToParentCalcGrid()
        seRow = p_seRow

        eic = p_seCol_Eiid
        ' The grid owns one context object for all its cells, so it must be repointed before each
        ' resolve.
        objCell = sgc.m_objCell
        '
        '   the context has to be a pair of valid eiids
        '
        If objCell.SetEiids(eic.m_eiid, seRow.m_eiid) Then
            ' The status returned here is what the row's update loop checks for Disconnected or
            ' NoReadableSession.
            tryres = sgc.p_termCell.Resolve_try(objCell, _
                                 New calc.CResAssist(objCell), _
                                 ua, _
                                 "", m_result)
        Else

            m_result = Nothing
        End If

        Return tryres

    End Function
End Class
End Namespace
