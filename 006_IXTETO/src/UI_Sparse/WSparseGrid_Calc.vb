' Sparse grid for calculated cells. It takes a calc sparse description holding the cell term, the
' X and Y lists and a typed format, and it uses a parameter page as both its object definition
' host and its object host. Setting the description clears the grid, adds a column-management
' button for view weight, and builds a cell context from the object types of the two lists. On
' recalc updates it rebuilds the cell formatter from the cell term's return type and, when the
' formatter changed, clears the renderers of element-bound cells before the base value update.
' Columns created with an element id context become calc eiid columns.
Option Strict On
Option Explicit On 
Imports IXTETO.calc
Imports IXTETO.Datagrid
Imports IXTETO.general
Imports IXTETO.Store
Imports IXTETO.UI_Clause
Imports IXTETO.UI_General
Imports IXTETO.Element

Namespace UI_Sparse
Partial Class WSparseGrid_Calc
    Inherits WSparseGrid
    Public Sub SetPageParent(ByVal pageParent As WPage_Paras_Element)
        ' Both p_odHost and p_objHost return this page.
        m_pageParent = pageParent
        EnsureListHosts()
    End Sub

    Public Overrides ReadOnly Property p_odHost() As IXTETO.calc.IObjDef
        Get
            Dim ret As calc.IObjDef = Me.m_pageParent
            Return ret
        End Get
    End Property
    Public Overrides ReadOnly Property p_objHost() As IXTETO.calc.IObj
        Get
            Dim ret As calc.IObj = Me.m_pageParent
            Return ret
        End Get
    End Property

    Public ReadOnly Property p_SparseDesc_Calc() As CSparseDesc_Calc
        Get
            Return m_SparseDesc_Calc
        End Get
    End Property
    Public Sub SetSparseDescCalc(ByVal sdc As CSparseDesc_Calc)
        ' Earlier state is cleared before the new description is stored and registered with the
        ' base.
        ClearForNewSd()
        m_SparseDesc_Calc = sdc
        SetSparseDesc(sdc)
        ' Add Columns
        If m_weight = EWeight.View Then
            AddColManagementButton(4, UI_General.modUI_General.g_colorGridViewButtons, Color.White)
        End If
        ' The cell context is rebuilt only when both lists are present. Otherwise the previous
        ' m_odCell and m_objCell are kept.
        If Not sdc.m_listX Is Nothing And Not sdc.m_listY Is Nothing Then
            m_odCell = New CCalcGridContextObjDef(m_store, m_env, sdc.m_listX.GetListObjTypeWithCheck(m_env), sdc.m_listY.GetListObjTypeWithCheck(m_env))
            m_objCell = New CCalcGridContextObj(m_odCell)
        End If
        p_sTypedFormat = sdc.m_sTypedFormat
    End Sub
    '  Returns the cell formatter
    Public Overrides ReadOnly Property p_CellFormatter() As general.CFormatter
        Get
            Return m_formatter
        End Get
    End Property
    '-----------------------------------------------------------------------------------------------
    ' Get the term that we are going to start each with
    Public ReadOnly Property p_termCell() As CTerm
        Get
            Return m_SparseDesc_Calc.m_termCell
        End Get
    End Property
    '=========================================================================================================
    ' Returns a sub class requested for the context - used by page management
    '   Should be overloadedd by subclassed columns
    '       and return a column management object
    Friend Overrides Function MakeNewColumn(ByVal skey As String, ByVal idPermanent As Int32, ByVal coldesc As CColDesc, ByVal context As Object) As CColumn
        ' A CEIID context yields a calc eiid column bound to that element. Any other context is
        ' left to the base class.
        If IsType(context, GetType(CEIID)) Then
            ' Overload the column iwth Eiid as a context
            Return New CCol_Sparse_Eiid_Calc(skey, coldesc, idPermanent, CType(context, CEIID))
        Else
            Return MyBase.MakeNewColumn(skey, idPermanent, coldesc, context)
        End If

    End Function
    ' The page object is used by calc sparse objects
    Public Overrides ReadOnly Property p_SparseDesc() As CSparseDesc
        Get
            Return Me.m_SparseDesc_Calc
        End Get
    End Property

    Sub New(ByVal SessionManager As IXTETO.general.ISessionManager, ByVal store As CStore, ByVal env As IXTETO.calc.IEnv, _
      ByVal sdc As CSparseDesc_Calc, _
      ByVal StandardCmdManagerDisplayPolicy As EStandardCmdManagerDisplayPolicy, _
      ByVal iNextPermanentColumnId As Int32, ByVal DisplayStyle As EDisplayStyle, _
      ByVal weight As EWeight)
        MyBase.new(SessionManager, store, env, StandardCmdManagerDisplayPolicy, DisplayStyle, weight)
        ' Extract the compiled cond/cell and the label
        SetSparseDescCalc(sdc)


    End Sub

    ' 1-18-06 This is used to tell the grid to update the m_label
    Public Overrides Function ShouldSparseColumnBeUpdated(ByVal ua As CUpdateArgs, ByVal ce As CCol_Sparse) As Boolean
        ' Labels are refreshed only on recalculation updates.
        Return ua.p_bRecalc()
    End Function

    '=====================================================================================================
    '   Calc grid can update the values whenever there is a calc update timestamp change
    Friend Overrides Function UpdateValues_try(ByVal ua As CUpdateArgs) As ETryOpenResult

        UpdateValues_try = ETryOpenResult.OK
        ' Without recalculation nothing changes and the result is OK. With recalculation, the base
        ' update decides the result.
        If ua.p_bRecalc() Then
            If Not m_SparseDesc_Calc Is Nothing Then
                Dim dtObj As New CDataType(EDataType.Obj, 120020006L)
                Dim sError As String = ""
                ' The cell term's return type is evaluated against an Obj data type, and sError
                ' receives any message. When no type comes back, the formatter is cleared without
                ' clearing any renderers.
                Dim dtFormatter As CDataType = m_SparseDesc_Calc.m_termCell.GetReturnType(dtObj, sError)
                If Not dtFormatter Is Nothing Then
                    Dim formatterNew As general.CFormatter = modFormatter.MakeFormatter(m_store, dtFormatter, m_SparseDesc_Calc.m_sTypedFormat)
                    If Not formatterNew Is Nothing Then
                        ' The formatter counts as different when none existed, when its class
                        ' differs, or when IsSameAs says so. A same-class formatter that IsSameAs
                        ' accepts keeps the existing renderers.
                        Dim bDifferent As Boolean = False
                        If Not m_formatter Is Nothing Then
                            If Not formatterNew.GetType is m_formatter.GetType then
                                ' If the types are different then they are diff
                                bDifferent = True
                            Else
                                bDifferent = Not formatterNew.IsSameAs(m_formatter)
                            End If
                        Else
                            bDifferent = True
                        End If
                        If bDifferent Then
                            m_formatter = formatterNew
                            Dim col As CCol_Sparse
                            ' Only element-bound columns are affected: their cell renderers are
                            ' cleared in every row, and the whole display is then invalidated so
                            ' those cells redraw with the new formatter.
                            For Each col In p_zColumns
                                If col.p_SparseType = ESparseType.Eiid Then
                                    Dim row As CRow_Sparse
                                    For Each row In p_zRows
                                        row(col.m_ind).ClearRenderer()
                                    Next row
                                End If
                            Next col
                            InvalidateWholeDisplay()
                        End If
                    End If
                Else
                    m_formatter = Nothing
                End If
            End If
            If UpdateValues_try = ETryOpenResult.OK Then
                UpdateValues_try = MyBase.UpdateValues_try(ua)
            End If
        End If

    End Function
End Class
End NameSpace
