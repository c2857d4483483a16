' Keeps a rack of notes as the root of a note tree and acts as its parent through IRNotesParent,
' handing out sequential note keys and data file ids. InitFromBr_io and WriteToBw_io load and save
' the whole notebook. The layout is a version, a header of file id and both counters, then the
' note list, which ReadNoteListFromDisk_io reads and CNote.WriteNoteListToDisk_io writes. Loading
' clears Notes first, so it replaces the current contents. Lookups and the plain-text export walk
' the top-level notes and pass the work to each note.
Namespace Myrtf_NoteTree
	Friend Class CNoteBook
		Implements IRNotesParent
		Private m_zNotes As CRackOfNotes

		Private m_iNextNoteKey As Integer = 0

		''' <summary>
		''' Of the three test notes built here, only the second is passed to m_zNotes.Add.
		''' </summary>
		Public Sub LoadWithTestData()
			Dim zNote As CNote

			zNote = New CNote(Me)
			zNote.Init("1")

			zNote.m_zContentItems.Add(New CContent_Text("Test"))


			zNote = New CNote(Me)
			zNote.Init("2")
			zNote.m_zContentItems.Add(New CContent_Text("AAA "))
			zNote.m_zContentItems.Add(New CContent_Text("2nd line of test", New IXTETO.modRtf.CFontDesc("Arial", New IXTETO.modRtf.CFontCharacteristics(FontStyle.Bold, 30))))
			zNote.m_zContentItems.Add(New CContent_Text(" BBB"))
			m_zNotes.Add(zNote) '***should be o.k. to call .Add and not triger the event.****


			zNote = New CNote(Me)
			zNote.Init("3")
			zNote.m_zContentItems.Add(New CContent_Text("last block"))

		End Sub


		'mulifile support....
		Private m_sMultiFileSource As String = ""
		Public Property p_sMultiFile() As String
			Get
				Return m_sMultiFileSource
			End Get
			Set(ByVal value As String)
				m_sMultiFileSource = value
			End Set
		End Property
		Public Function FindNoteFromKey(ByVal skey As String) As CNote
			Return m_zNotes.FindNoteFromKey(skey)
		End Function
		Public Function GetIndentSlowly() As Integer Implements IRNotesParent.GetIndentSlowly
			Return -1
		End Function
		Public Function MakeNewNote() As CNote
			Return New CNote(Me)
		End Function
		''' <summary>
		''' Returns the counter before advancing it, so a fresh notebook hands out "0", then "1",
		''' and so on.
		''' </summary>
		Public Function GetNextNoteKey() As String
			Dim sKey As String
			sKey = m_iNextNoteKey.ToString
			m_iNextNoteKey += 1
			Return sKey
		End Function


		Public Function GetNoteFromKey(ByVal sKey As String) As CNote
			Dim Note As CNote
			Dim zItem As CNote

			' The first top-level note whose subtree yields a match wins; Nothing means no note
			' holds the key.
			For Each Note In Notes
				zItem = Note.GetNoteFromKey(sKey)
				If zItem Is Nothing = False Then Return zItem
			Next
			Return Nothing
		End Function


		Public Function GetTextVersion() As String

			Dim slist As New Collections.ObjectModel.Collection(Of String)

			Dim Note As CNote
			For Each Note In Notes
				Note.GetCollectionOfParagraphs(slist, 0)
			Next

			' Paragraphs are joined with vbCrLf between them but not after the last one, so "a"
			' and "b" give "a" & vbCrLf & "b". With no paragraphs the array is empty and the
			' result is an empty string.
			Dim iLen As Integer
			Dim aParas(slist.Count - 1) As String
			iLen = 0
			Dim sPara As String
			For Each sPara In slist
				If iLen <> slist.Count - 1 Then
					sPara += vbCrLf
				End If
				aParas(iLen) = sPara
				iLen += 1
			Next
			Dim sText As String

			sText = String.Concat(aParas)
			Return sText

		End Function

		Public ReadOnly Property Notes() As CRackOfNotes
			Get
				Return m_zNotes
			End Get
		End Property

		Public Sub New()
			m_zNotes = New CRackOfNotes(Me)
			Randomize()
			' The file id starts as a random value up to Integer.MaxValue; loading from a stream
			' overwrites it.
			m_fileId = Rnd() * Integer.MaxValue
		End Sub

		Public Overridable Sub Event_SubNotesCleared() Implements IRNotesParent.Event_SubNotesCleared
		End Sub
		Friend Sub ReadNoteFromDisk_io(ByVal nodes As CRackOfNotes, ByVal br As IO.BinaryReader)
			Dim seg As CNote
			seg = New CNote(Me)
			seg.InitFromBr_io(br, Me)
			nodes.Add(seg)
		End Sub
		Friend Sub ReadNoteListFromDisk_io(ByVal nodes As CRackOfNotes, ByVal br As IO.BinaryReader)
			Dim iVer As Short
			iVer = br.ReadInt16
			' Version 0 has no scale field, and version 1 reads it before the note count. Any
			' other version breaks into the debugger and reads nothing.
			Select Case iVer
				Case 0
					nodes.p_iRelScale = 0 '***not used.
					Dim iCnt As Integer, i As Integer
					iCnt = br.ReadInt32
					For i = 1 To iCnt
						ReadNoteFromDisk_io(nodes, br)
					Next
				Case 1
					nodes.p_iRelScale = br.ReadInt32
					Dim iCnt As Integer, i As Integer
					iCnt = br.ReadInt32
					For i = 1 To iCnt
						ReadNoteFromDisk_io(nodes, br)
					Next
				Case Else
					System.Diagnostics.Debugger.Break()
			End Select
		End Sub


		Private m_iNextDataFileId As Integer = 1 '2+
		''' <summary>
		''' Returns the current id and then advances it; a new notebook starts at 1.
		''' </summary>
		Public Function GetNextDataFileId() As Integer
			GetNextDataFileId = m_iNextDataFileId
			m_iNextDataFileId += 1
		End Function

		Private m_fileId As Integer = 0
		Public Function ReadFirstFewValues_io(ByVal br As IO.BinaryReader, ByRef iFileId As Integer) As Short
			Dim iVer As Short
			iVer = br.ReadInt16
			' Versions 17803 and 17802 carry an Int32 after the version. Version 0 does not, and
			' its id becomes 0. Any other value throws IOException.
			Select Case iVer
				Case 17803
					iFileId = br.ReadInt32
				Case 17802
					iFileId = br.ReadInt32
				Case 0
					iFileId = 0
				Case Else
					IXTETO.modRtf.modDebuging.gStop()
					Throw New IO.IOException("File format not recognized.")
			End Select
			Return iVer
		End Function

		Public Sub InitFromBr_io(ByVal br As IO.BinaryReader, ByRef iTrueLen As Integer)
			Dim iVer As Short

			Notes.Clear()

			iVer = ReadFirstFewValues_io(br, m_fileId)
			Select Case iVer
				Case 0
					m_iNextNoteKey = br.ReadInt32
					m_iNextDataFileId = 1 '1 is reserved for the main data.
					ReadNoteListFromDisk_io(Notes, br)
				Case 1, 17801 'realy ver 0
					m_iNextNoteKey = br.ReadInt32
					m_iNextDataFileId = br.ReadInt32
					ReadNoteListFromDisk_io(Notes, br)
				Case 17802 'ver 2 (currently unused)
					m_iNextNoteKey = br.ReadInt32
					m_iNextDataFileId = br.ReadInt32
					ReadNoteListFromDisk_io(Notes, br)
				Case 17803 'ver 3 (currently used, will be same (despite being a binary file) wirld wide ver 'some' usefull info in this notation.
					' Version 3 stores the true length before the file id, so the value read as file id
					' is the length.
					iTrueLen = m_fileId
					m_fileId = br.ReadInt32
					m_iNextNoteKey = br.ReadInt32
					m_iNextDataFileId = br.ReadInt32
					ReadNoteListFromDisk_io(Notes, br)
				Case Else
					IXTETO.modRtf.modDebuging.gStop()
			End Select
		End Sub

		Public Sub WriteToBw_io(ByVal bw As IO.BinaryWriter, ByRef iTrueLen As Integer)
			bw.Write(CShort(17803)) 'data version.  most data 'can' be version 0. but it's easier to keep this version for both memo and multi-data files.


			Dim lPos1 As Integer

			' The Int32 written here is a placeholder for the total length, patched once the notes
			' are written. For version 17803, InitFromBr_io receives this placeholder as the first
			' Int32.
			lPos1 = bw.BaseStream.Position
			bw.Write(CInt(0))

			bw.Write(m_fileId)
			bw.Write(m_iNextNoteKey)
			bw.Write(m_iNextDataFileId)
			CNote.WriteNoteListToDisk_io(Notes, bw)

			' After the patch the stream sits just past the length field, not at its end.
			iTrueLen = bw.BaseStream.Position
			bw.Seek(lPos1, IO.SeekOrigin.Begin)
			bw.Write(iTrueLen)

		End Sub


		Public Sub Event_NoteAdded(ByVal Note As CNote) Implements IRNotesParent.Event_NoteAdded
			' Adding a note to the rack makes this notebook that note's parent.
			Note.p_notebookParent = Me
		End Sub
		Public Sub Event_NoteRemoved(ByVal Node As CNote) Implements IRNotesParent.Event_NoteRemoved
		End Sub


	End Class
End Namespace
