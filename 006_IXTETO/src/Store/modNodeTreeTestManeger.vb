' Holds store-wide keys and command registration, the event and action arguments of the node tree,
' and the text and binary forms of tree paths and element-instance descriptors, plus two routines
' that build and then reshape a test data design. CTreeNodePath stores a node's chain of names
' from the root as a linked list, writes it as backslash-joined text, and later walks a tree by
' those names to find the node again. CEiidDescriptorList and CEiidDescriptor turn element
' instance identities into slash- and backslash-delimited text that the action args carry, and
' CActArg_StartNodeDrag joins a path and such a list with "?". CTreeExpansionRec takes a snapshot
' of which nodes were expanded or selected and replays it, stopping at the first open that does
' not return OK. Change_DataDesign1 looks up types by the names that MakeTestTypes_1 creates, so
' it has to run after it.
Option Strict Off
Option Explicit On
Imports TestScript
Imports System.IO
Imports IXTETO.UI_General
Imports IXTETO.UI_Page
Imports IXTETO.UI_Commands
Imports IXTETO.general
Imports IXTETO.Store
Imports IXTETO.Element
Imports IXTETO.UI_DataDesign
Imports IXTETO.calc
Namespace Store
    Friend Module modNodes
        Friend Const k_skeyword_Page As String = "ParentPage"
        Friend Const k_skeyword_ParentGrid As String = "ParentGrid"
        Friend Const k_sPropDef_Row As String = "Row"
        Friend Const k_skeyword_RowAbove As String = "RowAbove"
        Friend Const k_skeyword_ColSummaries As String = "Summaries"
        Friend Const k_sToolBarGroup_Focus As String = "focus"
        Friend Const k_sToolBarGroup_Focus1 As String = "focus1"
        Friend Const k_sToolBarGroup_Focus2 As String = "focus2"
        Friend Const k_sTag_HiddenElementType As String = "Tag_HiddenElementType"
        Friend Const k_sDataType_Element As String = "IxtetoElement"
        Friend Const k_sTag_OverrideHiddenForParent As String = "ParentOverrideHidden"
        Friend Const k_sTag_NonDeletable As String = "NotDeletable"
        Friend Const k_sTag_System As String = "Tag_System"
        Friend Const k_sTag_NotTargetable As String = "NotTargetable"
        Friend Const k_sTag_EnumerationTable As String = "Enumeration"
        Friend Const k_sTag_UserFriendly As String = "Tag_UseFriendly"
        Friend Const k_sTag_NonUserEditable As String = "Tag_NonUserEditable"
        Friend Const k_uidEt_DbInfo As Long = 190800706950005674
        Friend Const k_sTag_NotListedAsPossibleTableType As String = "Tag_NonListable"
        Friend Const k_sTag_NotAsExplicitAgrRefType As String = "Tag_NonAgrRef"
        Friend Const k_sCmdMngrId_ActionQue As String = "ActionQue"
        Friend Const k_sCmdMngrId_SubTable As String = "SubTable"
        Friend Const k_sCmdMngrID_Search As String = "Search"

        ''' <summary>
        ''' Unlike the Const members above, these are plain fields, so their values can be
        ''' reassigned at run time.
        ''' </summary>
        Friend k_stag_UserRoot As String = "sTagUserRootType"
        Friend k_uidEt_UserObjectRoot As Long = 267
        Friend k_sEtUserObjectRoot As String = "Tables"
        Friend k_sField_System_UserObjectRoot As String = "Tables"
        Friend k_sUserObjectRoot_Title As String = "Tables"


        ''' <summary>
        ''' Builds two command managers and registers each one with the repository: UndoRedo, whose
        ''' Undo and Redo are bound to Ctrl+Z and Ctrl+Y, and Search, which has a single Search
        ''' command and no shortcut.
        ''' </summary>
        Friend Sub RegisterCmdManagers(ByVal cmr As CCmdManager_Repository)
            Dim cmgr As CCmdManager = New CCmdManager(Nothing, k_sCmdMngrId_ActionQue, "UndoRedo", GetType(ECmdsActionQue))
            cmgr.aAddCommand("Undo", ECmdsActionQue.Undo, -1, ECmdType.Click, Keys.Z Or Keys.Control, "")
            cmgr.aAddCommand("Redo", ECmdsActionQue.Redo, -1, ECmdType.Click, Keys.Y Or Keys.Control, "")
            cmr.RegisterCmdManager(cmgr, "")

            ' The variable is reused for the second manager once the first has been handed to
            ' RegisterCmdManager.
            cmgr = New CCmdManager(Nothing, k_sCmdMngrID_Search, k_sCmdMngrID_Search, GetType(ECmdsSearch))
            cmgr.aAddCommand(k_sCmdMngrID_Search, ECmdsSearch.Search, -1, ECmdType.Click, Keys.None, "")
            cmr.RegisterCmdManager(cmgr, "")
        End Sub


    End Module
End Namespace

Namespace Store
    Public Module [global]
        Friend Const k_sExtFilter_Element As String = "Row(*.ele)|*.ele"
        Friend Const k_sExtFilter_CSV As String = "CSV(*.csv)|*.csv"
        Public Const k_sExtFilter_text As String = "Text(*.txt)|*.txt"
        Friend Const k_sfield_User_Id As String = "id"
        Friend Const k_sfield_User_Powers As String = "powers"
        Friend Const k_sField_ScopeField As String = "ScopeField"
        Friend Const k_iMaxUndoRedoListSize As Integer = 100
        Friend Const g_estatePermissionForAllSecureStates As Integer = -9191919
        Friend Const k_sIxtetoRegKeyPrefix As String = "IXTETO"

        ''' <summary>
        ''' The check runs on the container of the element, not the element itself, so a delete
        ''' passes when the containing row is loaded.
        ''' </summary>
        Friend Function gIsOKtoOpenDelOn(ByVal eiidChange As CEIID) As CResult
            Return gIsOKtoOpenChangeOn(eiidChange.p_e.p_eiidContainer)
        End Function

        ''' <summary>
        ''' Shows only the result's message text, in an exclamation-style box with the given title.
        ''' </summary>
        Friend Sub gReportNodeErrorToUser(ByVal r As CResult, ByVal sTitle As String)
            MyMsgBox(r.p_sMessage, MsgBoxStyle.Exclamation, sTitle, Nothing)
        End Sub
        ''' <summary>
        ''' Returns a CResult carrying a message when the row is not occupied, and a CResult built
        ''' with no arguments when it is.
        ''' </summary>
        Friend Function gIsOKtoOpenChangeOn(ByVal eiidChange As CEIID) As CResult
            If Not eiidChange.p_bIsOccupied Then
                Return New CResult("Can not open a change on an unloaded row.")
            End If
            Return New CResult()
        End Function

    End Module
End Namespace

Namespace UI_NodeTree
    Partial Friend Class CEvantArgs_InsituEditPageCreated
        Inherits System.EventArgs
        Friend m_pageInsitu As WPage_Paras

        Sub New(ByVal pageInsitu As WPage_Paras)
            m_pageInsitu = pageInsitu
        End Sub

    End Class

    ''' <summary>
    ''' Each constructor sets only one of the two fields and leaves the other Nothing, so a handler
    ''' has to check which one was filled.
    ''' </summary>
    Friend Class CEvantArgs_TreeView
        Inherits System.EventArgs

        Friend m_eiidSelected As CEIID
        Friend m_rcldSelected As CRecursiveCompListDef
        Sub New(ByVal eiidSelected As CEIID)
            m_eiidSelected = eiidSelected
        End Sub

        Sub New(ByVal rcldSelected As CRecursiveCompListDef)
            m_rcldSelected = rcldSelected
        End Sub
    End Class
    Friend Class CActArg_EiidDescriptorList
        Inherits CActArg
        Public Overrides ReadOnly Property p_sType() As String
            Get
                Return "EiidDescriptorList"
            End Get
        End Property

        Friend m_EiidDescriptorList As CEiidDescriptorList
        ''' <summary>
        ''' Appends the descriptor list's text after whatever the base class wrote; nothing beyond
        ''' the base class's output goes to bw.
        ''' </summary>
        Public Overrides Sub WriteToTextAndBw(ByRef sText As String, ByVal bw As BinaryWriter)
            MyBase.WriteToTextAndBw(sText, bw)
            m_EiidDescriptorList.WriteToText(sText)
        End Sub
        Sub New(ByVal EiidDescriptorList As CEiidDescriptorList)
            m_EiidDescriptorList = EiidDescriptorList
        End Sub
        Sub New(ByVal sText As String, ByVal br As BinaryReader)
            MyBase.New(sText, br)
            ' The whole sText is parsed as a descriptor list in the "gid/desc/desc/" form that
            ' WriteToText produces.
            m_EiidDescriptorList = New CEiidDescriptorList(sText)
        End Sub
    End Class
    ''' <summary>
    ''' Its text form is "path?list". For example, path R\A with a list of gid G and one descriptor
    ''' T\5\3\7 gives "R\A?G/T\5\3\7/".
    ''' </summary>
    Friend Class CActArg_StartNodeDrag
        Inherits CActArg

        Public Overrides ReadOnly Property p_sType() As String
            Get
                Return "StartNodeDrag"
            End Get
        End Property
        Friend m_NodeTreePath As CTreeNodePath
        Friend m_EiidDescriptorList As CEiidDescriptorList
        Public Overrides Sub WriteToTextAndBw(ByRef sText As String, ByVal bw As BinaryWriter)
            MyBase.WriteToTextAndBw(sText, bw)
            ' When the path is Nothing it is skipped but the "?" is still written, so the reader
            ' finds the separator at index 0 and builds a path with an empty name.
            If Not m_NodeTreePath Is Nothing Then _
                m_NodeTreePath.AddToString(sText)
            sText &= "?"
            m_EiidDescriptorList.WriteToText(sText)
        End Sub
        Sub New(ByVal node As CNode, ByVal EiidDescriptorList As CEiidDescriptorList)
            m_NodeTreePath = New CTreeNodePath(node)
            m_EiidDescriptorList = EiidDescriptorList
        End Sub
        Sub New(ByVal sText As String, ByVal br As BinaryReader)
            MyBase.New(sText, br)
            ' The split happens at the first "?", so a node name that contained "?" would move the
            ' boundary between path and list.
            Dim iStart As Integer = sText.IndexOf("?"c)
            Dim s As String
            Dim sNodeId As String = sText.Substring(0, iStart)
            s = sText.Substring(iStart + 1)
            m_NodeTreePath = New CTreeNodePath(sNodeId)
            m_EiidDescriptorList = New CEiidDescriptorList(s)
        End Sub
    End Class
    Friend Class CActArg_NodeTreePath
        Inherits CActArg

        Public Overrides ReadOnly Property p_sType() As String
            Get
                Return "NodeTreePath"
            End Get
        End Property
        Friend m_NodeTreePath As CTreeNodePath
        Public Overrides Sub WriteToTextAndBw(ByRef sText As String, ByVal bw As BinaryWriter)
            MyBase.WriteToTextAndBw(sText, bw)
            If Not m_NodeTreePath Is Nothing Then _
                m_NodeTreePath.AddToString(sText)
        End Sub
        Sub New(ByVal NodeTreePath As CTreeNodePath)
            m_NodeTreePath = NodeTreePath
        End Sub
        ''' <summary>
        ''' Empty text leaves m_NodeTreePath as Nothing, and p_sDescription then reports
        ''' "EmptyPath".
        ''' </summary>
        Sub New(ByVal sText As String, ByVal br As BinaryReader)
            MyBase.New(sText, br)
            Dim bDescInited As Boolean = False
            'this is ridiculus. The string in MySelef serialization can be empty
            If sText <> "" Then
                m_NodeTreePath = New CTreeNodePath(sText)
                bDescInited = True
            End If

        End Sub
        Public Overrides ReadOnly Property p_sDescription() As String
            Get
                If Not m_NodeTreePath Is Nothing Then
                    Return m_NodeTreePath.p_sDescription
                Else
                    Return "EmptyPath"
                End If
            End Get
        End Property
    End Class
    ''' <summary>
    ''' A singly linked path. Each instance holds one level's node name, and m_ntpChild holds the
    ''' path from the next deeper level, so the head is the root.
    ''' </summary>
    Friend Class CTreeNodePath
        Private m_ntpChild As CTreeNodePath
        Private m_sName As String

        ''' <summary>
        ''' Walks up through p_nodeParent and inserts each node at the front, so the list runs from
        ''' root to leaf. For a leaf B under A under root R, the list is R, A, B and the path is
        ''' R\A\B. Init reads the enumerator's current item, so node has to be a non-Nothing
        ''' CTreeNode.
        ''' </summary>
        Sub New(ByVal node As CNode)
            Dim al As New ArrayList
            Dim e As IEnumerator
            While Not node Is Nothing
                al.Insert(0, node)
                node = node.p_nodeParent
            End While
            e = al.GetEnumerator
            e.MoveNext()
            Init(e)
        End Sub

        ''' <summary>
        ''' Expects the enumerator to be on an item. It takes that item's Text as this level's name,
        ''' then moves on and, if an item remains, builds the child from the same enumerator,
        ''' recursing once per deeper level.
        ''' </summary>
        Friend Sub Init(ByVal eTn As IEnumerator)
            Dim tn As CTreeNode = CType(eTn.Current, CTreeNode)
            m_sName = tn.Text
            If eTn.MoveNext Then
                m_ntpChild = New CTreeNodePath(eTn)
            End If
        End Sub

        Sub New(ByVal eTn As IEnumerator)
            Init(eTn)
        End Sub
        ''' <summary>
        ''' Scans the top-level nodes for the first whose text equals this level's name, ignoring
        ''' case, then goes down from that match. It returns Nothing when no top-level node matches.
        ''' </summary>
        Function GetTarget(ByVal tnc As CRackOfNodes) As CTreeNode
            Dim tnChild As CTreeNode
            For Each tn As CTreeNode In tnc
                If tn.Text.ToLower = m_sName.ToLower Then
                    tnChild = GetTarget(tn)
                    Return tnChild
                End If
            Next
            Return Nothing
        End Function


        ''' <summary>
        ''' Here tn is taken to match this level already, so only the child's name is looked up
        ''' inside tn. If a lookup gives Nothing, the guard stops the descent and Nothing comes
        ''' back.
        ''' </summary>
        Function GetTarget(ByVal tn As CTreeNode) As CTreeNode
            If Not tn Is Nothing AndAlso Not m_ntpChild Is Nothing Then
                tn = m_ntpChild.GetTarget(tn(m_ntpChild.m_sName))
            End If
            Return tn
        End Function

        ''' <summary>
        ''' Names joined with backslashes from root to leaf, for example R\A\B.
        ''' </summary>
        Friend ReadOnly Property p_sDescription() As String
            Get
                Dim s As String
                If m_ntpChild Is Nothing Then
                    s = m_sName
                Else
                    s = m_sName & "\" & m_ntpChild.p_sDescription
                End If
                Return s
            End Get
        End Property
        ''' <summary>
        ''' Appends the same backslash-joined form as p_sDescription; the string constructor below
        ''' parses it back.
        ''' </summary>
        Friend Sub AddToString(ByRef sText As String)
            sText &= m_sName
            If Not m_ntpChild Is Nothing Then
                sText &= "\"
                m_ntpChild.AddToString(sText)
            End If
        End Sub
        ''' <summary>
        ''' Writes the name followed by a Boolean that says whether a child level follows; the
        ''' BinaryReader constructor reads them back in the same order.
        ''' </summary>
        Friend Sub WriteToBw(ByVal bw As BinaryWriter)
            bw.Write(m_sName)
            If Not m_ntpChild Is Nothing Then
                bw.Write(True)
                m_ntpChild.WriteToBw(bw)
            Else
                bw.Write(False)
            End If
        End Sub
        Sub New(ByVal br As BinaryReader)
            m_sName = br.ReadString
            If br.ReadBoolean Then _
                m_ntpChild = New CTreeNodePath(br)
        End Sub
        ''' <summary>
        ''' Splits at the first backslash and parses the rest recursively. "R\A\B" becomes R with a
        ''' child built from "A\B", so a name that contained a backslash would turn into extra
        ''' levels.
        ''' </summary>
        Sub New(ByVal sDesription As String)
            Dim i As Integer = sDesription.IndexOf("\"c)
            If i >= 0 Then
                m_sName = sDesription.Substring(0, i)
                m_ntpChild = New CTreeNodePath(sDesription.Substring(i + 1))
            Else
                m_sName = sDesription
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Holds a database pseudo gid and an ordered array of descriptors. Its text form is "gid/"
    ''' followed by each descriptor and a "/". The m_ properties below read the first descriptor
    ''' only, and give 0 or "" when the array is empty.
    ''' </summary>
    <Serializable()> Friend Class CEiidDescriptorList
        Public m_aEiidDescriptors() As CEiidDescriptor
        Public m_sDatabasePsudoGid As String = ""


        ''' <summary>
        ''' Lists match only when they have the same length and each descriptor matches the one at
        ''' the same index, so order counts. The gid is not compared.
        ''' </summary>
        Friend Function Compare(ByVal edl As CEiidDescriptorList) As Boolean
            Dim x As Integer
            If m_aEiidDescriptors.Length <> edl.m_aEiidDescriptors.Length Then _
                Return False
            For x = 0 To m_aEiidDescriptors.Length - 1
                If Not m_aEiidDescriptors(x).Compare(edl.m_aEiidDescriptors(x)) Then _
                    Return False
            Next
            Return True
        End Function
        ''' <summary>
        ''' A slash goes after every descriptor, so gid G with one descriptor gives "G/T\5\3\7/".
        ''' </summary>
        Friend Sub WriteToText(ByRef sText As String)
            sText &= m_sDatabasePsudoGid & "/"
            For Each ed As CEiidDescriptor In m_aEiidDescriptors
                ed.WriteToText(sText)
                sText &= "/"
            Next
        End Sub
        ''' <summary>
        ''' The first slash ends the gid. After that, the text up to each next slash becomes a
        ''' descriptor until no slash is left. Tracing "G/T\5\3\7/": gid G, remainder "T\5\3\7/",
        ''' slash at 7 adds one descriptor, remainder "" ends the loop.
        ''' </summary>
        Sub New(ByVal sText As String)
            Dim iStart As Integer
            Dim ed As CEiidDescriptor
            Dim col As New Collection()

            iStart = sText.IndexOf("/"c)
            m_sDatabasePsudoGid = sText.Substring(0, iStart)
            sText = sText.Substring(iStart + 1)
            While iStart >= 0
                iStart = sText.IndexOf("/"c)
                If iStart > 0 Then
                    col.Add(New CEiidDescriptor(sText.Substring(0, iStart)))
                    If iStart < sText.Length Then
                        sText = sText.Substring(iStart + 1)
                    Else
                        iStart = -1
                    End If
                End If
            End While
            ' Copies the collected descriptors, in their parse order, into an array sized to the
            ' count.
            m_aEiidDescriptors = Array.CreateInstance(GetType(CEiidDescriptor), col.Count)
            iStart = 0
            For Each ed In col
                m_aEiidDescriptors(iStart) = ed
                iStart += 1
            Next
        End Sub

        ''' <summary>
        ''' When the eiid has no element type, the array stays Nothing and the gid stays "".
        ''' </summary>
        Sub New(ByVal eiid As CEIID, ByVal sDatabasePsudoGid As String)
            If Not eiid.p_et Is Nothing Then
                m_aEiidDescriptors = Array.CreateInstance(GetType(CEiidDescriptor), 1)
                m_aEiidDescriptors(0) = New CEiidDescriptor(eiid)
                m_sDatabasePsudoGid = sDatabasePsudoGid
            End If
        End Sub

        ''' <summary>
        ''' Allocates iNumEiids empty slots that the caller fills in.
        ''' </summary>
        Sub New(ByVal iNumEiids As Integer, ByVal sDatabasePsudoGid As String)
            m_aEiidDescriptors = Array.CreateInstance(GetType(CEiidDescriptor), iNumEiids)
            m_sDatabasePsudoGid = sDatabasePsudoGid
        End Sub

        ReadOnly Property m_uidElementType() As Long
            Get
                If m_aEiidDescriptors.Length > 0 Then
                    Return m_aEiidDescriptors(0).m_uidElementType
                Else
                    Return 0
                End If
            End Get
        End Property
        ReadOnly Property m_sElementType() As String
            Get
                If m_aEiidDescriptors.Length > 0 Then
                    Return m_aEiidDescriptors(0).m_sElementType
                Else
                    Return ""
                End If
            End Get
        End Property
        ReadOnly Property m_iRec() As Integer
            Get
                If m_aEiidDescriptors.Length > 0 Then
                    Return m_aEiidDescriptors(0).m_iRec
                Else
                    Return 0
                End If
            End Get
        End Property
        ReadOnly Property m_iUniqueId() As Integer
            Get
                If m_aEiidDescriptors.Length > 0 Then
                    Return m_aEiidDescriptors(0).m_iUniqueId
                Else
                    Return 0
                End If
            End Get
        End Property
    End Class
    <Serializable()> Friend Class CEiidDescriptor
        Public m_sElementType As String = ""
        Public m_uidElementType As Long = 0
        Public m_iRec As Integer = 0
        Public m_iUniqueId As Integer = 0

        ''' <summary>
        ''' m_uidElementType is not compared. A match needs only the same type name, record and
        ''' unique id.
        ''' </summary>
        Friend Function Compare(ByVal ed As CEiidDescriptor) As Boolean
            If m_sElementType <> ed.m_sElementType Then _
                Return False
            If m_iRec <> ed.m_iRec Then _
                Return False
            If m_iUniqueId <> ed.m_iUniqueId Then _
                Return False
            Return True
        End Function
        Sub WriteToText(ByRef sText As String)
            sText &= m_sElementType.ToString & "\"
            sText &= m_uidElementType.ToString & "\"
            sText &= m_iRec.ToString & "\"
            sText &= m_iUniqueId.ToString
        End Sub
        ''' <summary>
        ''' Parses the fields in the order WriteToText wrote them. CLng and CInt raise an error when
        ''' a field is not numeric.
        ''' </summary>
        Sub New(ByVal sText As String)
            Dim i As Integer

            i = sText.IndexOf("\"c)
            m_sElementType = sText.Substring(0, i)
            sText = sText.Substring(i + 1)

            i = sText.IndexOf("\"c)
            m_uidElementType = CLng(sText.Substring(0, i))
            sText = sText.Substring(i + 1)

            i = sText.IndexOf("\"c)
            m_iRec = CInt(sText.Substring(0, i))
            sText = sText.Substring(i + 1)

            m_iUniqueId = CInt(sText)

        End Sub
        ''' <summary>
        ''' When the eiid has no element type, every field keeps its default of "" or 0.
        ''' </summary>
        Sub New(ByVal eiid As CEIID)
            If Not eiid.p_et Is Nothing Then
                m_sElementType = eiid.p_et.p_sName
                m_uidElementType = eiid.p_et.m_uid
                m_iRec = eiid.p_iRec
                m_iUniqueId = eiid.p_iUniqueID
            End If
        End Sub

    End Class
    ''' <summary>
    ''' A tree of records that mirrors expanded tree nodes. Each record holds a node id, whether the
    ''' node was expanded and whether it was selected, with sub-records keyed by node id.
    ''' </summary>
    Friend Class CTreeExpansionRec
        Private m_sNodeID As String
        Private m_zSubNodes As New Collection
        Private m_bExpanded As Boolean = False
        Friend m_bSelected As Boolean = False

        ReadOnly Property p_sNodeId() As String
            Get
                Return m_sNodeID
            End Get
        End Property
        Sub New(ByVal sNodeID As String, ByVal bExpanded As Boolean)
            m_sNodeID = sNodeID
            m_bExpanded = bExpanded
        End Sub
        ''' <summary>
        ''' Marks this record as expanded, because a child record can be reached only once its
        ''' parent is open. A Collection raises an error if a sub-node id is added twice.
        ''' </summary>
        Friend Function AddSubNode(ByVal sNodeID As String, ByVal bExpanded As Boolean) As CTreeExpansionRec
            m_bExpanded = True
            Dim ter As New CTreeExpansionRec(sNodeID, bExpanded)
            m_zSubNodes.Add(ter, ter.p_sNodeId)
            Return ter
        End Function
        ''' <summary>
        ''' Takes a snapshot of a live node: its text, its expansion state and, only when it is
        ''' expanded, one record per child, keyed by p_sKey.
        ''' </summary>
        Sub New(ByVal tnHost As CTreeNode)
            m_sNodeID = tnHost.Text
            m_bExpanded = tnHost.IsExpanded
            If m_bExpanded Then
                Dim tnChild As CTreeNode
                For Each tnChild In tnHost.Nodes
                    m_zSubNodes.Add(New CTreeExpansionRec(tnChild), tnChild.p_sKey)
                Next
            End If
        End Sub
        ''' <summary>
        ''' Selects the host if it was selected, expands it if it was expanded, then replays each
        ''' sub-record in order. The first result that is not OK stops the loop and is returned.
        ''' </summary>
        Friend Function Apply_try(ByVal tnHost As CTreeNode) As ETryOpenResult
            Dim result As ETryOpenResult = ETryOpenResult.OK
            If m_bSelected Then _
                tnHost.m_tvParent.SelectedNode = tnHost
            If m_bExpanded Then
                result = tnHost.Expand_try()
            End If
            If result = ETryOpenResult.OK Then
                Dim ter As CTreeExpansionRec
                For Each ter In m_zSubNodes
                    Dim bAppliedToSubnode As Boolean = False
                    Dim tnChild As CTreeNode = tnHost.Nodes(ter.m_sNodeID)
                    'Don't know why the next line blows up with a type conversion error. Question is could the sub element have been
                    'closed by user? Or will the value of tnChild be set to nothing by the above statement? The answer seems to be
                    'a clear no. No value is assigned.
                    'NOTE: I have not been able to duplicate this error since putting in the correct statement just above.
                    'Keep an eye on it.                
                    If Not tnChild Is Nothing Then
                        result = ter.Apply_try(tnChild)
                        If result = ETryOpenResult.OK Then _
                            bAppliedToSubnode = True
                    End If
                    ' When no matching child was found and nothing has failed yet, the host is
                    ' expanded and the same sub-record is applied to the host itself.
                    If Not bAppliedToSubnode And result = ETryOpenResult.OK Then
                        tnHost.Expand(EActionSource.Application)
                        result = ter.Apply_try(tnHost)
                    End If
                    If result <> ETryOpenResult.OK Then
                        Exit For
                    End If
                Next
            End If
            Return result
        End Function
    End Class

    Friend Module modNodeTest

        ''' <summary>
        ''' Builds four element types in an image of the data dictionary and tags A and C as
        ''' user-root types. Each of A, B and C gets a key field. Composite-reference lists link A
        ''' to A, C, B and any type, C to D, and D back to A, which forms the cycle A, C, D, A. The
        ''' same four lists are added to the "Tables" user-root type, which must already exist in
        ''' the dictionary.
        ''' </summary>
        Friend Sub MakeTestTypes_1(ByVal store As CStore)
            Dim db As CDataBase = store.m_dbs
            Dim dd As CDataDictionary = db.m_DataDictionary
            Dim ddi As New CDataDictionaryImg(dd, store.m_dbs)

            Dim etNT_A As CElementTypeImg = ddi.AddElementTypeDefImg(New CElementTypeImg("etNT_A_", 51231))
            Dim etNT_B As CElementTypeImg = ddi.AddElementTypeDefImg(New CElementTypeImg("etNT_B_", 51232))
            Dim etNT_C As CElementTypeImg = ddi.AddElementTypeDefImg(New CElementTypeImg("etNT_C_", 51233))
            Dim etNT_D As CElementTypeImg = ddi.AddElementTypeDefImg(New CElementTypeImg("etNT_D_", 51234))

            etNT_A.AddNullTag(k_stag_UserRoot)
            etNT_C.AddNullTag(k_stag_UserRoot)

            etNT_A.AddKeyFieldDefImg("")

            etNT_A.AddFieldDefImg(New CFieldDefImg(New CFieldDescImg("ListOf_A", EDataType.CompRefCol, etNT_A), 0))
            etNT_A.AddFieldDefImg(New CFieldDefImg(New CFieldDescImg("ListOf_C", EDataType.CompRefCol, etNT_C), 0))
            etNT_A.AddFieldDefImg(New CFieldDefImg(New CFieldDescImg("ListOf_B", EDataType.CompRefCol, etNT_B), 0))
            etNT_A.AddFieldDefImg(New CFieldDefImg(New CFieldDescImg("ListOf_Any", EDataType.CompRefCol, CType(0, Long)), 0))

            etNT_B.AddKeyFieldDefImg("")
            etNT_C.AddKeyFieldDefImg("")

            etNT_C.AddFieldDefImg(New CFieldDefImg(New CFieldDescImg("ListOf_D", EDataType.CompRefCol, etNT_D), 0))
            etNT_D.AddFieldDefImg(New CFieldDefImg(New CFieldDescImg("ListOf_A", EDataType.CompRefCol, etNT_A), 0))

            Dim etUORoot As CElementTypeImg = ddi.p_ElementTypeDefImg(k_sEtUserObjectRoot)
            etUORoot.AddFieldDefImg(New CFieldDefImg(New CFieldDescImg("ListOf_A", EDataType.CompRefCol, etNT_A), 0))
            etUORoot.AddFieldDefImg(New CFieldDefImg(New CFieldDescImg("ListOf_C", EDataType.CompRefCol, etNT_C), 0))
            etUORoot.AddFieldDefImg(New CFieldDefImg(New CFieldDescImg("ListOf_B", EDataType.CompRefCol, etNT_B), 0))
            etUORoot.AddFieldDefImg(New CFieldDefImg(New CFieldDescImg("ListOf_Any", EDataType.CompRefCol, CType(0, Long)), 0))

            ' None of the edits above reach the dictionary until this call. It applies them
            ' quietly and shows no errors to the user.
            ddi.ApplyChanges_Att_Vali(store, dd, EVolume.Quiet, General.EErrorDisplayedToUser.No)

        End Sub

        ''' <summary>
        ''' Reshapes the test design in one image. It deletes type B, swaps A's self and any-type
        ''' lists for a solo reference to D, gives C lists of C and A, and gives D a key field and
        ''' two solo references to A, all applied in one call at the end.
        ''' </summary>
        Friend Sub Change_DataDesign1(ByVal store As CStore)
            Dim db As CDataBase = store.m_dbs
            Dim dd As CDataDictionary = db.m_DataDictionary
            Dim ddi As New CDataDictionaryImg(dd, store.m_dbs)
            ddi.DeleteElementTypeImg("etNT_B_")
            Dim etNT_A As CElementTypeImg = ddi.p_ElementTypeDefImg("etNT_A_")
            Dim etNT_C As CElementTypeImg = ddi.p_ElementTypeDefImg("etNT_C_")
            Dim etNT_D As CElementTypeImg = ddi.p_ElementTypeDefImg("etNT_D_")

            etNT_A.RemoveFieldDefImg("Title")
            etNT_A.RemoveFieldDefImg("ListOf_A")
            etNT_A.RemoveFieldDefImg("ListOf_Any")
            etNT_A.AddFieldDefImg(New CFieldDefImg(New CFieldDescImg("SoloOf_D", EDataType.CompRefSolo, etNT_D), 0))
            etNT_C.RemoveFieldDefImg("SoloOf_C")

            etNT_C.AddFieldDefImg(New CFieldDefImg(New CFieldDescImg("ListOf_C", EDataType.CompRefCol, etNT_C), 0))
            etNT_C.AddFieldDefImg(New CFieldDefImg(New CFieldDescImg("ListOf_A", EDataType.CompRefCol, etNT_A), 0))

            etNT_D.AddKeyFieldDefImg("")
            etNT_D.AddFieldDefImg(New CFieldDefImg(New CFieldDescImg("SoloOf_A", EDataType.CompRefSolo, etNT_A), 0))
            etNT_D.AddFieldDefImg(New CFieldDefImg(New CFieldDescImg("SoloOf_A2", EDataType.CompRefSolo, etNT_A), 0))

            ddi.ApplyChanges_Att_Vali(store, dd, EVolume.Quiet, General.EErrorDisplayedToUser.No)

        End Sub
    End Module
End Namespace
