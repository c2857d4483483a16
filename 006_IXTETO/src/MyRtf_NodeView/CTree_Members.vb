Option Explicit On
Option Strict Off

Imports System.Collections.ObjectModel
Imports IXTETO.Myrtf_NoteTree
Imports IXTETO.UI_Commands
Imports IXTETO.central

Namespace MyRtf_NodeView

Partial Class CTree

#Region "Enums"
    ''' <summary>
    ''' Declares four members: None, Insertion, Content and Nodes.
    ''' </summary>
    Friend Enum ESelType
        None
        Insertion
        Content
        Nodes
    End Enum

    Friend Enum ESoloBindingState
        None
        Nodes_SoloNode
        Nodes_SoloSubList
        PseudoInsertionAtSoloNode
    End Enum

    Friend Enum ESetPermanentX
        No
        Yes
    End Enum

    ''' <summary>
    ''' Object records keep note keys and object offsets; Block records keep end points.
    ''' </summary>
    Friend Enum EIndexType
        ''' <summary>
        ''' MakeSelRecFromCurrentSelection builds an object record only for Object. Any other value
        ''' gives a CSelectionRecord_Content for a content selection.
        ''' </summary>
        [Object]
        Block
    End Enum

    Friend Enum ESweepMode
        None
        SelectingContent
        SelectingNodeHandles
        AltNodeHandles
        Captor
    End Enum

    Friend Enum EDragType
        None
        NoteListImg
        URL
        Text
    End Enum

    Friend Enum EAllwaysPropogate
        No
        Yes
    End Enum

    Friend Enum EDelType
        Del
        BckSpace
    End Enum

    Friend Enum EClearAtomic
        No
        Yes
    End Enum

    ''' <summary>
    ''' EEnd declares only None, so the m_End field of CAtInitial has no other named value to hold.
    ''' </summary>
    Friend Enum EEnd
        None
    End Enum

    ''' <summary>
    ''' Follows IXTETO.UI_General.EDisplayStyle (Screen 0, Print 1).
    ''' </summary>
    Friend Enum EDisplayStyle
        ''' <summary>
        ''' Screen and Print keep the values 0 and 1 that the summary matches to the general enum.
        ''' Designing follows as 2.
        ''' </summary>
        Screen
        Print
        Designing
    End Enum

    Friend Enum ECmdEdit
        Cut
        Copy
        Paste
        Find
        Find_Next
        Properites
    End Enum

    Friend Enum ECmdInsert
        Link_Url
        Picture_From_File
        Picture_From_Camera
        Picture_From_ScreenCap
    End Enum

    Friend Enum ECmdSelection
        nodeInsert
        nodeDelete
        nodeAddChild
        nodeExpand
        nodeContract
        nodeKey
        manualCatagorizationAdd
        manualCatagorizationRemove
        nodeExpandNode
        nodeContractNode
        sendToSolo
    End Enum

    Delegate Sub MyInvlaidateDelegateType(ByVal r As Rectangle)

    Partial Friend Class CAtInitial
        ''' <summary>
        ''' CAtInitial is a partial class, so it may have more members than these two fields.
        ''' </summary>
        Friend m_End As EEnd
        Friend m_ep As CEndPoint
    End Class
#End Region

#Region "Members"
    ''' <summary>
    ''' Sets the upper bound of m_aScIndents. VB array bounds are inclusive, so that array has 41
    ''' slots, indexed 0 to 40.
    ''' </summary>
    Private Const k_iMaxTabs As Integer = 40
    Private Const k_iMaxIndents As Integer = 10

    Friend m_registry As IXTETO.MyRtf.TRegAccess(Of IXTETO.MyRtf.ERegValues)
    ''' <summary>
    ''' Holds a MyInvlaidateDelegateType, which takes the Rectangle to invalidate.
    ''' </summary>
    Friend m_MyInvlaidateDelegate As MyInvlaidateDelegateType
    Friend m_CmdManager_Repository As CCmdManager_Repository
    Friend m_RecordCenter As CRecordCenter
    Friend m_imglistUser As ImageList
    Friend m_FeatureFlags As RegVerLib.Questionaire.FWaspPadFeatureFlags

    Friend m_NoteSource As CNoteBook
    Friend m_rackofnotesBoundTo As CRackOfNotes
    Friend m_skeyFocussedNode As String = ""
    Friend m_zNodes As CRackOfNodes

    Friend m_Selection As CSelection
    Friend m_natCaret As CAt
    Friend m_caret As CCaret
    Friend m_bVaretVisible As Boolean
    Friend m_fdAtomic As IXTETO.modRtf.CFontDesc
    Friend m_dAtPermanentX As Integer
    Friend m_znsbOriginal As New Collection(Of CNodeSelectiongBit)
    ''' <summary>
    ''' The two prime nodes are cleared together by ClearPrimes.
    ''' </summary>
    Friend m_ndPrimeStart As CNode
    Friend m_ndPrimeEnd As CNode

    ''' <summary>
    ''' Sweeping starts in None. The Captor mode pairs with m_MouseCaptor.
    ''' </summary>
    Friend m_SweepMode As ESweepMode = ESweepMode.None
    Friend m_epSweepContentDownAt As CEndPoint
    Friend m_hitresultSweepStart As CHitResult
    Friend m_nodeDownOn As CNode
    Friend m_pointMouseLastDownAt As Point
    Friend m_scMouseLastAt As Point
    Friend m_MouseCaptor As IMouseCaptor
    Friend m_DragType As EDragType = EDragType.None
    Friend m_scsDragIndicator As Rectangle = Rectangle.Empty

    Friend m_iScale As Integer = 0
    Friend m_ptDataOffset As Point
    Friend m_sizeData As Size
    Friend m_rDataHeightOverhead As Double
    Friend m_rectVisible As Rectangle
    Friend m_rectPrint As Rectangle = Rectangle.Empty
    Friend m_scPageWidth As Integer
    Friend m_scTotalPageWidth As Integer
    Friend m_graphicsAdhoc As Graphics
    Friend m_graphicsPrint As Graphics
    Friend m_bVscrollVisible As Boolean
    Friend m_bReformatting As Boolean
    ''' <summary>
    ''' Sized by k_iMaxTabs, so valid indexes run from 0 to 40.
    ''' </summary>
    Friend m_aScIndents(k_iMaxTabs) As Integer
    Friend m_pixelFontSize As Integer
    ''' <summary>
    ''' This is an untyped collection, unlike the generic m_znsbOriginal above.
    ''' </summary>
    Friend m_zFonts As New Collection

    Friend m_bHideSelection As Boolean = True
    Friend m_bShowLines As Boolean = True
    Friend m_bShowExpanders As Boolean = True

    Friend m_sFind_String As String = ""
    Friend m_bFind_WholeWord As Boolean
    Friend m_bFind_CaseSensitive As Boolean

    ''' <summary>
    ''' Brushes and pens come in three states: UnSelected, Selected and SelectedOff. Each object is
    ''' created once per tree and shared by every paint.
    ''' </summary>
    Friend m_brushFore_UnSelected As Brush = New SolidBrush(Color.Black)
    Friend m_brushFore_Selected As Brush = New SolidBrush(Color.White)
    Friend m_brushFore_SelectedOff As Brush = New SolidBrush(Color.Black)
    Friend m_brushLabel_UnSelected As Brush = New SolidBrush(Color.DimGray)
    Friend m_brushLabel_Selected As Brush = New SolidBrush(Color.White)
    Friend m_brushLabel_SelectedOff As Brush = New SolidBrush(Color.DimGray)
    Friend m_brushBack_UnSelected As Brush = New SolidBrush(Color.White)
    Friend m_brushBack_Selected As Brush = New SolidBrush(Color.RoyalBlue)
    Friend m_brushBack_SelectedOff As Brush = New SolidBrush(Color.LightGray)
    Friend m_penFore_UnSelected As New Pen(Color.Gray)
    Friend m_penFore_UnSelectedOccupied As New Pen(Color.Black)
    Friend m_penFore_Selected As New Pen(Color.RoyalBlue)
    Friend m_penFore_SelectedOff As New Pen(Color.DarkGray)
    Friend m_penDarkFore_UnSelected As New Pen(Color.DimGray)
    Friend m_penDashed As New Pen(Color.Gray)
#End Region

#Region "Selection queries"

    Sub ClearPrimes()
        m_ndPrimeStart = Nothing
        m_ndPrimeEnd = Nothing
    End Sub

    ''' <summary>
    ''' The font and the insertion permission the content at ce of the note gives a typed character.
    ''' </summary>
    Sub AnalysieInsertionPoint(ByVal note As CNote, ByVal ce As Integer, ByRef fd As IXTETO.modRtf.CFontDesc, ByRef InsertionPermission As EInsertionPermission)
        ' With no note, or a note with no content items, nothing is assigned. fd and
        ' InsertionPermission then keep whatever the caller passed in.
        If note IsNot Nothing AndAlso note.m_zContentItems.Count > 0 Then
            Dim cAt As IContent = Nothing
            ' AnalyseCe finds the content item holding offset ce and returns it through cAt. Its
            ' return value is the offset inside that item. The item itself then decides the
            ' permission for a typed character.
            Dim eAt As Integer = note.AnalyseCe(ce, cAt)
            InsertionPermission = cAt.InsertionPermission(eAt, EInsertionType.Char, fd)
        End If
    End Sub

    Sub EnsureCaretVisible()
        ' Does nothing when there is no caret or the caret is not on a node.
        If m_natCaret IsNot Nothing AndAlso m_natCaret.m_nodeAt IsNot Nothing Then
            EnsureNodeVisible(m_natCaret.m_nodeAt)
        End If
    End Sub

    ''' <summary>
    ''' The one node a command can act on: a single selected node, the node of a content selection
    ''' that lies in one node, or the caret's node. Otherwise Nothing.
    ''' </summary>
    Function GetSoloIndicatedNode() As CNode
        ' With no selection, the caret's node is returned, which may itself be Nothing.
        If m_Selection Is Nothing Then
            Return p_nodeCaretAt
        End If
        Select Case m_Selection.m_selectionType
            Case ESelectionType.Nodes
                ' Exactly one selection bit whose top and bottom are equal. For example, a bit
                ' from 3 to 3 returns m_rnSelectParent(3). A bit from 3 to 4 falls through to
                ' Nothing.
                If m_Selection.m_rnSelectParent IsNot Nothing AndAlso m_Selection.m_zNodeSelectiongBits.Count = 1 Then
                    Dim nsb As CNodeSelectiongBit = m_Selection.m_zNodeSelectiongBits(0)
                    If nsb.m_indexTop = nsb.m_indexBottom Then
                        Return m_Selection.m_rnSelectParent(nsb.m_indexTop)
                    End If
                End If
            Case ESelectionType.Content
                ' Both end points must share m_indexAt, so the content selection lies in a single
                ' node.
                If m_Selection.m_epTop IsNot Nothing AndAlso m_Selection.m_epBottom IsNot Nothing AndAlso _
                    m_Selection.m_epTop.m_indexAt = m_Selection.m_epBottom.m_indexAt Then
                    Return m_Selection.m_epTop.GetNodeAt(Me)
                End If
        End Select
        ' When a selection exists but spans several nodes, or is of another type, the caret is not
        ' consulted.
        Return Nothing
    End Function

    ''' <summary>
    ''' A record of the current selection and caret for undo/redo.
    ''' </summary>
    Function MakeSelRecFromCurrentSelection(ByVal IndexType As EIndexType) As ISelectionRecord
        ' The caret key is taken once here and shared by the Object, Content and ExactAt records.
        Dim ndCaret As CNode = p_nodeCaretAt
        Dim skeyCaret As String = ""
        If ndCaret IsNot Nothing Then skeyCaret = ndCaret.p_sKey

        If m_Selection IsNot Nothing Then
            Select Case m_Selection.m_selectionType
                Case ESelectionType.Content
                    If IndexType = EIndexType.Object Then
                        Dim oeCaret As Integer = 0
                        ' Object records store the caret as an object offset, converted from the
                        ' block offset by BeToOe. With no caret node it is 0. Content records keep
                        ' p_ceCaretOffset unchanged.
                        If ndCaret IsNot Nothing Then oeCaret = ndCaret.BeToOe(p_beCaretOffset)
                        Return New CSelectionRecord_Object(Me, m_Selection.m_epTop, m_Selection.m_epBottom, skeyCaret, oeCaret)
                    Else
                        Return New CSelectionRecord_Content(m_Selection.m_epTop, m_Selection.m_epBottom, skeyCaret, p_ceCaretOffset)
                    End If
                Case ESelectionType.Nodes
                    ' A nodes selection with no m_rnSelectParent, like any unlisted selection
                    ' type, falls through to CSelectionRecord_None.
                    If m_Selection.m_rnSelectParent IsNot Nothing Then
                        Return New CSelectionRecord_Nodes(m_Selection.m_rnSelectParent, m_Selection.m_zNodeSelectiongBits)
                    End If
            End Select
        ElseIf ndCaret IsNot Nothing Then
            ' An ExactAt record is built only with no selection and a caret on a node. With
            ' neither, the result is CSelectionRecord_None.
            Return New CSelectionRecord_ExactAt(skeyCaret, p_ceCaretOffset)
        End If
        Return New CSelectionRecord_None
    End Function

    ''' <summary>
    ''' The paragraph properties of the notes and the font properties of the contents at the caret
    ''' or in the selection. A property whose values differ is reported as Nothing.
    ''' </summary>
    Function GetSelectionReport() As IXTETO.MyRtf.CPropertiesReport
        Dim zNodes As New Collection(Of CNode)
        Dim zContents As New Collection(Of IContent)
        ' This is a keyed collection, so each property name appears at most once in the report.
        Dim zPVs As New Collection
        If m_Selection Is Nothing Then
            Dim ndCaret As CNode = p_nodeCaretAt
            If ndCaret IsNot Nothing Then
                zNodes.Add(ndCaret)
                ' With no selection, only the caret's node and the one content bound to the block
                ' at the caret's offset are reported. The properties-dialog entry can be added
                ' only on this path.
                Dim block As IBlock = ndCaret.GetBlockFromBe(p_beCaretOffset)
                If block IsNot Nothing AndAlso block.p_contentBound IsNot Nothing Then
                    zContents.Add(block.p_contentBound)
                    If block.p_contentBound.p_bPropertiesDlgAvailable Then
                        zPVs.Add(New CPropertyValue(k_sprop_PropDlg, True), k_sprop_PropDlg)
                    End If
                End If
            End If
        Else
            Select Case m_Selection.m_selectionType
                Case ESelectionType.Content
                    ' Every node row from the top end point's index to the bottom's is included,
                    ' inclusive. Rows that read Nothing are skipped.
                    For i As Integer = m_Selection.m_epTop.m_indexAt To m_Selection.m_epBottom.m_indexAt
                        If Nodes(i) IsNot Nothing Then zNodes.Add(Nodes(i))
                    Next
                Case ESelectionType.Nodes
                    If m_Selection.m_rnSelectParent IsNot Nothing Then
                        For Each nsb As CNodeSelectiongBit In m_Selection.m_zNodeSelectiongBits
                            ' Each selection bit contributes its inclusive range of children of
                            ' m_rnSelectParent.
                            For i As Integer = nsb.m_indexTop To nsb.m_indexBottom
                                If m_Selection.m_rnSelectParent(i) IsNot Nothing Then zNodes.Add(m_Selection.m_rnSelectParent(i))
                            Next
                        Next
                    End If
            End Select
            ' For a selection, all content items of each node's note are gathered, not only the
            ' selected part of the text.
            For Each nd As CNode In zNodes
                If nd.m_noteBoundTo IsNot Nothing Then
                    For Each c As IContent In nd.m_noteBoundTo.m_zContentItems
                        zContents.Add(c)
                    Next
                End If
            Next
        End If

        Dim zzProps As New Collection(Of Collection(Of CPropertyValue))
        For Each nd As CNode In zNodes
            ' Notes' paragraph properties are merged first, then each content's font properties. A
            ' Nothing collection from either source is skipped below.
            If nd.m_noteBoundTo IsNot Nothing Then zzProps.Add(nd.m_noteBoundTo.GetParaPropertyValues)
        Next
        For Each c As IContent In zContents
            zzProps.Add(c.GetProperties)
        Next
        For Each zProps As Collection(Of CPropertyValue) In zzProps
            If zProps IsNot Nothing Then
                For Each pv As CPropertyValue In zProps
                    If Not zPVs.Contains(pv.m_sProperty) Then
                        ' A fresh CPropertyValue is stored, so nulling the held value later leaves
                        ' the source collection unchanged.
                        zPVs.Add(New CPropertyValue(pv.m_sProperty, pv.m_value), pv.m_sProperty)
                    Else
                        Dim pvHeld As CPropertyValue = CType(zPVs(pv.m_sProperty), CPropertyValue)
                        ' The first value seen is kept until a different one appears. After that
                        ' it stays Nothing. For example, True, True, False gives Nothing. A
                        ' property that only some items report keeps its value, because absence is
                        ' not counted as a difference.
                        If pvHeld.m_value IsNot Nothing AndAlso Not pvHeld.m_value.Equals(pv.m_value) Then
                            pvHeld.m_value = Nothing
                        End If
                    End If
                Next
            End If
        Next
        Return New IXTETO.MyRtf.CPropertiesReport(zPVs)
    End Function
#End Region

End Class

End Namespace
