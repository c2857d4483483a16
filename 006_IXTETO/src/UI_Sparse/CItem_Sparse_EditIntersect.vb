' Represents one intersection cell of an editable sparse grid, whose column and row each carry an
' element id; the cell's own element is found by looking up that pair in the parent grid. The
' cached m_eiid is filled lazily by EnsureHost and rechecked during rendering against the
' element's X and Y reference fields, so a cell rebound to another column or row drops its stale
' id. Rendering is redone only when the grid's update version differs from the one last seen.
' Editing goes through a bindable control tagged with the column and row ids rather than through
' the cached element.
Imports IXTETO.UI_Table
Imports IXTETO.calc
Imports ixteto.Element
Imports ixteto.Store
Imports System.Drawing
Imports IXTETO.General
Imports IXTETO.GenericUI
Imports IXTETO.UI_General
Imports IXTETO.Storage

Namespace UI_Sparse
  Friend Class CItem_Sparse_EditIntersect
    Inherits CItem_Sparse

    ''' <summary>
    ''' Cached id of the element at this intersection; Nothing until found, and reset when the cell
    ''' is no longer bound to it.
    ''' </summary>
    Protected m_eiid As CEIID
    ''' <summary>
    ''' Starting at -1 makes the first EnsureRenderValueUptoDate refresh, unless the grid also
    ''' reports -1.
    ''' </summary>
    Private m_iParentLocalUpdateVersion As Integer = -1

    ''' <summary>
    ''' Looks up the element only when none is cached and both axes have ids; returns whether the
    ''' cached id now names an occupied element, so a failed lookup gives False.
    ''' </summary>
    Public Function EnsureHost(ByVal sge As WSparseGrid_Edit, ByVal sc As CCol_Sparse_Eiid, ByVal sr As CRow_Sparse) As Boolean
      If m_eiid Is Nothing And sc.m_eiid IsNot Nothing And sr.m_eiid IsNot Nothing Then
        m_eiid = sge.GetEiidFromSparseList(sc.m_eiid, sr.m_eiid)
      End If
      Return IsEiidOccupied(m_eiid)
    End Function

    ''' <summary>Send out request to load all element data needed to call Update at this time.</summary>
    Public Overrides Function Update_try(ByVal ua As CUpdateArgs) As ETryOpenResult
      Dim toret As ETryOpenResult = ETryOpenResult.OK
      Dim sge As WSparseGrid_Edit = GetReferenceToParentSparseEditGrid()
      Dim sr As CRow_Sparse = p_seRow
      Dim sc As CCol_Sparse_Eiid = p_seCol_Eiid
      Call EnsureHost(sge, sc, sr)
      Dim field As CField = GetEditHost()
      ' Only reference fields of object calc type need their target loaded; every other case
      ' reports OK without sending a request.
      If field IsNot Nothing AndAlso (field.p_eiidRef IsNot Nothing And ToCalcType(field.p_FieldDef.p_dt) = ECalcDataType.Obj) Then
        toret = field.p_eiidRef.EnsureLoaded_try(ECacheOlderSiblngs.No, Nothing, Nothing)
      End If
      Return toret
    End Function

    ''' <summary>Returns the target field that brought into existence this Item.</summary>
    Public Overrides Function GetEditHost() As CField
      ' Does a fresh lookup on each call instead of using m_eiid, and returns the grid's cell
      ' field (p_fidCell) of the found element, or Nothing when a part is missing or the element
      ' is unoccupied.
      Dim sge As WSparseGrid_Edit = GetReferenceToParentSparseEditGrid()
      Dim sr As CRow_Sparse = p_seRow
      Dim sc As CCol_Sparse_Eiid = p_seCol_Eiid
      If sge IsNot Nothing And sr IsNot Nothing And sc IsNot Nothing Then
        If Not IsEiidEmptyOrNothing(sc.m_eiid) And Not IsEiidEmptyOrNothing(sr.m_eiid) Then
          Dim eiidCell As CEIID = sge.GetEiidFromSparseList(sc.m_eiid, sr.m_eiid)
          If IsEiidOccupied(eiidCell) Then Return eiidCell.p_e.p_field(sge.p_fidCell)
        End If
      End If
      Return Nothing
    End Function


    Friend Overrides Function GetEditControl_Val(ByVal store As CStore, ByVal env As IEnv) As IBindableEditControl
      Dim bIsLegal As Boolean = False
      Dim bec As IBindableEditControl = Nothing
      Dim sge As WSparseGrid_Edit = GetReferenceToParentSparseEditGrid()
      Dim sr As CRow_Sparse = p_seRow
      Dim sc As CCol_Sparse_Eiid = p_seCol_Eiid
      ' A control is made only when grid, row, column and cell field definition exist, both axis
      ' ids are non-empty and the cell field definition is valid; otherwise Nothing is returned.
      If sge IsNot Nothing And sr IsNot Nothing And sc IsNot Nothing AndAlso sge.p_fdCell IsNot Nothing Then
        If Not IsEiidEmptyOrNothing(sc.m_eiid) And Not IsEiidEmptyOrNothing(sr.m_eiid) Then
          If sge.p_fdCell.p_bIsVallid Then
            bec = MakeBindableEditControl(store, env, sge.p_fdCell, sge.p_fdCell.p_sTypedFormat, BorderStyle.None, EEditContext.Col, "")
            If bec IsNot Nothing Then
              bIsLegal = True
              ' The control is flagged not to commit on its own and carries the column and row ids
              ' in its edit context, so the edit can be matched to this intersection.
              bec.SetFlags(EMyControlFlags.DoNotCommit, True)
              bec.p_EditContext = New CSparceEditContext(sc.m_eiid, sr.m_eiid)
            End If
          End If
        End If
      End If
      If bIsLegal Then Return bec
      Return Nothing
    End Function

    ''' <summary>
    ''' Exposes the cached element id as the item's value; the setter only calls gStop.
    ''' </summary>
    Public Overrides Property m_value() As Object
      Get
        Return m_eiid
      End Get
      Set(ByVal Value As Object)
        gStop()
      End Set
    End Property

    Public Overrides Sub OnRendererCleared()
      MyBase.OnRendererCleared()
    End Sub

    Public Overrides Sub OnRendererReset()
      MyBase.OnRendererReset()
    End Sub

    ''' <summary>
    ''' Always False; this item decides on refresh itself in EnsureRenderValueUptoDate by comparing
    ''' update versions.
    ''' </summary>
    Public Overrides Function ShouldRenderableBeUpdated() As Boolean
      Return False
    End Function

    Public Overrides Sub OnRendererBroughtUptoDate()
      MyBase.OnRendererBroughtUptoDate()
    End Sub

    Public Overrides Sub OnRenderOutOfDate()
      MyBase.OnRenderOutOfDate()
    End Sub


    Public Function GetReferenceToParentSparseEditGrid() As WSparseGrid_Edit
      ' CType throws InvalidCastException if the column panel's parent is not a WSparseGrid_Edit.
      Return CType(m_colParent.m_pnl.p_parent, WSparseGrid_Edit)
    End Function

    Public Overrides Sub EnsureRenderValueUptoDate(ByVal g As Graphics, ByVal w As Integer)
      Dim sge As WSparseGrid_Edit = GetReferenceToParentSparseEditGrid()
      Dim sr As CRow_Sparse = p_seRow
      Dim sc As CCol_Sparse_Eiid = p_seCol_Eiid
      If sge IsNot Nothing And sr IsNot Nothing And sc IsNot Nothing Then
        ' All work is skipped when the grid's version matches the one recorded at the last render.
        If m_iParentLocalUpdateVersion <> sge.p_iParentLocalUpdateVersion Then

          Dim cellformatter As CFormatter = sge.p_CellFormatter

          If m_renderer Is Nothing Then m_renderer = cellformatter.GetRenderer

          Dim bIntersetCellIsBound As Boolean = False
          If m_eiid IsNot Nothing Then
            If m_eiid.p_bIsOccupied Then
              Dim e As CElement = m_eiid.p_e
              ' The cached element's X and Y references must still be the very same id objects as
              ' this column's and row's ids; otherwise the cache is dropped and looked up again
              ' below.
              Dim eiidxRef As CEIID = e.p_fval_AgrRef(sge.p_fidX)
              Dim eiidyRef As CEIID = e.p_fval_AgrRef(sge.p_fidY)
              If sc.m_eiid Is eiidxRef And sr.m_eiid Is eiidyRef Then
                bIntersetCellIsBound = True
              Else
                'it came bound differently this time.
                m_eiid = Nothing
              End If
            Else : m_eiid = Nothing
            End If
          End If
          ' Reached with no cache, or one just dropped; the cell is bound only if the fresh lookup
          ' finds an occupied element.
          If m_eiid Is Nothing And sc.m_eiid IsNot Nothing And sr.m_eiid IsNot Nothing Then bIntersetCellIsBound = EnsureHost(sge, sc, sr)


          ' Starts from the grid's default, so unbound cells and cells whose value cannot be
          ' formatted yet show the default.
          Dim o As Object = sge.p_DefaultRenderableData
          If bIntersetCellIsBound Then
            Dim e As CElement = m_eiid.p_e
            Dim oTarget As Object = e.p_value(sge.p_fidV)
            If cellformatter.GetRenderableData_try(oTarget, p_env, o) <> ETryOpenResult.OK Then
              o = sge.p_DefaultRenderableData
            End If
          End If

          ' Renderer data is replaced only when the value differs, and the width excludes the
          ' column margins; for example w=100 with left and right margins of 4 each renders into
          ' 92.
          If Not m_renderer.IsRenderableValueTheSame(o) Then
            'if it changed set it.
            Dim ri As CRenderInfo = m_colParent.p_RenderInfo
            ri.ClearFlags()
            m_renderer.SetData(o, g, w - (m_colParent.p_iCellLeftMargin + m_colParent.p_iCellRightMargin), ri)
          End If

          ' Recorded last, so a later call at the same grid version returns at once.
          m_iParentLocalUpdateVersion = sge.p_iParentLocalUpdateVersion
        End If
      End If
    End Sub

  End Class
End Namespace
