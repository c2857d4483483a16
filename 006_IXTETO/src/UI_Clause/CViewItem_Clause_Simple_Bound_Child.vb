' Describes a clause bound to one property definition of the context element type, with an
' optional grid view. The bound property is saved as its id, or -1 when absent, and is resolved
' again through etContext.p_Prop on load. A flag and the grid follow it. DoMakeParagrph picks the
' paragraph kind from the property: a calculation property shown as a table gets a list paragraph,
' any other calculation property a simple calculated one, and everything else a bound child
' paragraph that uses the edit control name.
Imports IXTETO.Store
Imports IXTETO.Element
Imports IXTETO.calc
Imports System.IO
Imports IXTETO.general
Imports IXTETO.UI_General
Imports IXTETO.UI_Page
Imports IXTETO.UI_Table
Namespace UI_Clause
    Friend Class CViewItem_Clause_Simple_Bound_Child
        Inherits CViewItem_Clause_Simple_B
        Protected m_pdBound As IPropDef

        Private m_viGrid As CView_Grid_Element = Nothing

        ''' <summary>
        ''' Does nothing, so neither the bound property nor the grid adds anything to zCreatedImgs.
        ''' </summary>
        Friend Overrides Sub AssureAbsoluteRefs(ByVal zCreatedImgs As Collections.ObjectModel.Collection(Of CCreatedImg))
        End Sub


        Friend Overrides ReadOnly Property p_pdBound() As calc.IPropDef
            Get
                Return Me.m_pdBound
            End Get
        End Property

        ''' <summary>
        ''' Valid only when the base check passes and the bound property exists and is itself valid.
        ''' </summary>
        Friend Overrides Function p_bIsVallid() As Boolean
            Dim b As Boolean = MyBase.p_bIsVallid()
            If b Then
                If Not (Me.m_pdBound Is Nothing) Then
                    b = Me.m_pdBound.p_bIsVallid
                Else
                    b = False
                End If
            End If

            Return b
        End Function


        Friend Overrides Sub WriteToBw(ByVal bw As System.IO.BinaryWriter)
            MyBase.WriteToBw(bw)
            REM view-Item
            If Me.m_pdBound Is Nothing Then
                bw.Write(-1)
            Else
                bw.Write(Me.m_pdBound.p_id)
            End If


            REM view-Item
            If Not (Me.m_viGrid Is Nothing) Then
                bw.Write(True)
                Me.m_viGrid.WriteToBw(bw)
            Else
                bw.Write(False)
            End If
        End Sub

        ''' <summary>
        ''' Looks up the host element's field by the bound property id; an unoccupied host gives
        ''' Nothing. m_pdBound must be set.
        ''' </summary>
        Friend Function GetBoundField(ByVal eiidHost As CEIID) As CField
            If eiidHost.p_bIsOccupied Then
                Return eiidHost.p_e.p_field(Me.m_pdBound.p_id)
            Else
                Return Nothing
            End If
        End Function

        Protected Overrides Function DoMakeParagrph(ByVal ppe As WPage_Paras_Element, ByVal env As IEnv, ByVal objContext As IObj, ByVal DisplayStyle As EDisplayStyle) As CPara_Clause
            Dim etContext As CElementType = ppe.m_etContext
            ' Compares the exact runtime type, so a class derived from CCalculationPropertyDef
            ' goes to the bound child branch.
            If Me.m_pdBound.GetType Is GetType(CCalculationPropertyDef) Then

                Dim pc As CCalculationPropertyDef
                pc = CType(Me.m_pdBound, CCalculationPropertyDef)

                If pc.p_bDisplayAsTable Then
                    Dim para As New CPara_Clause_List_BoundCalc(Me.m_store, env, etContext, objContext, pc.p_sName, pc.p_sHint, pc, Nothing, DisplayStyle)

                    ' Only this table branch applies the grid; the other two branches ignore
                    ' m_viGrid.
                    If Not (Me.m_viGrid Is Nothing) Then
                        para.SetView_try(Me.m_viGrid)
                    End If

                    Return para
                Else
                    Return New CPara_Clause_Simple_BoundCalc(Me.m_store, etContext, CType(pc, CCalculationPropertyDef), DisplayStyle)
                End If

            Else
                Dim para As New CPara_Clause_Simple_Bound_Child(Me.m_store, etContext, Me.m_idBasePropDef, Me.m_sMarker, Me.m_sHint, DisplayStyle)
                para.SetFieldDef(env, Me.m_pdBound, Me.m_sEditControlName)
                Return para
            End If

        End Function

        Public Overrides ReadOnly Property p_ViewItemType() As EViewItemType
            Get
                Return EViewItemType.clause_simple_bound
            End Get
        End Property

        Public Sub New(ByVal store As CStore, ByVal envLoadContext As IEnv, ByVal etContext As CElementType, ByVal br As BinaryReader)
            MyBase.New(store, envLoadContext, etContext, br)
            REM VIEW-Item
            Dim idBound As Int32 = br.ReadInt32
            ' WriteToBw writes -1 when there is no bound property.
            If idBound = -1 Then
                Me.m_pdBound = Nothing
            Else
                Me.m_pdBound = etContext.p_Prop(idBound)
            End If

            If br.ReadBoolean Then
                Me.m_viGrid = New CView_Grid_Element(store, envLoadContext, etContext, br)
            End If
        End Sub

        ''' <summary>
        ''' Marker and hint come from the property definition only when no paragraph is given;
        ''' otherwise the base constructor has already taken them from para.
        ''' </summary>
        Public Sub New(ByVal store As CStore, _
                       ByVal etContext As CElementType, _
                       ByVal para As CPara_Clause, _
                       ByVal pd As IPropDef, _
                       ByVal sControlType As String, _
                       ByVal idPropDef As Int32, _
                       Optional ByVal vGrid As CView_Grid_Element = Nothing)

            MyBase.New(store, etContext, para, pd, sControlType, idPropDef)
            gAssert(Not (pd Is Nothing))
            Me.m_pdBound = pd
            If (para Is Nothing) Then
                Me.m_sMarker = pd.p_sMarker
                Me.m_sHint = pd.p_sHint
            End If

            Me.m_viGrid = vGrid
        End Sub


    End Class
End Namespace
