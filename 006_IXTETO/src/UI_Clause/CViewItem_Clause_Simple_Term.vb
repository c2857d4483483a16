' Describes a clause that shows a calculated term, either as a single formatted value or, when a
' grid view is stored, as a list whose rows come from the term. The stream holds an optional term,
' then a marker string with a version number, the typed format, the back-adder flag and an
' optional grid. DoMakeParagrph chooses the list or the simple calculated paragraph by whether a
' grid is present. AssureAbsoluteRefs passes through the term, the grid and the typed format.
Imports IXTETO.Store
Imports IXTETO.Element
Imports IXTETO.calc
Imports System.IO
Imports IXTETO.UI_General
Imports IXTETO.UI_Page

Namespace UI_Clause
    Friend Class CViewItem_Clause_Simple_Term
        Inherits CViewItem_Clause_Simple

        Private m_term As CTerm
        Private m_viewElementGrid As UI_Table.CView_Grid_Element
        Private m_bBackAdder As Boolean = False
        Protected m_sTypedFormat As String = ""

        ''' <summary>
        ''' The typed format string is replaced with the result of modFormat.AssureAbsoluteRefs; an
        ''' empty format is left as it is.
        ''' </summary>
        Friend Overrides Sub AssureAbsoluteRefs(ByVal zCreatedImgs As Collections.ObjectModel.Collection(Of CCreatedImg))
            If Not Me.m_term Is Nothing Then
                Me.m_term.AssureAbsoluteRefs(zCreatedImgs)
            End If

            If Not Me.m_viewElementGrid Is Nothing Then
                Me.m_viewElementGrid.AssureAbsoluteRefs(zCreatedImgs)
            End If

            If Me.m_sTypedFormat <> "" Then
                m_sTypedFormat = UI_Format.modFormat.AssureAbsoluteRefs(m_sTypedFormat, m_store, m_store, zCreatedImgs)
            End If
        End Sub

        Friend ReadOnly Property p_term() As CTerm
            Get
                Return Me.m_term
            End Get
        End Property

        Public Overrides ReadOnly Property p_ViewItemType() As UI_General.EViewItemType
            Get
                Return EViewItemType.clause_simple_term
            End Get
        End Property


        ''' <summary>
        ''' Always writes the marked layout; the reader's unmarked path exists only for reading
        ''' older streams.
        ''' </summary>
        Friend Overrides Sub WriteToBw(ByVal bw As BinaryWriter)
            MyBase.WriteToBw(bw)
            REM VIEW item
            If Not (Me.m_term Is Nothing) Then
                bw.Write(True)
                Me.m_term.WriteToBw(bw)
            Else
                bw.Write(False)
            End If

            REM VIEW item
            bw.Write("***")
            bw.Write(23858001)
            bw.Write(Me.m_sTypedFormat)
            bw.Write(Me.m_bBackAdder)
            If Not (Me.m_viewElementGrid Is Nothing) Then
                bw.Write(True)
                Me.m_viewElementGrid.WriteToBw(bw)
            Else
                bw.Write(False)
            End If
        End Sub


        Sub New(ByVal store As Store.CStore, ByVal envLoadContext As IEnv, ByVal etContext As CElementType, ByVal br As BinaryReader)
            MyBase.New(store, envLoadContext, etContext, br)
            REM VIEW-ITEM
            Dim b As Boolean = br.ReadBoolean
            If b Then
                Me.m_term = modCalc.gBrGetTerm(envLoadContext, br)
            Else
                Me.m_term = Nothing
            End If
            Dim s2 As String = br.ReadString()
            ' With the marker and a matching version, the format, back-adder flag and optional
            ' grid follow. With the marker and any other version nothing more is read, so the
            ' format stays empty, the flag stays False and there is no grid.
            If s2 = "***" Then
                Dim i As Integer = br.ReadInt32
                If i = 23858001 Then
                    Me.m_sTypedFormat = br.ReadString
                    Me.m_bBackAdder = br.ReadBoolean
                    If br.ReadBoolean Then
                        Me.m_viewElementGrid = New UI_Table.CView_Grid_Element(store, envLoadContext, etContext, br)
                    End If
                End If
            Else
                REM only really old version
                Me.m_sTypedFormat = s2

                ' This layout has no back-adder flag, so m_bBackAdder stays False; only the grid
                ' flag and the grid follow the format.
                If br.ReadBoolean Then
                    Me.m_viewElementGrid = New UI_Table.CView_Grid_Element(store, envLoadContext, etContext, br)
                End If
            End If
        End Sub

        Sub New(ByVal store As CStore, ByVal etContext As CElementType, ByVal para As CPara_Clause, ByVal term As CTerm, ByVal sTypedFormat As String, ByVal idPropDef As Int32, ByVal viewElementGrid As UI_Table.CView_Grid_Element, ByVal bBackAdder As Boolean)
            MyBase.New(store, etContext, para, idPropDef)
            Me.m_sTypedFormat = sTypedFormat
            Me.m_term = term
            Me.m_viewElementGrid = viewElementGrid
            Me.m_bBackAdder = bBackAdder
        End Sub

        ''' <summary>
        ''' The list branch uses the term and the back-adder flag but not the typed format. The
        ''' simple branch uses the term and the typed format and ignores the flag.
        ''' </summary>
        Protected Overrides Function DoMakeParagrph(ByVal ppe As WPage_Paras_Element, ByVal env As IEnv, ByVal objContext As IObj, ByVal DisplayStyle As EDisplayStyle) As CPara_Clause
            If Not (Me.m_viewElementGrid Is Nothing) Then
                Dim ld As New UI_Table.CListDef_Term(ppe, Me.m_term, Me.m_bBackAdder)
                Dim pc As New CPara_Clause_List_SoftCalc(Me.m_store, env, ppe, objContext, Me.m_sMarker, Me.m_sHint, Me.m_idBasePropDef, ld, Nothing, DisplayStyle)
                pc.SetView_try(Me.m_viewElementGrid)


                Return pc
            Else
                Dim p As New CPara_Clause_SoftCalc(Me.m_store, ppe, Me.m_sMarker, Me.m_sHint, Me.m_idBasePropDef, DisplayStyle, env, objContext)
                p.InitWithTermAndTypedFormat(Me.m_term, Me.m_sTypedFormat)

                Return p

            End If
        End Function

    End Class

End Namespace
