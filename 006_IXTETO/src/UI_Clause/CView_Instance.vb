Namespace UI_Clause
''' <summary>
''' View that lays out one element type's fields. Saves split ratios, view items, a creation stamp
''' and the bound pids in one binary record.
''' </summary>
Friend Class CView_Instance
    Inherits IXTETO.GenericUI.CView

    Private m_dblSplitHintCol As Double = 0.7
    Private m_dblSplitNameCol As Double = 0.3
    Friend m_iNextCreationStamp As Int32 = 1
    Friend m_zBoundPids As New Collection
    'Sketch: the next ID to issue to an eiid view. This is persited in the view carrier, but constantly up dated, so that every view form becomes a morphing entity.
    'Potential issue: this view ID is not removed when views are removed. thus it is possible for the ID num to bloat. that won't matter if the number is only Int32
    Friend m_idUniqueEiidView As Int32 = 0


    Public Overrides ReadOnly Property p_ViewType() As IXTETO.Reports.EViewType
        Get
        Return IXTETO.Reports.EViewType.Instance

        End Get
    End Property

    Friend Property p_dblSplitHintCol() As Double
        Get
            Return Me.m_dblSplitHintCol
        End Get
        Set(ByVal Value As Double)
            Me.m_dblSplitHintCol = Value
        End Set
    End Property
    Friend Property p_dblSplitNameCol() As Double
        Get
            Return Me.m_dblSplitNameCol
        End Get
        Set(ByVal Value As Double)
            Me.m_dblSplitNameCol = Value
        End Set
    End Property


    ''' <summary>
    ''' Returns Nothing for types it does not support. A CompRefCol with no referenced object def
    ''' also ends up returning Nothing.
    ''' </summary>
    Protected Overrides Function MakeDefualtViewItem(ByVal fd As IXTETO.calc.IPropDef, ByVal idViewItem As Int32) As IXTETO.UI_General.CViewItem
        Select Case fd.p_dt
            Case IXTETO.calc.EDataType.Bool, _
                IXTETO.calc.EDataType.D8, _
                IXTETO.calc.EDataType.Enumeration, _
                IXTETO.calc.EDataType.Float, _
                IXTETO.calc.EDataType.Int, _
                IXTETO.calc.EDataType.Str, _
                IXTETO.calc.EDataType.Duration, _
                IXTETO.calc.EDataType.AggReference
                Return New CViewItem_Clause_Simple_Bound_Child(Me.m_store, Me.m_etContext, Nothing, fd, "", idViewItem, Nothing)

            Case IXTETO.calc.EDataType.CompRefCol
                If fd.p_RefObjDef Is Nothing = False Then
                    Dim clh As New CViewItem_Clause_List_Hard(Me.m_store, Me.m_etContext, idViewItem, fd.p_id)
                    clh.InitializeViewListAsAsDefaultVoew(Me)
                    Return clh
                End If
            ' A solo reference gets a view item only when the store has a bespoke type manager
            ' registered for its object def.
            Case IXTETO.calc.EDataType.CompRefSolo
                If Me.m_store.GetRegisteredBespokeTypeManager(fd.p_RefObjDef.p_id) Is Nothing = False Then
                    Return New CViewItem_Clause_Simple_Bound_Child(m_store, Me.m_etContext, Nothing, fd, "", idViewItem, Nothing)
                End If
            Case Else
                'default case, do nothing, not even a ViewItem for fd, as we do not support this field type
        End Select
        Return Nothing
    End Function
    ''' <summary>
    ''' Layout: base record, Double.MinValue marker, hint split, name split, view items, creation
    ''' stamp, then pid entries. ReadFromBr must read in exactly this order.
    ''' </summary>
    Public Overrides Sub WriteToBw(ByVal bw As System.IO.BinaryWriter)
        MyBase.WriteToBw(bw)
        ' The marker tells ReadFromBr that this is the current layout. A record without it starts
        ' straight with the hint split.
        bw.Write(Double.MinValue)
        bw.Write(Me.m_dblSplitHintCol)
        bw.Write(Me.m_dblSplitNameCol)

        Me.WriteViewItemsToBw(bw)
        bw.Write(Me.m_iNextCreationStamp)

        Dim sPid As String
        ' Each pid is preceded by True, and a final False ends the list. An empty collection
        ' writes only the False.
        For Each sPid In Me.m_zBoundPids
            bw.Write(True)
            bw.Write(sPid)
        Next
        bw.Write(False)
    End Sub
    Public Overrides Sub ReadFromBr(ByVal envLoadContext As IXTETO.calc.IEnv, ByVal br As System.IO.BinaryReader)
        MyBase.ReadFromBr(envLoadContext, br)
        Dim dbl1 As Double = br.ReadDouble

        Select Case dbl1
            Case Double.MinValue
                Me.m_dblSplitHintCol = br.ReadDouble
                Me.m_dblSplitNameCol = br.ReadDouble

                Me.ReadViewItemsFromBr(envLoadContext, br)
                Me.m_iNextCreationStamp = br.ReadInt32
                Dim sPid As String
                While br.ReadBoolean
                    sPid = br.ReadString
                    ' The pid is also the Collection key, so a duplicate pid throws
                    ' ArgumentException.
                    Me.m_zBoundPids.Add(sPid, sPid)
                End While

            ' Layout without the marker: the double just read is the hint split. No pid list
            ' follows, so m_zBoundPids stays empty.
            Case Else
                Me.m_dblSplitHintCol = dbl1
                Me.m_dblSplitNameCol = br.ReadDouble
                Me.ReadViewItemsFromBr(envLoadContext, br)
                Me.m_iNextCreationStamp = br.ReadInt32
        End Select

    End Sub

    Public Sub New(ByVal store As IXTETO.Store.CStore, ByVal etContext As IXTETO.Element.CElementType, ByVal zViewItem_Clauses As Collection, ByVal idPropDef_LowestUsed As Int32)
        MyBase.New(store, etContext)
        Me.SetViewItemList(zViewItem_Clauses)
        Me.p_idPropDef_LowestUsed = idPropDef_LowestUsed
    End Sub
    ''' <summary>
    ''' Loads the view from the carrier's buffer. Only eiid carriers also supply the unique view id.
    ''' For other carriers m_idUniqueEiidView stays 0.
    ''' </summary>
    Public Sub New(ByVal store As IXTETO.Store.CStore, ByVal envLoadConext As IXTETO.calc.IEnv, ByVal etContext As IXTETO.Element.CElementType, ByVal view As IXTETO.Reports.CViewCarrier)
        MyBase.New(store, etContext)
        Dim br As System.IO.BinaryReader
        Dim ms As New System.IO.MemoryStream(view.m_buffer)
        br = New System.IO.BinaryReader(ms)
        Me.ReadFromBr(envLoadConext, br)

        'Sketch: this obscure code loads in the the view id persited in the view form, so that is map be resued. this view needs to not only resue the view id, but also have its other qualities that make it the source of changes, not the annomin which are caused by the UI infastructure.
        If IXTETO.general.modGeneral.IsType(view, GetType(IXTETO.Reports.CViewCarrier_eiid)) = False Then Return
        Dim vcEiid As IXTETO.Reports.CViewCarrier_eiid = CType(view, IXTETO.Reports.CViewCarrier_eiid)
        Me.m_idUniqueEiidView = vcEiid.m_eiidView.p_iUniqueID
    End Sub

End Class
End Namespace
