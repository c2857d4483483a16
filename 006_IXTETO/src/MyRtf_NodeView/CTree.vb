' Part of the CTree control, a margined view bound to a rack of nodes that shows notes and keeps a
' caret (m_natCaret) and an optional selection (m_Selection). Selection type drives most of the
' code. It decides what is copied into a CNoteListImg for text or serialized clipboard output, and
' which edit, insert and selection commands GetCmdReview and ReviewCmdEnablings enable. Tab stops
' come from m_aScIndents, which EnsureScaledIndentCache fills from the current scale before
' GetNextTabScd and GetAbsScIndentFromIndent read it. Caret moves invalidate the old and new
' parent lists and then re-review the command enablings.
#Region " Imports "

Imports System.Windows.Forms
Imports System.Collections.ObjectModel
Imports VB = Microsoft.VisualBasic
Imports IXTETO.Myrtf_NoteTree.ModFont
Imports IXTETO.UI_Commands
Imports IXTETO.Myrtf_NoteTree.CPropertyValue
Imports IXTETO.MyRtf.MyRtf
Imports IXTETO.MyRtf_NodeView.NodeTree
Imports IXTETO.MyRtf_NodeView.TitleTracer
Imports IXTETO.MyRtf_NodeView.TitleTracerEntry
Imports IXTETO.Myrtf_NoteTree
Imports IXTETO.modRtf
Imports IXTETO.UI_Page
Imports System.ComponentModel
#End Region

Namespace MyRtf_NodeView
' -----------------------------------------------------------------------------
' Backing store for this control is a notetree.
' Since, to date, only NodeTrees has been used, references to Nodes throughout
' are intended to mean NodeTrees
' -----------------------------------------------------------------------------
Partial Friend Class CTree

	Inherits CMargined
	Implements INodelistContainer


#Region " children passthroughs "
#Region "Passthourh H"
    ''' <summary>
    ''' Declared WithEvents so that Handles clauses in the class can attach to the scrollbar's
    ''' events; it is created along with the control.
    ''' </summary>
    Private WithEvents c_hscroll As New HScrollBar
#End Region
#Region "passthrough V"
	Private WithEvents c_vscroll As New VScrollBar
#End Region
#Region "passthrough suspender"

	''' <summary>
	''' Created with the control and held WithEvents so its events can be handled by the class.
	''' </summary>
	Private WithEvents m_suspender As New CSuspender
#End Region
#End Region


#Region "Ensure Events bound to Me bubble up   "
    Event Event_NodeDoubleClick(ByVal ct As CTree, ByVal e As CEventArgs_Node)

	Event Event_NodeAltClick(ByVal ct As CTree, ByVal e As CEventArgs_Node)

    Friend Event Event_NodeSelectionChanged As IXTETO.modRtf.EventType_NoArgs

    ''' <summary>
    ''' Raised by OnRequestFocus carrying the requested key; OnRequestRootFocus raises the root
    ''' variant with a plain EventArgs.
    ''' </summary>
    Event Event_RequestFocus(ByVal ct As CTree, ByVal e As CEventArgs_RequestFocus)
    Friend Event Event_RequestRootFocus As IXTETO.modRtf.EventType_NoArgs
    Event Event_UrlClicked As Eventtype_UrlClicked
	Event Event_Action As IXTETO.MyRtf.EvemtType_None '<<<<<<<<<<<<<<< control events must be 'up'
#End Region

#Region " Implements INodelistContainer "
	''' <summary>
	''' protect text from source
	''' </summary>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function GetSelectedText() As String

		' Only a content selection yields text: it is gathered into a fresh CNoteListImg, which is
		' asked for its text form. Node selections, a bare caret or no selection all return an
		' empty string.
		If Not m_Selection Is Nothing AndAlso m_Selection.m_selectionType = ESelectionType.Content Then

            Dim nli_dest As New Myrtf_NoteTree.CNoteListImg
			AddSelectedContentToNodeListImg(nli_dest)
			Return nli_dest.GetTextVersion()

		End If
		Return ""
	End Function
	Public ReadOnly Property p_scDataHeight() As Integer
		Get
			' Height of the bound rack's p_dRect, that is, the full laid-out data height, not the
			' visible area.
			Return Nodes.p_dRect.Height
		End Get
	End Property

	Public Function MakeEndPoint(ByVal sKeyNode As String, ByVal oe As Integer) As CEndPoint

		' Looks the node up by key; an unknown key gives Nothing, so the caller gets Nothing back
		' instead of an endpoint.
		Dim node As CNode = Nodes(sKeyNode)

		If Not node Is Nothing Then
			Dim ep As New CEndPoint
            ' The oe offset is turned into a be offset favouring the left side, and the node's
            ' index is stored with it so the endpoint can find the node again.
            ep.m_beOffset = node.OeToBe(oe, CNode.EFavor.Left)
			ep.m_indexAt = node.p_index
			Return ep
		End If
		Return Nothing
	End Function
	Public Sub OnUrlClicked(ByVal sURL As String)
		RaiseEvent Event_UrlClicked(Me, New CEventArgs_URL(sURL))
	End Sub

	Public Property p_iScale() As Integer
		Get
			Return m_iScale
		End Get
		Set(ByVal Value As Integer)
			' Event_ScaleChanged runs only on a real change; assigning the current scale again
			' does nothing.
			If Not Value = m_iScale Then
				m_iScale = Value
				Event_ScaleChanged()
			End If
		End Set
	End Property

	Private Sub MyInvalidate(ByVal r As Rectangle)
		Invalidate(r)
	End Sub
	Public ReadOnly Property p_scLeftMargin() As Integer
		Get
			' The left margin is two row units at the current scale; GetNextTabScd measures every
			' tab stop from this point.
			Return modScale.GetScRowUnit(p_iScale) * 2
		End Get
	End Property
	Public ReadOnly Property p_bFindNextAvailable() As Boolean
		Get
			' Find-next counts as available once a non-empty find string has been stored.
			Return Not m_sFind_String = ""
		End Get
	End Property
	Public Sub OnRequestFocus(ByVal skey As String)
		RaiseEvent Event_RequestFocus(Me, New CEventArgs_RequestFocus(skey))
	End Sub

	Public Sub OnRequestRootFocus()
		RaiseEvent Event_RequestRootFocus(Me, New System.EventArgs())
	End Sub
	Public ReadOnly Property p_skeySoleReqiredNode() As String Implements INodelistContainer.p_skeySoleReqiredNode
		Get
			' The sole required node reported to the container is whichever node key currently has
			' focus.
			Return m_skeyFocussedNode
		End Get
	End Property

	Public Property p_bShowExpanders() As Boolean
		Get
			Return m_bShowExpanders
		End Get

		Set(ByVal Value As Boolean)
			m_bShowExpanders = Value
		End Set
	End Property

#End Region

#Region " Copy constructors "
    ''' <summary>
    ''' Builds a new tree that shares this one's image list, record center, command repository,
    ''' autoscroll timer, registry, note source and scale, but has no nodes bound. Follow it with
    ''' CopyNodeTreeBinding to carry the binding over.
    ''' </summary>
    Public Function CopyEverythingButNodeTreeBinding() As CTree
        Dim ct As New CTree(m_imglistUser, m_RecordCenter, m_CmdManager_Repository, c_timerAutoScroll, m_registry)
        ct.m_NoteSource = m_NoteSource
        ct.p_iScale = p_iScale
        Return ct
    End Function
    Public Sub CopyNodeTreeBinding(ByVal treeSource As CTree)
        ' Copies the focus key and the reference to the bound rack, then fills this tree's own
        ' rack from the source's nodes through CopyFrom.
        m_skeyFocussedNode = treeSource.m_skeyFocussedNode
        m_rackofnotesBoundTo = treeSource.m_rackofnotesBoundTo
        m_zNodes.CopyFrom(treeSource.Nodes)
    End Sub
#End Region

#Region " Unbind "
	Public Sub Unbind()

		' Selection and caret are cleared first, while the nodes they point into are still in the
		' rack.
		ClearSelectionAndCaret()

		'Invalidate everything we might be bound to
		Nodes.Clear()
		Invalidate() 'would be smarter to invalidate just previous tree area
		m_rackofnotesBoundTo = Nothing
		m_nodeDownOn = Nothing
		m_zNodes = New CRackOfNodes(Me) 'less work than detaching events
		ClearEveryThing()
	End Sub
#End Region
#Region " Note Status changes "
	''' <summary>
	''' A Note has been edited,  recalc and invallidate if displayes at the moment
	''' </summary>
	''' <param name="note"></param>
	''' <remarks></remarks>
    Public Sub InvalidateNoteContents(ByVal note As CNote)
        ' Only a note currently shown as a node is refreshed; if no node carries the note's key,
        ' nothing happens.
        Dim node As CNode = FindNodeFromKey(note.p_sKey)
        If Not node Is Nothing Then
            node.InvalidateHeaderLine()
        End If
    End Sub
#End Region

	'-------------------------------------------------------------------------------------------------------------------------
	'                                                               Layout
	'-------------------------------------------------------------------------------------------------------------------------

	Public Sub ReformatAndInvallidate(ByVal nodeAffected As CNode, ByVal skeyCommonBaseNote As String)

		' The list to reformat is the parent list of the node keyed by skeyCommonBaseNote. An
		' empty key or a key with no node falls back to the top-level p_Nodes, so an empty key
		' reformats the whole top list.
		Dim nodesBase As CRackOfNodes = Nothing
		If Not skeyCommonBaseNote = "" Then
			Dim node As CNode
			node = FindNodeFromKey(skeyCommonBaseNote)
			If Not node Is Nothing Then
				nodesBase = node.p_nodesParent
			End If
		End If
		If nodesBase Is Nothing Then
			nodesBase = p_Nodes
		End If

		' The affected node's header is reformatted first, so the list pass that follows sees its
		' new size.
		If Not nodeAffected Is Nothing Then
			nodeAffected.ReformatHeader_PropogateResizes_AndInvalidate()
		End If
		If Not nodesBase Is Nothing Then
			ReformatOneNodeListAndPropagateResizeWithInvalidation(nodesBase)
		End If

	End Sub
    ''' <summary>
    ''' An existing selection decides the type. A selection type other than Content or Nodes falls
    ''' through to None. With no selection, a caret node means Insertion.
    ''' </summary>
    Public Function GetSelectionType() As ESelType

        If Not m_Selection Is Nothing Then
            Select Case m_Selection.m_selectionType
                Case ESelectionType.Content
                    Return ESelType.Content
                Case ESelectionType.Nodes
                    Return ESelType.Nodes
            End Select
        Else
            If Not p_nodeCaretAt Is Nothing Then
                Return ESelType.Insertion
            End If
        End If
        Return ESelType.None
    End Function

	Public ReadOnly Property p_iBaseFontHeight() As Integer
		Get
			' Height of the default font at the rack's net relative scale; CInt rounds it to whole
			' pixels.
			Return CInt(modScale.GetFont(Nodes.p_iNetRelScale, CFontDesc.g_dfDefault).m_scFontHeight)
		End Get
	End Property
	Public ReadOnly Property p_ViewRect() As Rectangle
		Get
			' Whenever a print rectangle has been set (non-empty), it replaces the client
			' rectangle as the view area.
			If m_rectPrint = Rectangle.Empty Then
				Return ClientRectangle
			Else
				Return m_rectPrint
			End If
		End Get
	End Property
#Region " Tabs "

    Friend Function GetSingleScIndent() As Integer
        Return modScale.GetSingleScIndent(p_iScale)
    End Function

	''' <summary>
	''' Scans the cached indents from level 0 for the first one beyond scX's offset from the margin.
	''' Example: margin 20, single indent 30, cache 0,30,60,… and scX 50 give offset 30; levels 0
	''' and 1 are not greater than 30, level 2 (60) is, so the result is 80. Past the last cached
	''' level scX comes back unchanged. The cache must already be filled.
	''' </summary>
	Public Function GetNextTabScd(ByVal scX As Integer) As Integer

		'scX pixel along the line from the left margin of the view.
		'determine next detent (same but lowest value based on nested indent depth
		Dim scRef As Integer = p_scLeftMargin

		Dim sciAdjOffsetFromScRefX As Integer = scX - scRef
		Dim i As Integer = 0

		Do
			If m_aScIndents(i) > sciAdjOffsetFromScRefX Then
				Dim nextTabScd As Integer = scRef + m_aScIndents(i)
				If nextTabScd > scX Then
					Return nextTabScd
				Else
					Exit Do
				End If
			End If

			i += 1
		Loop While i <= k_iMaxTabs

		'overflow
		Return scX
	End Function
#End Region

#Region " Scale indent cache "

	''' <summary>
	''' cache absolute scaled indent amount for indent levels
	''' </summary>
	''' <remarks></remarks>
	Public Sub EnsureScaledIndentCache()
		' Fills every level from 0 through k_iMaxTabs. The values depend on p_iScale through
		' GetSingleScIndent, so the cache is stale after a scale change until this runs again.
		Dim i As Integer = 0

		Do
			m_aScIndents(i) = CalculateAbsScIndentFromIndent(i)
			i += 1
		Loop While i <= k_iMaxTabs

	End Sub

	''' <summary>
	''' 0=no additional indention
	''' </summary>
	''' <param name="iIndent"></param>
	''' <returns></returns>
	''' <remarks></remarks>
    Public Function CalculateAbsScIndentFromIndent(ByVal iIndent As Integer) As Integer
		' Linear in the level: with a single indent of 30, level 3 gives 90 and level 0 gives 0.
		Return iIndent * GetSingleScIndent()
	End Function

	''' <summary>
	''' given that Me has an indent scale which may be smaller/larger than they define
	''' indent positions based on large scale.
	''' this takes an indent value expressed in the large scale and translates it into
	''' the scaled value sufficient for the current scale in use by this Me.
	''' </summary>
	''' <param name="iIndent"></param>
	''' <remarks></remarks>
    Public Function GetAbsScIndentFromIndent(ByVal iIndent As Integer) As Integer

        ' Levels that are negative or above k_iMaxTabs map to 0 instead of raising an index error.
        If iIndent >= 0 And iIndent <= k_iMaxTabs Then
            Return m_aScIndents(iIndent)
        End If
        Return 0
    End Function
#End Region


#Region " Review menu status "
	''' <summary>
	''' Makes the same decisions as ReviewCmdEnablings but returns them as flags rather than pushing
	''' them into command managers.
	''' </summary>
	Public Function GetCmdReview() As ERtfCmdFlags
		Dim bSelectionAvailable As Boolean
		Dim bInsertEnabled As Boolean
		Dim bPropertiesAvailable As Boolean
		Dim cmdflags As ERtfCmdFlags = ERtfCmdFlags.None

		Dim selt As ESelType = GetSelectionType()
		bSelectionAvailable = (selt = ESelType.Content Or selt = ESelType.Nodes)

		Dim bContentAvailable As Boolean = False
		' Paste needs the clipboard to hold a CSerializableBuffer, a string or a bitmap, plus some
		' selection or caret; Clipboard access requires an STA thread.
		Dim d As IDataObject = Clipboard.GetDataObject()
        If d IsNot Nothing _
        AndAlso (d.GetDataPresent(GetType(Myrtf_NoteTree.CSerializableBuffer)) _
        Or d.GetDataPresent(GetType(String)) _
        Or d.GetDataPresent(DataFormats.Bitmap)) Then
            bContentAvailable = True
        End If

        If bSelectionAvailable Then
            cmdflags = cmdflags Or (ERtfCmdFlags.Cut Or ERtfCmdFlags.Copy)
        End If
        If Not selt = ESelType.None And bContentAvailable Then
            cmdflags = cmdflags Or ERtfCmdFlags.Paste
        End If

		bPropertiesAvailable = False
        ' Properties are offered only for a bare caret with no selection, and only if the block at
        ' the caret's be offset reports that its content has a properties dialog.
        If Not m_natCaret Is Nothing And m_Selection Is Nothing Then
            Dim block_b As IBlock
            block_b = m_natCaret.m_nodeAt.GetBlockFromBe(m_natCaret.m_beAt)
            If Not block_b Is Nothing Then
                bPropertiesAvailable = (block_b.p_contentBound.p_bPropertiesDlgAvailable)
            End If
        End If
		If bPropertiesAvailable Then
			cmdflags = cmdflags Or ERtfCmdFlags.Properties
		End If

        ' Find is always enabled; FindNext also needs a stored find string and a caret node.
        cmdflags = cmdflags Or ERtfCmdFlags.Find
		If p_bFindNextAvailable And Not p_nodeCaretAt Is Nothing Then
            cmdflags = cmdflags Or ERtfCmdFlags.FindNext
		End If
		' Inserting a picture or URL is allowed at an insertion point or over a content selection,
		' never over a node selection.
		bInsertEnabled = GetSelectionType() = ESelType.Insertion Or (GetSelectionType() = ESelType.Content)
		If bInsertEnabled Then
			cmdflags = cmdflags Or (ERtfCmdFlags.Insert_Pic Or ERtfCmdFlags.Insert_URL)
		End If

		Return cmdflags
	End Function
	''' <summary>
	''' Pushes enable states into the edit, insert and selection managers, skipping any that is
	''' Nothing. The edit group is also skipped while its manager is disabled.
	''' SetCharacterEntryLocation calls this after every caret move.
	''' </summary>
	Public Sub ReviewCmdEnablings()

		Dim cmEdit As CCmdManager = p_cmEdit
		Dim cmInsert As CCmdManager
		Dim cmSelection As CCmdManager

		If Not cmEdit Is Nothing AndAlso cmEdit.p_bEnabled Then


			Dim bSelectionAvailable As Boolean
			Dim bPropertiesAvailable As Boolean

			Dim selt As ESelType = GetSelectionType()
			bSelectionAvailable = (selt = ESelType.Content Or selt = ESelType.Nodes)

			Dim bContentAvailable As Boolean = False
			Dim d As IDataObject = Clipboard.GetDataObject()
			If Not d Is Nothing Then
				If d.GetDataPresent(GetType(Myrtf_NoteTree.CSerializableBuffer)) _
				Or d.GetDataPresent(GetType(String)) _
				Or d.GetDataPresent(DataFormats.Bitmap) Then
					bContentAvailable = True
				End If
			End If

			cmEdit.SetCmdEnableState(CTree.ECmdEdit.Cut, bSelectionAvailable)
			cmEdit.SetCmdEnableState(CTree.ECmdEdit.Copy, bSelectionAvailable)
			cmEdit.SetCmdEnableState(CTree.ECmdEdit.Paste, Not selt = ESelType.None And bContentAvailable)

			bPropertiesAvailable = False
            If Not m_natCaret Is Nothing And m_Selection Is Nothing Then
                Dim block_b As IBlock
                block_b = m_natCaret.m_nodeAt.GetBlockFromBe(m_natCaret.m_beAt)
                If Not block_b Is Nothing Then
                    bPropertiesAvailable = (block_b.p_contentBound.p_bPropertiesDlgAvailable)
                End If
            End If
			cmEdit.SetCmdEnableState(CTree.ECmdEdit.Properites, bPropertiesAvailable)

			cmEdit.SetCmdEnableState(CTree.ECmdEdit.Find, True)
			cmEdit.SetCmdEnableState(CTree.ECmdEdit.Find_Next, p_bFindNextAvailable And Not p_nodeCaretAt Is Nothing)


		End If

		cmInsert = p_cmInsert
		If Not cmInsert Is Nothing Then

			Dim bInsertEnabled As Boolean = GetSelectionType() = ESelType.Insertion Or (GetSelectionType() = ESelType.Content)

			cmInsert.SetCmdEnableState(CTree.ECmdInsert.Picture_From_Camera, bInsertEnabled)
			cmInsert.SetCmdEnableState(CTree.ECmdInsert.Link_Url, bInsertEnabled)
			cmInsert.SetCmdEnableState(CTree.ECmdInsert.Picture_From_File, bInsertEnabled)
			cmInsert.SetCmdEnableState(CTree.ECmdInsert.Picture_From_ScreenCap, bInsertEnabled)

		End If


		cmSelection = p_cmSelection
		If Not cmSelection Is Nothing Then

			Dim bAnySelection As Boolean = (Not (GetSelectionType() = ESelType.None))
			Dim bMultiNodeSelection As Boolean = (GetSelectionType() = ESelType.Nodes)
			Dim bNodeHasKey As Boolean = False ' no nodes auto key
			Dim bNodeIsFlagedForSaving As Boolean = False

			' Key-dependent commands are enabled when GetSoloIndicatedNode finds a single
			' indicated node.
			If Not GetSoloIndicatedNode() Is Nothing Then
				bNodeHasKey = True
				bNodeIsFlagedForSaving = False
			End If


			cmSelection.SetCmdEnableState(CTree.ECmdSelection.nodeInsert, bMultiNodeSelection Or bNodeHasKey)

			cmSelection.SetCmdEnableState(CTree.ECmdSelection.nodeDelete, bMultiNodeSelection Or bNodeHasKey)

			' Adding a child is enabled only for a multi-node selection, unlike the other node
			' commands, which also accept a single indicated node.
			cmSelection.SetCmdEnableState(CTree.ECmdSelection.nodeAddChild, bMultiNodeSelection)

			cmSelection.SetCmdEnableState(CTree.ECmdSelection.nodeExpand, bMultiNodeSelection Or bNodeHasKey)
			cmSelection.SetCmdEnableState(CTree.ECmdSelection.nodeContract, bMultiNodeSelection Or bNodeHasKey)

			cmSelection.SetCmdEnableState(CTree.ECmdSelection.nodeKey, bNodeHasKey)


			cmSelection.SetCmdEnableState(CTree.ECmdSelection.manualCatagorizationAdd, bNodeHasKey)
			cmSelection.SetCmdEnableState(CTree.ECmdSelection.manualCatagorizationRemove, bNodeHasKey)

			cmSelection.SetCmdEnableState(CTree.ECmdSelection.nodeExpandNode, bNodeHasKey)
			cmSelection.SetCmdEnableState(CTree.ECmdSelection.nodeContractNode, bNodeHasKey)



			' Send-to-solo follows whether the current rack is solo bound.
			cmSelection.SetCmdEnableState(CTree.ECmdSelection.sendToSolo, p_bIsSoloBound)

		End If

	End Sub
#End Region


#Region " selections "

#Region " Type qualifiers  "
	Public ReadOnly Property p_bIsSoloBound() As Boolean
		Get
			' Reads the current rack, so after Unbind it reflects the freshly created empty rack.
			Return m_zNodes.p_bSoloBinding
		End Get
	End Property
#End Region

#End Region

	Public Sub SetCharacterEntryLocationFromNodeAndBe(ByVal nodeAt As CNode, ByVal exactOffset As Integer, Optional ByVal SetPermanentX As CTree.ESetPermanentX = ESetPermanentX.Yes)

        ' Wraps the node and offset into a CAt; by default the caret's X is also remembered as the
        ' permanent X.
        SetCharacterEntryLocation(New CAt(nodeAt, exactOffset), SetPermanentX)

    End Sub

	Public Function AddSelectedContentToNodeListImg(ByVal nli As Myrtf_NoteTree.CNoteListImg) As Boolean

		' Defaults to False, which is returned when there is no selection or its type is neither
		' Content nor Nodes.
		AddSelectedContentToNodeListImg = False
		If Not m_Selection Is Nothing Then
			Dim ib As Integer
			Select Case m_Selection.m_selectionType
				Case ESelectionType.Content
					' the role of auxniliary notes with nodes
					'DO NOT copy auxilliary notes. Must use CANNED 'Insert' command to include with explicit nodes.

                    Dim zNodes As CRackOfNodes = Nodes
                    Dim ep_t As CEndPoint = m_Selection.m_epTop
                    Dim ep_b As CEndPoint = m_Selection.m_epBottom
                    Dim ia As Integer = ep_t.m_indexAt

                    ' get beoffset of first part of ep_t into first node in sub selection... ...iIb

                    'ia = idex of first selected node.
                    ' ep_t.m_beoffset = offset to element in this node from beibnning of note
                    Dim node_a As CNode = m_Selection.m_epTop.GetNodeAt(Me)

                    ' The top endpoint's be offset is converted into a content offset within the
                    ' first node; only the first note image starts there.
                    ib = node_a.BeToCe(ep_t.p_epLast.m_beOffset, Nothing, Nothing, Nothing)

                    ' --------------------------------------------------------------------
                    ' first note  (may be the only note)
                    '		-the portion starting from ep_t.be_offset
                    'middle nodes
                    '		-the entire note
                    'last note
                    '		-the portion from the start of the note up to be_offset8
                    ' --------------------------------------------------------------------
                    For ia = ia To ep_b.m_indexAt - 1

                        ' make into odd or attempted even start be only for first note
                        nli.m_zSubNotes.Add( _
                            New Myrtf_NoteTree.CNoteImg(zNodes(ia).m_noteBoundTo, ib))
                        ib = 0
                    Next

                    ' When top and bottom share one index the loop is empty, so this single add
                    ' gets the converted top offset and covers the one-note case. The bottom
                    ' endpoint limits how much of the last node is taken.
                    nli.m_zSubNotes.Add( _
                        New Myrtf_NoteTree.CNoteImg(zNodes(ep_b.m_indexAt), ep_b, ib))
                    ib = 0

                    ' Only content selections mark the image list sticky; node selections leave
                    ' the flag alone.
                    nli.m_bSticky = True
					Return True

				Case ESelectionType.Nodes
					With m_Selection.m_rnSelectParent
						For Each bit As CNodeSelectiongBit In m_Selection.m_zNodeSelectiongBits
							' Each selection bit is an inclusive index range within the selected
							' parent list, and every node in it is copied whole.
							For ib = bit.m_indexTop To bit.m_indexBottom
								nli.m_zSubNotes.Add( _
									New Myrtf_NoteTree.CNoteImg(.Item(ib).m_noteBoundTo))
							Next
						Next
					End With
					Return True
			End Select
		End If

	End Function

    Public Function CopySelectionToSerializableObject(ByRef sTextVersion As String) As Myrtf_NoteTree.CSerializableBuffer

        Dim nli As New Myrtf_NoteTree.CNoteListImg
        Dim csoBuffer As CSerializableBuffer = Nothing

        ' If nothing is gathered, Nothing is returned and sTextVersion is left as the caller
        ' passed it.
        AddSelectedContentToNodeListImg(nli)

        If nli.m_zSubNotes.Count > 0 Then
            ' >>--------------------------write out 'structured 'object------------------------------<<
            Dim mstream As New System.IO.MemoryStream
            Dim bw As New System.IO.BinaryWriter(mstream)
            ' Keys are cleared before the image list is written, so the binary form carries no
            ' note keys.
            nli.ClearKeys()
            nli.WriteToBw_io(bw)
            csoBuffer = New CSerializableBuffer("NodeImgList", mstream.GetBuffer)

            ' >>--------------------------write out 'flat text version ------------------------------<<
            Dim zParagraphs As New Collection(Of String)

    	    '  Collect into 'zParagraphs' the paragraphs one for each image entry
            nli.GetCollectionOfParagraphs(zParagraphs, 0)

            ' Paragraphs are joined with CRLF between them and none after the last, so a, b, c
            ' becomes a CRLF b CRLF c. No paragraphs give an empty array and an empty string.
            Dim asParagraphs(zParagraphs.Count - 1) As String
			Dim j As Integer = 0
            For Each sParagraph As String In zParagraphs
                If Not j = zParagraphs.Count - 1 Then
					sParagraph = sParagraph & vbCrLf
				End If
				asParagraphs(j) = sParagraph
                j += 1
            Next
            sTextVersion = String.Concat(asParagraphs)

        End If

        Return csoBuffer
    End Function
    ''' <summary>
    ''' Covers every note of the note source, not only the selection. Each note's content is
    ''' converted at level 0, the results are joined with CRLF between them, and an empty source
    ''' yields an empty string.
    ''' </summary>
    Public Function GetTextVersion() As String
        Dim zSerialize As New Collection(Of String)

        '  Collect into 'zSerialize' the paragraphs
        For Each noteDest As CNote In m_NoteSource.Notes
            zSerialize.Add(ModNotes.GetTextVersion(noteDest.p_zContent, 0))
        Next

        Dim asSerialize(zSerialize.Count - 1) As String
		Dim j As Integer = 0
        For Each s As String In zSerialize
            If Not j = zSerialize.Count - 1 Then
				s = s & vbCrLf
            End If
            asSerialize(j) = s
            j += 1
        Next

        Return String.Concat(asSerialize)

    End Function
#Region " Invalidation "

    Public Sub InvalidateNodesParentSubList(ByVal nd As CNode)
        ' deals with nodes parent
        If nd.p_bIsVallid Then
            Dim zNodes As CRackOfNodes
            zNodes = nd.p_nodesParent
            If Not zNodes Is Nothing Then
                Invalidate(zNodes.p_cRect)
            End If
        End If
    End Sub
    Public Sub InvalidateCaretEntryPointList()

        If Not m_natCaret Is Nothing Then
            InvalidateNodesParentSubList(m_natCaret.m_nodeAt)
        End If

    End Sub
#End Region

#Region " Character Entry point "
    Public Sub ClearCharEntryPoint()

        ' The old caret's list is invalidated before the caret is dropped, so that list repaints
        ' without it.
        InvalidateCaretEntryPointList() ' redraw without it
        m_natCaret = Nothing
        ClearCaret(Nothing)

    End Sub
    ''' <summary>
    ''' Doesn't check that its being set to anything new - you can force redraw by
    ''' callingg this with the same param
    ''' </summary>
    ''' <param name="nat"></param>
    ''' <remarks></remarks>
    Public Sub SetCharacterEntryLocation(ByVal nat As CAt, Optional ByVal SetPermanentX As CTree.ESetPermanentX = ESetPermanentX.Yes)

        ' Invalidating before and after the assignment repaints both the list the caret leaves and
        ' the one it enters, which may differ.
        InvalidateCaretEntryPointList()

        m_natCaret = nat

        InvalidateCaretEntryPointList() 'redraw with it

        EnsureCaretAt(nat)

        If SetPermanentX = ESetPermanentX.Yes Then
            ' With Yes the caret point's X is stored as the permanent X; with No the previously
            ' stored X is kept. nat must not be Nothing here, since its node is read.
            m_dAtPermanentX = nat.m_nodeAt.GetScdFromBe(nat.m_beAt).X
        End If

        EnsureCaretVisible()
        ReviewCmdEnablings()

    End Sub

#End Region

#Region " Misc text property list characterizations "
    Friend Enum EEnsureAlleastOneBlock
        No
        Yes
    End Enum
    ''' <summary>
    ''' Keeps the non-empty contents of both lists in order, first list then second. If everything
    ''' was empty and Yes was asked for, a single empty text content is added so the caller always
    ''' gets at least one block.
    ''' </summary>
    Friend Function MergeContentLists( _
		ByVal z1st As Collection(Of Myrtf_NoteTree.IContent), _
		ByVal z2nd As Collection(Of Myrtf_NoteTree.IContent), _
		ByVal EnsureAlleastOneBlock As CTree.EEnsureAlleastOneBlock) As Collection(Of Myrtf_NoteTree.IContent)

        Dim z As New Collection(Of Myrtf_NoteTree.IContent)
        Dim content_Rtf As Myrtf_NoteTree.IContent
        Dim content_2 As Myrtf_NoteTree.IContent

        For Each content_Rtf In z1st
            If Not content_Rtf.p_bIsEmpty() Then
                z.Add(content_Rtf)
            End If
        Next

        For Each content_2 In z2nd
            If Not content_2.p_bIsEmpty() Then
                z.Add(content_2)
            End If
        Next

        If z.Count = 0 And EnsureAlleastOneBlock = CTree.EEnsureAlleastOneBlock.Yes Then
            z.Add(New Myrtf_NoteTree.CContent_Text(""))
        End If
        Return z
    End Function
    ''' <summary>
    ''' Flags are only ever set to True, never reset, so callers must start them at False. Allign,
    ''' Hang and Indent count as note properties, and any other name counts as content; for example
    ''' Indent plus Bold sets both flags.
    ''' </summary>
    Public Shared Sub CharacterizePropValse(ByVal zProperties As Collection(Of CPropertyValue), ByRef bNoteProps As Boolean, ByRef bContent As Boolean)
        Dim ppv As CPropertyValue

        For Each ppv In zProperties
            With ppv
                Select Case .m_sProperty
                    Case "Allign", "Hang", "Indent"
                        bNoteProps = True
                    Case Else
                        bContent = True
                End Select
            End With
        Next
    End Sub
#End Region

End Class
End Namespace
