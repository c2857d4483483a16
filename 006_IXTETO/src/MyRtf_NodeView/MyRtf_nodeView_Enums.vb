' Provides the node view's enumerations for hit testing, selection, rendering passes, scrolling
' and node state, a flag set for currently possible editing commands, a three-coordinate point,
' and CHitResult. A CHitResult is built from a node, a block enumerator index and that block's
' rectangle. Its constructor asks the node to turn the block index into a cell index and a block,
' then takes that block's bound content. It also converts the block rectangle through the node's
' tree parent when one exists, so one object carries every level of the hit.
Namespace MyRtf_NodeView
#Region "Cursor"
    Friend Enum ERowListGetPointResult
        Miss
        Hit
        RanOffTheBottom
    End Enum

    Friend Enum ELineHitType
        OffTop
        OnFace
        OffBottom
    End Enum
#End Region
    Friend Enum ENodeHitBit
        None
        Face
        Expander
        Handle
        Body
    End Enum

    Friend Enum EExpansionType
        Open
        Close
    End Enum

    Friend Enum EDeletionType
        Delete
        Create
    End Enum
    Friend Enum ESelectedState
        None
        Selected
        SelectedOff
    End Enum


    Friend Enum EHeaderSelectionType
        NotSelected
        Before
        WholeNode
        WholeContent
        After
        PartialContent
    End Enum

    Friend Enum EArrowhead
        Right
        Down
    End Enum

    Friend Enum ERowListRenderResult
        OK
        RanOffTheBottom
    End Enum

    Friend Enum EDirection
        Forwards
        Backwards
    End Enum

#Region "Current possible command"
    ''' <summary>
    ''' Each command has its own bit, from Cut at 1 up to Insert_URL at 128. For example, allowing
    ''' Cut and Paste gives 1 Or 4 = 5.
    ''' </summary>
    Public Enum ERtfCmdFlags
        None = 0
        Cut = 2 ^ 0
        Copy = 2 ^ 1
        Paste = 2 ^ 2
        Properties = 2 ^ 3
        Find = 2 ^ 4
        FindNext = 2 ^ 5
        Insert_Pic = 2 ^ 6
        Insert_URL = 2 ^ 7
    End Enum
#End Region

#Region " nodelist / block cursor"
    Friend Enum ELine
        First
        NonFirst
    End Enum

#Region "block sel"
    Friend Enum EFirstOnLine
        Yes
        No
    End Enum

    Friend Enum ESelTravState
        Pre
        Inside
        Post
    End Enum
    Friend Enum EUptoLastWholeLine
        Yes
        No
    End Enum
#End Region

    Friend Enum EFontStyle
        None
        Bold
        Italic
    End Enum

    Friend Enum EBackgroundStatus
        Empty
        Highlighted
        Filled
    End Enum

    Friend Enum EVAmount
        Line
        Page
    End Enum

    Friend Enum EVDirection
        Up
        Down
    End Enum

#End Region

#Region "selection"
    Friend Enum EActualBlockHit
        Unkown
        Yes
        No
    End Enum

    Friend Enum ESelRecType
        None
        Content
        AtExact
        Nodes
    End Enum

    Friend Enum ESpaceMode
        Column
        Froating

    End Enum

    Friend Enum ESelectionType
        None
        Nodes
        Content
    End Enum

    Friend Enum EPostSelection
        No
        Yes
    End Enum


    ''' <summary>
    ''' EPartialSelectinDir matches this list except that it has no ContentAll, so Node is 5 here
    ''' and 4 there; map between them by name.
    ''' </summary>
    Friend Enum ESelectionPart
        None
        ContentStart
        ContentEnd
        ContentBoth
        ContentAll
        Node
    End Enum

    Friend Enum EPartialSelectinDir
        None
        ContentStart
        ContentEnd
        ContentBoth
        Node
    End Enum

    Friend Enum ESelectionState
        NotSelected
        SelectedAllContent
        SelectedPartialContent
        SelectedNode
        SelectedNodeSecondary
        ''' <summary>
        ''' Unkown is last (5), so a default-initialised value is NotSelected, not Unkown.
        ''' </summary>
        Unkown
    End Enum
#End Region

    Friend Enum EPass
        Background
        MiddleGround
        ForeGround
    End Enum
#Region "view setting"

    Friend Enum EResumeAtZeroPolicy
        Allways
        Never
        IfMissed
    End Enum


#End Region
    ''' <summary>
    ''' The flags start at bit 3: ForcedExpansion is 8, Invallid is 16 and SizeComporomized is 32,
    ''' while 0 and bits 0 to 2 have no name.
    ''' </summary>
    Friend Enum ENodeFlags
        ForcedExpansion = 2 ^ 3
        Invallid = 2 ^ 4
        SizeComporomized = 2 ^ 5
    End Enum

    Friend Structure BiPoint
        Friend Xtop As Int32
        Friend Ytop As Int32
        Friend Yline As Int32
    End Structure

    ''' <summary>
    ''' Records where a point landed in the node view: the node, the block and cell indices, the
    ''' bound content, and the block rectangle in two coordinate forms.
    ''' </summary>
    Friend Class CHitResult

        Friend m_node As CNode
        Friend m_NodeHitBit As ENodeHitBit
        Friend m_beHit As Int32 ' block enumerator
        ''' <summary>
        ''' Passed to BeToCe in the constructor and then tested for Nothing; while it stays Nothing,
        ''' m_cHit also stays Nothing.
        ''' </summary>
        Friend m_blkHit As IBlock
        Friend m_ceHit As Int32 'cell enummerator
        Friend m_cHit As IXTETO.Myrtf_NoteTree.IContent
        Friend m_ActualBlockHit As EActualBlockHit

        Friend m_scdrBlock As Rectangle
        ''' <summary>
        ''' For a node with no tree parent this is the same rectangle as m_scdrBlock; otherwise it
        ''' is the parent's DrectToCrect conversion of it.
        ''' </summary>
        Friend m_scsrBlock As Rectangle

        ''' <summary>
        ''' m_NodeHitBit is not set here, so it keeps its default, ENodeHitBit.None.
        ''' </summary>
        Sub New(ByVal node As CNode, ByVal beHit As Int32, ByVal ActualBlockHit As EActualBlockHit, ByVal scdrBlock As Rectangle)
            m_node = node
            m_beHit = beHit
            m_ActualBlockHit = ActualBlockHit
            m_scdrBlock = scdrBlock
            ' This must run before the next line, because m_cHit is read from the m_blkHit that
            ' this call works with.
            m_ceHit = node.BeToCe(beHit, m_blkHit)
            If m_blkHit IsNot Nothing Then m_cHit = m_blkHit.p_contentBound
            If node.p_treeParent IsNot Nothing Then m_scsrBlock = node.p_treeParent.DrectToCrect(scdrBlock) Else m_scsrBlock = scdrBlock
        End Sub


    End Class

End Namespace
