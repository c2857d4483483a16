' Declares the shared contracts of the node view: delegates for text queries and URL clicks, the
' node-list container and node-parent interfaces, the node flag and selection-record types, and
' the block and mouse-captor interfaces. A container raises Event_NodeAdded, Event_NodeRemoved and
' Event_SubNodesCleared, and it exposes its nodes, notes and parent tree. An IBlock carries layout
' members, a Render call and mouse members. Its OnMouseDown returns an IMouseCaptor, the type that
' declares OnMouseMove, OnMouseUp and RenderCursor.
Imports System
Imports System.Drawing
Imports IXTETO.Storage

Namespace MyRtf_NodeView

#Region "General Enums/Interfaces/Delegates"

    ''' <summary>
    ''' This is a separate type from the same-named delegate in UI_General; the two live in
    ''' different namespaces, so a variable declared as one is not declared as the other even though
    ''' their signatures match.
    ''' </summary>
    Friend Delegate Sub EventType_QueryText(ByVal sender As Object, ByVal e As CEventArgs_QueryText)
    ''' <summary>
    ''' It is Public, unlike the other delegates here, so it can appear in members that are visible
    ''' outside the assembly.
    ''' </summary>
    Public Delegate Sub Eventtype_UrlClicked(ByVal sender As Object, ByVal e As CEventArgs_URL)

    Friend Interface INodelistContainer
        Sub Event_NodeAdded(ByVal Node As CNode)
        Sub Event_NodeRemoved(ByVal Node As CNode)
        Sub Event_SubNodesCleared()
        ReadOnly Property p_zNotes() As IXTETO.Myrtf_NoteTree.CRackOfNotes
        ReadOnly Property p_iNetRelScale() As Integer
        ReadOnly Property p_Nodes() As CRackOfNodes
        ReadOnly Property p_notesBoundSublist() As IXTETO.Myrtf_NoteTree.CRackOfNotes 'A fudge for some edge cases.
        Sub PropogateResizeWarningBackToRoot()
        Sub PropogateVirticalResizeBackToRoot()
        Function GetIndentSlowly() As Integer
        ReadOnly Property p_skeySoleReqiredNode() As String 'When populated the node containing the note loading this "required" will locked so that the children can freely load and unload.
        Property p_bIsVallid() As Boolean
        ReadOnly Property p_treeParent() As CTree
    End Interface

    Friend Interface INodeParent
        ReadOnly Property p_Node() As CNode
    End Interface

    ''' <summary>
    ''' The values are explicit: ClosedDummy is 3, which equals Open Or Closed, so a bitwise test
    ''' such as (flags And Open) &lt;&gt; 0 is also true for ClosedDummy; compare with = when the
    ''' exact state matters.
    ''' </summary>
    Friend Enum FNodeFlags
        None = 0
        Open = 1
        Closed = 2
        ClosedDummy = 3
    End Enum

    Friend Interface ISelectionRecord
        ReadOnly Property p_type() As ESelRecType
        Sub Apply(ByVal tree As CTree)
    End Interface

    Friend Interface IBlock

        'Only valid when rendering Content blocks.

        ReadOnly Property p_FontDesc() As IXTETO.modRtf.CFontDesc
        ''' <summary>
        ''' scsPtAt is passed ByRef, so whatever point the implementation leaves in it is what the
        ''' caller sees after the call returns; scsRectFace is passed by value.
        ''' </summary>
        Sub Render(ByVal friFace As CFaceRenderInfo, ByVal scsRectFace As Rectangle, ByRef scsPtAt As Point)

        '=======================================================================================================
        'Layout
        '=======================================================================================================
        ReadOnly Property p_bIsFirstOnLine() As Boolean
        Property p_bIsLastOnLine() As Boolean
        ReadOnly Property p_scWidth() As Integer
        ''' <summary>
        ''' GetBeFromScOffset and GetScOffsetFromBe both take a Graphics and an EDisplayStyle, so a
        ''' caller must supply a Graphics to convert in either direction between an sc offset and an
        ''' exact position.
        ''' </summary>
        Function GetBeFromScOffset(ByVal g As Graphics, ByVal scAt As Integer, ByVal RenderDest As IXTETO.UI_General.EDisplayStyle) As Integer
        ReadOnly Property p_exactLen() As Integer
        Function GetScOffsetFromBe(ByVal g As Graphics, ByVal exactAt As Integer, ByVal RenderDest As IXTETO.UI_General.EDisplayStyle) As Integer
        ReadOnly Property p_bChopped() As Boolean
        '=======================================================================================================
        'End-Layout
        '=======================================================================================================


        '=======================================================================================================
        'Mouse
        '=======================================================================================================
        ReadOnly Property p_contentBound() As IXTETO.Myrtf_NoteTree.IContent
        Property p_LineInfo() As CLineInfo
        ReadOnly Property p_scHeight() As Integer
        Function OnMouseDown(ByVal e As MouseEventArgs, ByVal MouseArgs As IXTETO.MyRtf_NoteTree.CMouseArgs) As IMouseCaptor
        Function OnDblClik(ByVal MouseArgs As IXTETO.MyRtf_NoteTree.CMouseArgs) As Boolean
        ReadOnly Property p_scDrop() As Integer 'Used to calculate the max drop amongst the blocks on a line.
        ''' <summary>
        ''' As the Default property, it can be read without its name, as block(rect, pt), giving the
        ''' cursor for scAt with the block's rectangle passed in.
        ''' </summary>
        Default ReadOnly Property p_MouseOverCursor(ByVal scsBlockRect As Rectangle, ByVal scAt As Point) As System.Windows.Forms.Cursor
        ReadOnly Property p_scBottom() As Integer 'Summing the max drop and height gives you the bottom of the block relative to the line-top.
        '=======================================================================================================
        'End-Mouse
        '=======================================================================================================

    End Interface

    Friend Interface IMouseCaptor
        Sub OnMouseMove(ByVal e As system.Windows.Forms.MouseEventArgs, ByVal MouseArgs As IXTETO.MyRtf_NoteTree.CMouseArgs)
        Sub OnMouseUp(ByVal e As MouseEventArgs, ByVal MouseArgs As IXTETO.MyRtf_NoteTree.CMouseArgs)
        Sub RenderCursor(ByVal g As Graphics)
    End Interface

#End Region

End Namespace
