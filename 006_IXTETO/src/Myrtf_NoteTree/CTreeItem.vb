' Defines the tab, checkbox, link and text kinds of note content that the tree lays out, edits,
' copies, saves and clicks through the shared IContent interface. CContent_Text breaks its string
' into words and runs of spaces, measures them, and emits CBlock_Text pieces that wrap at the line
' width; CContent_URL reuses all of that and adds a stored link, a hand cursor and a properties
' dialog. Layout runs through consecutive AddBlocks calls that share one CAddBlockArgs. Its
' m_NextBlockIsFirstOnLine flag, together with the ByRef left offset, hands the current line
' position from one content to the next. Serialization writes a version marker first, and
' ReadFromBr must consume fields in the same order WriteToBw_io writes them.
Imports IXTETO.modRtf
Imports IXTETO.MyRtf_NodeView
Imports IXTETO.MyRtf

Namespace Myrtf_NoteTree
    Friend Class CNoteGroup
        Friend m_znOn As New ObjectModel.Collection(Of CNote)
        Friend m_znAfter As New ObjectModel.Collection(Of CNote)
    End Class

    ''' <summary>
    ''' A single indivisible object with no text, font or properties; ReadFromBr and WriteToBw_io do
    ''' nothing, so a tab carries no data beyond being present in the note.
    ''' </summary>
    Friend Class CContent_Tab
        Implements IContent

        Public Sub ServiceUserPropertyEditRequest(ByVal treeEdit As CTree) Implements IContent.ServiceUserPropertyEditRequest
        End Sub

        Public ReadOnly Property p_bPropertiesDlgAvailable() As Boolean Implements IContent.p_bPropertiesDlgAvailable
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' A tab cannot take anything inside it, so position 0 sends new content in front of it and
        ''' any other position sends it behind; the tab itself never changes.
        ''' </summary>
        Public Function InsertionPermission(ByVal eAt As Integer, ByVal InsertionType As EInsertionType, ByRef fd As CFontDesc) As EInsertionPermission Implements IContent.InsertionPermission
            If eAt = 0 Then
                Return EInsertionPermission.InsertContBefore
            Else
                Return EInsertionPermission.InsertContAfter
            End If
        End Function

        Public Function ProcessMouseDown(ByVal ntCont As CNote, ByVal ma As CMouseArgs) As Boolean Implements IContent.ProcessMouseDown
            Return False
        End Function

        ''' <summary>
        ''' The plain-text export shows a tab as three spaces, while GetPlainTextVersionCE below
        ''' gives a single space.
        ''' </summary>
        Public Function GetPlainTextVersion() As String Implements IContent.GetPlainTextVersion
            Return "   "
        End Function

        Public Function p_bIsEmpty() As Boolean Implements IContent.p_bIsEmpty
            Return False
        End Function

        ''' <summary>
        ''' The range arguments are ignored because a tab has nothing to cut; every copy is a fresh,
        ''' identical tab.
        ''' </summary>
        Public Function Copy(Optional ByVal ceFrom As Integer = 0, Optional ByVal ceTo As Integer = -1) As IContent Implements IContent.Copy
            Return New CContent_Tab
        End Function

        Public Function GetObject(ByVal ObjectIndex As Integer) As Object Implements IContent.GetObject
            Return Nothing
        End Function

        Public ReadOnly Property p_iObjectCount() As Integer Implements IContent.p_iObjectCount
            Get
                Return 1
            End Get
        End Property

        Friend Function DeleteObject(ByVal exactAt As Integer) As EDeleteContent Implements IContent.DeleteObject
            Return EDeleteContent.Yes
        End Function

        Public Sub ReadFromBr(ByVal br As System.IO.BinaryReader) Implements IContent.ReadFromBr
        End Sub

        Public Sub WriteToBw_io(ByVal bw As System.IO.BinaryWriter) Implements IContent.WriteToBw_io
        End Sub

        Public ReadOnly Property p_ContentType() As EContentType Implements IContent.p_ContentType
            Get
                Return EContentType.Tab
            End Get
        End Property

        ''' <summary>
        ''' Emits one CBlock_Tab and moves sczLeft, which is relative to aba.m_scdLeft, past it.
        ''' Width defaults to 4; for left-aligned paragraphs it stretches to the tree's next tab
        ''' position. Example: m_scdLeft 10, sczLeft 25, next tab stop 40 gives sczNewLeft 35,
        ''' sczRight 40, w 5, and sczLeft ends at 30.
        ''' </summary>
        Public Sub AddBlocks(ByVal ri As CRecacheInfo, ByVal aba As CAddBlockArgs, ByRef sczLeft As Double) Implements IContent.AddBlocks
            Const a_zDefaultTabStop As Integer = 4 : Dim w As Integer = a_zDefaultTabStop
            Dim sczRight As Integer = CInt(sczLeft) + w
            ' Only left-aligned paragraphs snap to tab positions; other alignments keep the fixed
            ' width, and sczRight stays on the relative scale.
            If aba.m_nodeTarget.p_Allignemnt = EParaAligh.Left Then
                Dim sczNewLeft As Integer = aba.m_scdLeft + sczLeft
                sczRight = aba.m_tree.GetNextTabScd(sczNewLeft)
                w = sczRight - sczNewLeft
            End If
            sczLeft += w


            Dim bFirstOnLine As Boolean = aba.m_NextBlockIsFirstOnLine = EFirstOnLine.Yes
            Dim bt As CBlock_Tab = New CBlock_Tab(Me, w, aba.m_fontDefault.m_iscFontHeight, bFirstOnLine)
            aba.AddBlock(bt)
            ' When the tab's right edge passes the tree's right edge, the tab keeps its place, but
            ' the next content starts a new line at the indent returned for non-first lines.
            If sczRight > ri.m_scdTreeRight Then
                aba.m_NextBlockIsFirstOnLine = EFirstOnLine.Yes
                sczLeft = aba.GetLineZLeft(ELine.NonFirst)
            Else
                aba.m_NextBlockIsFirstOnLine = EFirstOnLine.No
            End If
        End Sub

        Public ReadOnly Property p_exactLen() As Integer Implements IContent.p_exactLen
            Get
                Return 2
            End Get
        End Property

        Public Sub InsertObject(ByVal exactAt As Integer, ByVal value As Object) Implements IContent.InsertObject
            Exit Sub
        End Sub

        Public Function GetPlainTextVersionCE() As String Implements IContent.GetPlainTextVersionCE
            Return " "
        End Function

        Public Property p_FontDesc() As CFontDesc Implements IContent.p_FontDesc
            Get
                Return Nothing
            End Get
            Set(ByVal Value As CFontDesc)
            End Set
        End Property

        Public Sub ApplyProperties(ByVal zProperties As System.Collections.ObjectModel.Collection(Of CPropertyValue)) Implements IContent.ApplyProperties
            Exit Sub
        End Sub

        Public Function GetProperties() As System.Collections.ObjectModel.Collection(Of CPropertyValue) Implements IContent.GetProperties
            Return New ObjectModel.Collection(Of CPropertyValue)
        End Function
    End Class

    ''' <summary>
    ''' A toggleable box whose only state is m_bState; it is stored as one Boolean, exported as
    ''' "[X]" or "[0]", and flipped by clicking.
    ''' </summary>
    Friend Class CContent_CheckBox
        Implements IContent

        Friend m_bState As Boolean = False

        Public Sub ServiceUserPropertyEditRequest(ByVal treeEdit As CTree) Implements IContent.ServiceUserPropertyEditRequest
        End Sub

        Public ReadOnly Property p_bPropertiesDlgAvailable() As Boolean Implements IContent.p_bPropertiesDlgAvailable
            Get
                Return False
            End Get
        End Property

        Public Function InsertionPermission(ByVal eAt As Integer, ByVal InsertionType As EInsertionType, ByRef fd As CFontDesc) As EInsertionPermission Implements IContent.InsertionPermission
            If eAt = 0 Then
                Return EInsertionPermission.InsertContBefore
            Else
                Return EInsertionPermission.InsertContAfter
            End If
        End Function

        ''' <summary>
        ''' Toggles the box as an undoable action: it builds a CContentChange holding the note's
        ''' content before and after, wraps it in a CRecord_Complex, registers it with the tree's
        ''' record center and repaints the note. Returning True claims the click for the hit block.
        ''' </summary>
        Public Function ProcessMouseDown(ByVal ntCont As CNote, ByVal ma As CMouseArgs) As Boolean Implements IContent.ProcessMouseDown
            Dim uc As New CContentChange
            uc.m_keyNoteTarget = ntCont.p_sKey
            ' The old snapshot must be taken before m_bState flips and the new one after;
            ' otherwise both copies would hold the same state and undo would have nothing to
            ' restore.
            uc.m_zOldContent = ntCont.CopyContent()
            m_bState = Not m_bState
            uc.m_zNewContent = ntCont.CopyContent
            Dim rec As CRecord_Complex
            ' The selection is recorded at block granularity before it is cleared, so the record
            ' can restore it; after the toggle there is deliberately no selection.
            Dim selrecBefore As ISelectionRecord = ma.m_treeEdit.MakeSelRecFromCurrentSelection(CTree.EIndexType.Block)
            Dim selrecAfter As ISelectionRecord = New CSelectionRecord_None
            ma.m_treeEdit.ClearSelectionAndCaret()
            rec = New CRecord_Complex(ma.m_treeEdit, ma.m_treeEdit, "", uc, Nothing, Nothing, Nothing, selrecBefore, selrecAfter)
            ma.m_treeEdit.m_RecordCenter.AddAction(rec)
            ma.m_treeEdit.InvalidateNoteContents(ntCont)
            Return True
        End Function

        ''' <summary>
        ''' The bracketed form is used for whole-text export; GetPlainTextVersionCE returns the bare
        ''' "X" or "0".
        ''' </summary>
        Public Function GetPlainTextVersion() As String Implements IContent.GetPlainTextVersion
            If m_bState Then
                Return "[X]"
            Else
                Return "[0]"
            End If
        End Function

        Public Function p_bIsEmpty() As Boolean Implements IContent.p_bIsEmpty
            Return False
        End Function

        Public Function Copy(Optional ByVal ceFrom As Integer = 0, Optional ByVal ceTo As Integer = -1) As IContent Implements IContent.Copy
            Dim cc As New CContent_CheckBox
            cc.m_bState = m_bState
            Return cc
        End Function

        Public Function GetObject(ByVal ObjectIndex As Integer) As Object Implements IContent.GetObject
            Return Nothing
        End Function

        Public ReadOnly Property p_iObjectCount() As Integer Implements IContent.p_iObjectCount
            Get
                Return 1
            End Get
        End Property

        Friend Function DeleteObject(ByVal exactAt As Integer) As EDeleteContent Implements IContent.DeleteObject
            Return EDeleteContent.Yes
        End Function

        ''' <summary>
        ''' Reads exactly the one Boolean that WriteToBw_io writes, so the two must change together
        ''' or later contents in the stream will be read from the wrong offset.
        ''' </summary>
        Public Sub ReadFromBr(ByVal br As System.IO.BinaryReader) Implements IContent.ReadFromBr
            m_bState = br.ReadBoolean
        End Sub

        Public Sub WriteToBw_io(ByVal bw As System.IO.BinaryWriter) Implements IContent.WriteToBw_io
            bw.Write(m_bState)
        End Sub

        Public ReadOnly Property p_ContentType() As EContentType Implements IContent.p_ContentType
            Get
                Return EContentType.Check
            End Get
        End Property

        ''' <summary>
        ''' Adds one square CBlock_Checkbox as wide as the font height. If the square would pass the
        ''' tree's right edge and the line has not already been broken, it wraps. Example: tree
        ''' right 200, sczLeft 190, font height 16 gives 206 &gt; 200, so the box starts the next
        ''' line and sczLeft becomes 16.
        ''' </summary>
        Public Sub AddBlocks(ByVal ri As CRecacheInfo, ByVal aba As CAddBlockArgs, ByRef sczLeft As Double) Implements IContent.AddBlocks
            Dim w As Integer = CInt(ri.m_scdTreeRight - sczLeft)
            Dim bFirstOnLine As Boolean = sczLeft + aba.m_fontDefault.m_scFontHeight > ri.m_scdTreeRight And Not aba.m_NextBlockIsFirstOnLine = EFirstOnLine.Yes
            If bFirstOnLine Then
                sczLeft = aba.m_fontDefault.m_scFontHeight
            Else
                sczLeft += aba.m_fontDefault.m_scFontHeight
            End If

            ' A box also counts as first on its line when the previous content already asked for a
            ' new line, even though sczLeft was only advanced in that case.
            bFirstOnLine = bFirstOnLine Or aba.m_NextBlockIsFirstOnLine = EFirstOnLine.Yes

            Dim bt As CBlock_Checkbox = New CBlock_Checkbox(Me, aba.m_fontDefault, bFirstOnLine)
            aba.AddBlock(bt)
            ' Whatever follows the box continues on the same line.
            aba.m_NextBlockIsFirstOnLine = EFirstOnLine.No
        End Sub

        Public ReadOnly Property p_exactLen() As Integer Implements IContent.p_exactLen
            Get
                Return 2
            End Get
        End Property

        Public Sub InsertObject(ByVal exactAt As Integer, ByVal value As Object) Implements IContent.InsertObject
            Exit Sub
        End Sub

        Public Function GetPlainTextVersionCE() As String Implements IContent.GetPlainTextVersionCE
            If m_bState Then
                Return "X"
            Else
                Return "0"
            End If
        End Function


        Public Property p_FontDesc() As CFontDesc Implements IContent.p_FontDesc
            Get
                Return Nothing
            End Get
            Set(ByVal Value As CFontDesc)
            End Set
        End Property

        Public Sub ApplyProperties(ByVal zProperties As System.Collections.ObjectModel.Collection(Of CPropertyValue)) Implements IContent.ApplyProperties
            Exit Sub
        End Sub

        Public Function GetProperties() As System.Collections.ObjectModel.Collection(Of CPropertyValue) Implements IContent.GetProperties
            Return New ObjectModel.Collection(Of CPropertyValue)
        End Function
    End Class

    ''' <summary>
    ''' Link text that behaves like ordinary text for editing and layout but keeps a URL, draws in
    ''' blue, shows a hand cursor and offers a properties dialog.
    ''' </summary>
    Friend Class CContent_URL
        Inherits CContent_Text

        Friend m_sURL As String = ""

        Public Overrides ReadOnly Property p_MouseOverCursor() As System.Windows.Forms.Cursor
            Get
                Return Cursors.Hand
            End Get
        End Property

        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(ByVal sText As String, ByVal sURL As String)
            MyBase.New()
            m_sText = sText
            m_sURL = sURL
        End Sub

        ''' <summary>
        ''' Copies the selected slice of text through CopyText but always keeps the whole URL, so
        ''' each fragment of a split link still points to the same target.
        ''' </summary>
        Friend Overrides Function Copy(Optional ByVal ceFrom As Integer = 0, Optional ByVal ceTo As Integer = -1) As IContent
            Dim cu As New CContent_URL(CopyText(ceFrom, ceTo), m_sURL)
            cu.m_fd = m_fd
            Return cu
        End Function


        Friend Overrides ReadOnly Property p_ContentType() As EContentType
            Get
                Return EContentType.URL
            End Get
        End Property


        ''' <summary>
        ''' The wait cursor covers whatever OnUrlClicked does with the link; the cursor is reset to
        ''' the default afterwards rather than to the text cursor.
        ''' </summary>
        Friend Overrides Function ProcessMouseDown(ByVal noteContainer As CNote, ByVal MouseArgs As CMouseArgs) As Boolean
            MouseArgs.m_treeEdit.Cursor = Cursors.WaitCursor
            MouseArgs.m_treeEdit.OnUrlClicked(m_sURL)
            MouseArgs.m_treeEdit.Cursor = Cursors.Default
            Return True
        End Function


        ''' <summary>
        ''' The text and font come first through the base reader, then a version number and the URL;
        ''' only version 1 is understood, and for any other value gStop is called and no URL is
        ''' read.
        ''' </summary>
        Friend Overrides Sub ReadFromBr(ByVal br As System.IO.BinaryReader)
            MyBase.ReadFromBr(br)
            Dim iVer As Integer = br.ReadInt32
            If iVer = 1 Then
                m_sURL = br.ReadString
            Else
                gStop()
            End If
        End Sub

        Friend Overrides Sub WriteToBw_io(ByVal bw As System.IO.BinaryWriter)
            MyBase.WriteToBw_io(bw)
            bw.Write(1) 'Data format version
            bw.Write(m_sURL)
        End Sub


        Public Overrides ReadOnly Property p_colorUnselectedForeground() As System.Drawing.Color
            Get
                Return Color.Blue
            End Get
        End Property

        Public Overrides ReadOnly Property p_bPropertiesDlgAvailable() As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' Opens the link dialog prefilled with the current text and URL, owned by the tree's form;
        ''' both values are replaced only when the user confirms with OK.
        ''' </summary>
        Public Overrides Sub ServiceUserPropertyEditRequest(ByVal treeEdit As CTree)
            MyBase.ServiceUserPropertyEditRequest(treeEdit)
            Dim LinkProperties As mrtf_WLinkProperties = New mrtf_WLinkProperties
            LinkProperties.p_sText = m_sText
            LinkProperties.p_sURL = m_sURL
            Dim dr As DialogResult = LinkProperties.ShowDialog(treeEdit.FindForm)
            If dr = Windows.Forms.DialogResult.OK Then
                m_sText = LinkProperties.p_sText
                m_sURL = LinkProperties.p_sURL
            End If
            ' The dialog is disposed whichever button closed it.
            LinkProperties.Dispose()
        End Sub
    End Class

    ''' <summary>
    ''' A run of characters in one font. Each character is one object for GetObject, InsertObject
    ''' and DeleteObject, and the caret has one more position than there are characters. Its
    ''' AddBlocks wraps the text into measured line blocks.
    ''' </summary>
    Friend Class CContent_Text
        Implements IContent
        Protected m_sText As String = ""
        ''' <summary>
        ''' Starts as a new default description; the constructor taking a font falls back to
        ''' CFontDesc.g_dfDefault when given Nothing.
        ''' </summary>
        Protected m_fd As CFontDesc = New CFontDesc
        Private Const k_TextRenderingHint As System.Drawing.Text.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAlias
        ''' <summary>
        ''' The same flags drive both TextRenderer drawing and measuring in screen mode, so measured
        ''' widths match what is drawn; NoPadding removes the extra margin TextRenderer would
        ''' otherwise add around the text.
        ''' </summary>
        Friend Const k_TextFormattingFlags As TextFormatFlags = TextFormatFlags.SingleLine Or _
                                                                TextFormatFlags.PreserveGraphicsClipping Or _
                                                                TextFormatFlags.PreserveGraphicsTranslateTransform Or _
                                                                TextFormatFlags.NoPadding




        ''' <summary>
        ''' Applies the changes to a copy of the current font description and swaps it in only when
        ''' the result differs, so an unchanged property list leaves m_fd as it was.
        ''' </summary>
        Public Sub ApplyProperties(ByVal zProperties As ObjectModel.Collection(Of CPropertyValue)) Implements IContent.ApplyProperties
            If zProperties Is Nothing Then Exit Sub
            Dim fd1 As CFontDesc = New CFontDesc(m_fd)
            fd1.ApplyProperties(zProperties)
            If Not fd1.IsSameAs(m_fd) Then
                m_fd = fd1
            End If

        End Sub

        Public Function GetProperties() As ObjectModel.Collection(Of CPropertyValue) Implements IContent.GetProperties
            Return m_fd.GetProperties
        End Function

        Public Property p_FontDesc() As CFontDesc Implements IContent.p_FontDesc
            Get
                Return m_fd
            End Get
            Set(ByVal Value As CFontDesc)
                m_fd = Value
            End Set
        End Property


        ''' <summary>
        ''' Takes the text and the font description reference from the given content; it does not
        ''' copy the description itself.
        ''' </summary>
        Public Sub New(ByVal ct As CContent_Text)
            m_sText = ct.m_sText
            m_fd = ct.m_fd
        End Sub


        Public Function GetPlainTextVersionCE() As String Implements IContent.GetPlainTextVersionCE
            Return GetPlainTextVersion()
        End Function


        Public Overridable Sub ServiceUserPropertyEditRequest(ByVal treeEdit As CTree) Implements IContent.ServiceUserPropertyEditRequest
        End Sub

        Public Overridable ReadOnly Property p_MouseOverCursor() As System.Windows.Forms.Cursor
            Get
                Return Cursors.IBeam
            End Get
        End Property

        Public Overridable ReadOnly Property p_bPropertiesDlgAvailable() As Boolean Implements IContent.p_bPropertiesDlgAvailable
            Get
                Return False
            End Get
        End Property

        Public Overridable ReadOnly Property p_colorUnselectedForeground() As System.Drawing.Color
            Get
                Return Color.Black
            End Get
        End Property

        ''' <summary>
        ''' Hands back its own font description through fd so inserted characters take on this run's
        ''' formatting; a single character goes straight into the string, and any other insertion
        ''' asks for the run to be split.
        ''' </summary>
        Public Function InsertionPermission(ByVal eAt As Integer, ByVal InsertionType As EInsertionType, ByRef fd As CFontDesc) As EInsertionPermission Implements IContent.InsertionPermission
            fd = m_fd
            If InsertionType = EInsertionType.Char Then
                Return EInsertionPermission.GoAhead
            Else
                Return EInsertionPermission.Split
            End If
        End Function


        ''' <summary>
        ''' Overridable entry points like this one are reached through the private interface shims
        ''' below, so a subclass such as CContent_URL changes the IContent behaviour by overriding
        ''' them.
        ''' </summary>
        Friend Overridable Function ProcessMouseDown(ByVal noteContainer As CNote, ByVal MouseArgs As CMouseArgs) As Boolean
            'if true, means: choose precisely the hit block 
            Return False
        End Function

        Private Function ProcessMouseDown2(ByVal noteContainer As CNote, ByVal MouseArgs As CMouseArgs) As Boolean Implements IContent.ProcessMouseDown
            Return ProcessMouseDown(noteContainer, MouseArgs)
        End Function

        Public Function GetPlainTextVersion() As String Implements IContent.GetPlainTextVersion
            Return m_sText
        End Function

        ''' <summary>
        ''' Emptiness means no characters; font settings alone do not count as content.
        ''' </summary>
        Public Function p_bIsEmpty() As Boolean Implements IContent.p_bIsEmpty
            Return m_sText = ""
        End Function

        ''' <summary>
        ''' Returns characters from ceFrom up to but not including ceTo, and -1 means the end of the
        ''' text. Example: "abcdef" with 1 and 3 gives "bc".
        ''' </summary>
        Friend Function CopyText(Optional ByVal ceFrom As Integer = 0, Optional ByVal ceTo As Integer = -1) As String
            If ceTo = -1 Then
                ceTo = m_sText.Length
            End If
            Return m_sText.Substring(ceFrom, ceTo - ceFrom)
        End Function

        Friend Overridable Function Copy(Optional ByVal ceFrom As Integer = 0, Optional ByVal ceTo As Integer = -1) As IContent
            Dim ct As New CContent_Text
            ct.m_sText = CopyText(ceFrom, ceTo)
            ct.m_fd = m_fd
            Return ct
        End Function

        Private Function Copy2(Optional ByVal ceFrom As Integer = 0, Optional ByVal ceTo As Integer = -1) As IContent Implements IContent.Copy
            Return Copy(ceFrom, ceTo)
        End Function

        ''' <summary>
        ''' An index outside the text returns Chr(0) instead of throwing.
        ''' </summary>
        Public Function GetObject(ByVal ObjectIndex As Integer) As Object Implements IContent.GetObject
            If ObjectIndex >= 0 And ObjectIndex < m_sText.Length Then
                Return m_sText.Chars(ObjectIndex)
            Else
                Return Chr(0)
            End If
        End Function

        Public ReadOnly Property p_iObjectCount() As Integer Implements IContent.p_iObjectCount
            Get
                Return m_sText.Length
            End Get
        End Property


        ''' <summary>
        ''' Only Char values are inserted. The position may equal the length, which appends, and
        ''' anything else is ignored without error.
        ''' </summary>
        Public Sub InsertObject(ByVal exactAt As Integer, ByVal value As Object) Implements IContent.InsertObject
            If value.GetType Is GetType(Char) Then
                Dim c As Char = CType(value, Char)
                If exactAt >= 0 And exactAt <= m_sText.Length Then
                    m_sText = m_sText.Insert(exactAt, c)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Removes one character when the index is valid. The result reports Yes whenever the text
        ''' is now empty, which includes calls on already empty text.
        ''' </summary>
        Friend Function DeleteObject(ByVal exactAt As Integer) As EDeleteContent
            If exactAt >= 0 And exactAt < m_sText.Length Then
                m_sText = m_sText.Remove(exactAt, 1)
            End If
            If p_bIsEmpty() Then
                Return EDeleteContent.Yes
            Else
                Return EDeleteContent.No
            End If
        End Function

        Private Function DeleteObject2(ByVal exactAt As Integer) As EDeleteContent Implements IContent.DeleteObject
            Return DeleteObject(exactAt)
        End Function


        ''' <summary>
        ''' One more than the character count, matching the tab and checkbox, which report 2 for
        ''' their single object.
        ''' </summary>
        Public ReadOnly Property p_exactLen() As Integer Implements IContent.p_exactLen
            Get
                Return m_sText.Length + 1
            End Get
        End Property


        Public ReadOnly Property p_sText() As String
            Get
                Return m_sText
            End Get
        End Property

        Public Sub New(ByVal sText As String)
            m_sText = sText
        End Sub

        Public Sub New(ByVal sText As String, ByVal fd As CFontDesc)
            m_sText = sText

            If fd Is Nothing Then fd = CFontDesc.g_dfDefault
            m_fd = fd
        End Sub

        Public Sub New()
        End Sub


        ''' <summary>
        ''' Fields are read only when the leading integer equals the marker WriteToBw_io writes;
        ''' otherwise the text and font keep their current values.
        ''' </summary>
        Friend Overridable Sub ReadFromBr(ByVal br As System.IO.BinaryReader)
            Dim iVersion As Integer = br.ReadInt32
            If iVersion = 123990001 Then
                m_sText = br.ReadString
                m_fd = New CFontDesc(br)
            End If
        End Sub

        Private Sub ReadFromBr2(ByVal br As System.IO.BinaryReader) Implements IContent.ReadFromBr
            ReadFromBr(br)
        End Sub

        ''' <summary>
        ''' Writes the marker, the string and the font description in the order ReadFromBr expects;
        ''' CContent_URL appends its own fields after these.
        ''' </summary>
        Friend Overridable Sub WriteToBw_io(ByVal bw As System.IO.BinaryWriter)
            bw.Write(123990001)
            bw.Write(m_sText)
            m_fd.WriteToBw(bw)
        End Sub

        Private Sub WriteToBw_io2(ByVal bw As System.IO.BinaryWriter) Implements IContent.WriteToBw_io
            WriteToBw_io(bw)
        End Sub


        Friend Overridable ReadOnly Property p_ContentType() As EContentType Implements IContent.p_ContentType
            Get
                Return EContentType.Text
            End Get
        End Property

        Enum ECharType
            Space
            Letter
            Ret
        End Enum

        ''' <summary>
        ''' Only carriage return ends a line and only the plain space counts as a gap; every other
        ''' character, including tab and line feed, is treated as part of a word.
        ''' </summary>
        Function GetCharType(ByVal c As Char) As ECharType
            Select Case c
                Case Chr(13)
                    Return ECharType.Ret
                Case " "
                    Return ECharType.Space
                Case Else
                    Return ECharType.Letter
            End Select
        End Function

        ''' <summary>
        ''' Finds how much of an over-long run fits in scWidth. It measures from the block start to
        ''' the end of the group, then drops one character at a time until the width fits or the cut
        ''' reaches the group's start, and returns the cut index within sText. The last measured
        ''' width is passed back through sczBlockWidth.
        ''' </summary>
        Public Function SplitAt(ByVal g As Graphics, ByVal scWidth As Double, ByRef sText As String, ByVal iBlock1st As Integer, ByVal iGroup1st As Integer, ByVal iGroupLen As Integer, ByVal fInUse As Font, ByRef sczBlockWidth As Double, ByVal DisplayStyle As UI_General.EDisplayStyle) As Integer
            Dim iB4 As Integer = iGroup1st + iGroupLen : Dim iA4 As Integer = iGroup1st + iGroupLen - iBlock1st
            For Length As Integer = iA4 To iGroup1st - iBlock1st Step -1
                Dim sz As SizeF = MyMeasureText(g, fInUse, sText, iBlock1st, Length, DisplayStyle)
                sczBlockWidth = sz.Width
                ' Reaching iGroup1st stops the loop even when nothing fits, so the caller receives
                ' the group's start. Example: block and group both at 0 with no character fitting
                ' returns 0.
                If sz.Width <= scWidth Or iB4 = iGroup1st Then
                    Exit For
                End If
                iB4 -= 1
            Next
            If iB4 < 0 Then
                gStop()
            End If
            Return iB4
        End Function


        ''' <summary>
        ''' Draws one measured string twice, the second copy placed exactly at the first copy's
        ''' measured width, so any gap or overlap between them shows how well the measurement
        ''' matches drawing.
        ''' </summary>
        Shared Sub Test(ByVal g As Graphics, ByVal ff As Font, ByVal b As Brush)
            Dim sText As String = "MMMMMMMM"
            Dim f As Font = New Font(New FontFamily("Arial"), 17, _
                 FontStyle.Regular, GraphicsUnit.Pixel)
            Dim flags As TextFormatFlags = TextFormatFlags.PreserveGraphicsClipping Or _
                                           TextFormatFlags.PreserveGraphicsTranslateTransform Or _
                                           TextFormatFlags.NoPadding


            Dim sz As Size = TextRenderer.MeasureText(g, sText, f, Size.Empty, flags)
            TextRenderer.DrawText(g, sText, f, New Point(0, 0), Color.Black, flags)
            TextRenderer.DrawText(g, sText, f, New Point(sz.Width, 0), Color.Black, flags)
        End Sub

        ''' <summary>
        ''' Print output uses GDI+ DrawString with a typographic format and antialiasing to match
        ''' the print branch of MyMeasureText; screen output uses TextRenderer with the shared
        ''' flags.
        ''' </summary>
        Friend Shared Sub MyDrawText(ByVal g As Graphics, ByVal ptAt As Point, ByVal sText As String, ByVal colorText As Color, ByVal f As Font, ByVal DisplayStyle As IXTETO.UI_General.EDisplayStyle)
            If DisplayStyle = IXTETO.UI_General.EDisplayStyle.Print Then
                g.TextRenderingHint = System.Drawing.Text.TextRenderingHint.AntiAlias
                g.TextContrast = 12
                Dim sf As StringFormat = StringFormat.GenericTypographic

                Using brText As New SolidBrush(colorText)
                    g.DrawString(sText, f, brText, ptAt.X, ptAt.Y, sf)
                End Using
                sf.Dispose()
            Else
                TextRenderer.DrawText(g, sText, f, ptAt, colorText, k_TextFormattingFlags)
            End If
        End Sub

        ''' <summary>
        ''' Returns the size of iLen characters starting at iFirst. The print path measures that
        ''' character range inside the whole string with GDI+, while the screen path cuts out the
        ''' substring and measures it with TextRenderer. Both paths include trailing spaces in the
        ''' width.
        ''' </summary>
        Shared Function MyMeasureText(ByVal g As Graphics, ByVal f As Font, ByVal sText As String, ByVal iFirst As Integer, ByVal iLen As Integer, ByVal DisplayStyle As IXTETO.UI_General.EDisplayStyle) As SizeF
            If DisplayStyle = IXTETO.UI_General.EDisplayStyle.Print Then
                ' In the print path, -1 stands for the whole length of the string.
                If iLen = -1 Then iLen = sText.Length
                If sText = "" Then
                    Return New SizeF(0, 0)
                End If

                Dim sf As StringFormat = StringFormat.GenericTypographic
                sf.FormatFlags = sf.FormatFlags Or StringFormatFlags.MeasureTrailingSpaces
                g.TextRenderingHint = System.Drawing.Text.TextRenderingHint.AntiAlias
                Dim crs(0) As CharacterRange
                crs(0).First = iFirst : crs(0).Length = iLen
                sf.SetMeasurableCharacterRanges(crs)

                ' The large layout rectangle keeps the measured range from being wrapped or
                ' clipped; each returned Region is disposed after its bounds are read.
                Dim r() As Region = g.MeasureCharacterRanges(sText, f, New Rectangle(0, 0, 10000, 10000), sf)
                Dim szR As SizeF = r(0).GetBounds(g).Size
                For Each rg As Region In r
                    rg.Dispose()
                Next
                sf.Dispose()
                Return szR
            Else
                sText = sText.Substring(iFirst, iLen)
                ' Mono's TextRenderer leaves trailing spaces out of the width; a letter after them
                ' keeps them in, and its own width is taken off again.
                If sText.EndsWith(" ") Then
                    Dim szLetter As Size = TextRenderer.MeasureText(g, "x", f, Size.Empty, k_TextFormattingFlags)
                    Dim sz As Size = TextRenderer.MeasureText(g, sText & "x", f, Size.Empty, k_TextFormattingFlags)
                    Return New SizeF(sz.Width - szLetter.Width, sz.Height)
                End If
                Return TextRenderer.MeasureText(g, sText, f, Size.Empty, k_TextFormattingFlags)
            End If
        End Function

        ''' <summary>
        ''' Wraps the text into CBlock_Text pieces, one per line segment. Within a line it grows the
        ''' current block one word or space run at a time, measuring from the block start. On a
        ''' carriage return or an overflowing word it closes the block and flags the next block as
        ''' first on its line. scd1stLeft returns the horizontal position after the last block.
        ''' </summary>
        Sub AddBlocks(ByVal ri As CRecacheInfo, ByVal aba As CAddBlockArgs, ByRef scd1stLeft As Double) Implements IContent.AddBlocks
            Dim newFont As CFont = GetFont(ri.m_iNetScale, m_fd)
            Dim f As Font = newFont.m_font

            ' Empty text still emits one zero-length block, so the content keeps a place in the
            ' layout.
            If m_sText = "" Then
                Dim b As CBlock_Text = New CBlock_Text(Me, 0, 0, 0, aba.m_NextBlockIsFirstOnLine, newFont)
                aba.m_NextBlockIsFirstOnLine = EFirstOnLine.No
                aba.AddBlock(b)
                Exit Sub
            End If

            Dim sRest As String = m_sText

            Dim iCharIndexWholeRest As Integer = sRest.Length
            Dim iCharNextWholeIndex As Integer = 0
            Dim szz As SizeF
            ' The first line only has the room left after scd1stLeft; later lines are reset to a
            ' full line width further down.
            Dim sczLineDisplayWidth As Double = aba.GetLineWidth(aba.m_Line) - scd1stLeft
            Dim sczFullTextBlockWidth As Double = scd1stLeft

            Dim fb As EFirstOnLine = EFirstOnLine.Yes

            Dim cbLast, cbLast4Geo As CBlock_Text

            Dim bNewLineBeforeReturningToOriginalMode As Boolean = False

            Dim lineCurrent As ELine = aba.m_Line

            Dim iCharBlockCurrentLength, iCharIndexWholeCurrentBlock As Integer
            Dim iNewCharColmnOrSpaceType As Integer
            Dim iColumnOrSpaceTypeLen As Integer = 0


            ' Holds how far sRest has been cut from the front of m_sText, so block offsets can be
            ' given in terms of the whole string.
            Dim iCharsBeforeRestCurrentBlock As Integer
            iCharsBeforeRestCurrentBlock = 0

            Dim iWidth As Integer = CInt(aba.GetLineWidth(lineCurrent))
            ' Every pass after the first starts on a new line, because the inner loop only stops
            ' early after setting m_NextBlockIsFirstOnLine to Yes.
            While iCharNextWholeIndex < iCharIndexWholeRest
                iCharsBeforeRestCurrentBlock += iCharNextWholeIndex
                sRest = sRest.Substring(iCharNextWholeIndex)
                iCharIndexWholeRest = sRest.Length
                iCharNextWholeIndex = 0
                fb = aba.m_NextBlockIsFirstOnLine
                ' After a break made inside this text, the following lines use the non-first line
                ' width; a new line requested by earlier content keeps the caller's line kind.
                If fb = EFirstOnLine.Yes Then
                    If bNewLineBeforeReturningToOriginalMode Then
                        lineCurrent = ELine.NonFirst
                    End If
                    bNewLineBeforeReturningToOriginalMode = False
                    sczLineDisplayWidth = aba.GetLineWidth(lineCurrent)
                    iWidth = CInt(aba.GetLineWidth(lineCurrent))
                End If
                sczFullTextBlockWidth = 0
                iCharIndexWholeCurrentBlock = iCharNextWholeIndex
                Dim bNoSpaceSoFar As Boolean = True

                ' Grows one block until a break is decided or the remaining text runs out.
                While bNewLineBeforeReturningToOriginalMode = False And iCharNextWholeIndex < iCharIndexWholeRest
                    Dim charType As ECharType = GetCharType(sRest.Chars(iCharNextWholeIndex))

                    ' The carriage return ends the block without being part of it, and the index
                    ' moves past it so the next line begins after it.
                    If charType = ECharType.Ret Then
                        'End of current block
                        iCharBlockCurrentLength = iCharNextWholeIndex - iCharIndexWholeCurrentBlock

                        'Set Feasiable begin to move there in the next loop iteration
                        iCharNextWholeIndex += 1
                        bNewLineBeforeReturningToOriginalMode = True
                        'End of line
                        aba.m_NextBlockIsFirstOnLine = EFirstOnLine.Yes
                    Else
                        Dim eCharTypeCurrent As ECharType = charType
                        iNewCharColmnOrSpaceType = iCharNextWholeIndex
                        iColumnOrSpaceTypeLen = 0
                        ' Scans forward over the run of one character type, a word or a stretch of
                        ' spaces, and leaves the index on the first character of another type or
                        ' at the end. iNewCharColmnOrSpaceType keeps where the run began so a
                        ' break can fall there.
                        Do While iCharNextWholeIndex < iCharIndexWholeRest And eCharTypeCurrent = charType
                            iColumnOrSpaceTypeLen += 1
                            eCharTypeCurrent = GetCharType(sRest.Chars(iCharNextWholeIndex))
                            If eCharTypeCurrent = charType Then
                                iCharNextWholeIndex += 1
                            End If
                        Loop
                        ' The block now spans everything from its start through the run just
                        ' scanned, possibly several words and spaces.
                        iCharBlockCurrentLength = (iCharNextWholeIndex - iCharIndexWholeCurrentBlock)
                    End If
                    If Not bNewLineBeforeReturningToOriginalMode Then
                        szz = MyMeasureText(ri.m_g, f, sRest, iCharIndexWholeCurrentBlock, iCharBlockCurrentLength, ri.m_DisplayStyle)
                        ' A break is needed only when the measured block exceeds the room and the
                        ' run is letters; a single character is always accepted, and runs of
                        ' spaces never force a break, so trailing spaces stay on the line.
                        If szz.Width > sczLineDisplayWidth And Not iCharBlockCurrentLength = 1 And Not charType = ECharType.Space Then
                            'Left space on old line
                            If charType = ECharType.Space Then
                                iCharNextWholeIndex = SplitAt(ri.m_g, sczLineDisplayWidth, sRest, iCharIndexWholeCurrentBlock, iNewCharColmnOrSpaceType, iColumnOrSpaceTypeLen, f, sczFullTextBlockWidth, ri.m_DisplayStyle)
                            Else
                                ' When the block already holds a space or the line did not start
                                ' at its left edge, the whole word moves to the next line.
                                ' Example: room 100, "hello " measures 45 and "hello world" 110,
                                ' so the block ends at index 6 with width 45 and "world" starts
                                ' the next line.
                                If Not bNoSpaceSoFar Or Not sczLineDisplayWidth = iWidth Then
                                    iCharNextWholeIndex = iNewCharColmnOrSpaceType
                                Else
                                    ' A word that fills a whole fresh line on its own is cut at
                                    ' the last character that fits.
                                    Dim ic As Integer = SplitAt(ri.m_g, sczLineDisplayWidth, sRest, iCharIndexWholeCurrentBlock, iNewCharColmnOrSpaceType, iColumnOrSpaceTypeLen, f, sczFullTextBlockWidth, ri.m_DisplayStyle)
                                    If ic <> iNewCharColmnOrSpaceType Then
                                        iCharNextWholeIndex = ic
                                    Else
                                        ' When not even one character fits, one is taken anyway so
                                        ' the loop always advances.
                                        iCharNextWholeIndex = ic + 1
                                    End If
                                End If
                            End If
                            iCharBlockCurrentLength = (iCharNextWholeIndex - iCharIndexWholeCurrentBlock)
                            bNewLineBeforeReturningToOriginalMode = True
                            'End of line
                            aba.m_NextBlockIsFirstOnLine = EFirstOnLine.Yes
                        Else
                            ' The block still fits, so its width so far becomes the block width
                            ' and the next content stays on this line.
                            sczFullTextBlockWidth = szz.Width
                            'Continues on same line
                            aba.m_NextBlockIsFirstOnLine = EFirstOnLine.No
                        End If
                    End If
                    If charType = ECharType.Space Then
                        bNoSpaceSoFar = False
                    End If
                End While

                ' The block start is always 0 within sRest here, so adding
                ' iCharsBeforeRestCurrentBlock gives its offset in m_sText.
                cbLast4Geo = New CBlock_Text(Me, iCharsBeforeRestCurrentBlock + iCharIndexWholeCurrentBlock, iCharBlockCurrentLength, sczFullTextBlockWidth, fb, newFont)
                aba.AddBlock(cbLast4Geo)
                ' A block that begins a line resets the running position to its own width;
                ' otherwise the width is added to the position carried over.
                If fb = EFirstOnLine.Yes Then
                    scd1stLeft = sczFullTextBlockWidth
                Else
                    scd1stLeft += sczFullTextBlockWidth
                End If
                cbLast = cbLast4Geo
            End While
            ' When this is the last content being laid out, its final block is marked as ending
            ' its line.
            If aba.m_bLastContent Then
                If Not cbLast Is Nothing Then
                    cbLast.m_bLastOnLine = True
                End If
            End If
        End Sub

    End Class

    Partial Friend Class CMouseArgs
        Friend m_button As System.Windows.Forms.MouseButtons
        Friend m_scsBlock As Rectangle
        Friend m_scAt As Point
        Friend m_nodeHit As CNode

        ''' <summary>
        ''' Captures one mouse press for the content it lands on: the tree being edited, the button,
        ''' the hit block's rectangle, the press point and the hit node.
        ''' </summary>
        Sub New(ByVal tree As CTree, ByVal button As System.Windows.Forms.MouseButtons, ByVal scsblock As Rectangle, ByVal scAt As Point, ByVal nodeHit As CNode)
            m_treeEdit = tree
            m_button = button
            m_scsBlock = scsblock
            m_scAt = scAt
            m_nodeHit = nodeHit
        End Sub
    End Class

End Namespace
