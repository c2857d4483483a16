' Wraps a single tree view in a margined control and presents it to its host as a notebook editor.
' Nearly every editing, clipboard, zoom, font and property command is forwarded to the tree, and
' the tree's action and link-click events are raised again with this control as sender. The record
' center holds the undo/redo history: its events, and every notebook load, drive
' ReviewCmdEnabling, which updates the undo, redo and zoom commands. Content comes in through
' SetNoteBook, reached from binary streams, plain text or test data, and goes out through the
' notebook's binary writer. The class also holds file-type, default-path, temporary-folder, help
' and registry helpers.
Imports IXTETO.Myrtf_NoteTree
Imports IXTETO.MyRtf_NodeView
Imports IXTETO.UI_Commands
Imports IXTETO.UI_General
Imports IXTETO.UI_Page
Imports IXTETO.central
Imports IXTETO.modRtf
Imports RegVerLib
Imports System.Collections.ObjectModel
Imports System.Drawing.Drawing2D


Namespace MyRtf
Partial Friend Class WMyRtf
    Inherits CMargined

#Region "CONSTRUCTION  and  CONSTRUCTION HELPERS"
    ''' <summary>
    ''' The registry name is set before the tree is built because the tree receives this same
    ''' registry object in its constructor.
    ''' </summary>
    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        '-- init the registry system
        Me.m_registry.SetAppName("WaspPad")

        '-- init the uiCommands for the various menu items
        Dim c_menuFile As New CTSMenuItem("File", "File", EEmptyPolicy.Visible)
        ' Each top menu gets its own drop-down strip; only the File menu uses managed item
        ' visibility, while the others keep their items always visible.
        c_menuFile.DropDown = New CMenuStrip(ECmdItemVibility.Managed)

        Dim c_menuEdit As New CTSMenuItem("Edit", "Edit", EEmptyPolicy.Visible)
        c_menuEdit.DropDown = New CMenuStrip(ECmdItemVibility.AllwaysVisible)

        Dim c_menuView As New CTSMenuItem("View", "View", EEmptyPolicy.Visible)
        c_menuView.DropDown = New CMenuStrip(ECmdItemVibility.AllwaysVisible)

        Dim c_menuInsert As New CTSMenuItem("Insert", "Insert", EEmptyPolicy.Visible)
        c_menuInsert.DropDown = New CMenuStrip(ECmdItemVibility.AllwaysVisible)

        Dim c_menuInsertNode As New CTSMenuItem("Insert", "Node", EEmptyPolicy.Visible)
        c_menuInsertNode.DropDown = New CMenuStrip(ECmdItemVibility.AllwaysVisible)

        Dim c_menuHelp As New CTSMenuItem("Help", "Help", EEmptyPolicy.Visible)
        c_menuHelp.DropDown = New CMenuStrip(ECmdItemVibility.AllwaysVisible)

        Dim c_menuSignificant As New CTSMenuItem("Significant", "Significant", EEmptyPolicy.Visible)
        c_menuSignificant.DropDown = New CMenuStrip(ECmdItemVibility.AllwaysVisible)
        ' Right alignment places this menu at the far end of the menu strip.
        c_menuSignificant.Alignment = ToolStripItemAlignment.Right

        '-- allock the controls parented by this
        Me.c_tree = New CTree(Nothing, m_RecordCenter, m_CmdManager_Reposatory, Me.c_timerAutoScroll, Me.m_registry)
        ' Color.Empty on the tree's background leaves the displayed colour to the container.
        Me.c_tree.BackColor = Color.Empty

        '-- parent the controls
        Me.Controls.Add(Me.c_tree)

        '-- set standard screen layout
        Me.c_tree.Dock = DockStyle.Fill
    End Sub

#End Region

#Region "Component Access"

    ''' <summary>
    ''' WithEvents lets the handlers below relay the tree's action and link-click events.
    ''' </summary>
    Private WithEvents c_tree As CTree

#End Region


    '--------------------
    '-- pseudo members
    '--------------------
    Private WithEvents m_CmdManager_Reposatory As CCmdManager_Repository
    ''' <summary>
    ''' The record center holds the undo/redo history; its events trigger ReviewCmdEnabling and its
    ''' change flag backs HasBeenEditedByUser.
    ''' </summary>
    Private WithEvents m_RecordCenter As New CRecordCenter

    '--------------------
    '-- REAL members
    '--------------------

    Private m_registry As New TRegAccess(Of ERegValues)
    ''' <summary>
    ''' The notebook currently bound to the tree; it is set only by SetNoteBook and cleared by
    ''' Unload, and WriteToBr_io writes nothing while it is Nothing.
    ''' </summary>
    Private m_NoteBook As CNoteBook


#Region "Event Handlers"

    ''' <summary>
    ''' Any change to the history or to the alteration state can change whether undo or redo is
    ''' possible, so all three record center handlers refresh command enabling.
    ''' </summary>
    Private Sub m_RecordCenter_Event_AlterationStateChanged(ByVal sender As Object, ByVal e As EventArgs) Handles m_RecordCenter.Event_AlterationStateChanged
        ReviewCmdEnabling()

    End Sub
    Private Sub m_RecordCenter_Event_RecordPlayed(ByVal sender As Object, ByVal e As EventArgs) Handles m_RecordCenter.Event_RecordPlayed
        ReviewCmdEnabling()
    End Sub
    Private Sub m_RecordCenter_Event_RecordStackChanged(ByVal sender As Object, ByVal e As EventArgs) Handles m_RecordCenter.Event_RecordStackChanged
        ReviewCmdEnabling()
    End Sub

    ''' <summary>
    ''' The tree's event is raised again from this control, so hosts subscribe here and not to the
    ''' tree.
    ''' </summary>
    Private Sub c_tree_Event_Action(ByVal sender As Object, ByVal e As EventArgs) Handles c_tree.Event_Action
        OnAction()
    End Sub

    Private Sub c_tree_Event_UrlClicked(ByVal sender As Object, ByVal e As MyRtf_NodeView.CEventArgs_URL) Handles c_tree.Event_UrlClicked
        OnUrlClicked(e)
    End Sub
#End Region

    '---------------------
    '-- force the child item to inherit its style
    '--   the only style at the moment is read/write, but "read" will not be inhereted, it should be place specific UI that makes texts not read/write
    '--     so, a locked object is not just read only, it may also be disabled
    Friend Overrides Property p_DisplayStyle() As EDisplayStyle
        Get
            Return MyBase.p_DisplayStyle
        End Get
        Set(ByVal Value As EDisplayStyle)
            MyBase.p_DisplayStyle = Value
            ' The setter pushes the same style down to the tree so the child always matches this
            ' control.
            c_tree.p_DisplayStyle = Value

        End Set
    End Property


    Public Function RenderOnePage(ByVal iLineStart As Integer, ByVal pxMaxHeight As Integer, ByVal g As Graphics, ByRef iNextLine As Integer) As Integer
        RenderOnePage = 0
        Dim x As Int32
        Dim y As Int32
        ' Prepending the control's location shifts drawing so the tree renders at this control's
        ' place on the page; the matching negative translation after the call restores the
        ' caller's transform.
        g.TranslateTransform(Me.Location.X, Me.Location.Y, MatrixOrder.Prepend)
        x = g.Transform.OffsetX
        y = g.Transform.OffsetY
        ' The result and the next-line value come straight from the tree, so the caller can pass
        ' iNextLine back in as iLineStart for the following page.
        RenderOnePage = c_tree.RenderOnePage(iLineStart, pxMaxHeight, g, iNextLine)
        g.TranslateTransform(-Location.X, -Location.Y, MatrixOrder.Prepend)
    End Function


    Public Overrides Sub SetWinName(ByVal sWinName As String)
        MyBase.SetWinName(sWinName)
        ' The tree gets a name derived from this one, e.g. "main" gives "main.tree".
        c_tree.SetWinName(sWinName & ".tree")
    End Sub

    Public Overrides Sub ClearWinName()
        MyBase.ClearWinName()
        c_tree.ClearWinName()
    End Sub

    Protected Overrides Sub OnEnter(ByVal e As System.EventArgs)
        ' The change flag is reset on each entry, so HasBeenEditedByUser reports only changes made
        ' since the control last received focus.
        m_RecordCenter.ResetChangeFlag()
        MyBase.OnEnter(e)
    End Sub

    Public Function HasBeenEditedByUser() As Boolean
        Return m_RecordCenter.p_bChanged
    End Function


    Public Sub Cmd_Properties()
        Me.c_tree.Cmd_Properties()
    End Sub

    '-- unique to this object
    Public Event Event_UrlClicked As MyRtf_NodeView.Eventtype_UrlClicked
    Public Event Event_Action As EvemtType_None

    Public Sub OnAction()
        RaiseEvent Event_Action(Me, New EventArgs())
    End Sub

    Public Function GetCmdReview() As MyRtf_NodeView.ERtfCmdFlags
        Return c_tree.GetCmdReview()
    End Function

    Public Function GetSelectionReport() As CPropertiesReport
        Return c_tree.GetSelectionReport()
    End Function

    Public Sub Cmd_SetSelectionFontFromUserWithRecord()
        c_tree.Cmd_Font()
    End Sub

#Region "Cmd Copy/XCut/Paste"
    Public Sub Cmd_Copy()
        c_tree.Cmd_Copy()
    End Sub

    Public Sub Cmd_Cut()
        c_tree.Cmd_Cut()
    End Sub

    Public Sub Cmd_Paste()
        c_tree.Cmd_Paste()
    End Sub

#End Region


    Public Sub InsertPictureFromUserWithRecord()

        c_tree.Cmd_InsertPicture()
    End Sub

#Region "InsertContentAtCharter"

    Public Sub AlterSelectionPropertiesWithRecord(ByVal zProperties As Collection(Of CPropertyValue))
        c_tree.AlterSelectionPropertiesWithRecord(zProperties)
    End Sub

    Public Sub ApplyIndentDeltasToSelectionWithRecord(ByVal iDeltaIndent As Int32, ByVal iDeltaHang As Int32)
        c_tree.IndentAtSelectionWithRecord(iDeltaIndent, iDeltaHang)
    End Sub

    Public Sub InsertHyperlinkAtSelection(ByVal sText As String, ByVal sUrl As String)
        c_tree.InsertContentAtSelectionWithRecord(New CContent_URL(sText, sUrl))
    End Sub

    Public Function GetSelectedText() As String
        GetSelectedText = Nothing
        GetSelectedText = c_tree.GetSelectedText()
    End Function

#End Region

    Public Sub OnUrlClicked(ByVal e As MyRtf_NodeView.CEventArgs_URL)
        RaiseEvent Event_UrlClicked(Me, e)
    End Sub


    '-- this functionality is more relevent in simple rtfs. Here it is just 
    '--   a means to hide the mouse when AutoScroll happens
    Public Sub ClearSelection()
        Me.c_tree.ClearSelection()
    End Sub


    Public Property p_ReadOnly() As Boolean
        Get
            Return Nothing
        End Get
        Set(ByVal value As Boolean)
            '-- ignore the call to make sure that the recentlyUsed list will write the correct text when dnding with updating the user
        End Set
    End Property

#Region "GetBinary and SetBinary"
    ''' <summary>
    ''' The notebook is written through a BinaryWriter over a memory stream, and iTrueLen is passed
    ''' through to the notebook's writer.
    ''' </summary>
    Public Function GetBinary(Optional ByRef iTrueLen As Int32 = 0) As Byte()
        Dim stream As New IO.MemoryStream
        Dim bw As New IO.BinaryWriter(stream)
        '-- write to the stream
        Me.WriteToBr_io(bw, iTrueLen)
        ' GetBuffer returns the stream's whole internal array, which can be longer than the bytes
        ' written.
        Return stream.GetBuffer
    End Function

    Public Sub SetBinary(ByVal buffer() As Byte)
        ' A non-null buffer replaces the current content with the notebook read from it; a null
        ' buffer instead resets the view through the plain-text setter with empty text.
        If Not (buffer Is Nothing) Then
            Me.Unload()
            Dim br As New IO.BinaryReader(New IO.MemoryStream(buffer))
            Me.ReadFromBr_io(br, 0)
        Else
            Me.p_PlainText = ""
        End If
    End Sub
#End Region

    Public Function p_iPreferedHeight() As Int32
        Return Me.c_tree.p_scDataHeight
    End Function

    Public Property p_PlainText As String
        Get
            Return Me.c_tree.GetTextVersion
        End Get
        Set(ByVal value As String)
            ' The old content is unloaded first, so if the new notebook has no notes SetNoteBook
            ' rejects it and the view stays unbound.
            Me.Unload()
            Dim notebook As CNoteBook = MakeNoteBookFromText(value)
            If Not (notebook Is Nothing) Then
                SetNoteBook(notebook, "")
            End If
        End Set
    End Property

#Region "Miscelanious public methods"

    Public Function GetLineInfo(ByVal iLine As Int32, ByRef iLineTop As Int32, ByRef iLineBottom As Int32, ByRef iLineHeight As Int32) As Boolean
        Dim iOffset As Int32
        Dim zReport As CLineInfo
        Dim iDocTop As Int32
        ' Only the document top, bottom and height are reported; the offset from the tree is
        ' discarded, and a Nothing result from the tree yields False with the ByRef outputs
        ' untouched.
        If c_tree.GetLineInfo(iLine, zReport, iOffset, iDocTop) IsNot Nothing Then '-- we will hide the source (eChoice) of the line info zReport, reporting only unique stats here
            iLineTop = iDocTop
            iLineBottom = zReport.m_scBottom
            iLineHeight = zReport.m_scHeight
            Return True
        Else
            Return False
        End If
    End Function

#End Region


    Friend Sub AddStandardSublists(ByVal n1 As CNote)

        '-- make a few notes for testing scrolling....
        Dim n2 As New CNote(m_NoteBook)
        n2.m_zContentItems.Add(New CContent_Text("AAAAAA"))
        Dim n3 As New CNote(m_NoteBook)
        n3.m_zContentItems.Add(New CContent_Text("BBBBBB"))
        Dim n5 As CNote
        Dim n4 As CNote
        Dim p As Int32
        Dim as1(10) As String
        as1(0) = "MMMMMM"
        as1(1) = "NNNNNN"
        as1(2) = "OOOOOO"
        as1(3) = "PPPPPP"
        as1(4) = "QQQQQQ"
        as1(5) = "RRRRRR"
        For p = 1 To 3
            n5 = New CNote(m_NoteBook)
            n5.m_zContentItems.Add(New CContent_Text(as1(p)))
        Next p
        n4 = New CNote(m_NoteBook)
        n4.m_zContentItems.Add(New CContent_Text("CCCCCC"))
    End Sub

#Region "Settings Processing"
    Friend Function GetGenericSettingRegistryKey() As Microsoft.Win32.RegistryKey

        Dim sAppName As String = "PromopadGenericSettings"

        '-- open the registry
        Dim MicrosoftNode As Microsoft.Win32.RegistryKey

        MicrosoftNode = Microsoft.Win32.Registry.CurrentUser
        ' CreateSubKey opens the key under the current user, creating it if needed, and returns it
        ' writable; the caller gets an open key to close.
        GetGenericSettingRegistryKey = MicrosoftNode.CreateSubKey(sAppName)
    End Function

#End Region

#Region "Caret Flasher"

    Private Sub c_CaretFlasher_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles c_CaretFlasher.Tick
        If Not (Me.c_tree Is Nothing) Then
            ' Each flasher tick is passed to the tree, which handles the caret blinking; the null
            ' check covers any ticks that arrive while no tree exists.
            c_tree.ProcessTheCaretTick()
        End If
    End Sub


#End Region

#Region "Keyup processing"
    Protected Overrides Function ProcessDialogKey(ByVal keyData As Keys) As Boolean
        ' Returning False without calling the base class means Tab and arrow keys never trigger
        ' dialog focus navigation here, so they reach the tree's own key handling.
        Return False   '-- ALL keyboard processing is handled in the onNodeview
    End Function
#End Region

#Region "Command Processing"
    '============================================
    '== Command Processing TOOLS
    '============================================

    '---------------------
    '-- cmdmanager access functions
    '---------------------
    Friend ReadOnly Property p_cmRecordings() As CCmdManager
        Get
            Dim cm As CCmdManager = Nothing
            If Not (m_CmdManager_Reposatory Is Nothing) Then
                ' Each accessor looks up a manager by name and returns Nothing when the repository
                ' is absent, so callers must null-check, as ReviewCmdEnabling does.
                cm = m_CmdManager_Reposatory.GetCmdManager("Records")
            End If
            Return cm
        End Get
    End Property

    Friend ReadOnly Property p_cmDebug() As CCmdManager
        Get
            Dim cm As CCmdManager = Nothing
            If Not (m_CmdManager_Reposatory Is Nothing) Then
                cm = m_CmdManager_Reposatory.GetCmdManager("Debug")
            End If
            Return cm
        End Get
    End Property

    Friend ReadOnly Property p_cmView() As CCmdManager
        Get
            Dim cm As CCmdManager = Nothing
            If Not (m_CmdManager_Reposatory Is Nothing) Then
                cm = m_CmdManager_Reposatory.GetCmdManager("View")
            End If
            Return cm
        End Get
    End Property

    '------------------------
    '-- the enabling/disabling of the cmds
    '------------------------
    Public Sub ReviewCmdEnabling()
        ' bEnabled is never changed, so zoom in and zoom out are always enabled whenever the view
        ' manager exists.
        Dim bEnabled As Boolean = True

        '--------------
        '-- Recording commands
        '--------------
        Dim cm As CCmdManager = p_cmRecordings
        If Not (cm Is Nothing) Then
            ' Undo and Redo follow the record center's availability, e.g. an empty history
            ' disables both.
            cm.SetCmdEnableState(ECmdsRecords.Undo, m_RecordCenter.p_bUndoAvailable)
            cm.SetCmdEnableState(ECmdsRecords.Redo, m_RecordCenter.p_bRedoAvailable)
        End If

        '--------------
        '-- View commands
        '--------------
        cm = p_cmView
        If Not (cm Is Nothing) Then
            cm.SetCmdEnableState(ECmdsView.ZoomIn, bEnabled)
            cm.SetCmdEnableState(ECmdsView.ZoomOut, bEnabled)
        End If
    End Sub

#End Region

    ''' <summary>
    ''' GetAndQualifyFilepathType returns only Text or NodeFile.
    ''' </summary>
    Public Enum EFiletype
        Text = 0
        NodeFile = 1 '-- A binary file that is specificaly for recording node objects
        ProgramLost = 2
    End Enum

    Public Enum ETreatNoneAs '-- when there is no file extantion, what should we beleave? any extention will be honored
        Text = 0
        NodeFile = 1 '-- A binary file that is specificaly for recording node objects
    End Enum

    Public Shared Function GetAndQualifyFilepathType(ByRef sFilePath As String, ByVal TreatNoneAs As ETreatNoneAs) As EFiletype
        ' Text is the default; NodeFile is chosen only by an added or existing ".ntp" ending, and
        ' any other extension stays Text whatever TreatNoneAs says.
        GetAndQualifyFilepathType = EFiletype.Text
        ' LastIndexOf looks at the whole path, so a dot in a folder name counts as an extension:
        ' "C:\a.b\notes" gets no ".ntp" added and returns Text.
        Dim i_extpos As Int32 = sFilePath.LastIndexOf("."c)  '-- find the position of the file extention
        If i_extpos < 0 Then      '-- if there is no file extention
            If TreatNoneAs = ETreatNoneAs.NodeFile Then
                ' The path is ByRef, so the caller's string is changed, e.g. "notes" with NodeFile
                ' becomes "notes.ntp" and returns NodeFile.
                sFilePath &= ".ntp"
                GetAndQualifyFilepathType = EFiletype.NodeFile
            End If
        ElseIf sFilePath.Length > 4 Then
            If sFilePath.Substring(sFilePath.Length - 4, 4).ToLower = ".ntp" Then
                GetAndQualifyFilepathType = EFiletype.NodeFile
            End If
        End If
    End Function

#Region "whole screen command processing"


    Public Sub Unload()
        m_NoteBook = Nothing
        Me.c_tree.Unbind()
        ' Clearing the record center drops the undo history, which belonged to the notebook that
        ' was just unbound.
        Me.m_RecordCenter.Clear()
    End Sub


    Public Function UnloadWithUserConsultation() As Boolean
        ' No question is put to the user; the content is always unloaded and True is returned.
        Me.Unload()
        Return True
    End Function


    Public Sub LoadWithTestData()
        Dim M As New CNoteBook
        M.LoadWithTestData()
        SetNoteBook(M, "Test Data")
    End Sub

    Public Sub WriteToBr_io(ByVal bw As System.IO.BinaryWriter, ByRef iTrueLen As Int32)
        If Not (m_NoteBook Is Nothing) Then
            m_NoteBook.WriteToBw_io(bw, iTrueLen)
        End If
    End Sub

    ''' <summary>
    ''' A fresh notebook is filled from the reader and bound with an empty title, and the returned
    ''' flag is never set.
    ''' </summary>
    Public Function ReadFromBr_io(ByVal br As System.IO.BinaryReader, ByRef iTrueLen As Int32) As Boolean
        Dim bCancel As Boolean
        Const sSource As String = ""
        Dim notebook As CNoteBook
        notebook = New CNoteBook
        notebook.InitFromBr_io(br, iTrueLen)
        SetNoteBook(notebook, sSource)
        Return bCancel
    End Function


    Friend Function MakeNoteBookFromText(ByVal sParas As String) As CNoteBook
        Dim n4 As CNoteListImg
        ' The text is first turned into note images by the tree, then each image becomes a note
        ' owned by the new notebook.
        n4 = CTree.MakeNoteListImgFromText(sParas)  '-- this returns a list of images/ bullet numbers
        Dim nb As New CNoteBook
        For Each p As CNoteImg In n4.m_zSubNotes
            nb.Notes.Add(New CNote(p, nb))
        Next
        Return nb
    End Function

    Public Shared Function MakeUniqueTemporaryFolder() As String
        Randomize()
        Dim i As Int32
        MakeUniqueTemporaryFolder = ""
        ' Up to 100 random names are tried; once a name that does not exist is found, the
        ' remaining passes skip. If all 100 exist, or creating the folder throws, the result is
        ' "".
        For i = 100 To 1 Step -1
            If MakeUniqueTemporaryFolder = "" Then
                ' Rnd gives a number from 0 to 9,999,999 after Int, appended to a fixed prefix in
                ' the user's temp folder; Randomize seeds it from the timer so runs differ.
                MakeUniqueTemporaryFolder = My.Computer.FileSystem.SpecialDirectories.Temp & _
                                            "\WaspPad" & Int(Rnd() * 10000000).ToString
                If My.Computer.FileSystem.DirectoryExists(MakeUniqueTemporaryFolder) Then
                    MakeUniqueTemporaryFolder = ""
                End If
            End If
        Next
        If MakeUniqueTemporaryFolder <> "" Then
            Try
                My.Computer.FileSystem.CreateDirectory(MakeUniqueTemporaryFolder)
            Catch ex As Exception
                MakeUniqueTemporaryFolder = ""
            End Try

        End If
    End Function

    Friend Sub SetNoteBook(ByVal notebook As CNoteBook, ByVal sTitle As String)
        If Not (notebook Is Nothing) Then
            ' Null or empty notebooks are ignored, leaving the current state as it was; this is
            ' why MakeNewMinimumNotebook always adds one note.
            If notebook.Notes.Count > 0 Then
                m_NoteBook = notebook
                c_tree.BindTo(m_NoteBook.Notes, m_NoteBook)
                c_tree.Invalidate()
                ' The caret starts at offset 0 of the first node, with a permanent x so vertical
                ' moves keep that column.
                c_tree.SetCharacterEntryLocation(New CAt(c_tree.Nodes(0), 0), CTree.ESetPermanentX.Yes)
                ' The history is cleared after binding so loading is not itself undoable, and
                ' ReviewCmdEnabling then disables undo and redo.
                m_RecordCenter.Clear()
                Text = "WaspPad " & sTitle
                ReviewCmdEnabling()
            End If
        End If
    End Sub

#End Region




#Region "Command preocessing"

    Public Sub Cmd_Abandon()
        IXTETO.modRtf.modDebuging.gStop()
    End Sub


#End Region


    Public Property p_bDefaultFileMode() As Boolean
        Get
            ' An empty or missing stored value reads as True and "N" reads as False; the setter
            ' writes exactly these two values.
            Return m_registry.ReadSetting_str(ERegValues.DefaultFileMode, "") = ""
        End Get
        Set(ByVal value As Boolean)
            Dim v As String = "N"
            If value Then
                v = ""
            End If
            m_registry.WriteSetting(ERegValues.DefaultFileMode, v)
        End Set
    End Property

    Public ReadOnly Property p_sDefaultFilePath() As String
        Get
            ' A stored path wins; otherwise the last segment of the per-user application data
            ' folder is removed, e.g. "...\X\Y" becomes "...\X\System.ntp".
            p_sDefaultFilePath = m_registry.ReadSetting_str(ERegValues.DefaultFilePath, "")
            If p_sDefaultFilePath = "" Then
                Dim s As String = My.Computer.FileSystem.SpecialDirectories.CurrentUserApplicationData
                Dim i As Int32 = s.LastIndexOf("\"c)
                ' Requiring the separator beyond index 1 keeps a drive root such as "C:\" from
                ' being cut.
                If i > 1 Then
                    s = s.Substring(0, i)
                End If
                p_sDefaultFilePath = s & "\System.ntp"
            End If
        End Get
    End Property

    Friend Function MakeNewMinimumNotebook() As CNoteBook
        Dim n As CNote
        MakeNewMinimumNotebook = New CNoteBook
        n = New CNote(MakeNewMinimumNotebook)
        ' One note holding an empty text item is the smallest notebook SetNoteBook will accept.
        n.m_zContentItems.Add(New CContent_Text(""))
        MakeNewMinimumNotebook.Notes.Add(n)
    End Function

    Public Function IsDefaultFilePathVallid() As Boolean
        ' Because of the fallback in p_sDefaultFilePath this is always non-empty, so the result
        ' comes from FileExists, and an exception there counts as invalid.
        If p_sDefaultFilePath <> "" Then
            Try
                IsDefaultFilePathVallid = My.Computer.FileSystem.FileExists(p_sDefaultFilePath)
            Catch ex As Exception    '-- the path may be vallid but not accecable
                IsDefaultFilePathVallid = False
            End Try
        Else
            Return False
        End If
    End Function


    Public Sub Cmd_HelpAsNodeFile()
        If Me.UnloadWithUserConsultation Then
            modDebuging.gStop()
        End If
    End Sub

#Region "CMD Zoom"
    Public Sub Cmd_Zoom(ByVal iDelta As Integer)
        ' iDelta goes straight to the tree, which applies the zoom.
        c_tree.Cmd_Zoom(iDelta)
    End Sub
#End Region

#Region "Undo/Redo"
    Public ReadOnly Property p_bUndoAvailable() As Boolean
        Get
            Return m_RecordCenter.p_bUndoAvailable
        End Get
    End Property

    Public ReadOnly Property p_bRedoAvailable() As Boolean
        Get
            Return m_RecordCenter.p_bRedoAvailable
        End Get
    End Property

    Public Sub Cmd_Undo()
        ' Undo and redo act on the record center, whose events then refresh command enabling.
        m_RecordCenter.Undo()
    End Sub

    Public Sub Cmd_Redo()
        m_RecordCenter.Redo()
    End Sub
#End Region

#Region "Help"
    Public ReadOnly Property p_sHelpFilePath() As String
        Get
            ' The help file is looked up in a "help" folder under the executable's startup path,
            ' and the table-of-contents and index commands both open it.
            Return Application.StartupPath & "\help\WaspPad.chm"
        End Get
    End Property

    Private Sub Cmd_Help_Contents()
        Help.ShowHelp(Me, p_sHelpFilePath, HelpNavigator.TableOfContents)
    End Sub

    Private Sub Cmd_Help_Index()
        Help.ShowHelp(Me, p_sHelpFilePath, HelpNavigator.Index)
    End Sub
#End Region

#Region "Debug and web commands"
    Public Sub Cmd_dubug_ClearNewsCheckDate()
        ' These debug commands write fixed values to the shared registration-library settings,
        ' replacing whatever news-check or registration state was stored.
        RegVerLib.modRegistry.g_RegVerLibReg.WriteSetting(ERegVerLib.LastNewsCheckDate, #1/1/1900#)
    End Sub

    Public Sub OpenUrl(ByVal sURL As String)
        Try
            ' Process.Start hands the string to the shell to open; any failure is swallowed, so a
            ' bad URL does nothing visible.
            System.Diagnostics.Process.Start(sURL)
        Catch ex As Exception
        End Try
    End Sub

    Public Sub Cmd_Debug_ResetResistration()
        RegVerLib.modRegistry.g_RegVerLibReg.WriteSetting(ERegVerLib.bRegistered, False)
        RegVerLib.modRegistry.g_RegVerLibReg.WriteSetting(ERegVerLib.iRegistrationCode, 0)
    End Sub

    Public Sub Cmd_Debug_ResetNewCheck()
        RegVerLib.modRegistry.g_RegVerLibReg.WriteSetting(ERegVerLib.bNewsAvailable, False)
        RegVerLib.modRegistry.g_RegVerLibReg.WriteSetting(ERegVerLib.LastNewsCheckDate, #1/1/1900#)
        RegVerLib.modRegistry.g_RegVerLibReg.WriteSetting(ERegVerLib.iNewsVersion, 0)
        RegVerLib.modRegistry.g_RegVerLibReg.WriteSetting(ERegVerLib.sNewsUrl, "")
        RegVerLib.modRegistry.g_RegVerLibReg.WriteSetting(ERegVerLib.sNewsText, "")
    End Sub
#End Region


End Class
End Namespace
