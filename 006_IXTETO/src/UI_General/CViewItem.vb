' Abstract base for view items. It holds the store, the context object definition and a base
' property-definition id. Subclasses give the item type and bound property definition.
' gBrGetViewItem reads a type tag and dispatches to the matching subclass's stream constructor,
' which calls this class's stream constructor to read the common header written by WriteToBw.
' Items whose context is missing or flagged invalid are dropped on load.
Namespace UI_General
Friend MustInherit Class CViewItem
    Friend m_store As IXTETO.Store.CStore
    Friend m_odContext As IXTETO.calc.IObjDef
    ''' <summary>
    ''' Stays -1 until set by a constructor.
    ''' </summary>
    Friend m_idBasePropDef As Int32 = -1

    'version system last used 3/6/06
    Friend m_iLoadVersion As Int32 = 0
    Public MustOverride ReadOnly Property p_ViewItemType() As EViewItemType
    Friend MustOverride Sub AssureAbsoluteRefs(ByVal zCreatedImgs As System.Collections.ObjectModel.Collection(Of IXTETO.Element.CCreatedImg))
    Friend Overridable ReadOnly Property p_pdBound() As IXTETO.calc.IPropDef
        Get
            Return Nothing
        End Get
    End Property
    Friend ReadOnly Property p_fdBound() As IXTETO.Element.CFieldDef
        Get
            ' The exact-type test means a subclass of CFieldDef is not returned here, and yields
            ' Nothing.
            If Me.p_pdBound Is Nothing = False AndAlso Me.p_pdBound.GetType Is GetType(IXTETO.Element.CFieldDef) Then Return CType(Me.p_pdBound, IXTETO.Element.CFieldDef)
            Return Nothing
        End Get
    End Property

    Friend Overridable Function p_bIsVallid() As Boolean
        Dim bRet As Boolean = False
        If Not Me.m_odContext Is Nothing Then
            ' Valid only when a context exists and its IsInvallid flag bit is clear.
            bRet = ((Me.m_odContext.p_Flags And IXTETO.calc.EObjDefFlags.IsInvallid) = 0)
        End If
        Return bRet
    End Function

    Friend Shared Function gBrGetViewItem(ByVal store As IXTETO.Store.CStore, ByVal envLoadContext As IXTETO.calc.IEnv, ByVal etContext As IXTETO.Element.CElementType, ByVal br As System.IO.BinaryReader) As CViewItem
        Dim viewItem As CViewItem = DoBrGetViewItem(store, envLoadContext, etContext, br)
        ' A dropped invalid item has already consumed its bytes, so the reader stays positioned at
        ' the next item.
        If Not viewItem Is Nothing AndAlso viewItem.p_bIsVallid Then Return viewItem
        Return Nothing
    End Function

    Friend Shared Function DoBrGetViewItem(ByVal store As IXTETO.Store.CStore, ByVal envLoadContext As IXTETO.calc.IEnv, ByVal etContext As IXTETO.Element.CElementType, ByVal br As System.IO.BinaryReader) As CViewItem
        ' The type tag is consumed here, so the subclass constructors start reading after it, at
        ' the header that WriteToBw writes after the type.
        Select Case CType(br.ReadInt32, EViewItemType)
            Case EViewItemType.clause_simple_Input
                Return New IXTETO.UI_Clause.CViewItem_Clause_Simple_Input(store, envLoadContext, etContext, br)
            Case EViewItemType.clause_List_Hard
                Return New IXTETO.UI_Clause.CViewItem_Clause_List_Hard(store, envLoadContext, etContext, br)
            Case EViewItemType.clause_simple_bound
                Return New IXTETO.UI_Clause.CViewItem_Clause_Simple_Bound_Child(store, envLoadContext, etContext, br)
            Case EViewItemType.clause_table
                Return New IXTETO.UI_Clause.CViewItem_Clause_SpinTable(store, envLoadContext, etContext, br)
            Case EViewItemType.clause_simple_term
                Return New IXTETO.UI_Clause.CViewItem_Clause_Simple_Term(store, envLoadContext, etContext, br)

            Case EViewItemType.ev_bound_child
                Return New IXTETO.UI_Table.CViewItem_Column_EV_Bound_Child(store, envLoadContext, etContext, br)
            Case EViewItemType.Table_SimpleCol
                Return New IXTETO.UI_Table.CViewItem_SimpleCol(store, envLoadContext, etContext, br)
            Case EViewItemType.ev_bound_child_sublist
                Return New IXTETO.UI_Table.CViewItem_Column_EV_Bound_Child_Sublist(store, envLoadContext, etContext, br)
            Case EViewItemType.ev_bound_child_calclist

            Case EViewItemType.ev_bound_self
                Return New IXTETO.UI_Table.CViewItem_Column_EV_Bound_Self(store, envLoadContext, etContext, br)
            Case EViewItemType.ev_calc
                Return New IXTETO.UI_Table.CViewItem_Column_EV_term(store, envLoadContext, etContext, br)
            Case EViewItemType.Table_Column
                Return New IXTETO.UI_Table.CViewItem_Column_CondX(store, envLoadContext, etContext, br)
            Case EViewItemType.Table_Row
                Return New IXTETO.UI_Table.CViewItem_CondY(store, envLoadContext, etContext, br)
            Case EViewItemType.clause_sparse_Edit
                Return New IXTETO.UI_Sparse.CViewItem_Clause_Sparse_Edit(store, envLoadContext, etContext, br)
            Case EViewItemType.clause_sparse_Calc
                Return New IXTETO.UI_Sparse.CViewItem_Clause_Sparse_Calc(store, envLoadContext, etContext, br)
            Case Else
                IXTETO.general.gStop()
        End Select
        ' Unrecognised tags also end here with Nothing.
        Return Nothing
    End Function


    Friend Overridable Sub WriteToBw(ByVal bw As System.IO.BinaryWriter)
        bw.Write(CInt(Me.p_ViewItemType))
        ' Int32.MinValue marks the newer header, so the loader knows a version number follows
        ' before the id.
        bw.Write(Int32.MinValue)
        bw.Write(23439001)
        bw.Write(Me.m_idBasePropDef)
    End Sub
    ''' <summary>
    ''' Newer form: [MinValue][23439001][id], giving version 23439001 and that id. Older form: a
    ''' bare [id], for example 42, giving id 42 with version 0.
    ''' </summary>
    Public Sub New(ByVal store As IXTETO.Store.CStore, ByVal envLoadContext As IXTETO.calc.IEnv, ByVal etContext As IXTETO.Element.CElementType, ByVal br As System.IO.BinaryReader)
        ' The element type is passed in as the context object definition, with a base id of 0 that
        ' is overwritten below.
        Me.New(store, etContext, 0)
        Me.m_idBasePropDef = br.ReadInt32
        If Me.m_idBasePropDef = Int32.MinValue Then
            Me.m_iLoadVersion = br.ReadInt32
            Me.m_idBasePropDef = br.ReadInt32
        End If
    End Sub
    Public Sub New(ByVal store As IXTETO.Store.CStore, ByVal odContext As IXTETO.calc.IObjDef, ByVal idBasePropDef As Int32)
        MyBase.New()
        Me.m_store = store
        Me.m_odContext = odContext
        Me.m_idBasePropDef = idBasePropDef
    End Sub

End Class
End Namespace
