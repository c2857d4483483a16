' Declares the note-tree contracts: the parent callbacks for notes being added, removed or
' cleared, enums for content type, insertion decisions and deletion results, and the IContent
' interface. IContent covers properties, binary persistence through BinaryWriter and BinaryReader,
' block layout, object-level edits, plain-text output and mouse handling. InsertionPermission
' returns an EInsertionPermission for a position and an insertion type.
Option Explicit On 
Imports System.IO

Namespace Myrtf_NoteTree

#Region "General Enums/Interfaces/Delegates"


    Friend Interface IRNotesParent
        Sub Event_NoteAdded(ByVal Node As CNote)
        Sub Event_NoteRemoved(ByVal Node As CNote)
        Sub Event_SubNotesCleared()
        Function GetIndentSlowly() As Integer
    End Interface

    Friend Enum EEndOpenness
        None
        Start
        [end]
        Both
    End Enum

    ''' <summary>
    ''' Check is pinned to 2 and the later members count on from it, so URL is 3, Picture 4, Clip 5
    ''' and Tab 6; no member has the value 1.
    ''' </summary>
    Friend Enum EContentType
        Text = 0
        Check = 2
        URL
        Picture
        Clip
        Tab
    End Enum

    Friend Enum EInsertionPermission
        None
        InsertContBefore
        InsertContAfter
        Split
        GoAhead
    End Enum

    Friend Enum EInsertionType
        [Char]
        Block
    End Enum

#End Region

#Region "Content - Public Interfaces"

    Friend Enum EDeleteContent
        Yes
        No
    End Enum

    Friend Interface IContent
        Sub ApplyProperties(ByVal zProperties As System.Collections.ObjectModel.Collection(Of CPropertyValue))
        Function GetProperties() As System.Collections.ObjectModel.Collection(Of CPropertyValue)
        Property p_FontDesc() As IXTETO.modRtf.CFontDesc
        Sub WriteToBw_io(ByVal w As BinaryWriter)
        Sub ReadFromBr(ByVal r As BinaryReader)
        Sub AddBlocks(ByVal ri As IXTETO.MyRtf_NodeView.CRecacheInfo, ByVal aba As IXTETO.MyRtf_NodeView.CAddBlockArgs, ByRef scdLeft As Double)
        ReadOnly Property p_exactLen() As Integer
        Sub InsertObject(ByVal exactAt As Integer, ByVal value As Object)
        Function DeleteObject(ByVal exactAt As Integer) As EDeleteContent
        ReadOnly Property p_iObjectCount() As Integer
        Function GetObject(ByVal ObjectIndex As Integer) As Object
        ''' <summary>
        ''' Called with no arguments, Copy() hands the implementation a ceFrom of 0 and a ceTo of
        ''' -1, because optional defaults are filled in at the call site.
        ''' </summary>
        Function Copy(Optional ByVal ceFrom As Integer = 0, Optional ByVal ceTo As Integer = -1) As IContent
        Function p_bIsEmpty() As Boolean
        Function GetPlainTextVersion() As String
        Function GetPlainTextVersionCE() As String
        Function ProcessMouseDown(ByVal noteContainer As CNote, ByVal MouseArgs As CMouseArgs) As Boolean
        ''' <summary>
        ''' fd is ByRef, so an implementation can hand a different CFontDesc back to the caller
        ''' along with the permission it returns.
        ''' </summary>
        Function InsertionPermission(ByVal eAt As Integer, ByVal InsertionType As EInsertionType, ByRef fd As IXTETO.modRtf.CFontDesc) As EInsertionPermission
        ReadOnly Property p_bPropertiesDlgAvailable() As Boolean
        ReadOnly Property p_ContentType() As EContentType
        Sub ServiceUserPropertyEditRequest(ByVal treeEdit As IXTETO.MyRtf_NodeView.CTree)
    End Interface


#End Region


End Namespace

Namespace Myrtf_NoteTree
    Public Enum EParaAligh
        Left
        Right
        Mid
    End Enum
    Friend Enum eBase
        Normal
        SubOfBottom
    End Enum
    Friend Enum ESortDirection
        Up
        Down
    End Enum
    Friend Enum EDelTraverseMode
        Pre
        During
        Post
    End Enum
End Namespace
