Imports IXTETO.Store
Imports IXTETO.Element
Imports IXTETO.calc
Imports System.IO
Imports IXTETO.UI_General
Imports IXTETO.UI_Page
Namespace UI_Clause
    ''' <summary>
    ''' Pivot-style table clause: column conditions, row conditions, a list term and a row header
    ''' width.
    ''' </summary>
    Friend Class CViewItem_Clause_SpinTable
        Inherits CViewItem_Clause
        ''' <summary>
        ''' Holds UI_Spin.CViewItem_Cond items in column order; WriteToBw and the reading
        ''' constructor keep that order, each item preceded by a True flag.
        ''' </summary>
        Friend m_zColConditions As Collection = New Collection
        Friend m_zRowConditions As Collection = New Collection
        ''' <summary>
        ''' Stays at 100 unless the copying constructor or a versioned stream sets it.
        ''' </summary>
        Friend m_iRowHeaderWidth As Int32 = 100
        ''' <summary>
        ''' May be Nothing, so every use checks it and the stream records its presence with a
        ''' Boolean.
        ''' </summary>
        Friend m_termList As CTerm
        ''' <summary>
        ''' Passes the same created-image collection to the list term (skipped when Nothing), then
        ''' to each column condition, then to each row condition.
        ''' </summary>
        Friend Overrides Sub AssureAbsoluteRefs(ByVal zCreatedImgs As Collections.ObjectModel.Collection(Of CCreatedImg))
            If Not Me.m_termList Is Nothing Then
                Me.m_termList.AssureAbsoluteRefs(zCreatedImgs)
            End If
            Dim ccForEach As UI_Spin.CViewItem_Cond
            For Each ccForEach In Me.m_zColConditions
                ccForEach.AssureAbsoluteRefs(zCreatedImgs)
            Next

            Dim rowcondForEach As UI_Spin.CViewItem_Cond
            For Each rowcondForEach In Me.m_zRowConditions
                rowcondForEach.AssureAbsoluteRefs(zCreatedImgs)
            Next
        End Sub

        Sub New(ByVal store As CStore, ByVal etContext As CElementType, ByVal para As CPara_Clause, ByVal idBasePropDef As Int32)
            MyBase.New(store, etContext, para, idBasePropDef)
        End Sub

        ''' <summary>
        ''' Copies the layout of a live spin table. Rows store no width, so every row condition gets
        ''' the Aparrant width type.
        ''' </summary>
        Sub New(ByVal store As CStore, ByVal para As CPara_Clause, ByVal st As UI_Spin.WSpinTable, ByVal idBasePropDef As Int32)
            ' The live table's host element type becomes the context element type for the base
            ' clause.
            MyBase.New(store, st.p_odHost, para, idBasePropDef)
            Dim cCo As UI_Spin.CColumn_Condition
            For Each cCo In st.p_zColumns
                Me.m_zColConditions.Add(New UI_Spin.CViewItem_Cond(cCo.m_sLabel, cCo.p_termCondition, cCo(Datagrid.CColumn.EWidthType.Aparrant)))
            Next
            ' Despite its name, this loop variable walks the table's rows.
            Dim columncondForx As UI_Spin.CRow_Condition
            For Each columncondForx In st.p_Rows
                Me.m_zRowConditions.Add(New UI_Spin.CViewItem_Cond(columncondForx.p_sName, columncondForx.p_termCondition, UI_Spin.CColumn_Condition.EWidthType.Aparrant))
            Next
            Me.m_iRowHeaderWidth = st.p_iRowHeaderWidth

            Me.m_termList = st.p_termList
        End Sub

        Friend Overrides Sub WriteToBw(ByVal bw As System.IO.BinaryWriter)
            MyBase.WriteToBw(bw)

            REM TAG ON
            bw.Write(False)

            ' The False written just before sends the reader into its versioned branch, where it
            ' compares this marker and reads nothing more if it does not match.
            bw.Write(99897001)
            ' Presence flag: True means a serialized term follows, False means the reader leaves
            ' the term as Nothing.
            If Not Me.m_termList Is Nothing Then
                bw.Write(True)
                Me.m_termList.WriteToBw(bw)
            Else
                bw.Write(False)
            End If

            REM view-Item
            For Each co As UI_Spin.CViewItem_Cond In Me.m_zColConditions
                ' Each condition is prefixed by True and the list is closed by the False after the
                ' loop, so the reader loops until it meets that False; an empty list writes only
                ' the closing False.
                bw.Write(True)
                co.WriteToBw(bw)
            Next
            bw.Write(False)


            REM view-Item   
            For Each co As UI_Spin.CViewItem_Cond In Me.m_zRowConditions
                bw.Write(True)
                co.WriteToBw(bw)
            Next
            bw.Write(False)
            ' Written last, after both closing flags; only the versioned branch of the reader
            ' reads it back.
            bw.Write(Me.m_iRowHeaderWidth)

        End Sub

        ''' <summary>
        ''' After the base clause fields, the first Boolean picks the layout: True for the older
        ''' layout, False for the versioned one that WriteToBw produces.
        ''' </summary>
        Sub New(ByVal store As CStore, ByVal env As IEnv, ByVal etHost As CElementType, ByVal br As BinaryReader)
            MyBase.New(store, env, etHost, br)
            ' Older layout: the row header width keeps its default of 100.
            If br.ReadBoolean Then
                ' In the older layout no presence flag precedes the term, so a term is always read
                ' here.
                Me.m_termList = gBrGetTerm(env, br)

                While (br.ReadBoolean = True)
                    Me.m_zColConditions.Add(New UI_Spin.CViewItem_Cond(env, br))
                End While

                While (br.ReadBoolean = True)
                    Me.m_zRowConditions.Add(New UI_Spin.CViewItem_Cond(env, br))
                End While
            Else
                ' Reads the marker that WriteToBw writes after its leading False.
                Dim i As Integer = br.ReadInt32
                ' Unknown version: nothing more is read, so the term is Nothing and both condition
                ' lists stay empty.
                If i = 99897001 Then
                    ' Same presence flag as WriteToBw; on False the term stays Nothing.
                    If br.ReadBoolean Then
                        Me.m_termList = gBrGetTerm(env, br)
                    Else
                    End If
                    REM view

                    While (br.ReadBoolean = True)
                        Me.m_zColConditions.Add(New UI_Spin.CViewItem_Cond(env, br))
                    End While

                    While (br.ReadBoolean = True)
                        Me.m_zRowConditions.Add(New UI_Spin.CViewItem_Cond(env, br))
                    End While


                    ' Read only after both condition lists have ended with their False flags.
                    Me.m_iRowHeaderWidth = br.ReadInt32
                End If

            End If
        End Sub

        Public Overrides ReadOnly Property p_ViewItemType() As UI_General.EViewItemType
            Get
                ' Reports this item as a table clause.
                Return EViewItemType.clause_table
            End Get
        End Property

        Protected Overrides Function DoMakeParagrph(ByVal ppe As WPage_Paras_Element, ByVal Env As IEnv, ByVal objContext As IObj, ByVal DisplayStyle As UI_General.EDisplayStyle) As CPara_Clause
            ' The paragraph gets the store, context, marker, hint, list term and base property id
            ' from this item, plus the requested display style.
            Dim para As New CPara_Clause_SpinTable(Me.m_store, Env, Me.m_odContext, Me.m_sMarker, Me.m_sHint, Me.m_termList, Me.m_idBasePropDef, DisplayStyle)
            ' The paragraph takes its conditions and row header width from this item through
            ' SetView.
            para.SetView(Me)
            Return para
        End Function
    End Class

End Namespace
