' Defines the view layer over an element type: a read-only object definition that forwards
' property lookups to an element type, two object-definition id suppliers, the abstract CView with
' its grid subclass, and a summary-table definition. CView owns a collection of view items and
' hands out descending negative property-definition ids. It delegates object-definition ids to a
' supplier, which must be injected through SetObjIdSupplier before GetNextObjDefId is called.
' Persistence is split in two. WriteToBw/ReadFromBr handle the fixed header fields, and subclasses
' append theirs after the base. WriteViewItemsToBw/ReadViewItemsFromBr stream the item list with a
' marker before each item.
Option Strict Off
Option Explicit On
Imports IXTETO.calc
Imports System.IO
Imports IXTETO.general
Imports IXTETO.UI_General
Imports IXTETO.UI_Clause
Imports IXTETO.UI_Table
Imports IXTETO.Reports
Imports IXTETO.Store
Imports IXTETO.Element
Namespace GenericUI

    '============================================================================================================================================
    '============================================================================================================================================
    '============================================================================================================================================
    Friend Class CObjDef_ViewContext
        Implements IObjDef

        ''' <summary>
        ''' Element type to which both p_Prop overloads and p_zPropDefs delegate.
        ''' </summary>
        Private m_etContext As CElementType

        ''' <summary>
        ''' The definition serves as its own ghost.
        ''' </summary>
        Friend ReadOnly Property p_odGhost() As IObjDef Implements IObjDef.p_odGhost
            Get
                Return Me

            End Get

        End Property

        ''' <summary>
        ''' Always reports OnlyRead, so the context definition is read-only.
        ''' </summary>
        Friend ReadOnly Property p_Flags() As EObjDefFlags Implements IObjDef.p_Flags
            Get
                Return EObjDefFlags.OnlyRead
            End Get
        End Property

        ''' <summary>
        ''' Fixed negative id, the same for every instance.
        ''' </summary>
        Public ReadOnly Property p_id() As Long Implements IObjDef.p_id
            Get
                Return -2346345494850099L

            End Get

        End Property

        Public ReadOnly Property p_Prop(ByVal id As Integer) As IPropDef Implements IObjDef.p_Prop
            Get
                Dim pd As IPropDef

                ' Lookup by numeric id goes straight to the element type; a miss calls gStop, and
                ' if that returns, the getter falls through and yields Nothing.
                pd = m_etContext.p_Prop(id)
                If pd Is Nothing Then
                    gStop()
                Else
                    Return pd
                End If

            End Get

        End Property

        Public ReadOnly Property p_Prop(ByVal sName As String) As IPropDef Implements IObjDef.p_Prop
            Get
                Dim pd As IPropDef

                ' Same lookup keyed by name, with the same gStop handling on a miss.
                pd = m_etContext.p_Prop(sName)
                If pd Is Nothing Then
                    gStop()
                Else
                    Return pd
                End If

            End Get

        End Property

        Public ReadOnly Property p_sName() As String Implements IObjDef.p_sName
            Get
                Return "ViewContext"
            End Get
        End Property

        Public ReadOnly Property p_zPropDefs() As Collection Implements IObjDef.p_zPropDefs
            Get
                ' Asserts that the element type really has a property collection before handing it
                ' out.
                Dim zPropDefs As Collection = m_etContext.p_zPropDefs

                gAssert(zPropDefs Is Nothing = False, "")
                Return zPropDefs

            End Get
        End Property

        Public Sub New()


        End Sub

    End Class

    '============================================================================================================================================
    '============================================================================================================================================
    '============================================================================================================================================


    Friend Class CObjDefIdSupplier_Env
        Implements IObjDefIdSupplier

        ''' <summary>
        ''' Environment that allocates dynamic object-definition ids.
        ''' </summary>
        Private m_env As IEnv

        Public Function GetNextObjDefId() As Long Implements IObjDefIdSupplier.GetNextObjDefId
            ' Requests a group of one id from the environment and returns it directly, so each
            ' call takes exactly one id.
            Return m_env.GetNextFreeDinamicObjDefIdGroup(1)
        End Function

        Public Sub New(ByVal env As IEnv)
            m_env = env
        End Sub
    End Class


    '============================================================================================================================================
    '============================================================================================================================================
    '============================================================================================================================================


    Friend Class CObjDefIdSupplier
        Implements IObjDefIdSupplier

        ''' <summary>
        ''' Counter starts at -700 and only moves downward.
        ''' </summary>
        Private m_idObjDef_LowestUsed As Long = -700

        Public Function GetNextObjDefId() As Long Implements IObjDefIdSupplier.GetNextObjDefId
            ' Decrements before returning, so the first call yields -701 and the next -702; no id
            ' at or above -700 is ever returned.
            m_idObjDef_LowestUsed -= 1
            Return m_idObjDef_LowestUsed

        End Function

        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        'Data to be written to disk


        Friend ReadOnly Property p_idObjDef_LowestUsed() As Long
            Get
                ' Reports the most recently issued id, or -700 if none has been issued yet.
                Return m_idObjDef_LowestUsed
            End Get
        End Property

    End Class


    '============================================================================================================================================
    '============================================================================================================================================
    '============================================================================================================================================


    Friend MustInherit Class CView
        Implements IObjDefIdSupplier


        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        'Data that will be carried over to the live app

        'read only after initial creation
        Protected m_store As CStore
        ''' <summary>
        ''' Element type the view presents; EnsureMinimumViewItems and AddDefaultViewItems do
        ''' nothing when it is Nothing.
        ''' </summary>
        Protected m_etContext As CElementType
        ''' <summary>
        ''' List of CViewItem objects; AddViewItem and every path that goes through it skip Nothing,
        ''' so those paths never add an empty entry.
        ''' </summary>
        Private WithEvents m_zViewItems As New Collection


        ''' <summary>
        ''' Lowest object-definition id kept for persistence; GetNextObjDefId does not read it and
        ''' delegates to m_ObjDefIdSupplier instead.
        ''' </summary>
        Private m_idObjDef_LowestUsed As Long
        ''' <summary>
        ''' Lowest property-definition id issued or found on a view item; starting at -1 makes the
        ''' first generated id -2.
        ''' </summary>
        Private m_idPropDef_LowestUsed As Integer = -1
        ''' <summary>
        ''' Must be set through SetObjIdSupplier before GetNextObjDefId is used.
        ''' </summary>
        Private m_ObjDefIdSupplier As IObjDefIdSupplier


        ''' <summary>
        ''' Defaults to WithholdSlowElements; it is stored and exposed through p_SetHostMode but not
        ''' written by WriteToBw.
        ''' </summary>
        Private m_SetHostMode As ESetHostMode = ESetHostMode.WithholdSlowElements
        ''' <summary>
        ''' Persisted as the third header field in WriteToBw and restored by ReadFromBr.
        ''' </summary>
        Protected m_bAutoRecalculate As Boolean = True
        ''' <summary>
        ''' Each subclass reports its kind; MakeViewCarrier passes it to the carrier.
        ''' </summary>
        Public MustOverride ReadOnly Property p_ViewType() As EViewType


        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        'functions


        Protected MustOverride Function MakeDefualtViewItem(ByVal pd As IPropDef, ByVal idViewItem As Integer) As CViewItem


        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

        Public Overridable Sub AssureAbsoluteRefs(ByVal zCreatedImgs As System.Collections.ObjectModel.Collection(Of CCreatedImg))
            ' Passes the same created-image collection to every view item in list order; the base
            ' class adds no work of its own.
            For Each vi As CViewItem In m_zViewItems
                vi.AssureAbsoluteRefs(zCreatedImgs)
            Next

        End Sub


        Public ReadOnly Property p_etContext() As CElementType
            Get
                Return m_etContext

            End Get

        End Property


        Public Function MakeViewCarrier(ByVal sName As String) As CViewCarrier
            ' Serializes only what the overridable WriteToBw writes, so subclass fields are
            ' included but view items are not; the stream is handed over with its position at the
            ' end of the written data.
            Dim ms As New MemoryStream
            Dim bw As BinaryWriter = New BinaryWriter(ms)
            Me.WriteToBw(bw)
            Return New CViewCarrier(m_store, sName, m_etContext, p_ViewType, bw.BaseStream)
        End Function

        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        'Trouble shouting properties

        Public Property p_bAutoRecalculate() As Boolean
            Get
                Return m_bAutoRecalculate
            End Get
            Set(ByVal bAutoRecalculate As Boolean)
                m_bAutoRecalculate = bAutoRecalculate

            End Set

        End Property

        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        'IObjDefIdSupplier

        Public Function GetNextObjDefId() As Long Implements IObjDefIdSupplier.GetNextObjDefId
            ' The assertion fails if no supplier has been injected; the id sequence belongs
            ' entirely to the supplier, e.g. a CObjDefIdSupplier gives -701, then -702.
            gAssert(m_ObjDefIdSupplier Is Nothing = False, "")
            Return m_ObjDefIdSupplier.GetNextObjDefId()

        End Function

        ''' <summary>
        ''' Replacing the supplier means later ids follow the new supplier's own sequence, not the
        ''' previous one's.
        ''' </summary>
        Friend Sub SetObjIdSupplier(ByVal ObjDefIdSupplier As IObjDefIdSupplier)
            m_ObjDefIdSupplier = ObjDefIdSupplier
        End Sub

        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        'ObjDefId

        Friend Sub SetFromBaseViewSheet(ByVal vs As WSheet)
            ' Copies the sheet's lowest used object-definition id into the value that WriteToBw
            ' persists.
            m_idObjDef_LowestUsed = vs.p_idLowestObjDefIdUsedSoFar
        End Sub

        Friend Property p_idLowestObjDefIdUsedSoFar() As Long
            Get
                Return m_idObjDef_LowestUsed
            End Get
            Set(ByVal idLowest As Long)
                m_idObjDef_LowestUsed = idLowest
            End Set
        End Property

        ''' <summary>
        ''' Same effect as the p_idLowestObjDefIdUsedSoFar setter.
        ''' </summary>
        Friend Sub SetLowestObjDefId(ByVal idObjDefId As Long)
            m_idObjDef_LowestUsed = idObjDefId
        End Sub


        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        'ViewItems

        Friend ReadOnly Property p_zViewItems() As Collection
            Get
                ' Returns the collection itself rather than a copy; items added through it bypass
                ' the Nothing check in AddViewItem.
                Return m_zViewItems
            End Get
        End Property


        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        Private Sub ReworkLowestProbDefId()
            ' Only ever lowers m_idPropDef_LowestUsed. With the counter at -1 and items whose base
            ' ids are -3 and -5, it ends at -5, so the next GetNextPropertyDefId returns -6 and
            ' cannot reuse an item's id.
            For Each vi As CViewItem In m_zViewItems
                If m_idPropDef_LowestUsed > vi.m_idBasePropDef Then
                    m_idPropDef_LowestUsed = vi.m_idBasePropDef
                End If

            Next

        End Sub

        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        'PropDefId

        Friend Property p_SetHostMode() As ESetHostMode
            Get
                Return m_SetHostMode
            End Get
            Set(ByVal SetHostMode As ESetHostMode)
                m_SetHostMode = SetHostMode
            End Set
        End Property

        Public Property p_idPropDef_LowestUsed() As Integer
            Get
                Return m_idPropDef_LowestUsed
            End Get

            Set(ByVal idPropDef_LowestUsed As Integer)

                ' The assigned value acts only as an upper bound: setting -2 while an item holds
                ' -5 leaves -5 after the rework.
                m_idPropDef_LowestUsed = idPropDef_LowestUsed
                ReworkLowestProbDefId()

            End Set
        End Property


        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        'CRUD


        Friend Sub SetViewItemList(ByVal zViewItems As Collection)
            Dim vi As CViewItem
            ' Clears first, so the result reflects only the passed list; zViewItems must not be
            ' Nothing and must hold only CViewItem objects, or the loop's cast fails.
            m_zViewItems.Clear()
            For Each vi In zViewItems
                AddViewItem(vi)
            Next
            ' Re-derives the lowest property id from the new items so later ids stay below all of
            ' them.
            ReworkLowestProbDefId()
        End Sub

        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        Friend Function AddViewItem(ByVal vi As CViewItem) As CViewItem
            ' Nothing is skipped without error; the argument is returned either way, so callers
            ' can use the result inline.
            If vi Is Nothing = False Then
                m_zViewItems.Add(vi)
            End If
            Return vi

        End Function

        Friend Function GetNextPropertyDefId() As Integer
            ' Pre-decrement: from the initial -1 the first id is -2. New ids avoid item ids only
            ' as far as ReworkLowestProbDefId has already folded them in.
            m_idPropDef_LowestUsed -= 1
            Return m_idPropDef_LowestUsed
        End Function

        Protected Sub New(ByVal store As CStore, ByVal etContext As CElementType)
            ' Both are kept for the life of the view and are used for item deserialization and for
            ' the carrier.
            m_store = store
            m_etContext = etContext

        End Sub

        Friend Function GetViewItem(ByVal fd As IPropDef) As CViewItem
            For Each vi As CViewItem In m_zViewItems
                ' Matches by reference identity on the bound property and returns the first match,
                ' or Nothing if no item is bound to it.
                If vi.p_pdBound Is fd Then
                    Return vi
                End If
            Next

            Return Nothing
        End Function

        Friend Sub EnsureMinimumViewItems()
            If m_etContext Is Nothing Then
                Exit Sub
            End If

            ' Covers data and calculated properties; a property already bound by an item is
            ' skipped, so repeated calls add only what is still missing.
            For Each pd As IPropDef In m_etContext.p_zPropDefs_Data_Calc
                If GetViewItem(pd) Is Nothing Then
                    'field not included
                    Dim vi As CViewItem = MakeDefualtViewItem(pd, GetNextPropertyDefId())
                    If vi Is Nothing = False Then
                        AddViewItem(vi)
                    End If
                End If
            Next

        End Sub

        Public Sub WriteViewItemsToBw(ByVal bw As BinaryWriter)
            ' Layout: an Int32 count, then for each item an Int32 marker 1234 followed by the
            ' item's own data; ReadViewItemsFromBr expects exactly this sequence.
            Dim c As Integer = m_zViewItems.Count
            bw.Write(c)
            For Each vi As CViewItem In m_zViewItems
                bw.Write(1234)
                vi.WriteToBw(bw)
            Next

        End Sub


        Public Sub ReadViewItemsFromBr(ByVal envLoadContext As IEnv, ByVal br As BinaryReader)
            Dim c As Integer = br.ReadInt32
            For i As Integer = 1 To c
                Dim cMark As Integer = br.ReadInt32
                ' The marker check detects a reader that has fallen out of step with the writer
                ' before it parses an item.
                gAssert(cMark = 1234, "")
                ' Items that deserialize to Nothing are dropped, so fewer than c items can result;
                ' items are appended to whatever the collection already holds.
                Dim vi As CViewItem = CViewItem.gBrGetViewItem(m_store, envLoadContext, m_etContext, br)
                If vi Is Nothing = False Then
                    AddViewItem(vi)
                End If
            Next
        End Sub

        Public Overridable Sub WriteToBw(ByVal bw As BinaryWriter)
            ' Header order Int32, Int64, Boolean must match ReadFromBr; overrides call the base
            ' first and append after it.
            bw.Write(m_idPropDef_LowestUsed)
            bw.Write(m_idObjDef_LowestUsed)
            bw.Write(m_bAutoRecalculate)

        End Sub

        Public Overridable Sub ReadFromBr(ByVal envLoadConext As IEnv, ByVal br As BinaryReader)
            ' Reads the header in the same order WriteToBw writes it.
            m_idPropDef_LowestUsed = br.ReadInt32
            m_idObjDef_LowestUsed = br.ReadInt64
            m_bAutoRecalculate = br.ReadBoolean
        End Sub

        Friend Sub AddDefaultViewItems()
            If m_etContext Is Nothing Then
                Exit Sub
            End If

            ' Each field definition must be a CFieldDef for this loop's cast to succeed.
            For Each pd As CFieldDef In m_etContext.p_zFieldDefs
                ' Fields tagged HiddenField get no item. Unlike EnsureMinimumViewItems, this loop
                ' does not check GetViewItem, so calling it when items already exist adds further
                ' items for the same fields.
                If pd.IsTag("HiddenField") = False Then
                    'field not included
                    Dim vi As CViewItem = MakeDefualtViewItem(pd, GetNextPropertyDefId())
                    If vi Is Nothing = False Then
                        AddViewItem(vi)
                    End If
                End If
            Next


        End Sub
    End Class

    ''' <summary>
    ''' Describes a summary table: its table type, its summary kind, and four terms for host, list,
    ''' filter condition and calculation.
    ''' </summary>
    Friend Class CSummaryTableDef
        Friend m_TableType As ViewManagement.ETableType
        ''' <summary>
        ''' Defaults to Total until set or read from a stream.
        ''' </summary>
        Friend m_ListSummaryType As calc.functions.EListSummaryType = calc.functions.EListSummaryType.Total
        Friend m_termHost As CTerm
        Friend m_termList As CTerm
        Friend m_termFilterCond As CTerm
        ''' <summary>
        ''' The only term with a default; the host, list and filter terms stay Nothing until
        ''' assigned, yet WriteToBw calls each of them.
        ''' </summary>
        Friend m_termCalc As CTerm = New CTermNull(Nothing)

        ''' <summary>
        ''' The base version accepts every definition; subclasses may override it.
        ''' </summary>
        Public Overridable Function p_bIsVallid() As Boolean

            Return True

        End Function

        Friend Sub WriteToBw(ByVal bw As IO.BinaryWriter)
            ' Order: table type, summary type, then the host, list, filter and calc terms; the
            ' reading constructor consumes the same sequence and reads both enums as Int32.
            bw.Write(m_TableType)
            bw.Write(m_ListSummaryType)
            m_termHost.WriteToBw(bw)
            m_termList.WriteToBw(bw)
            m_termFilterCond.WriteToBw(bw)
            m_termCalc.WriteToBw(bw)

        End Sub

        Public Sub New(ByVal env As calc.IEnv, ByVal br As IO.BinaryReader)
            MyBase.New()

            ' Must read in exactly the order WriteToBw writes.
            m_TableType = CType(br.ReadInt32, ViewManagement.ETableType)
            m_ListSummaryType = CType(br.ReadInt32, calc.functions.EListSummaryType)
            m_termHost = calc.modCalc.gBrGetTerm(env, br)
            m_termList = calc.modCalc.gBrGetTerm(env, br)
            m_termFilterCond = calc.modCalc.gBrGetTerm(env, br)
            m_termCalc = calc.modCalc.gBrGetTerm(env, br)

        End Sub

        ''' <summary>
        ''' Leaves the host, list and filter terms Nothing and the calc term as a null term.
        ''' </summary>
        Public Sub New()

        End Sub

    End Class



    '============================================================================================================================================
    '============================================================================================================================================
    '============================================================================================================================================


    Friend Class CView_Grid
        Inherits CView
        ''' <summary>
        ''' All four display flags default to True until read from a stream.
        ''' </summary>
        Friend m_bVGridLines As Boolean = True 'Vertival grid lines
        Friend m_bHGridLines As Boolean = True 'Horizontal grid lines
        Friend m_bColHeaders As Boolean = True 'Column header visible
        Friend m_bRowHeaders As Boolean = True

        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        'Reading and writing to disk properties

        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        Public Overrides Sub ReadFromBr(ByVal envLoadContext As IEnv, ByVal br As BinaryReader)
            ' ASSUMPTION: br is poitioned to read the proper class 

            MyBase.ReadFromBr(envLoadContext, br)

            ' Grid flags follow the base header in the order vertical, horizontal, column headers,
            ' row headers, mirroring WriteToBw.
            m_bVGridLines = br.ReadBoolean
            m_bHGridLines = br.ReadBoolean
            m_bColHeaders = br.ReadBoolean
            m_bRowHeaders = br.ReadBoolean

        End Sub

        Public Overrides Sub WriteToBw(ByVal bw As BinaryWriter)
            MyBase.WriteToBw(bw)

            ' Same flag order that ReadFromBr expects.
            bw.Write(m_bVGridLines)
            bw.Write(m_bHGridLines)
            bw.Write(m_bColHeaders)
            bw.Write(m_bRowHeaders)
        End Sub

        Protected Overrides Function MakeDefualtViewItem(ByVal pd As IPropDef, ByVal idViewItem As Integer) As CViewItem
            ' Grids create no default items, so EnsureMinimumViewItems and AddDefaultViewItems add
            ' nothing to a grid, though ids are still consumed.
            Return Nothing

        End Function

        Public Overrides ReadOnly Property p_ViewType() As EViewType
            Get
                Return EViewType.Grid

            End Get
        End Property

        Public Sub New(ByVal store As CStore, ByVal EtContext As CElementType)
            MyBase.New(store, EtContext)

        End Sub


    End Class


End Namespace
