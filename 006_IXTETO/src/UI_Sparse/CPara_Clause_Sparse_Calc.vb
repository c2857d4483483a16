' Concrete sparse paragraph whose grid is a WSparseGrid_Calc, built in the constructor from a
' CSparseDesc_Calc and installed through the base SetGrid. The descriptor can later be replaced
' from view item properties, but only when it differs from the current one. MakeViewItem captures
' the grid's view state into a CViewItem_Clause_Sparse_Calc, and SetView restores it. The page
' parent, typed format and one object definition are passed to or read from the grid.
Option Strict On
Option Explicit On 


Namespace UI_Sparse

    Friend Class CPara_Clause_Sparse_Calc
        Inherits CPara_Clause_Sparse

#Region "Construction Etc."

        Public Sub New(ByVal store As Store.CStore, ByVal env As calc.IEnv, ByVal sdc As CSparseDesc_Calc, ByVal sName As String, ByVal sHint As String, ByVal DisplayStyle As IXTETO.UI_General.EDisplayStyle)
            MyBase.New(store, env, sName, sHint, DisplayStyle)
            ' The grid shares the store's database, the store and the environment, and it is built
            ' with the given descriptor and display style.
            m_CalcGrid = New WSparseGrid_Calc(store.p_db, store, env, sdc, UI_General.EStandardCmdManagerDisplayPolicy.WhenActive, -1, DisplayStyle, UI_General.EWeight.View)
            ' Going through SetGrid wires the grid's events, layout, parent and control membership
            ' in the base class.
            Me.SetGrid(m_CalcGrid)
        End Sub 'New

#End Region 'Construction Etc.

#Region "Grid"

        ''' <summary>
        ''' The same grid that the base holds in c_main, kept here with its calc-specific type.
        ''' </summary>
        Private m_CalcGrid As WSparseGrid_Calc
        Public ReadOnly Property p_SparseDesc_calc() As CSparseDesc_Calc
            Get
                If (m_CalcGrid IsNot Nothing) Then
                    Return (m_CalcGrid.p_SparseDesc_Calc)
                Else
                    Return (Nothing)
                End If
            End Get
        End Property
        Public Sub SetView(ByVal v As CViewItem_Clause_Sparse_Calc)
            If (m_CalcGrid IsNot Nothing) Then
                ' Restoring a view needs both a grid and a grid view in the item; otherwise
                ' general.gStop is called.
                If (v.m_GridView IsNot Nothing) Then
                    m_CalcGrid.SetView(v.m_GridView)
                Else
                    general.gStop()
                End If
            Else
                general.gStop()
            End If
        End Sub 'SetView

#End Region 'Grid

#Region "View"

        Friend Overrides Function MakeViewItem() As UI_Clause.CViewItem_Clause
            Dim sdc As CSparseDesc_Calc = Me.m_CalcGrid.p_SparseDesc_Calc
            ' The view item records the store, the context cast to IObjDef, this paragraph and the
            ' grid's current descriptor.
            Dim vi As New CViewItem_Clause_Sparse_Calc(Me.m_store, CType(Me.p_etContexxt, calc.IObjDef), Me, sdc)
            ' The grid's own view element is stored so that SetView can later hand it back to the
            ' grid.
            vi.m_GridView = Me.m_CalcGrid.MakeViewElementGrid
            Return (vi)
        End Function 'MakeViewItem

#End Region 'View

#Region "Property helpers"

        Public Overrides Function UpdateProperties_val(ByVal vip As IXTETO.UI_IntegralDd.CViewItemProperties) As IXTETO.general.EOpenResult
            p_sPropertyMarker = vip.p_sMarker
            ' The marker and hint are copied even when no new descriptor is produced.
            Me.p_sHint = vip.p_sHint

            Dim sdcNewSparseDesc As CSparseDesc_Calc = vip.MakeCalcGridDesc
            ' With no new descriptor, the grid keeps its current one.
            If (sdcNewSparseDesc IsNot Nothing) Then
                Dim bChanged As Boolean
                Dim sdcCurrentSparseDesc As CSparseDesc_Calc
                sdcCurrentSparseDesc = Me.m_CalcGrid.p_SparseDesc_Calc
                bChanged = False
                If (sdcCurrentSparseDesc IsNot Nothing) Then
                    ' The grid is replaced only when IsSameAs says the descriptors differ, or when
                    ' the grid has none. An equal descriptor leaves the grid untouched.
                    bChanged = (Not sdcCurrentSparseDesc.IsSameAs(sdcNewSparseDesc))
                Else
                    bChanged = True
                End If
                If (bChanged) Then
                    Me.m_CalcGrid.SetSparseDescCalc(sdcNewSparseDesc)
                End If
            End If

            ' Always reports OK, whether or not the descriptor changed.
            Return (general.EOpenResult.OK)
        End Function 'UpdateProperties_val

#End Region 'Property helpers

        Friend Overrides Function DoSetHost_Try(ByVal ua As calc.CUpdateArgs, ByVal SetHostMode As IXTETO.GenericUI.ESetHostMode) As general.ETryOpenResult
            ' Host setting needs no work here and reports success.
            Dim tor As general.ETryOpenResult = general.ETryOpenResult.OK
            Return (tor)
        End Function 'DoSetHost_Try

        Friend Overrides Function GetObjDef(ByVal idObjDef As Int64) As calc.IObjDef
            ' That one id is answered with the grid's cell object definition; every other id goes
            ' to the base.
            If (idObjDef = 120020006L) Then
                Return (Me.m_CalcGrid.m_odCell)
            End If
            Return (MyBase.GetObjDef(idObjDef))
        End Function 'GetObjDef

        Public Overrides Function GetVip(ByVal env As calc.IEnv) As UI_IntegralDd.CViewItemProperties
            ' The marker list is taken from the page parent, so a page parent must be set before
            ' this is called.
            Return New UI_IntegralDd.CViewItemProperties_View(m_store, env, p_etContexxt, p_ppe_Parent, p_ppe_Parent.MakeListOfUsedMarkers(p_sPropertyMarker), p_sPropertyMarker, p_sHint, "", Me, Nothing, UI_IntegralDd.EVisibleAs.Paragraph, Me)
        End Function

        Public Overrides ReadOnly Property p_PropertyType() As UI_IntegralDd.EPropertyType
            Get
                Return (UI_IntegralDd.EPropertyType.CalcGrid)
            End Get
        End Property

        Friend Overrides ReadOnly Property p_ParaClauseType() As IXTETO.UI_Clause.EParaClause_Type
            Get
                Return (IXTETO.UI_Clause.EParaClause_Type.Sparse_Calc)
            End Get
        End Property

        Public Overrides ReadOnly Property p_sPropertyName() As String
            Get
                Return ("")
            End Get
        End Property

        Public Overrides Sub Event_PageParentSet()
            MyBase.Event_PageParentSet()
            ' After the base handles the new page parent, the grid receives the same parent.
            Me.m_CalcGrid.SetPageParent(Me.p_ppe_Parent)
        End Sub

        Public Overrides ReadOnly Property p_sTypedFormat() As String

            Get

                ' The typed format comes from the grid, or is Nothing when there is no grid.
                If (Me.m_CalcGrid IsNot Nothing) Then

                    Return (Me.m_CalcGrid.p_sTypedFormat)

                Else

                    Return (Nothing)

                End If

            End Get

        End Property

    End Class 'CPara_Clause_Sparse_Calc

End Namespace 'IXTETO.UI_Sparse
