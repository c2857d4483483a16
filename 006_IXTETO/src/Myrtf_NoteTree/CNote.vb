Option Strict On
Option Explicit On
Imports System
Imports System.Runtime.Serialization
Imports System.Collections.ObjectModel
Imports IXTETO.modRtf
Imports System.IO
Imports IXTETO.Clip
Imports IXTETO.MyRtf_NodeView
Imports IXTETO.MyRtf_Picture
Imports IXTETO.MyRtf_NoteTree

Namespace Myrtf_NoteTree
Friend Class CNote
  Implements IRNotesParent, ISerializable

#Region "Content"
  Private m_bookParent As CNoteBook 'Must be updated when notebook changes
  Private m_sKey As String = "" 'Could be set if needed, to be used as a key in the notes.
    'This key is unique within a given notebook. Perhaps, although this is bad OO
    'design (creating a link (and a consistency danger) between neighbouring objects. )
    'The key is used as a key in two ways: to key links to other nodes from within the
    'rich-text of a node and to key multiple copes of a node just in case the user wants
    'to link to the same node in several different places.
    'Setting a key to another node also makes a step towards linking the rich text.
    'Notes are actually printed in two levels: note body and subnotes. A keyed link
    'between a node and its subnote makes a neat separation of notes onto pages.
  Friend m_prop As New CNoteProp(0, 0, EParaAligh.Left) 'This replaces the old style indent values
  Friend m_zContentItems As New Collection(Of IContent)
  Enum EEnsureNotEmpty
    Yes
    No
  End Enum
  Public Sub ApplyNoteProprtyValues(ByVal zPropVals As Collection(Of CPropertyValue))
    m_prop.ApplyNoteProprtyValues(zPropVals)
  End Sub
  ''' <summary>
  ''' Walks the pieces in order, making ce relative to each piece in turn. With piece lengths 3 and
  ''' 5, ce 4 falls in the second piece at offset 1. A ce at or past the total length gives Nothing.
  ''' </summary>
  Public Function GetContentAt(ByVal ce As Integer) As IContent
    For Each c As IContent In m_zContentItems
      If ce < c.p_exactLen Then
        Return c
      Else
        ce -= c.p_exactLen
      End If
    Next
    Return Nothing
  End Function
  Public ReadOnly Property p_Allignemnt() As EParaAligh
    Get
      Return m_prop.m_Alignment
    End Get
  End Property
  Public Function GetParaPropertyValues() As Collection(Of CPropertyValue)
    Return m_prop.GetPropertyValues
  End Function
  ''' <summary>
  ''' A clone is stored, so later changes to the caller's object do not reach this note.
  ''' </summary>
  Public Sub SetProperties(ByVal prop As CNoteProp)
    m_prop = prop.clone
  End Sub
  Public ReadOnly Property p_prop() As CNoteProp
    Get
      Return m_prop
    End Get
  End Property
  Public ReadOnly Property m_iHangingIndent() As Integer
    Get
      Return m_prop.m_iHang
    End Get
  End Property
  Friend ReadOnly Property m_iIndent() As Integer
    Get
      Return m_prop.m_iIndent
    End Get
  End Property
  Public Function GetNextContent(ByVal c As IContent) As IContent
    Dim i As Integer = 0
    For Each search As IContent In m_zContentItems
      If search Is c AndAlso m_zContentItems.Count > i + 1 Then Return m_zContentItems(i + 1)
      i += 1
    Next
    Return Nothing
  End Function
  Public Function GetPrevContent(ByVal c As IContent) As IContent
    Dim LastContent As IContent = Nothing
    For Each search As IContent In m_zContentItems
      If search Is c Then Return LastContent
      LastContent = search
    Next
    Return Nothing
  End Function
  Public Function IsCeAtContentBoundry(ByVal ce As Integer) As Boolean
    For Each c As IContent In m_zContentItems
      If ce = 0 Or ce = c.p_exactLen Or ce = c.p_exactLen - 1 Then Return True
      ce -= c.p_exactLen
    Next
    If ce = 0 Then Return True
    Return False
  End Function
  Public Sub GetCollectionOfParagraphs(ByVal zParas As Collection(Of String), ByVal iIndent As Integer)
    ' Three spaces for each indent level. Indent 2 gives six leading spaces.
    Dim s = "" : s = s.PadRight(iIndent * 3) : s += Me.GetPlainText
    zParas.Add(s)
  End Sub
  Friend Sub EnsureMinimumContent(ByVal fd As CFontDesc)
    If m_zContentItems.Count = 0 Then
      ' A note with no pieces gets one empty text piece, using the default font when none is
      ' given.
      If fd Is Nothing Then fd = CFontDesc.g_dfDefault
      m_zContentItems.Add(New CContent_Text("", fd))
    End If
  End Sub
  Public Function MakeEndPoint(ByVal ce As Integer) As CEndPoint
    Dim ep As CEndPoint = Me.MakeEndPointStack
    If ep IsNot Nothing Then ep.p_epLast.m_beOffset = ce
    Return ep
  End Function
  Public Function MakeEndPointStack() As CEndPoint
    Dim ep As New CEndPoint
    ep.m_indexAt = p_index
    Return ep
  End Function
  Public ReadOnly Property GetPlainText() As String
    Get
      Dim s$ = ""
      For Each c As IContent In m_zContentItems
        s &= c.GetPlainTextVersion
      Next
      Return s
    End Get
  End Property
  Public ReadOnly Property GetPlainTextCe() As String
    Get
      Dim s$ = ""
      For Each c As IContent In m_zContentItems
        s &= c.GetPlainTextVersionCE
      Next
      Return s
    End Get
  End Property

  ''' <summary>
  ''' Returns the offset of ce inside the piece left in cAt. A ce exactly at the end of a piece
  ''' moves to offset 0 of the next piece, except in the last piece. With lengths 3 and 5, ce 3
  ''' gives the second piece at offset 0. Expects at least one piece, because cAt is read at the
  ''' end.
  ''' </summary>
  Public Function AnalyseCe(ByVal ce As Integer, ByRef cAt As IContent) As Integer
    Dim i As Integer = 1
    For Each c As IContent In m_zContentItems
      cAt = c
      If c.p_exactLen < ce Then
        ce -= c.p_exactLen
      ElseIf c.p_exactLen = ce Then
        If i < m_zContentItems.Count Then
          ce = 0
        Else
          ' In the last piece there is no next piece to move to, so the position stays on its
          ' final index.
          ce = cAt.p_exactLen - 1
          Exit For
        End If
      Else
        Exit For
      End If
      i += 1
    Next
    ' The result never passes the last index of cAt. With a last piece of length 5 and 7 left
    ' over, the result is 4.
    If ce >= cAt.p_exactLen Then ce = cAt.p_exactLen - 1
    Return ce
  End Function
  ''' <summary>
  ''' A piece that is not in this note gives 0, the same as the first piece.
  ''' </summary>
  Public Function GetFirstCeOfContent(ByVal cFind As IContent) As Integer
    Dim CeAt As Integer
    Dim CeFound As Integer
    For Each c As IContent In m_zContentItems
      If c Is cFind Then
        CeFound = CeAt
        Exit For
      Else
        CeAt += c.p_exactLen
      End If
    Next
    Return CeFound

  End Function
  ''' <summary>
  ''' A piece that is not in this note gives 0.
  ''' </summary>
  Public Function GetLastCeOfContent(ByVal cFind As IContent) As Integer
    Dim CeAt, CeFound As Integer
    For Each c As IContent In m_zContentItems
      If c Is cFind Then
        CeFound = CeAt + (c.p_exactLen - 1)
        Exit For
      Else
        CeAt += c.p_exactLen
      End If
    Next
    Return CeFound
  End Function
  ''' <summary>
  ''' An empty note gives -1. Lengths 3 and 5 give 7.
  ''' </summary>
  Public ReadOnly Property p_ceLast() As Integer
    Get
      Dim a As Integer = 0
      For Each c As IContent In m_zContentItems
        a += c.p_exactLen
      Next
      Return a - 1
    End Get
  End Property
  Public Function ExpandToVisibility() As Boolean
    Dim q = False ' indeed there was no expansion
    Return q
  End Function
  ''' <summary>
  ''' The note holds copies, so the caller's pieces are never shared.
  ''' </summary>
  Public Sub SetNewContent(ByVal zC As Collection(Of IContent))
    m_zContentItems = CopyCollectionOfContent(zC)
  End Sub
  Friend Sub AddSubListFromImages(ByVal zni As Collection(Of CNoteImg), ByVal notebook As CNoteBook)
    m_bookParent = notebook
  End Sub
  ''' <summary>
  ''' The getter returns the live collection, while the setter stores copies of each piece.
  ''' </summary>
  Public Property p_zContent() As Collection(Of IContent)
    Get
      Return m_zContentItems
    End Get
    Set(ByVal zC As Collection(Of IContent))
      m_zContentItems = New Collection(Of IContent)
      For Each c As IContent In zC
        m_zContentItems.Add(c.Copy(0, -1))
      Next
    End Set
  End Property

  Public ReadOnly Property p_exactLen() As Integer
    Get
      Dim ce As Integer ' To count the number of characters in this note
      For Each c As IContent In m_zContentItems
        ce += c.p_exactLen
      Next
      Return ce
    End Get
  End Property
  ''' <summary>
  ''' Each piece adds p_exactLen - 1 object indexes, because its final exact position is a boundary
  ''' and not an object. With lengths 3 and 5, ce 4 maps to object index 3, and ce 2 or 3 both map
  ''' to 2.
  ''' </summary>
  Friend Function CExactToObjectIndex(ByVal ce As Integer) As Integer
    Dim oi As Integer = 0
    For Each c As IContent In m_zContentItems
      If ce = c.p_exactLen - 1 Or ce = c.p_exactLen Then
        'End of a non empty Object Content or after
        oi += c.p_exactLen - 1
        Exit For
      ElseIf ce < c.p_exactLen - 1 Then
        'Within the exact part of an Object Content
        oi += ce
        Exit For
      End If
      ce -= c.p_exactLen
      oi += (c.p_exactLen - 1)
    Next
    Return oi
  End Function
  Enum EFavour
    Start
    Finish
  End Enum
  Public Function OeToCe(ByVal oe As Integer, ByVal Favour As CNote.EFavour) As Integer
    Return OeToCe(m_zContentItems, oe, Favour)
  End Function
  Public Shared Function OeToCe(ByVal zContent As Collection(Of IContent), ByVal oe As Integer, ByVal Favour As CNote.EFavour) As Integer
    Dim ce As Integer = 0
    Dim bIsLast As Boolean = False
    Dim iContentAt As Integer = 1
    For Each c As IContent In zContent
      bIsLast = (iContentAt = zContent.Count)
      ' The reverse of CExactToObjectIndex, counted with p_iObjectCount.
      If c.p_iObjectCount < oe Then
        ce += c.p_exactLen
        oe -= c.p_iObjectCount
      ElseIf c.p_iObjectCount = oe Then
        ' When oe lands exactly on a piece's object count, Start moves to the first position of
        ' the next piece and Finish stays at the end of this one. With 2 objects in a piece of
        ' length 3, oe 2 gives ce 3 for Start and ce 2 for Finish. The last piece always takes the
        ' Finish result.
        If Favour = EFavour.Start And (Not bIsLast) Then
          'This is using just before an object
          ce += c.p_exactLen
        Else
          'In a non-empty content
          ce += c.p_iObjectCount
        End If
        Exit For
      Else
        'In the middle or just after, or just before in the zero length object case
        ce += oe
        Exit For
      End If
      iContentAt += 1
    Next
    Return ce
  End Function
  Friend Function GetObjectAtObjectIndex(ByVal oi As Integer) As Object
    'Empty contents, (Eg Empty Text Blocks between non-Text contents,) are not counted
    'But are given a oi within the range of their neighbour
    For Each c As IContent In m_zContentItems
      ' Pieces with no objects are always skipped here, so an index never lands in an empty piece.
      ' An index past the last object gives Nothing.
      If oi > c.p_iObjectCount - 1 Then
        oi -= c.p_iObjectCount
      Else
        Return c.GetObject(oi)
      End If
    Next
    Return Nothing
  End Function
  Friend Function GetObjectAtExact(ByVal exactAt As Integer) As Object
    Dim oi As Integer = CExactToObjectIndex(exactAt)
    Return GetObjectAtObjectIndex(oi)
  End Function
  Friend Function IsContentExactAtObject(ByVal ce As Integer) As Boolean
    Dim i As Integer = 0
    For Each c As IContent In m_zContentItems
      If ce < c.p_exactLen Then
        If ce = c.p_exactLen - 1 Then Return False 'Either end of next content or after
        If ce = 0 And c.p_exactLen = 0 Then Return False 'Possible before an empty content
        Return True
      End If
      ce -= c.p_exactLen
    Next
    Return False
  End Function
  ''' <summary>
  ''' The piece is removed inside the For Each, which works only because the loop exits straight
  ''' after, before the enumerator moves on.
  ''' </summary>
  Friend Sub DeleteObject(ByVal exactAt As Integer)
    For Each c As IContent In m_zContentItems
      If exactAt < c.p_exactLen Then
        Dim qDel As EDeleteContent = c.DeleteObject(exactAt)
        If c.p_bIsEmpty Or qDel = EDeleteContent.Yes Then m_zContentItems.Remove(c)
        ' The note always keeps at least one piece, so an empty text piece replaces the last one
        ' removed.
        If m_zContentItems.Count = 0 Then
          m_zContentItems.Add(New CContent_Text(""))
          Exit For
        Else
          Exit For
        End If
      Else
        exactAt -= c.p_exactLen
      End If
    Next
  End Sub
  Friend Sub InsertObject(ByVal value As Object, ByVal exactAt As Integer)
    For Each c As IContent In m_zContentItems
      ' The final exact position of a piece is not an insertion point here. Past the end of the
      ' note nothing is inserted.
      If exactAt <= c.p_exactLen - 1 Then
        c.InsertObject(exactAt, value)
        Exit For
      End If
      exactAt -= c.p_exactLen
    Next
  End Sub

#Region "Aggregate Copy And Sub & And Reconstruct"
  Public Shared Sub AddCopyOfAllContentTo(ByVal zFrom As Collection(Of IContent), ByVal zTo As Collection(Of IContent))
    For Each c As IContent In zFrom
      zTo.Add(c.Copy(0, -1))
    Next
  End Sub
  Public Shared Function CopyAllContent(ByVal zC As Collection(Of IContent)) As Collection(Of IContent)
    Dim zCopy As New Collection(Of IContent)
    AddCopyOfAllContentTo(zC, zCopy)
    Return zCopy
  End Function
  Friend Function CopyContent() As Collection(Of IContent)
    Return CopyAllContent(Me.m_zContentItems)
  End Function
  ''' <summary>
  ''' Copies the tail after ceFrom, then keeps the tail's positions up to ceTo. The tail starts at
  ''' ceFrom, or at the next piece (ceFrom + 1) when ceFrom is a piece's final position, so the
  ''' positions kept are ceTo less the note's positions left out of the tail. With pieces "bold"
  ''' and " italic.", ceFrom 4 and ceTo 11 keep 6 positions of the tail, " itali".
  ''' </summary>
  Public Function CopyContentBetweenCe(ByVal ceFrom As Integer, ByVal ceTo As Integer, ByVal EnsureNotEmpty As CNote.EEnsureNotEmpty) As Collection(Of IContent)
    'Text After Second Cut
    If ceTo > ceFrom Then
      Dim zLowP As Collection(Of IContent) = Me.CopyContentAfterCe(ceFrom, CNote.EEnsureNotEmpty.No)
      Dim ceTailAt As Integer = Me.p_exactLen
      For Each c As IContent In zLowP
        ceTailAt -= c.p_exactLen
      Next
      Return CopyContentBeforeCe(zLowP, ceTo - ceTailAt, EnsureNotEmpty)
    Else
      ' An empty or reversed range copies nothing, apart from the optional empty text piece.
      Dim zC As New Collection(Of IContent)
      If zC.Count = 0 And EnsureNotEmpty = CNote.EEnsureNotEmpty.Yes Then zC.Add(New CContent_Text(""))
      Return zC
    End If
  End Function
  Public Shared Function CopyContentBeforeCe(ByVal zCsource As Collection(Of IContent), ByVal ce As Integer, ByVal EnsureNotEmpty As CNote.EEnsureNotEmpty) As Collection(Of IContent)
    Dim zC As New Collection(Of IContent)
    For Each c As IContent In zCsource
      ' A cut at or after a piece's final position takes the whole piece. Empty pieces are dropped
      ' from the copy.
      If ce >= c.p_exactLen - 1 Then
        ce -= c.p_exactLen
        If Not c.p_bIsEmpty Then zC.Add(c.Copy(0, -1))
      ElseIf ce > 0 Then
        zC.Add(c.Copy(0, ce))
        Exit For
      Else
        Exit For
      End If
    Next
    'If rules would otherwise leave me with no text the this note must remain and it must contain some text.
    '  In this case I presume the insertion point is at the start of a note.
    If zC.Count = 0 And EnsureNotEmpty = CNote.EEnsureNotEmpty.Yes Then zC.Add(New CContent_Text(""))
    Return zC
  End Function
  Public Function CopyContentBeforeCe(ByVal ce As Integer, ByVal EnsureNotEmpty As CNote.EEnsureNotEmpty) As Collection(Of IContent)
    Return CopyContentBeforeCe(Me.m_zContentItems, ce, EnsureNotEmpty)
  End Function
  Public Shared Function CopyContentAfterCe(ByVal zCsource As Collection(Of IContent), ByVal ce As Integer, ByVal EnsureNotEmpty As CNote.EEnsureNotEmpty) As Collection(Of IContent)
    Dim zC As New Collection(Of IContent), bPastCut As Boolean = False, c As IContent
    For Each c In zCsource
      If bPastCut Then
        zC.Add(c.Copy(0, -1))
      Else
        ' At the final position of a piece, that piece is left out and copying starts with the
        ' next one.
        If ce > c.p_exactLen - 1 Then
          ce -= c.p_exactLen
        ElseIf ce = c.p_exactLen - 1 Then
          'Beyond the last character of cAt but at its ce position
          bPastCut = True
        Else
          zC.Add(c.Copy(ce, -1))
          bPastCut = True
        End If
      End If
    Next
    If zC.Count = 0 And EnsureNotEmpty = CNote.EEnsureNotEmpty.Yes Then
      'Text After Last Cut
      Dim fd As CFontDesc = Nothing
      If zCsource.Count > 0 Then fd = zCsource(zCsource.Count - 1).p_FontDesc
      zC.Add(New CContent_Text("", fd))
    End If
    Return zC
  End Function
  Public Function CopyContentAfterCe(ByVal ce As Integer, ByVal EnsureNotEmpty As CNote.EEnsureNotEmpty) As Collection(Of IContent)
    Return CopyContentAfterCe(Me.m_zContentItems, ce, EnsureNotEmpty)
  End Function
#End Region
#End Region
#Region "Parent and validity"
  Public Function IsDescendantOf(ByVal rn As CRackOfNotes) As Boolean
    Return Me.p_notesParent Is rn
  End Function
  Public Function GetNoteFromKey(ByVal sKey As String) As CNote
    If Me.p_sKey = sKey Then Return Me
    Return Nothing
  End Function
  Public ReadOnly Property p_notesParent() As CRackOfNotes
    Get
      Return Me.p_rnParent
    End Get
  End Property
  Friend Sub Remove()

    If p_rnParent IsNot Nothing Then p_rnParent.Remove(Me)
  End Sub
  Public Overridable Sub TearDown()

  End Sub
  Friend Sub Invallidate()
    m_bookParent = Nothing
  End Sub
  ''' <summary>
  ''' A note counts as valid only while it has a notebook.
  ''' </summary>
  Friend Overridable Function p_bIsVallid() As Boolean
    Return m_bookParent IsNot Nothing
  End Function
#Region "Off-Note Objects not necesarily a single Ce each."

#Region "Make Off-Note Objects"

  Public Function MakeImg() As CNoteImg
    Return New CNoteImg(Me)
  End Function
  Public Function MakeImgesOfSublist() As CNoteListImg
    Dim zi As New CNoteListImg
    Return zi
  End Function
  Public Function MakeDuplicateListOfNotes() As IList
    Dim zNodes As New Collection
    Return zNodes
  End Function
#End Region
#Region "Querry Off-Note Objects"
  Public ReadOnly Property GetFurthestDescendant() As CNote
    Get
      Return Me
    End Get
  End Property
  ''' <summary>
  ''' Needs a notebook parent. Without one, p_rnParent is Nothing.
  ''' </summary>
  Public ReadOnly Property p_index() As Integer
    Get
      Return p_rnParent.IndexOf(Me)
    End Get
  End Property
  Public ReadOnly Property p_noteAbove() As CNote
    Get
      Return Me.p_notePrevious
    End Get
  End Property
  Public ReadOnly Property p_notePrevious() As CNote
    Get
      Dim Ind As Integer = Me.p_index
      If Ind > 0 Then Return Me.p_rnParent.Note(Ind - 1)
      Return Nothing
    End Get
  End Property
  Public ReadOnly Property p_noteNext() As CNote
    Get
      Dim ind As Integer = Me.p_index
      If ind < Me.p_rnParent.Count - 1 Then Return Me.p_rnParent.Note(ind + 1)
      Return Nothing
    End Get
  End Property
  Public ReadOnly Property p_noteBelow() As CNote
    Get
      Return Me.p_noteNext
    End Get
  End Property
  Friend Function GetGlobalIndexSlowly() As Integer
    Dim parentList As CRackOfNotes = Me.p_rnParent
    If parentList IsNot Nothing Then
      Dim n As Integer = parentList.IndexOf(Me)
      If n < 0 Then
        Debugger.Break() 'This note not listed in its parent list
        Return -1
      End If
      Return n
    Else
      Debugger.Break() 'This note has no parent list
      Return -1
    End If
  End Function
  Public Sub New(ByVal notebook As CNoteBook)
    Init(notebook)
  End Sub
  ''' <summary>
  ''' Keys are "K" followed by the notebook's next note key.
  ''' </summary>
  Public Sub Init(ByVal notebook As CNoteBook)
    Init("K" & notebook.GetNextNoteKey)
  End Sub
  Public Sub InitWithoutKey()
  End Sub
  Public Sub Init(ByVal sKey As String)
    If sKey = "" Then IXTETO.modRtf.modDebuging.gStop()
    m_sKey = sKey
    InitWithoutKey()
  End Sub
  ''' <summary>
  ''' An existing key is kept so links keyed on it still find this note. Otherwise a new key is
  ''' issued.
  ''' </summary>
  Public Sub New(ByVal ni As CNoteImg, ByVal notebook As CNoteBook)
    If ni.m_sKey = "" Then
      Init(notebook)
    Else
      Init(ni.m_sKey)
    End If
    p_zContent = ni.m_zContent
    SetProperties(ni.m_props)
  End Sub
  Public ReadOnly Property p_sKey() As String
    Get
      Return m_sKey
    End Get
  End Property
#End Region

#End Region
#End Region
#Region "In Context Disk read write"
  Friend Property p_notebookParent() As CNoteBook
    Get
      Return m_bookParent
    End Get
    Set(ByVal value As CNoteBook)
      If Not Object.ReferenceEquals(m_bookParent, value) Then
        m_bookParent = value
      End If
    End Set
  End Property
  Friend ReadOnly Property p_rnParent() As CRackOfNotes
    Get
      If m_bookParent IsNot Nothing Then Return m_bookParent.Notes
      Return Nothing
    End Get
  End Property
  Public Sub Event_NoteAdded(ByVal Node As CNote) Implements IRNotesParent.Event_NoteAdded
    'Put in to keep track of linked parents.
    Node.p_notebookParent = p_notebookParent
  End Sub
  Public Sub Event_NoteRemoved(ByVal Node As CNote) Implements IRNotesParent.Event_NoteRemoved
    Node.p_notebookParent = Nothing
  End Sub
  ''' <summary>
  ''' Layout: a version short, the scale, the count, then each note as written by WriteToBw_io.
  ''' </summary>
  Friend Shared Sub WriteNoteListToDisk_io(ByVal notes As CRackOfNotes, ByVal bw As IO.BinaryWriter)
    bw.Write(CShort(1)) 'Version number
    bw.Write(notes.p_iRelScale)
    bw.Write(notes.Count)
    Dim Node As CNote
    For Each Node In notes
      Node.WriteToBw_io(bw)
    Next
  End Sub
  ''' <summary>
  ''' Each piece is preceded by True and the list ends with False. ReadContentListFromBr_io and
  ''' InitFromBr_io rely on this terminator.
  ''' </summary>
  Public Shared Sub WriteContentListToBw_io(ByVal zContent As Collection(Of IContent), ByVal bw As BinaryWriter)
    For Each c As IContent In zContent
      bw.Write(True) 'Is there more to follow
      WriteContentToBw_io(c, bw)
    Next
    bw.Write(False) 'Is there more to follow
  End Sub
  Public Shared Function ReadContentListFromBr_io(ByVal br As BinaryReader) As Collection(Of IContent)
    Dim zC As New Collection(Of IContent)
    Do While br.ReadBoolean
      zC.Add(ReadContentFromBr_io(br))
    Loop
    Return zC
  End Function
  Public Shared Sub WriteContentToBw_io(ByVal c As IContent, ByVal bw As BinaryWriter)
    ' This check code must match the one tested in ReadContentFromBr_io, and the type code must
    ' stay in step with its Select Case.
    bw.Write(776770001) 'NoteContentTypeCheck code
    bw.Write(CInt(c.p_ContentType))
    c.WriteToBw_io(bw)
  End Sub
  Public Shared Function ReadContentFromBr_io(ByVal br As BinaryReader) As IContent
    Dim c As IContent = Nothing
    ' A wrong check code gives Nothing here instead of an exception. InitFromBr_io turns that into
    ' an IOException.
    If br.ReadInt32 <> 776770001 Then Return Nothing 'NoteContentTypeCheck code
    Select Case br.ReadInt32()
      Case CInt(EContentType.Text) : c = New CContent_Text()
      Case CInt(EContentType.Check) : c = New CContent_CheckBox
      Case CInt(EContentType.URL) : c = New CContent_URL
      Case CInt(EContentType.Picture) : c = New CContent_Picture
      Case CInt(EContentType.Clip) : c = New CContent_Clip()
      Case CInt(EContentType.Tab) : c = New CContent_Tab()
      Case Else : modDebuging.gStop()
    End Select
    If c Is Nothing Then
      modDebuging.gStop()
      Throw New IOException("Error Reading Disk : content block type not recognized.")
    Else
      c.ReadFromBr(br)
    End If
    Return c
  End Function
  Public Sub WriteToBw_io(ByVal bw As IO.BinaryWriter)
    'The test characters are to be able to tell that this is a note
    bw.Write(CShort(&H3012))
    bw.Write(m_sKey)
    m_prop.WriteToBw(bw)
    For Each c As IContent In m_zContentItems
      bw.Write(True) 'Is there more to follow
      WriteContentToBw_io(c, bw)
    Next
    bw.Write(False) 'Is there more to follow
  End Sub
  ''' <summary>
  ''' Pieces are appended to m_zContentItems, so this expects a note that has no pieces yet.
  ''' </summary>
  Public Sub InitFromBr_io(ByVal br As IO.BinaryReader, ByVal bookContext As CNoteBook)
    Dim compatible As Boolean = False
    Dim ContentVerNo As Short = br.ReadInt16
    Select Case ContentVerNo
      Case &H3012S
        Dim sKey As String = br.ReadString
        Init(sKey)
        m_prop = New CNoteProp(br)
        Dim c As IContent
        Do While br.ReadBoolean
          c = ReadContentFromBr_io(br)
          If c IsNot Nothing Then
            m_zContentItems.Add(c)
          Else
            modDebuging.gStop()
            Throw New IOException("Error Reading Disk : content block type not recognized.")
          End If
        Loop
      Case Else
        Debugger.Break() 'Version of this file data is incompatible with reader
        Throw New IOException("Unrecognized note version.")
    End Select
  End Sub
  Friend Function Deserialize(ByVal info As SerializationInfo, ByVal context As StreamingContext) As CGeneralResult
    Dim q As New CGeneralResult(EGeneralResult.OK, "")
    Dim binary_read() As Byte = CType(info.GetValue("binary", GetType(Byte())), Byte())
    Dim memory As MemoryStream = New MemoryStream(binary_read)
    Dim br As New IO.BinaryReader(memory)
    ' Any read failure becomes a Desaster result and is not raised. Pieces read before the failure
    ' stay in the note.
    Try
      InitFromBr_io(br, CType(context.Context, CNoteBook))
    Catch ex As Exception
      q = New CGeneralResult(EGeneralResult.Desaster, "Disk Error")
    End Try
    Return q
  End Function
  Public Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
    Dim cx As Integer = 0
    Dim ms As MemoryStream = New MemoryStream
    Dim bw As New IO.BinaryWriter(ms)
    Me.WriteToBw_io(bw)
    ' GetBuffer can return unused bytes after the written data. The reader stops at the False
    ' terminator, so those bytes are never read.
    Dim Data() As Byte = ms.GetBuffer
    info.AddValue("binary", Data)
  End Sub
#End Region
#Region "IRParentNotes"
  Public Sub Event_SubNotesCleared() Implements IRNotesParent.Event_SubNotesCleared
  End Sub
  Public Function GetIndentSlowly() As Integer Implements IRNotesParent.GetIndentSlowly
    Return 0
  End Function
#End Region
End Class
Class CHashtable_Notes
  Inherits CHashtable
  ''' <summary>
  ''' Notes are stored under p_sKey.
  ''' </summary>
  Public Sub Add(ByVal tn As CNote)
    MyBase.Add(tn.p_sKey, tn)
  End Sub
  Public Function Item(ByVal sNodeId As String) As CNote
    Return DirectCast(MyBase.Item(sNodeId), CNote)
  End Function

End Class
Class CMyComparer_Up
  Implements System.Collections.IComparer
  Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
    Dim i As Integer
    Return i
  End Function
End Class
End Namespace
