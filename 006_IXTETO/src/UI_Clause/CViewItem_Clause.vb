' Defines view items that describe a clause on a page and turn themselves into paragraph objects.
' Each item is built either from an existing paragraph or from a BinaryReader, and is written back
' with WriteToBw. The base class writes its fields first and each subclass appends its own, so
' every reader constructor must consume the stream in exactly that order. MakeParagrph lets a
' subclass build the paragraph through DoMakeParagrph and then applies the shared layout settings
' to it. The list variants add a grid view bound to a field definition.
Imports System.IO
Imports IXTETO.Store
Imports IXTETO.Element
Imports IXTETO.general
Imports IXTETO.UI_General
Imports IXTETO.UI_Page
Imports IXTETO.UI_Table
Imports IXTETO.calc

Namespace UI_Clause
    Friend MustInherit Class CViewItem_Clause
        Inherits CViewItem
        Friend m_sHint As String = ""
        Friend m_sMarker As String = ""
        ''' <summary>
        ''' These defaults stay in place when the constructor gets no paragraph, or when the stream
        ''' uses the older layout: height 200, maximized, no auto-resize and creation stamp -1.
        ''' </summary>
        Private m_iResizableControlHeight As Int32 = 200
        Private m_MinimizedState As EMinimizedState = EMinimizedState.MAximized
        Private m_bAutoResize As Boolean = False
        ''' <summary>
        ''' Only the stream constructor sets this, so an item built from a paragraph keeps -1.
        ''' MakeParagrph copies it onto every paragraph it returns.
        ''' </summary>
        Friend m_iCreationStamp As Integer = -1


        ''' <summary>
        ''' Copies layout settings from an existing paragraph. With para Nothing the field defaults
        ''' stay, and subclasses may fill the marker and hint themselves.
        ''' </summary>
        Sub New(ByVal store As CStore, ByVal odContext As IObjDef, ByVal para As CPara_Clause, ByVal idPropDef As Int32)
            MyBase.New(store, odContext, idPropDef)
            If para IsNot Nothing Then
                Me.m_sMarker = para.p_sPropertyMarker
                Me.m_sHint = para.p_Hint
                Me.m_iResizableControlHeight = para.Height
                Me.m_MinimizedState = para.p_MinimizedState
                Me.m_bAutoResize = para.p_bAutoSize
            End If
        End Sub

        Sub New(ByVal store As CStore, ByVal envLoadContext As IEnv, ByVal etContext As CElementType, ByVal br As BinaryReader)
            MyBase.New(store, envLoadContext, etContext, br)
            Dim s2 As String = br.ReadString
            ' If the first string is the fixed marker, the current layout follows: a version
            ' number, then marker, hint, height, minimized state, creation stamp and auto-resize
            ' flag. Any other string is the marker itself in the older layout, which has no
            ' auto-resize flag, so m_bAutoResize stays False.
            If s2 = "@@@&*&&~||" Then
                Dim i As Integer = br.ReadInt32
                ' Only this one version is accepted. Any other value aborts the load with an
                ' IOException instead of misreading the rest of the stream.
                If i = 992828001 Then
                    Me.m_sMarker = br.ReadString
                    Me.m_sHint = br.ReadString
                    Me.m_iResizableControlHeight = br.ReadInt32
                    Me.m_MinimizedState = CType(br.ReadInt32, EMinimizedState)
                    Me.m_iCreationStamp = br.ReadInt32
                    Me.m_bAutoResize = br.ReadBoolean
                Else
                    gStop()
                    Throw (New IOException("Unrecognized view serialization version."))
                End If

            Else
                Me.m_sMarker = s2
                Me.m_sHint = br.ReadString
                Me.m_iResizableControlHeight = br.ReadInt32
                Me.m_MinimizedState = CType(br.ReadInt32, EMinimizedState)
                Me.m_iCreationStamp = br.ReadInt32
            End If
        End Sub

        ''' <summary>
        ''' Always writes the current marked layout, so an item loaded from the older layout is
        ''' upgraded on its next save. The field order must match the reader constructor exactly.
        ''' </summary>
        Friend Overrides Sub WriteToBw(ByVal bw As BinaryWriter)
            MyBase.WriteToBw(bw)
            bw.Write("@@@&*&&~||")
            bw.Write(992828001)

            bw.Write(Me.m_sMarker)
            bw.Write(Me.m_sHint)
            bw.Write(Me.m_iResizableControlHeight)
            bw.Write(CType(Me.m_MinimizedState, Integer))
            bw.Write(Me.m_iCreationStamp)
            bw.Write(Me.m_bAutoResize)
        End Sub

        ''' <summary>
        ''' The subclass builds the paragraph first. The settings held here then overwrite whatever
        ''' it set for height, marker, hint, minimized state and auto-size, and the creation stamp
        ''' is passed on. A Nothing result from DoMakeParagrph is returned as is.
        ''' </summary>
        Friend Function MakeParagrph(ByVal ppe As WPage_Paras_Element, ByVal Env As IEnv, ByVal objContext As IObj, ByVal DisplayStyle As UI_General.EDisplayStyle) As CPara_Clause
            Dim para As CPara_Clause
            para = DoMakeParagrph(ppe, Env, objContext, DisplayStyle)
            If Not para Is Nothing Then
                Me.SetParaSettings(para)
                para.m_iCreationStamp = Me.m_iCreationStamp
            End If
            Return para
        End Function

        Private Sub SetParaSettings(ByVal para As CPara_Clause)
            para.Height = Me.m_iResizableControlHeight
            para.p_sPropertyMarker = Me.m_sMarker
            para.p_sHint = Me.m_sHint
            para.p_MinimizedState = Me.m_MinimizedState
            para.p_bAutoSize = Me.m_bAutoResize
        End Sub

        ''' <summary>
        ''' May return Nothing when no paragraph can be produced; CViewItem_Clause_List_Hard does
        ''' this for a missing or invalid field definition.
        ''' </summary>
        Protected MustOverride Function DoMakeParagrph(ByVal ppe As WPage_Paras_Element, ByVal Env As IEnv, ByVal objContext As IObj, ByVal DisplayStyle As EDisplayStyle) As CPara_Clause
    End Class


    ''' <summary>
    ''' Adds no fields of its own, so its stream layout is identical to the base layout.
    ''' </summary>
    Friend MustInherit Class CViewItem_Clause_Simple
        Inherits CViewItem_Clause

        Friend Overrides Sub WriteToBw(ByVal bw As BinaryWriter)
            MyBase.WriteToBw(bw)
        End Sub

        Sub New(ByVal store As CStore, ByVal etContext As CElementType, ByVal para As CPara_Clause, ByVal idPropDef As Int32)
            MyBase.New(store, etContext, para, idPropDef)
        End Sub

        Sub New(ByVal store As CStore, ByVal envLoadContext As IEnv, ByVal etContext As CElementType, ByVal br As BinaryReader)
            MyBase.New(store, envLoadContext, etContext, br)
        End Sub

    End Class

    ''' <summary>
    ''' Holds the grid view shown for a list clause; AssureAbsoluteRefs forwards to the grid only
    ''' when one is present.
    ''' </summary>
    Friend MustInherit Class CViewItem_Clause_List
        Inherits CViewItem_Clause

        Friend m_viewlist As CView_Grid_Element

        Friend Overrides Sub AssureAbsoluteRefs(ByVal zCreatedImgs As Collections.ObjectModel.Collection(Of CCreatedImg))
            If Not Me.m_viewlist Is Nothing Then
                Me.m_viewlist.AssureAbsoluteRefs(zCreatedImgs)
            End If
        End Sub

        Sub New(ByVal store As CStore, ByVal etHost As CElementType, ByVal p As CPara_Clause, ByVal idPropDef As Int32)
            MyBase.New(store, etHost, p, idPropDef)
        End Sub


        Sub New(ByVal store As CStore, ByVal env As IEnv, ByVal etContext As CElementType, ByVal br As BinaryReader)
            MyBase.New(store, env, etContext, br)
        End Sub
    End Class

    Friend Class CViewItem_Clause_List_Hard
        Inherits CViewItem_Clause_List

        ''' <summary>
        ''' The field definition of the list being shown; p_pdBound also reports it as the bound
        ''' property definition.
        ''' </summary>
        Private m_fdList As CFieldDef

        Friend Overrides ReadOnly Property p_pdBound() As calc.IPropDef
            Get
                Return Me.m_fdList
            End Get
        End Property

        ''' <summary>
        ''' Valid only when the base check passes and a valid field definition is present. A stream
        ''' that names an unknown element type leaves m_fdList Nothing, so the item is invalid.
        ''' </summary>
        Friend Overrides Function p_bIsVallid() As Boolean
            Dim b As Boolean = MyBase.p_bIsVallid()
            If b Then
                If Not (Me.m_fdList Is Nothing) Then
                    b = Me.m_fdList.p_bIsVallid
                Else
                    b = False
                End If
            End If

            Return b
        End Function

        Public Overrides ReadOnly Property p_ViewItemType() As UI_General.EViewItemType
            Get
                Return EViewItemType.clause_List_Hard
            End Get
        End Property

        ''' <summary>
        ''' The host element type comes from the field definition's parent, so fdList must not be
        ''' Nothing. The grid view is asserted to be present.
        ''' </summary>
        Sub New(ByVal store As CStore, ByVal idPropDef As Int32, ByVal para As CPara_Clause, ByVal fdList As CFieldDef, ByVal viewList As CView_Grid_Element)
            MyBase.New(store, fdList.p_etParent, para, idPropDef)
            gAssert(Not (viewList Is Nothing))
            Me.m_fdList = fdList
            Me.m_viewlist = viewList
        End Sub

        ''' <summary>
        ''' Requires the field to be a reference collection. Marker and hint come from the field
        ''' definition, the hint from its Prop_Hint tag or empty. m_viewlist stays unset here;
        ''' InitializeViewListAsAsDefaultVoew fills it, and WriteToBw and DoMakeParagrph both use
        ''' it.
        ''' </summary>
        Public Sub New(ByVal store As CStore, ByVal etContext As CElementType, ByVal idPropDef As Int32, ByVal fid As Int32)
            MyBase.New(store, etContext, Nothing, idPropDef)
            Dim fd As CFieldDef
            fd = etContext.p_FieldDef(fid)
            gAssert(fd.m_edt = EDataType.CompRefCol)
            Dim bif As New Collection
            bif.Add(fd)

            Me.m_fdList = etContext.p_FieldDef(fid)
            Me.m_sMarker = fd.p_sMarker
            Me.m_sHint = fd.GetStringFromTagString("Prop_Hint", tags.CTagContainer.EIfNotag.ReturnEmpty)
        End Sub


        ''' <summary>
        ''' Builds a default grid over the element type that the list field refers to.
        ''' </summary>
        Friend Sub InitializeViewListAsAsDefaultVoew(ByVal ObjDefIdSupplier As GenericUI.IObjDefIdSupplier)
            Me.m_viewlist = New UI_Table.CView_Grid_Element(m_store, m_fdList.p_etRefType)
            Me.m_viewlist.InitializeAsDefault(ObjDefIdSupplier)
        End Sub

        ''' <summary>
        ''' Appends the parent element type uid and the field id so the reader can resolve the field
        ''' again. Then comes the grid, then a closing True that the reader reads and ignores.
        ''' </summary>
        Friend Overrides Sub WriteToBw(ByVal bw As BinaryWriter)
            MyBase.WriteToBw(bw)
            bw.Write(Me.m_fdList.p_etParent.m_uid)
            bw.Write(Me.m_fdList.p_id)
            Me.m_viewlist.WriteToBw(bw)

            bw.Write(True)
        End Sub

        Sub New(ByVal store As CStore, ByVal envLoadContext As IEnv, ByVal etContext As CElementType, ByVal br As BinaryReader)
            MyBase.New(store, envLoadContext, etContext, br)
            REM viewItem
            Dim uidPdBound As Int64 = br.ReadInt64

            Dim idPdBound As Int32 = br.ReadInt32

            Dim etHost As CElementType
            ' If the element type is no longer known, m_fdList stays Nothing and the grid is still
            ' read with a Nothing element type. This keeps the stream aligned for whatever
            ' follows.
            etHost = store.p_dd.GetElementType(uidPdBound)

            If Not (etHost Is Nothing) Then
                Me.m_fdList = etHost.p_FieldDef(idPdBound)
            End If

            Dim etListDisplay As CElementType
            etListDisplay = Nothing
            If Not (Me.m_fdList Is Nothing) Then
                etListDisplay = Me.m_fdList.p_etRefType()
            End If

            Me.m_viewlist = New CView_Grid_Element(store, envLoadContext, etListDisplay, br)
            br.ReadBoolean()
        End Sub

        Protected Overrides Function DoMakeParagrph(ByVal ppe As WPage_Paras_Element, ByVal env As IEnv, ByVal objContext As IObj, ByVal DisplayStyle As EDisplayStyle) As CPara_Clause
            ' Builds a bound-field list paragraph that shows the stored grid. A missing or invalid
            ' field returns Nothing, which MakeParagrph passes through unchanged.
            If Not (Me.m_fdList Is Nothing) AndAlso Me.m_fdList.p_bIsVallid Then
                Dim sName As String = Me.m_fdList.p_sName
                Dim sHint As String = Me.m_fdList.p_sHint
                Dim para As CPara_Clause_List = New CPara_Clause_List_BoundField(m_store, env, ppe.m_etContext, objContext, sName, sHint, Me.m_fdList, Nothing, DisplayStyle)
                para.SetView_try(Me.m_viewlist)
                Return para
            Else

                Return Nothing
            End If

        End Function
    End Class

End Namespace
